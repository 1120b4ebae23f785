// Замена MS SQL Server (stubs/SqlServer): типы T-SQL, их передача по TDS и хранение в SQLite.
// Даты хранятся текстом 'yyyy-MM-dd HH:mm:ss.fff', bit — числами 0/1, decimal/money — числами.
using System;
using System.Globalization;
using System.Text;

namespace GaldaTix.Stubs.SqlServer
{
	/// <summary>
	/// Maps T-SQL type names onto SqlType descriptors, each with a TDS wire class and a byte size,
	/// and converts values between .NET, SQLite storage and those types. Coerce turns parse
	/// failures and overflows into SqlError.
	/// </summary>
	enum WireType { IntN, BitN, FltN, MoneyN, DateTimeN, DecimalN, Guid, NVarChar, VarBinary }

	enum SqlKind { TinyInt, SmallInt, Int, BigInt, Bit, Real, Float, Decimal, Money, DateTime, Date, Time, DateTime2, Text, Binary, Guid }

	sealed class SqlType
	{
		public SqlKind Kind;
		public int Length = 4000;
		public byte Precision = 18, Scale;
		public bool Nullable = true;
		public string Name;

		public static SqlType TinyInt { get { return new SqlType { Kind = SqlKind.TinyInt, Name = "tinyint" }; } }
		public static SqlType SmallInt { get { return new SqlType { Kind = SqlKind.SmallInt, Name = "smallint" }; } }
		public static SqlType Int { get { return new SqlType { Kind = SqlKind.Int, Name = "int" }; } }
		public static SqlType BigInt { get { return new SqlType { Kind = SqlKind.BigInt, Name = "bigint" }; } }
		public static SqlType Bit { get { return new SqlType { Kind = SqlKind.Bit, Name = "bit" }; } }
		public static SqlType Real { get { return new SqlType { Kind = SqlKind.Real, Name = "real" }; } }
		public static SqlType Float { get { return new SqlType { Kind = SqlKind.Float, Name = "float" }; } }
		public static SqlType Money { get { return new SqlType { Kind = SqlKind.Money, Name = "money" }; } }
		public static SqlType DateTime { get { return new SqlType { Kind = SqlKind.DateTime, Name = "datetime" }; } }
		public static SqlType Date { get { return new SqlType { Kind = SqlKind.Date, Name = "date" }; } }
		public static SqlType Time { get { return new SqlType { Kind = SqlKind.Time, Name = "time" }; } }
		public static SqlType DateTime2 { get { return new SqlType { Kind = SqlKind.DateTime2, Name = "datetime2" }; } }
		public static SqlType UniqueIdentifier { get { return new SqlType { Kind = SqlKind.Guid, Name = "uniqueidentifier" }; } }
		public static SqlType NVarCharMax { get { return NVarChar(-1); } }
		public static SqlType VarBinaryMax { get { return VarBinary(-1); } }

		public static SqlType NVarChar(int length)
		{
			return new SqlType { Kind = SqlKind.Text, Length = length, Name = "nvarchar(" + (length < 0 ? "max" : length.ToString()) + ")" };
		}

		public static SqlType VarBinary(int length)
		{
			return new SqlType { Kind = SqlKind.Binary, Length = length, Name = "varbinary(" + (length < 0 ? "max" : length.ToString()) + ")" };
		}

		public static SqlType Decimal(byte precision, byte scale)
		{
			return new SqlType { Kind = SqlKind.Decimal, Precision = precision, Scale = scale, Name = "decimal(" + precision + "," + scale + ")" };
		}

		public SqlType Copy()
		{
			return (SqlType)MemberwiseClone();
		}

		public bool IsText { get { return Kind == SqlKind.Text; } }
		public bool IsDate { get { return Kind == SqlKind.DateTime || Kind == SqlKind.Date || Kind == SqlKind.DateTime2 || Kind == SqlKind.Time; } }
		public bool IsInteger { get { return Kind <= SqlKind.Bit; } }

		public bool Max
		{
			get { return Length < 0 || (Kind == SqlKind.Text ? Length > 4000 : Length > 8000); }
		}

		public WireType Wire
		{
			get {
				switch (Kind) {
					case SqlKind.TinyInt:
					case SqlKind.SmallInt:
					case SqlKind.Int:
					case SqlKind.BigInt: return WireType.IntN;
					case SqlKind.Bit: return WireType.BitN;
					case SqlKind.Real:
					case SqlKind.Float: return WireType.FltN;
					case SqlKind.Money: return WireType.MoneyN;
					case SqlKind.Decimal: return WireType.DecimalN;
					case SqlKind.Guid: return WireType.Guid;
					case SqlKind.Text: return WireType.NVarChar;
					case SqlKind.Binary: return WireType.VarBinary;
					default: return WireType.DateTimeN;
				}
			}
		}

		public byte Size
		{
			get {
				switch (Kind) {
					case SqlKind.TinyInt: return 1;
					case SqlKind.SmallInt: return 2;
					case SqlKind.Int: return 4;
					case SqlKind.Real: return 4;
					default: return 8;
				}
			}
		}

		/// <summary>Разбирает имя типа T-SQL или объявленный тип колонки SQLite; null, если тип не известен.</summary>
		public static SqlType Parse(string decl)
		{
			if (string.IsNullOrEmpty(decl)) return null;
			string d = decl.Trim().ToLowerInvariant();
			string name = d, args = null;
			int p = d.IndexOf('(');
			if (p >= 0) {
				name = d.Substring(0, p).Trim();
				int q = d.IndexOf(')', p);
				args = d.Substring(p + 1, (q < 0 ? d.Length : q) - p - 1).Trim();
			}
			int len = -2;
			if (args != null) {
				if (args == "max") len = -1;
				else int.TryParse(args.Split(',')[0].Trim(), out len);
			}
			switch (name) {
				case "tinyint": return TinyInt;
				case "smallint": return SmallInt;
				case "int":
				case "integer": return Int;
				case "bigint": return BigInt;
				case "bit": return Bit;
				case "real": return Real;
				case "float":
				case "double": return Float;
				case "money":
				case "smallmoney": return Money;
				case "decimal":
				case "numeric": {
						byte prec = 18, scale = 0;
						if (args != null) {
							var parts = args.Split(',');
							byte.TryParse(parts[0].Trim(), out prec);
							if (parts.Length > 1) byte.TryParse(parts[1].Trim(), out scale);
						}
						return Decimal(prec == 0 ? (byte)18 : prec, scale);
					}
				case "datetime":
				case "smalldatetime": return DateTime;
				case "date": return Date;
				case "time": return Time;
				case "datetime2":
				case "datetimeoffset": return DateTime2;
				case "uniqueidentifier": return UniqueIdentifier;
				case "char":
				case "nchar":
				case "varchar":
				case "nvarchar":
				case "sysname":
				case "text":
				case "ntext":
				case "xml":
				case "sql_variant": {
						// Unlike SQL Server, which keeps text, ntext, xml and sql_variant as
						// distinct types, this stub makes all of them nvarchar: the first three
						// with unlimited length and sql_variant with 4000.
						var t = NVarChar(name == "text" || name == "ntext" || name == "xml" ? -1 : len == -2 ? (name == "sysname" ? 128 : name.EndsWith("char") && args == null ? 1 : 4000) : len);
						t.Name = name == "sysname" ? "sysname" : name + (args != null ? "(" + args + ")" : "");
						return t;
					}
				case "binary":
				case "varbinary":
				case "image":
				case "timestamp":
				case "rowversion":
				case "blob": {
						// A binary or varbinary declared without a length gets 8000 here, while
						// SQL Server gives it length 1. timestamp and rowversion are plain
						// varbinary here and get no automatic value.
						var t = VarBinary(name == "image" || name == "blob" ? -1 : len == -2 ? 8000 : len);
						t.Name = name + (args != null ? "(" + args + ")" : "");
						return t;
					}
				default: return null;
			}
		}

		public override string ToString()
		{
			return Name;
		}
	}

	/// <summary>Преобразования значений между TDS (.NET), SQLite и типами T-SQL.</summary>
	static class Values
	{
		public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
		static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

		static readonly string[] DateFormats = {
			"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
			"yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd HH:mm",
			"yyyy.MM.dd HH:mm:ss.fff", "yyyy.MM.dd HH:mm:ss", "yyyy.MM.dd", "dd.MM.yyyy HH:mm:ss.fff", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm", "dd.MM.yyyy",
			"yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd", "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy", "HH:mm:ss.fff", "HH:mm:ss", "HH:mm"
		};

		public static string DateToText(DateTime d)
		{
			return d.ToString(DateFormat, Inv);
		}

		public static bool TryParseDate(string s, out DateTime d)
		{
			s = s.Trim();
			if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, out d)) {
				if (d.Year == 1 && s.Length <= 12 && s.Contains(":")) d = new DateTime(1900, 1, 1) + d.TimeOfDay;
				return true;
			}
			return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out d);
		}

		/// <summary>Значение для привязки к параметру SQLite.</summary>
		public static object ToSqlite(object v)
		{
			if (v == null || v is DBNull) return DBNull.Value;
			if (v is DateTime) return DateToText((DateTime)v);
			if (v is bool) return (bool)v ? 1L : 0L;
			if (v is decimal) {
				var m = (decimal)v;
				return m == decimal.Truncate(m) && Math.Abs(m) < long.MaxValue ? (object)(long)m : (double)m;
			}
			if (v is Guid) return v.ToString().ToUpperInvariant();
			if (v is int || v is short || v is byte || v is long) return Convert.ToInt64(v);
			if (v is float) return (double)(float)v;
			return v;
		}

		/// <summary>Приводит значение к типу T-SQL (для передачи клиенту или записи в переменную).</summary>
		public static object Coerce(SqlType t, object v)
		{
			if (v == null || v is DBNull) return null;
			try {
				switch (t.Kind) {
					case SqlKind.TinyInt:
					case SqlKind.SmallInt:
					case SqlKind.Int:
					case SqlKind.BigInt:
						// Unlike SQL Server, a string such as '1.5' is rounded to 2 here instead
						// of failing to convert. No kind checks its own range, so 300 passes as
						// tinyint, where SQL Server reports an overflow.
						if (v is string) return (long)Math.Round(decimal.Parse(((string)v).Trim(), NumberStyles.Float, Inv));
						if (v is double || v is float || v is decimal) return (long)Math.Truncate(Convert.ToDecimal(v));
						if (v is byte[]) return null;
						return Convert.ToInt64(v);
					case SqlKind.Bit:
						if (v is string) {
							var s = ((string)v).Trim();
							if (string.Equals(s, "true", StringComparison.OrdinalIgnoreCase)) return true;
							if (string.Equals(s, "false", StringComparison.OrdinalIgnoreCase)) return false;
							return decimal.Parse(s, NumberStyles.Float, Inv) != 0;
						}
						return Convert.ToDouble(v) != 0;
					case SqlKind.Real:
					case SqlKind.Float:
						if (v is string) return double.Parse(((string)v).Trim(), NumberStyles.Float, Inv);
						return Convert.ToDouble(v);
					// The result keeps all its digits. SQL Server rounds to the declared scale, so
					// 1.2345 as decimal(5,2) is 1.23 there but stays 1.2345 here.
					case SqlKind.Decimal:
					case SqlKind.Money:
						if (v is string) return decimal.Parse(((string)v).Trim(), NumberStyles.Float, Inv);
						if (v is double) return (decimal)Math.Round((double)v, 10);
						return Convert.ToDecimal(v);
					case SqlKind.DateTime:
					case SqlKind.Date:
					case SqlKind.Time:
					case SqlKind.DateTime2: {
							DateTime d;
							if (v is DateTime) d = (DateTime)v;
							else if (v is string) {
								if (!TryParseDate((string)v, out d)) return null;
							}
							else if (v is long) {
								// An eight-digit number such as 20240101 is read here as a
								// yyyyMMdd date. SQL Server takes an integer converted to datetime
								// only as a count of days after 1900-01-01.
								if (!DateTime.TryParseExact(v.ToString(), "yyyyMMdd", Inv, DateTimeStyles.None, out d)) d = new DateTime(1900, 1, 1).AddDays((long)v);
							}
							else if (v is double) d = new DateTime(1900, 1, 1).AddDays((double)v);
							else return null;
							return t.Kind == SqlKind.Date ? d.Date : d;
						}
					case SqlKind.Guid:
						return v is Guid ? v : new Guid(v.ToString());
					case SqlKind.Binary:
						if (v is byte[]) return v;
						if (v is string) return Encoding.Unicode.GetBytes((string)v);
						if (v is long) { var b = BitConverter.GetBytes((long)v); Array.Reverse(b); return b; }
						return null;
					default:
						return ToText(v);
				}
			}
			catch (FormatException) {
				throw new SqlError(245, 16, string.Format("Conversion failed when converting the value '{0}' to data type {1}.", ToText(v), t.Name));
			}
			catch (OverflowException) {
				throw new SqlError(8115, 16, string.Format("Arithmetic overflow error converting expression to data type {0}.", t.Name));
			}
		}

		public static string ToText(object v)
		{
			if (v == null || v is DBNull) return null;
			if (v is DateTime) return DateToText((DateTime)v);
			if (v is double) return ((double)v).ToString("R", Inv);
			if (v is float) return ((float)v).ToString("R", Inv);
			if (v is decimal) return ((decimal)v).ToString(Inv);
			if (v is bool) return (bool)v ? "1" : "0";
			if (v is byte[]) return Encoding.Unicode.GetString((byte[])v);
			return Convert.ToString(v, Inv);
		}

		/// <summary>Тип T-SQL по значению, пришедшему из SQLite (для выражений без объявленного типа).</summary>
		public static SqlType TypeOf(object v)
		{
			if (v is long || v is int || v is short || v is byte) {
				long l = Convert.ToInt64(v);
				return l >= int.MinValue && l <= int.MaxValue ? SqlType.Int : SqlType.BigInt;
			}
			if (v is double || v is float) return SqlType.Float;
			if (v is decimal) return SqlType.Decimal(38, 10);
			if (v is bool) return SqlType.Bit;
			if (v is DateTime) return SqlType.DateTime;
			if (v is byte[]) return SqlType.VarBinary(8000);
			if (v is Guid) return SqlType.UniqueIdentifier;
			if (v == null || v is DBNull) return null;
			return SqlType.NVarChar(4000);
		}
	}

	/// <summary>Ошибка T-SQL с номером и уровнем, как её получит клиент.</summary>
	sealed class SqlError : Exception
	{
		public readonly int Number;
		public readonly int Severity;
		public int State = 1;

		public SqlError(int number, int severity, string message) : base(message)
		{
			Number = number;
			Severity = severity;
		}

		public SqlError(string message) : this(50000, 16, message)
		{
		}
	}
}
