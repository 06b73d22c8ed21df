/*
 * Builds and parses the third NTLM message, which carries domain, user and workstation names, LM
 * and NT responses, a session key and an OS version. A new instance takes its names and version
 * from the current environment, while the byte and Base64 constructors fill every field by
 * decoding. GetBytes always calls Update first. That recomputes the responses from Password and
 * Challenge and sets the string encodings to match the Unicode flag before any lengths are
 * measured. Payloads are then packed after a fixed 72-byte area made of the 64-byte header and an
 * 8-byte version.
 */
using System;
using System.Security.Cryptography;

namespace MelroVex.Web
{
	/// <summary>
	/// http://davenport.sourceforge.net/ntlm.html#theType3Message
	/// </summary>
	public class Type3Message : MessageBase
	{
		/* 00 */	//	byte[8]	Signature 
		/* 08 */	//	uint32	MessageType 
		/* 0c */	//	uint16	LmChallengeResponseLen
		/* 0e */	//	uint16	LmChallengeResponseMaxLen

		/* 10 */	//	uint32	LmChallengeResponseOffset
		/* 14 */	//	uint16	NtChallengeResponseLen
		/* 16 */	//	uint16	NtChallengeResponseMaxLen
		/* 18 */	//	uint32	NtChallengeResponseOffset
		/* 1c */	//	uint16	DomainNameLen
		/* 1e */	//	uint16	DomainNameMaxLen
		/* 20 */	//	uint32	DomainNameOffset
		/* 24 */	//	uint16	UserNameLen
		/* 26 */	//	uint16	UserNameMaxLen
		/* 28 */	//	uint32	UserNameOffset
		/* 2c */	//	uint16	WorkstationLen
		/* 2e */	//	uint16	WorkstationMaxLen
		/* 30 */	//	uint32	WorkstationOffset
		/* 34 */	//	uint16	SessionKeyLen
		/* 36 */	//	uint16	SessionKeyMaxLen
		/* 38 */	//	uint32	SessionKeyOffset
		/* 3c */	//	uint32	Flags
		/* 40 */

		public SecurityBuffer Workstation { get; set; }
		public SecurityBuffer Domain { get; set; }
		public SecurityBuffer UserName { get; set; }
		public string Password { get; set; }

		public SecurityBufferVersion OSVersion { get; set; }
		public SecurityBufferKey Challenge { get; set; }

		public SecurityBufferKey NT { get; set; }
		public SecurityBufferKey LM { get; set; }
		public SecurityBufferKey SK { get; set; }


		public Type3Message()
			: base(3)
		{
			Domain = new SecurityBuffer(Environment.UserDomainName, true, true);
			Workstation = new SecurityBuffer(Environment.MachineName, true, true);
			UserName = new SecurityBuffer(Environment.UserName, false, true);

			SK = new SecurityBufferKey();
			NT = new SecurityBufferKey();
			LM = new SecurityBufferKey();

			Challenge = new SecurityBufferKey();

			OSVersion = new SecurityBufferVersion(
				Environment.OSVersion.Version.Major,
				Environment.OSVersion.Version.Minor,
				Environment.OSVersion.Version.Build);

			Flags =
				NtlmFlags.Unicode |
					NtlmFlags.Ntlm |
					NtlmFlags.AlwaysSign |
					NtlmFlags.Negotiate128 |
					NtlmFlags.Negotiate56;
		}

		public Type3Message(string base64)
			: base(3)
		{
			Decode(Convert.FromBase64String(base64));
		}

		public Type3Message(byte[] message)
			: base(3)
		{
			Decode(message);
		}

		public override string ToString()
		{
			return Workstation + " " + Domain + " " + UserName + " [" + Password + "] " + Challenge + " " + OSVersion + " " + SK + " " + LM + " " + NT;
		}

		protected override void Decode(byte[] message)
		{
			base.Decode(message);

			// Flags at offset 60 are read only from messages of at least 64 bytes. Shorter ones
			// keep the Flags value the object already has, and the Unicode choice below follows
			// it.
			if (message.Length >= 64)
			{
				Flags = (NtlmFlags)BitConverterLE.ToUInt32(message, 60);
			}

			bool unicode = ((Flags & NtlmFlags.Unicode) != 0);

			Password = null;
			Challenge = new SecurityBufferKey();
			Domain = new SecurityBuffer(message, 28, true, unicode);
			UserName = new SecurityBuffer(message, 36, false, unicode);
			Workstation = new SecurityBuffer(message, 44, true, unicode);

			LM = new SecurityBufferKey(message, 12, 0);
			NT = new SecurityBufferKey(message, 20, 0);

			// The session key header at 52 is read only when the message reaches 60 bytes and all
			// three string buffers pass HasData(60). Otherwise SK stays empty.
			if (
				message.Length >= 60 &&
				Domain.HasData(60) &&
				UserName.HasData(60) &&
				Workstation.HasData(60))
			{
				SK = new SecurityBufferKey(message, 52, 0);
			}
			else
			{
				SK = new SecurityBufferKey();
			}

			// The version block at 64 needs the same test at 72, applied to SK as well; failing it
			// gives version 0.0.0.
			if (
				message.Length >= 72 &&
				Domain.HasData(72) &&
				UserName.HasData(72) &&
				Workstation.HasData(72) &&
				SK.HasData(72))
			{
				OSVersion = new SecurityBufferVersion(message, 64);
			}
			else
			{
				OSVersion = new SecurityBufferVersion(0, 0, 0);
			}
		}

		public virtual void Update()
		{
			bool unicode = ((Flags & NtlmFlags.Unicode) != 0);

			// Responses are recomputed only when there is a non-empty challenge; without one, the
			// existing LM and NT keys are kept.
			if (Challenge.Length > 0)
			{
				using (ChallengeResponse cr = new ChallengeResponse(Password, Challenge.Key))
				{
					LM.Key = cr.LM;
					NT.Key = cr.NT;
				}
			}

			Domain.UpperCase = true;
			Domain.Unicode = unicode;
			UserName.UpperCase = false;
			UserName.Unicode = unicode;
			Workstation.UpperCase = true;
			Workstation.Unicode = unicode;
		}

		public override byte[] GetBytes()
		{
			Update();

			// The size is the 72-byte fixed area plus every payload length, measured after Update
			// has run.
			byte[] message = PrepareMessage(72 + Domain.Length + UserName.Length + Workstation.Length + LM.Length + NT.Length + SK.Length, 60);

			int Offset = 72;

			// Payloads follow each other in this order. A 10-byte domain, 8-byte user and 12-byte
			// workstation start at 72, 82 and 90, and LM then starts at 102. SecurityBuffer.Write
			// takes the header position before the data offset, and SecurityBufferKey.Write takes
			// them the other way round.
			Domain.Write(message, 28, Offset); Offset += Domain.Length;
			UserName.Write(message, 36, Offset); Offset += UserName.Length;
			Workstation.Write(message, 44, Offset); Offset += Workstation.Length;
			LM.Write(message, Offset, 12); Offset += LM.Length;
			NT.Write(message, Offset, 20); Offset += NT.Length;
			SK.Write(message, Offset, 52);
			OSVersion.Write(message, 64);

			return message;
		}

		public override string GetBase64()
		{
			return Convert.ToBase64String(GetBytes());
		}
	}
}
