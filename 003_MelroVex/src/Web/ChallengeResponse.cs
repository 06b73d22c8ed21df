using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;

namespace MelroVex.Web
{
	/// <summary>
	/// The 24-byte LM and NT responses of a password to an 8-byte server challenge
	/// (http://davenport.sourceforge.net/ntlm.html#theLmResponse).
	/// </summary>
	public sealed class ChallengeResponse : IDisposable
	{
		static readonly byte[] magic = Encoding.ASCII.GetBytes("KGS!@#$%");
		byte[] challenge;
		byte[] lmHash = new byte[21];
		byte[] ntHash = new byte[21];

		public ChallengeResponse(string password, byte[] challenge)
		{
			this.challenge = (byte[])challenge.Clone();

			// LM hash: the upper-cased password, cut or padded to 14 bytes, gives two DES keys
			// that each encrypt "KGS!@#$%".
			byte[] pw = new byte[14];
			byte[] oem = Encoding.ASCII.GetBytes(password.ToUpper(CultureInfo.InvariantCulture));
			Buffer.BlockCopy(oem, 0, pw, 0, Math.Min(oem.Length, 14));
			Des(pw, 0, magic, lmHash, 0);
			Des(pw, 7, magic, lmHash, 8);
			Array.Clear(pw, 0, pw.Length);
			Array.Clear(oem, 0, oem.Length);

			// NT hash: MD4 of the UTF-16LE password.
			using (MD4CryptoServiceProvider md4 = new MD4CryptoServiceProvider())
				Buffer.BlockCopy(md4.ComputeHash(Encoding.Unicode.GetBytes(password)), 0, ntHash, 0, 16);
		}

		public byte[] LM
		{
			get { return GetResponse(lmHash, challenge); }
		}

		public byte[] NT
		{
			get { return GetResponse(ntHash, challenge); }
		}

		/// <summary>
		/// The 21-byte key (a 16-byte hash and five zero bytes) gives three DES keys, each
		/// encrypting the 8-byte challenge: 24 bytes.
		/// </summary>
		public static byte[] GetResponse(byte[] key, byte[] challenge)
		{
			byte[] response = new byte[24];
			Des(key, 0, challenge, response, 0);
			Des(key, 7, challenge, response, 8);
			Des(key, 14, challenge, response, 16);
			return response;
		}

		/// <summary>
		/// Spreads 7 key bytes over the 7 high bits of 8 DES key bytes and encrypts one block.
		/// The package's DES takes the weak keys that short passwords give, which .NET's refuses.
		/// </summary>
		static void Des(byte[] key7, int keyOffset, byte[] data, byte[] output, int outputOffset)
		{
			byte[] key = new byte[8];
			for (int i = 0; i < 8; i++)
			{
				int hi = i > 0 ? key7[keyOffset + i - 1] << (8 - i) : 0;
				int lo = i < 7 ? key7[keyOffset + i] >> i : 0;
				key[i] = (byte)((hi | lo) & 0xfe);
			}
			DesEngine des = new DesEngine();
			des.Init(true, new KeyParameter(key));
			des.ProcessBlock(data, 0, output, outputOffset);
			Array.Clear(key, 0, key.Length);
		}

		public void Dispose()
		{
			Array.Clear(lmHash, 0, lmHash.Length);
			Array.Clear(ntHash, 0, ntHash.Length);
			Array.Clear(challenge, 0, challenge.Length);
		}
	}

	/// <summary>
	/// MD4 (RFC 1320) as a HashAlgorithm, computed by the BouncyCastle package.
	/// </summary>
	public class MD4CryptoServiceProvider : HashAlgorithm
	{
		readonly MD4Digest md4 = new MD4Digest();

		public MD4CryptoServiceProvider()
		{
			HashSizeValue = 128;
		}

		public override void Initialize()
		{
			md4.Reset();
		}

		protected override void HashCore(byte[] array, int ibStart, int cbSize)
		{
			md4.BlockUpdate(array, ibStart, cbSize);
		}

		protected override byte[] HashFinal()
		{
			byte[] hash = new byte[16];
			md4.DoFinal(hash, 0);
			return hash;
		}
	}
}
