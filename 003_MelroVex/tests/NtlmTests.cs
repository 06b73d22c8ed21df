using System;
using MelroVex.Web;
using Xunit;

namespace MelroVex.Tests
{
	public class NtlmTests
	{
		// Published NTLM vectors: password "SecREt01", server challenge 0123456789abcdef.
		const string Challenge = "0123456789abcdef";
		const string LmResponse = "c337cd5cbd44fc9782a667af6d427c6de67c20c2d3e77c56";
		const string NtResponse = "25a98c1c31e81847466b29b2df4680f39958fb8c213a9cc6";

		static byte[] Hex(string s)
		{
			byte[] b = new byte[s.Length / 2];
			for (int i = 0; i < b.Length; i++)
				b[i] = Convert.ToByte(s.Substring(2 * i, 2), 16);
			return b;
		}

		static string Hex(byte[] b)
		{
			return BitConverter.ToString(b).Replace("-", "").ToLowerInvariant();
		}

		static string Fields(Type3Message m)
		{
			return m.Domain + " " + m.UserName + " " + m.Workstation + " " + m.OSVersion + " " + m.SK + " " + Hex(m.LM.Key) + " " + Hex(m.NT.Key);
		}

		[Fact]
		public void Type3Message_BuildsPublishedResponsesAndDecodesBack()
		{
			Type3Message m = new Type3Message { Domain = "Domain", UserName = "user", Workstation = "Workstation", Password = "SecREt01", Challenge = Hex(Challenge), OSVersion = new SecurityBufferVersion(5, 1, 2600) };
			byte[] bytes = m.GetBytes();

			Assert.Equal("[DOMAIN U] [user U] [WORKSTATION U] [5.1.2600] [] " + LmResponse + " " + NtResponse, Fields(m));
			foreach (Type3Message d in new[] { new Type3Message(bytes), new Type3Message(m.GetBase64()) })
			{
				Assert.Equal(m.Flags, d.Flags);
				Assert.Equal(Fields(m), Fields(d));
			}
		}

		[Fact]
		public void Type3Message_LeavesTheCallersChallengeForTheNextMessage()
		{
			// One server challenge answered twice; the first message is gone by the second.
			byte[] challenge = Hex(Challenge);
			Func<string> build = () => new Type3Message { Password = "SecREt01", Challenge = challenge }.GetBase64();
			string first = build();
			GC.Collect();
			GC.WaitForPendingFinalizers();
			Assert.Equal(Challenge, Hex(challenge));
			Assert.Equal(first, build());
		}

		[Fact]
		public void Type3Message2_GivesNtlm2SessionResponse()
		{
			Type3Message2 m = new Type3Message2 { Password = "SecREt01", Challenge = Hex(Challenge), Nonce = Hex("ffffff0011223344") };
			Type3Message d = new Type3Message2(m.GetBytes());

			Assert.Equal("ffffff0011223344" + new string('0', 32), Hex(d.LM.Key));
			Assert.Equal("10d550832d12b2ccb79d5ad1f4eed3df82aca4c3681dd455", Hex(d.NT.Key));
			Assert.Equal(m.Flags, d.Flags);
		}

		[Fact]
		public void ChallengeResponse_TakesPasswordsOfSevenCharactersOrFewer()
		{
			// Their LM hash ends in the weak DES key of seven zero bytes (values from openssl).
			using (ChallengeResponse cr = new ChallengeResponse("Beer", Hex(Challenge)))
			{
				Assert.Equal("7bc0c069453d364e82c35c87da7da5e45f3231384d879388", Hex(cr.LM));
				Assert.Equal("c430d6fb8498f8753d92c590d92e6129df5233f2fc0b9130", Hex(cr.NT));
			}
		}

		[Fact]
		public void Type3Message_DecodesMessagesWithoutVersionOrFlags()
		{
			// The published type 3 message: flags but no version, its data at 64.
			Type3Message d = new Type3Message(Hex(
				"4e544c4d53535000" + "03000000" + "180018006a000000" + "1800180082000000" + "0c000c0040000000" + "080008004c000000" + "1600160054000000" + "000000009a000000" + "01020000" +
				"44004f004d00410049004e007500730065007200" + "57004f0052004b00530054004100540049004f004e00" + LmResponse + NtResponse));
			Assert.Equal(NtlmFlags.Unicode | NtlmFlags.Ntlm, d.Flags);
			Assert.Equal("[DOMAIN U] [user U] [WORKSTATION U] [0.0.0] [] " + LmResponse + " " + NtResponse, Fields(d));

			// The oldest form: no session key, flags or version; OEM names at 52.
			d = new Type3Message(Hex(
				"4e544c4d53535000030000000000000000000000000000000000000003000300340000000300030037000000020002003a000000" + "444f4d757372" + "5753"));
			Assert.Equal((NtlmFlags)0, d.Flags);
			Assert.Equal("[DOM] [usr] [WS] [0.0.0] []  ", Fields(d));

			Assert.Throws<ArgumentException>(() => new Type3Message(Hex("4e544c4d5353500002000000")));
		}

		[Fact]
		public void TargetInformation_WritesEntriesItsConstructorReadsBack()
		{
			TargetInformation ti = new TargetInformation("dom", "srv", "dom.example.com", "srv.dom.example.com");
			byte[] data = new byte[12 + ti.Length];
			ti.Write(data, 12, 4);

			Assert.Equal(ti.Length, BitConverterLE.ToUInt16(data, 6));
			Assert.Equal(12, BitConverterLE.ToUInt16(data, 8));
			Assert.Equal("[(DOM) (SRV) (dom.example.com) (srv.dom.example.com)]", new TargetInformation(data, 12).ToString());
		}
	}
}
