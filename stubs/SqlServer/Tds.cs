// Замена MS SQL Server (stubs/SqlServer): пакеты и токены протокола TDS 7.4 в том виде,
// в каком их шлёт и ждёт SqlClient из Mono (PRELOGIN, LOGIN7, SSPI, SQL batch, RPC, транзакции).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace GaldaTix.Stubs.SqlServer
{
	/// <summary>
	/// Implements the server side of TDS framing and encoding. TdsPipe splits an outgoing message
	/// into packets of PacketSize bytes and joins incoming packets until the end-of-message bit.
	/// TdsReader and TdsWriter handle little-endian fields and UCS-2 strings within one message.
	/// TdsParams turns RPC parameter TYPE_INFO and values into SqlType and CLR values. A response
	/// is built as tokens in a TdsWriter, such as login ack, env change, messages, column metadata,
	/// rows and done, and its bytes are then sent through TdsPipe.Write.
	/// </summary>
	static class PacketType
	{
		public const byte SqlBatch = 1, Rpc = 3, Reply = 4, Attention = 6, TransMgr = 14, Login7 = 16, Sspi = 17, PreLogin = 18;
	}

	static class TokenType
	{
		public const byte ColMetadata = 0x81, ReturnStatus = 0x79, Error = 0xAA, Info = 0xAB, ReturnValue = 0xAC,
			LoginAck = 0xAD, FeatureExtAck = 0xAE, Row = 0xD1, EnvChange = 0xE3, Sspi = 0xED,
			Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
	}

	/// <summary>Чтение и запись сообщений TDS, разбитых на пакеты.</summary>
	sealed class TdsPipe
	{
		readonly Stream stream;
		public int PacketSize = 4096;
		public ushort Spid;

		public TdsPipe(Stream stream)
		{
			this.stream = stream;
		}

		/// <summary>Читает сообщение целиком; null, если клиент закрыл соединение.</summary>
		public byte[] Read(out byte type, out bool reset)
		{
			type = 0;
			reset = false;
			var data = new MemoryStream();
			var header = new byte[8];
			bool first = true;
			while (true) {
				if (!ReadExact(header, 8)) {
					return null;
				}
				if (first) {
					type = header[0];
					reset = (header[1] & 0x08) != 0;
					first = false;
				}
				int len = (header[2] << 8) | header[3];
				var body = new byte[len - 8];
				if (!ReadExact(body, body.Length)) {
					return null;
				}
				data.Write(body, 0, body.Length);
				if ((header[1] & 0x01) != 0) {
					return data.ToArray();
				}
			}
		}

		bool ReadExact(byte[] buf, int count)
		{
			int got = 0;
			while (got < count) {
				int n;
				try {
					n = stream.Read(buf, got, count - got);
				}
				catch (IOException) {
					return false;
				}
				catch (ObjectDisposedException) {
					return false;
				}
				if (n <= 0) {
					return false;
				}
				got += n;
			}
			return true;
		}

		public void Write(byte type, byte[] data)
		{
			int chunk = PacketSize - 8;
			int offset = 0;
			byte id = 1;
			do {
				int len = Math.Min(chunk, data.Length - offset);
				bool last = offset + len >= data.Length;
				var packet = new byte[len + 8];
				packet[0] = type;
				packet[1] = (byte)(last ? 1 : 0);
				packet[2] = (byte)((len + 8) >> 8);
				packet[3] = (byte)(len + 8);
				packet[4] = (byte)(Spid >> 8);
				packet[5] = (byte)Spid;
				packet[6] = id++;
				Buffer.BlockCopy(data, offset, packet, 8, len);
				stream.Write(packet, 0, packet.Length);
				offset += len;
			} while (offset < data.Length);
			stream.Flush();
		}
	}

	/// <summary>Разбор входящих данных (little-endian, строки UCS-2).</summary>
	sealed class TdsReader
	{
		readonly byte[] data;
		public int Pos;

		public TdsReader(byte[] data, int pos = 0)
		{
			this.data = data;
			Pos = pos;
		}

		public bool Eof { get { return Pos >= data.Length; } }
		public byte[] Data { get { return data; } }
		public byte Byte() { return data[Pos++]; }
		public ushort UShort() { var v = BitConverter.ToUInt16(data, Pos); Pos += 2; return v; }
		public int Int() { var v = BitConverter.ToInt32(data, Pos); Pos += 4; return v; }
		public uint UInt() { var v = BitConverter.ToUInt32(data, Pos); Pos += 4; return v; }
		public long Long() { var v = BitConverter.ToInt64(data, Pos); Pos += 8; return v; }
		public ulong ULong() { var v = BitConverter.ToUInt64(data, Pos); Pos += 8; return v; }
		public byte[] Bytes(int n) { var b = new byte[n]; Buffer.BlockCopy(data, Pos, b, 0, n); Pos += n; return b; }
		public string Ucs2(int chars) { var s = Encoding.Unicode.GetString(data, Pos, chars * 2); Pos += chars * 2; return s; }
		public string BVarchar() { return Ucs2(Byte()); }
		public string UsVarchar() { return Ucs2(UShort()); }

		/// <summary>Пропускает ALL_HEADERS в начале SQL batch, RPC и запроса транзакции.</summary>
		public void SkipAllHeaders()
		{
			int total = BitConverter.ToInt32(data, Pos);
			if (total >= 4 && Pos + total <= data.Length) {
				Pos += total;
			}
		}
	}

	/// <summary>Запись ответа сервера.</summary>
	sealed class TdsWriter
	{
		readonly MemoryStream ms = new MemoryStream();

		public int Length { get { return (int)ms.Length; } }
		public byte[] ToArray() { return ms.ToArray(); }
		public void Clear() { ms.SetLength(0); }
		public void Byte(int v) { ms.WriteByte((byte)v); }
		public void UShort(int v) { Byte(v); Byte(v >> 8); }
		public void Int(int v) { Bytes(BitConverter.GetBytes(v)); }
		public void UInt(uint v) { Bytes(BitConverter.GetBytes(v)); }
		public void Long(long v) { Bytes(BitConverter.GetBytes(v)); }
		public void Bytes(byte[] b) { ms.Write(b, 0, b.Length); }
		public void Ucs2(string s) { Bytes(Encoding.Unicode.GetBytes(s)); }
		public void BVarchar(string s) { s = s ?? ""; if (s.Length > 255) s = s.Substring(0, 255); Byte(s.Length); Ucs2(s); }
		public void UsVarchar(string s) { s = s ?? ""; UShort(s.Length); Ucs2(s); }

		// Токен с длиной USHORT: тело пишется во временный буфер
		void Sized(byte token, Action<TdsWriter> body)
		{
			var w = new TdsWriter();
			body(w);
			Byte(token);
			UShort(w.Length);
			Bytes(w.ToArray());
		}

		public void LoginAck(string progName, byte major, byte minor, ushort build)
		{
			Sized(TokenType.LoginAck, w => {
				w.Byte(1);
				w.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
				w.BVarchar(progName);
				w.Byte(major);
				w.Byte(minor);
				w.Byte(build >> 8);
				w.Byte(build);
			});
		}

		public void EnvChange(int type, string newValue, string oldValue)
		{
			Sized(TokenType.EnvChange, w => { w.Byte(type); w.BVarchar(newValue); w.BVarchar(oldValue); });
		}

		public void EnvChangeBytes(int type, byte[] newValue, byte[] oldValue)
		{
			Sized(TokenType.EnvChange, w => {
				w.Byte(type);
				w.Byte(newValue.Length); w.Bytes(newValue);
				w.Byte(oldValue.Length); w.Bytes(oldValue);
			});
		}

		public void Message(bool error, int number, int state, int severity, string text, string server, string proc, int line)
		{
			Sized(error ? TokenType.Error : TokenType.Info, w => {
				w.Int(number);
				w.Byte(state);
				w.Byte(severity);
				w.UsVarchar(text);
				w.BVarchar(server);
				w.BVarchar(proc);
				w.Int(line);
			});
		}

		public void Sspi(byte[] token)
		{
			Byte(TokenType.Sspi);
			UShort(token.Length);
			Bytes(token);
		}

		public void Done(byte token, int status, int curCmd, long rowCount)
		{
			Byte(token);
			UShort(status);
			UShort(curCmd);
			Long(rowCount);
		}

		public void ReturnStatus(int value)
		{
			Byte(TokenType.ReturnStatus);
			Int(value);
		}

		public void ColMetadata(IList<Column> columns)
		{
			Byte(TokenType.ColMetadata);
			UShort(columns.Count);
			foreach (var c in columns) {
				Int(0);
				UShort((c.Type.Nullable ? 0x0009 : 0x0008) | (c.Identity ? 0x0010 : 0));
				TypeInfo(c.Type);
				BVarchar(c.Name);
			}
		}

		public void Row(IList<Column> columns, object[] values)
		{
			Byte(TokenType.Row);
			for (int i = 0; i < columns.Count; i++) {
				Value(columns[i].Type, values[i]);
			}
		}

		public void ReturnValue(int ordinal, string name, SqlType type, object value)
		{
			Byte(TokenType.ReturnValue);
			UShort(ordinal);
			BVarchar(name);
			Byte(1);
			Int(0);
			UShort(0x0009);
			TypeInfo(type);
			Value(type, value);
		}

		// Описание типа (TYPE_INFO); все типы передаются в допускающей NULL форме
		public void TypeInfo(SqlType t)
		{
			// Columns always go out as nullable variable types such as INTN, BITN and FLTN, even
			// NOT NULL ones, which SQL Server sends as fixed-length types. varbinary always
			// announces 8000 bytes whatever its declared length.
			switch (t.Wire) {
				case WireType.IntN:
					Byte(0x26); Byte(t.Size); break;
				case WireType.BitN:
					Byte(0x68); Byte(1); break;
				case WireType.FltN:
					Byte(0x6D); Byte(t.Size); break;
				case WireType.MoneyN:
					Byte(0x6E); Byte(8); break;
				case WireType.DateTimeN:
					Byte(0x6F); Byte(8); break;
				case WireType.DecimalN:
					Byte(0x6A); Byte(17); Byte(t.Precision); Byte(t.Scale); break;
				case WireType.Guid:
					Byte(0x24); Byte(16); break;
				case WireType.NVarChar:
					Byte(0xE7); UShort(t.Max ? 0xFFFF : Math.Min(8000, Math.Max(1, t.Length) * 2)); Bytes(Collation.Default); break;
				case WireType.VarBinary:
					Byte(0xA5); UShort(t.Max ? 0xFFFF : 8000); break;
				default:
					throw new InvalidOperationException("Тип " + t.Wire);
			}
		}

		public void Value(SqlType t, object v)
		{
			if (v == null || v is DBNull) {
				if (t.Wire == WireType.NVarChar || t.Wire == WireType.VarBinary) {
					if (t.Max) Long(-1); else UShort(0xFFFF);
				}
				else {
					Byte(0);
				}
				return;
			}
			switch (t.Wire) {
				case WireType.IntN: {
						long l = Convert.ToInt64(v);
						Byte(t.Size);
						if (t.Size == 1) Byte((byte)l);
						else if (t.Size == 2) UShort((ushort)(short)l);
						else if (t.Size == 4) Int((int)l);
						else Long(l);
						break;
					}
				case WireType.BitN:
					Byte(1); Byte(Convert.ToBoolean(v) ? 1 : 0); break;
				case WireType.FltN:
					Byte(t.Size);
					if (t.Size == 4) Bytes(BitConverter.GetBytes(Convert.ToSingle(v)));
					else Bytes(BitConverter.GetBytes(Convert.ToDouble(v)));
					break;
				case WireType.MoneyN: {
						long m = (long)Math.Round(Convert.ToDecimal(v) * 10000m);
						Byte(8); Int((int)(m >> 32)); UInt((uint)m);
						break;
					}
				case WireType.DateTimeN: {
						var d = (DateTime)v;
						var baseDate = new DateTime(1900, 1, 1);
						int days = (int)(d.Date - baseDate).TotalDays;
						uint ticks = (uint)Math.Round((d - d.Date).TotalMilliseconds * 0.3);
						Byte(8); Int(days); UInt(ticks);
						break;
					}
				case WireType.DecimalN: {
						decimal dv = Math.Round(Convert.ToDecimal(v), t.Scale);
						decimal scaled = decimal.Truncate(dv * Pow10(t.Scale));
						int[] bits = decimal.GetBits(scaled);
						// Decimal values always take 17 bytes here, while SQL Server sends 5, 9,
						// 13 or 17 bytes according to precision.
						Byte(17);
						Byte(scaled < 0 ? 0 : 1);
						if (scaled < 0) bits = decimal.GetBits(-scaled);
						Int(bits[0]); Int(bits[1]); Int(bits[2]); Int(0);
						break;
					}
				case WireType.Guid:
					Byte(16); Bytes(((Guid)v).ToByteArray()); break;
				case WireType.NVarChar: {
						var b = Encoding.Unicode.GetBytes(v.ToString());
						if (t.Max) Plp(b); else { UShort(b.Length); Bytes(b); }
						break;
					}
				case WireType.VarBinary: {
						var b = (byte[])v;
						if (t.Max) Plp(b); else { UShort(b.Length); Bytes(b); }
						break;
					}
			}
		}

		static decimal Pow10(int n)
		{
			decimal r = 1;
			for (int i = 0; i < n; i++) r *= 10;
			return r;
		}

		void Plp(byte[] b)
		{
			Long(b.Length);
			if (b.Length > 0) {
				Int(b.Length);
				Bytes(b);
			}
			Int(0);
		}
	}

	static class Collation
	{
		// Cyrillic_General_CI_AS: LCID 0x419, без учёта регистра, ширины и каны
		public static readonly byte[] Default = { 0x19, 0x04, 0xD0, 0x00, 0x00 };
	}

	/// <summary>Колонка результата.</summary>
	sealed class Column
	{
		public string Name;
		public SqlType Type;
		public bool Identity;

		public Column(string name, SqlType type)
		{
			Name = name;
			Type = type;
		}
	}

	/// <summary>Разбор значений параметров RPC (TYPE_INFO и значение).</summary>
	static class TdsParams
	{
		public static object ReadTyped(TdsReader r, out SqlType type)
		{
			byte code = r.Byte();
			switch (code) {
				case 0x1F: type = SqlType.Int; return null;
				case 0x30: type = SqlType.TinyInt; return (long)r.Byte();
				case 0x32: type = SqlType.Bit; return r.Byte() != 0;
				case 0x34: type = SqlType.SmallInt; return (long)(short)r.UShort();
				case 0x38: type = SqlType.Int; return (long)r.Int();
				case 0x7F: type = SqlType.BigInt; return r.Long();
				case 0x3B: type = SqlType.Real; return (double)BitConverter.ToSingle(r.Bytes(4), 0);
				case 0x3E: type = SqlType.Float; return BitConverter.ToDouble(r.Bytes(8), 0);
				case 0x3C: type = SqlType.Money; return ReadMoney(r, 8);
				case 0x7A: type = SqlType.Money; return ReadMoney(r, 4);
				case 0x3D: type = SqlType.DateTime; return ReadDateTime(r, 8);
				case 0x3A: type = SqlType.DateTime; return ReadDateTime(r, 4);
				case 0x26: {
						int size = r.Byte(); int len = r.Byte();
						type = size == 8 ? SqlType.BigInt : size == 2 ? SqlType.SmallInt : size == 1 ? SqlType.TinyInt : SqlType.Int;
						if (len == 0) return null;
						if (len == 1) return (long)r.Byte();
						if (len == 2) return (long)(short)r.UShort();
						if (len == 4) return (long)r.Int();
						return r.Long();
					}
				case 0x68: {
						r.Byte(); int len = r.Byte(); type = SqlType.Bit;
						return len == 0 ? null : (object)(r.Byte() != 0);
					}
				case 0x6D: {
						int size = r.Byte(); int len = r.Byte();
						type = size == 4 ? SqlType.Real : SqlType.Float;
						if (len == 0) return null;
						return len == 4 ? BitConverter.ToSingle(r.Bytes(4), 0) : BitConverter.ToDouble(r.Bytes(8), 0);
					}
				case 0x6E: {
						r.Byte(); int len = r.Byte(); type = SqlType.Money;
						return len == 0 ? null : (object)ReadMoney(r, len);
					}
				case 0x6F: {
						r.Byte(); int len = r.Byte(); type = SqlType.DateTime;
						return len == 0 ? null : (object)ReadDateTime(r, len);
					}
				case 0x6A:
				case 0x6C: {
						r.Byte(); byte prec = r.Byte(); byte scale = r.Byte();
						type = SqlType.Decimal(prec, scale);
						int len = r.Byte();
						if (len == 0) return null;
						bool positive = r.Byte() == 1;
						var mag = r.Bytes(len - 1);
						var full = new byte[16];
						Buffer.BlockCopy(mag, 0, full, 0, Math.Min(16, mag.Length));
						var d = new decimal(BitConverter.ToInt32(full, 0), BitConverter.ToInt32(full, 4), BitConverter.ToInt32(full, 8), !positive, scale);
						return d;
					}
				case 0x24: {
						r.Byte(); int len = r.Byte(); type = SqlType.UniqueIdentifier;
						return len == 0 ? null : (object)new Guid(r.Bytes(16));
					}
				case 0x28: {
						type = SqlType.Date; int len = r.Byte();
						return len == 0 ? null : (object)ReadDate(r);
					}
				case 0x29:
				case 0x2A:
				case 0x2B: {
						int scale = r.Byte(); int len = r.Byte();
						type = code == 0x29 ? SqlType.Time : SqlType.DateTime2;
						if (len == 0) return null;
						int timeLen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
						var tb = new byte[8];
						Buffer.BlockCopy(r.Bytes(timeLen), 0, tb, 0, timeLen);
						long units = BitConverter.ToInt64(tb, 0);
						for (int i = scale; i < 7; i++) units *= 10;
						var time = new TimeSpan(units);
						if (code == 0x29) return new DateTime(1900, 1, 1) + time;
						var date = ReadDate(r) + time;
						if (code == 0x2B) date = date.AddMinutes((short)r.UShort());
						return date;
					}
				case 0xE7:
				case 0xEF:
				case 0xA7:
				case 0xAF: {
						int max = r.UShort();
						var coll = r.Bytes(5);
						bool unicode = code == 0xE7 || code == 0xEF;
						// varchar and char parameters become NVarChar here instead of keeping a
						// non-Unicode type. Their bytes are decoded with the code page of the sent
						// collation, or 1251 if that lookup fails.
						type = max == 0xFFFF ? SqlType.NVarCharMax : SqlType.NVarChar(unicode ? max / 2 : max);
						byte[] b = max == 0xFFFF ? ReadPlp(r) : ReadUShortLen(r);
						if (b == null) return null;
						return unicode ? Encoding.Unicode.GetString(b) : Collation2Encoding(coll).GetString(b);
					}
				case 0xA5:
				case 0xAD: {
						int max = r.UShort();
						type = max == 0xFFFF ? SqlType.VarBinaryMax : SqlType.VarBinary(max);
						return max == 0xFFFF ? ReadPlp(r) : ReadUShortLen(r);
					}
				case 0x63:
				case 0x23:
				case 0x22: {
						r.Int();
						byte[] coll = code == 0x22 ? null : r.Bytes(5);
						int len = r.Int();
						// text and ntext parameters become nvarchar(max) and image parameters
						// become varbinary(max), rather than keeping their legacy types.
						type = code == 0x22 ? SqlType.VarBinaryMax : SqlType.NVarCharMax;
						if (len == -1) return null;
						var b = r.Bytes(len);
						if (code == 0x22) return b;
						return code == 0x63 ? Encoding.Unicode.GetString(b) : Collation2Encoding(coll).GetString(b);
					}
				case 0xF1: {
						if (r.Byte() != 0) { r.BVarchar(); r.BVarchar(); r.UsVarchar(); }
						// XML parameters become nvarchar(max) text; any schema names sent with
						// them are read and dropped.
						type = SqlType.NVarCharMax;
						var b = ReadPlp(r);
						return b == null ? null : Encoding.Unicode.GetString(b);
					}
				default:
					throw new NotSupportedException(string.Format("Тип параметра 0x{0:X2} не поддерживается", code));
			}
		}

		static Encoding Collation2Encoding(byte[] coll)
		{
			int lcid = coll[0] | (coll[1] << 8) | ((coll[2] & 0x0F) << 16);
			try {
				return Encoding.GetEncoding(new System.Globalization.CultureInfo(lcid).TextInfo.ANSICodePage);
			}
			catch {
				return Encoding.GetEncoding(1251);
			}
		}

		static byte[] ReadUShortLen(TdsReader r)
		{
			int len = r.UShort();
			return len == 0xFFFF ? null : r.Bytes(len);
		}

		static byte[] ReadPlp(TdsReader r)
		{
			ulong total = r.ULong();
			if (total == ulong.MaxValue) return null;
			var ms = new MemoryStream();
			while (true) {
				int chunk = r.Int();
				if (chunk == 0) break;
				var b = r.Bytes(chunk);
				ms.Write(b, 0, b.Length);
			}
			return ms.ToArray();
		}

		static decimal ReadMoney(TdsReader r, int len)
		{
			long v = len == 4 ? r.Int() : ((long)r.Int() << 32) | r.UInt();
			return v / 10000m;
		}

		static DateTime ReadDateTime(TdsReader r, int len)
		{
			var baseDate = new DateTime(1900, 1, 1);
			if (len == 4) {
				int days4 = r.UShort();
				int mins = r.UShort();
				return baseDate.AddDays(days4).AddMinutes(mins);
			}
			int days = r.Int();
			uint ticks = r.UInt();
			return baseDate.AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3));
		}

		static DateTime ReadDate(TdsReader r)
		{
			var b = r.Bytes(3);
			int days = b[0] | (b[1] << 8) | (b[2] << 16);
			return new DateTime(1, 1, 1).AddDays(days);
		}
	}
}
