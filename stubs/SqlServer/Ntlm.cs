// Замена MS SQL Server (stubs/SqlServer): встроенная проверка подлинности Windows.
// Клиент (SqlClient из Mono через gss-ntlmssp) шлёт SPNEGO с NTLM NEGOTIATE; сервер отвечает
// NTLM CHALLENGE и проверяет ответ NTLMv2 по паролю учётной записи из файла пользователей
// (тот же формат, что NTLM_USER_FILE: ДОМЕН:пользователь:пароль) — как это сделал бы контроллер домена.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace GaldaTix.Stubs.SqlServer
{
	sealed class NtlmServer
	{
		const uint NegotiateUnicode = 0x1, NegotiateOem = 0x2, RequestTarget = 0x4, TargetTypeDomain = 0x10000,
			TargetInfo = 0x800000, NegotiateVersion = 0x2000000;

		static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
		static readonly byte[] NtlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };

		readonly string domain;
		readonly string computer;
		readonly byte[] challenge = new byte[8];
		bool spnego;

		public NtlmServer(string computer)
		{
			this.computer = computer.ToUpperInvariant();
			// The domain named in the challenge and mixed into the NTLMv2 key is always the
			// uppercase machine name. A SQL Server on a domain member would name its real domain
			// instead.
			domain = this.computer;
			using (var rng = RandomNumberGenerator.Create()) {
				rng.GetBytes(challenge);
			}
		}

		/// <summary>По токену NEGOTIATE из LOGIN7 строит ответ (CHALLENGE, при SPNEGO — в NegTokenResp).</summary>
		public byte[] Challenge(byte[] token)
		{
			int at = Find(token);
			if (at < 0) {
				throw new InvalidDataException("В токене SSPI нет сообщения NTLM");
			}
			spnego = at > 0;
			uint clientFlags = BitConverter.ToUInt32(token, at + 12);
			uint flags = (clientFlags & ~NegotiateOem) | NegotiateUnicode | TargetTypeDomain | TargetInfo;

			var info = new MemoryStream();
			AvPair(info, 2, Encoding.Unicode.GetBytes(domain));
			AvPair(info, 1, Encoding.Unicode.GetBytes(computer));
			AvPair(info, 4, Encoding.Unicode.GetBytes(domain.ToLowerInvariant()));
			AvPair(info, 3, Encoding.Unicode.GetBytes(computer.ToLowerInvariant()));
			AvPair(info, 7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()));
			AvPair(info, 0, new byte[0]);
			var infoBytes = info.ToArray();
			var target = (clientFlags & RequestTarget) != 0 ? Encoding.Unicode.GetBytes(domain) : new byte[0];

			bool version = (flags & NegotiateVersion) != 0;
			int payload = version ? 56 : 48;
			var m = new MemoryStream();
			var w = new BinaryWriter(m);
			w.Write(Signature);
			w.Write(2);
			w.Write((ushort)target.Length); w.Write((ushort)target.Length); w.Write(payload);
			w.Write(flags);
			w.Write(challenge);
			w.Write(0L);
			w.Write((ushort)infoBytes.Length); w.Write((ushort)infoBytes.Length); w.Write(payload + target.Length);
			if (version) {
				w.Write(new byte[] { 6, 1, 0xB1, 0x1D, 0, 0, 0, 15 });
			}
			w.Write(target);
			w.Write(infoBytes);
			w.Flush();
			var msg = m.ToArray();
			if (!spnego) {
				return msg;
			}
			// NegTokenResp: negState accept-incomplete, supportedMech NTLMSSP, responseToken
			var seq = Concat(
				Der(0xA0, Der(0x0A, new byte[] { 1 })),
				Der(0xA1, NtlmOid),
				Der(0xA2, Der(0x04, msg)));
			return Der(0xA1, Der(0x30, seq));
		}

		/// <summary>Разбирает AUTHENTICATE, проверяет ответ NTLMv2 и возвращает "ДОМЕН\пользователь" или null.</summary>
		public string Authenticate(byte[] token, Func<string, string, string> passwordOf, out string error)
		{
			error = null;
			int at = Find(token);
			if (at < 0 || BitConverter.ToInt32(token, at + 8) != 3) {
				error = "нет сообщения AUTHENTICATE";
				return null;
			}
			uint flags = BitConverter.ToUInt32(token, at + 60);
			var nt = Field(token, at, 20);
			string dom = Str(token, at, 28, flags);
			string user = Str(token, at, 36, flags);
			string password = passwordOf(dom, user);
			if (password == null) {
				error = "учётная запись не найдена";
				return null;
			}
			// NTLMv1 and LM responses (24 bytes or fewer) are refused outright.
			if (nt.Length <= 24) {
				error = "поддерживается только NTLMv2";
				return null;
			}
			// Only the first 16 bytes of the response, the NTProofStr, are recomputed and
			// compared. No session key is derived and no MIC is read, whereas Windows also derives
			// a session key from these same values.
			using (var md4 = new HMACMD5(Md4.Hash(Encoding.Unicode.GetBytes(password)))) {
				var key = md4.ComputeHash(Encoding.Unicode.GetBytes(user.ToUpperInvariant() + dom));
				using (var h = new HMACMD5(key)) {
					var temp = new byte[nt.Length - 16];
					Buffer.BlockCopy(nt, 16, temp, 0, temp.Length);
					var proof = h.ComputeHash(Concat(challenge, temp));
					for (int i = 0; i < 16; i++) {
						if (proof[i] != nt[i]) {
							error = "неверный пароль";
							return null;
						}
					}
				}
			}
			return dom + "\\" + user;
		}

		static byte[] Field(byte[] b, int at, int offset)
		{
			int len = BitConverter.ToUInt16(b, at + offset);
			int pos = BitConverter.ToInt32(b, at + offset + 4);
			var r = new byte[len];
			Buffer.BlockCopy(b, at + pos, r, 0, len);
			return r;
		}

		static string Str(byte[] b, int at, int offset, uint flags)
		{
			var f = Field(b, at, offset);
			return (flags & NegotiateUnicode) != 0 ? Encoding.Unicode.GetString(f) : Encoding.ASCII.GetString(f);
		}

		static int Find(byte[] b)
		{
			for (int i = 0; i + Signature.Length <= b.Length; i++) {
				int j = 0;
				while (j < Signature.Length && b[i + j] == Signature[j]) j++;
				if (j == Signature.Length) return i;
			}
			return -1;
		}

		static void AvPair(Stream s, ushort id, byte[] value)
		{
			s.Write(BitConverter.GetBytes(id), 0, 2);
			s.Write(BitConverter.GetBytes((ushort)value.Length), 0, 2);
			s.Write(value, 0, value.Length);
		}

		static byte[] Der(byte tag, byte[] content)
		{
			byte[] len;
			if (content.Length < 0x80) len = new[] { (byte)content.Length };
			else if (content.Length < 0x100) len = new byte[] { 0x81, (byte)content.Length };
			else len = new byte[] { 0x82, (byte)(content.Length >> 8), (byte)content.Length };
			return Concat(new[] { tag }, len, content);
		}

		static byte[] Concat(params byte[][] parts)
		{
			var m = new MemoryStream();
			foreach (var p in parts) m.Write(p, 0, p.Length);
			return m.ToArray();
		}
	}

	/// <summary>MD4 (RFC 1320): ключ NT-хеша пароля для NTLMv2.</summary>
	static class Md4
	{
		public static byte[] Hash(byte[] input)
		{
			long bits = (long)input.Length * 8;
			int padded = ((input.Length + 8) / 64 + 1) * 64;
			var msg = new byte[padded];
			Buffer.BlockCopy(input, 0, msg, 0, input.Length);
			msg[input.Length] = 0x80;
			Buffer.BlockCopy(BitConverter.GetBytes(bits), 0, msg, padded - 8, 8);
			uint a = 0x67452301, b = 0xefcdab89, c = 0x98badcfe, d = 0x10325476;
			var x = new uint[16];
			for (int blk = 0; blk < padded; blk += 64) {
				for (int i = 0; i < 16; i++) x[i] = BitConverter.ToUInt32(msg, blk + i * 4);
				uint aa = a, bb = b, cc = c, dd = d;
				int[] s1 = { 3, 7, 11, 19 }, s2 = { 3, 5, 9, 13 }, s3 = { 3, 9, 11, 15 };
				for (int i = 0; i < 16; i++) {
					uint f = (b & c) | (~b & d);
					uint t = Rot(a + f + x[i], s1[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				for (int i = 0; i < 16; i++) {
					int k = (i % 4) * 4 + i / 4;
					uint g = (b & c) | (b & d) | (c & d);
					uint t = Rot(a + g + x[k] + 0x5a827999, s2[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				int[] order = { 0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15 };
				for (int i = 0; i < 16; i++) {
					uint h = b ^ c ^ d;
					uint t = Rot(a + h + x[order[i]] + 0x6ed9eba1, s3[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				a += aa; b += bb; c += cc; d += dd;
			}
			var r = new byte[16];
			Buffer.BlockCopy(BitConverter.GetBytes(a), 0, r, 0, 4);
			Buffer.BlockCopy(BitConverter.GetBytes(b), 0, r, 4, 4);
			Buffer.BlockCopy(BitConverter.GetBytes(c), 0, r, 8, 4);
			Buffer.BlockCopy(BitConverter.GetBytes(d), 0, r, 12, 4);
			return r;
		}

		static uint Rot(uint v, int s)
		{
			return (v << s) | (v >> (32 - s));
		}
	}
}
