/*
 * Produces the NTLM2 session variant of the third message, adding a random 8-byte client nonce and
 * the Ntlm2 flag. Its Update replaces the base computation: LM holds the nonce zero-padded to 24
 * bytes, and NT comes from the password hash and a hash of challenge plus nonce.
 */
using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;

namespace MelroVex.Web
{
	/// <summary>
	/// http://davenport.sourceforge.net/ntlm.html#theType3Message
	/// </summary>
	public class Type3Message2 : Type3Message
	{
		public SecurityBufferKey Nonce { get; set; }

		public Type3Message2()
		{
			RandomNumberGenerator rndGen = RandomNumberGenerator.Create();
			Nonce = new byte[8];
			rndGen.GetBytes(Nonce.Key);

			Flags =
				NtlmFlags.Unicode |
					NtlmFlags.Ntlm |
					NtlmFlags.AlwaysSign |
					NtlmFlags.Ntlm2 |
					NtlmFlags.Negotiate128 |
					NtlmFlags.Negotiate56;


		}

		/// <summary>
		/// The parameterless base constructor runs first, so environment defaults are set before
		/// Decode replaces them; Nonce is not read from the message.
		/// </summary>
		public Type3Message2(string base64)
		{
			Decode(Convert.FromBase64String(base64));
		}

		public Type3Message2(byte[] message)
		{
			Decode(message);
		}

		public override string ToString()
		{
			return Workstation + " " + Domain + " " + UserName + " [" + Password + "] " + Challenge + " " + OSVersion + " " + Nonce + " " + SK + " " + LM + " " + NT;
		}

		public override void Update()
		{
			bool unicode = ((Flags & NtlmFlags.Unicode) != 0);

			if (Challenge.Length > 0)
			{
				LM.Key = new byte[24];
				Buffer.BlockCopy((byte[])Nonce, 0, (byte[])LM, 0, 8);

				SK.Key = new byte[16];
				Buffer.BlockCopy((byte[])Challenge, 0, (byte[])SK, 0, 8);
				Buffer.BlockCopy((byte[])Nonce, 0, (byte[])SK, 8, 8);

				byte[] key = new byte[8];

				MD5 md5 = MD5.Create();
				// The key is the first 8 bytes of MD5 over the 16-byte challenge-then-nonce value
				// held in SK.
				Buffer.BlockCopy(md5.ComputeHash((byte[])SK), 0, key, 0, 8);

				byte[] md4hash = new byte[21];
				MD4CryptoServiceProvider md4 = new MD4CryptoServiceProvider();
				Buffer.BlockCopy(md4.ComputeHash(Encoding.Unicode.GetBytes(Password)), 0, md4hash, 0, 16);

				NT.Key = ChallengeResponse.GetResponse(md4hash, key);
			}

			Domain.UpperCase = true;
			Domain.Unicode = unicode;
			UserName.UpperCase = false;
			UserName.Unicode = unicode;
			Workstation.UpperCase = true;
			Workstation.Unicode = unicode;
		}
	}
}
