// Замена MS SQL Server (stubs/SqlServer): функции T-SQL, которых нет в SQLite (даты, CONVERT со стилем,
// CHARINDEX, RIGHT, REPLICATE...), а также UPPER/LOWER и LIKE без учёта регистра для кириллицы.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	static class Functions
	{
		public const string NowSql = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
		static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

		public static void Register()
		{
			foreach (var t in typeof(Functions).GetNestedTypes(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public)) {
				if (typeof(SqliteFunction).IsAssignableFrom(t)) SqliteFunction.RegisterFunction(t);
			}
		}

		static bool Null(object v)
		{
			return v == null || v is DBNull;
		}

		static object Date(object v, object style = null)
		{
			if (Null(v)) return null;
			if (v is string && !Null(style)) {
				string fmt = null;
				switch (Convert.ToInt32(style)) {
					case 101: fmt = "MM/dd/yyyy"; break;
					case 103: fmt = "dd/MM/yyyy"; break;
					case 104: fmt = "dd.MM.yyyy"; break;
					case 105: fmt = "dd-MM-yyyy"; break;
					case 110: fmt = "MM-dd-yyyy"; break;
					case 112: fmt = "yyyyMMdd"; break;
				}
				DateTime d;
				if (fmt != null && DateTime.TryParseExact(((string)v).Trim().Split(' ')[0], fmt, Inv, DateTimeStyles.None, out d)) {
					var parts = ((string)v).Trim().Split(new[] { ' ' }, 2);
					DateTime time;
					if (parts.Length > 1 && Values.TryParseDate(parts[1], out time)) d = d + time.TimeOfDay;
					return d;
				}
			}
			return Values.Coerce(SqlType.DateTime, v);
		}

		static string Text(object v)
		{
			return Null(v) ? null : Values.ToText(v);
		}

		static long Long(object v)
		{
			return Convert.ToInt64(Values.Coerce(SqlType.BigInt, v));
		}

		static string Part(object p)
		{
			switch (Text(p).ToLowerInvariant()) {
				case "yy": case "yyyy": case "year": return "year";
				case "qq": case "q": case "quarter": return "quarter";
				case "mm": case "m": case "month": return "month";
				case "dy": case "y": case "dayofyear": return "dayofyear";
				case "dd": case "d": case "day": return "day";
				case "wk": case "ww": case "week": return "week";
				case "dw": case "weekday": return "weekday";
				case "hh": case "hour": return "hour";
				case "mi": case "n": case "minute": return "minute";
				case "ss": case "s": case "second": return "second";
				case "ms": case "millisecond": return "millisecond";
				default: throw new ArgumentException("datepart " + p);
			}
		}

		/// <summary>CONVERT(varchar, дата, стиль).</summary>
		public static string FormatDate(DateTime d, int style)
		{
			switch (style) {
				case 1: return d.ToString("MM/dd/yy", Inv);
				case 2: return d.ToString("yy.MM.dd", Inv);
				case 3: return d.ToString("dd/MM/yy", Inv);
				case 4: return d.ToString("dd.MM.yy", Inv);
				case 5: return d.ToString("dd-MM-yy", Inv);
				case 11: return d.ToString("yy/MM/dd", Inv);
				case 12: return d.ToString("yyMMdd", Inv);
				case 101: return d.ToString("MM/dd/yyyy", Inv);
				case 102: return d.ToString("yyyy.MM.dd", Inv);
				case 103: return d.ToString("dd/MM/yyyy", Inv);
				case 104: return d.ToString("dd.MM.yyyy", Inv);
				case 105: return d.ToString("dd-MM-yyyy", Inv);
				case 106: return d.ToString("dd MMM yyyy", Inv);
				case 108: case 8: return d.ToString("HH:mm:ss", Inv);
				case 110: return d.ToString("MM-dd-yyyy", Inv);
				case 111: return d.ToString("yyyy/MM/dd", Inv);
				case 112: return d.ToString("yyyyMMdd", Inv);
				case 114: return d.ToString("HH:mm:ss:fff", Inv);
				case 120: case 20: return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
				case 121: case 21: return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
				case 126: case 127: return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv);
				// Any style number not listed here, valid or not, falls back to this month-name
				// layout, whereas SQL Server raises an error for a style it does not support for
				// dates.
				default: return d.ToString("MMM dd yyyy  h:mmtt", Inv);
			}
		}

		[SqliteFunction(Name = "t_date", Arguments = 3, FuncType = FunctionType.Scalar)]
		sealed class TDate : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				try {
					var d = Date(a[0], a[1]);
					if (d == null) return null;
					var dt = (DateTime)d;
					return Values.DateToText(Convert.ToInt64(a[2]) == 1 ? dt.Date : dt);
				}
				catch (Exception) {
					return null;
				}
			}
		}

		[SqliteFunction(Name = "t_char", Arguments = 3, FuncType = FunctionType.Scalar)]
		sealed class TChar : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				string s;
				DateTime d;
				if (a[0] is string && !Null(a[1]) && Values.TryParseDate((string)a[0], out d) && ((string)a[0]).Length >= 10) s = FormatDate(d, Convert.ToInt32(a[1]));
				else if (a[0] is double) {
					double x = (double)a[0];
					s = x == Math.Floor(x) && Math.Abs(x) < 1e15 ? ((long)x).ToString(Inv) : x.ToString("0.############", Inv);
				}
				else s = Text(a[0]);
				long len = Null(a[2]) ? -1 : Convert.ToInt64(a[2]);
				return len > 0 && s.Length > len ? s.Substring(0, (int)len) : s;
			}
		}

		[SqliteFunction(Name = "t_int", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TInt : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				try {
					return Null(a[0]) ? null : (object)Long(a[0]);
				}
				catch (Exception) {
					return null;
				}
			}
		}

		[SqliteFunction(Name = "t_bit", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TBit : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				try {
					return Null(a[0]) ? null : (object)((bool)Values.Coerce(SqlType.Bit, a[0]) ? 1L : 0L);
				}
				catch (Exception) {
					return null;
				}
			}
		}

		[SqliteFunction(Name = "t_dateadd", Arguments = 3, FuncType = FunctionType.Scalar)]
		sealed class TDateAdd : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[1]) || Null(a[2])) return null;
				var d = (DateTime)Date(a[2]);
				long n = Long(a[1]);
				switch (Part(a[0])) {
					case "year": d = d.AddYears((int)n); break;
					case "quarter": d = d.AddMonths((int)n * 3); break;
					case "month": d = d.AddMonths((int)n); break;
					case "dayofyear":
					case "day":
					case "weekday": d = d.AddDays(n); break;
					case "week": d = d.AddDays(7 * n); break;
					case "hour": d = d.AddHours(n); break;
					case "minute": d = d.AddMinutes(n); break;
					case "second": d = d.AddSeconds(n); break;
					case "millisecond": d = d.AddMilliseconds(n); break;
				}
				return Values.DateToText(d);
			}
		}

		[SqliteFunction(Name = "t_datediff", Arguments = 3, FuncType = FunctionType.Scalar)]
		sealed class TDateDiff : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[1]) || Null(a[2])) return null;
				var x = (DateTime)Date(a[1]);
				var y = (DateTime)Date(a[2]);
				switch (Part(a[0])) {
					case "year": return (long)(y.Year - x.Year);
					case "quarter": return (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3);
					case "month": return (long)((y.Year - x.Year) * 12 + y.Month - x.Month);
					case "week": return (long)Math.Floor(((y.Date - x.Date).TotalDays + (int)x.DayOfWeek - (int)y.DayOfWeek) / 7 + ((int)y.DayOfWeek < (int)x.DayOfWeek ? 1 : 0));
					case "hour": return (long)Math.Floor((Trunc(y, 60) - Trunc(x, 60)).TotalHours);
					case "minute": return (long)(Trunc(y, 1) - Trunc(x, 1)).TotalMinutes;
					case "second": return (long)Math.Floor((y - x).TotalSeconds + (x.Millisecond > y.Millisecond ? 1 : 0) * 0.999);
					case "millisecond": return (long)(y - x).TotalMilliseconds;
					default: return (long)(y.Date - x.Date).TotalDays;
				}
			}

			static DateTime Trunc(DateTime d, int minutes)
			{
				return new DateTime(d.Year, d.Month, d.Day, d.Hour, minutes == 60 ? 0 : d.Minute, 0);
			}
		}

		[SqliteFunction(Name = "t_datepart", Arguments = 2, FuncType = FunctionType.Scalar)]
		sealed class TDatePart : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[1])) return null;
				var d = (DateTime)Date(a[1]);
				switch (Part(a[0])) {
					case "year": return (long)d.Year;
					case "quarter": return (long)((d.Month - 1) / 3 + 1);
					case "month": return (long)d.Month;
					case "dayofyear": return (long)d.DayOfYear;
					case "day": return (long)d.Day;
					case "week": return (long)((d.DayOfYear + (int)new DateTime(d.Year, 1, 1).DayOfWeek - 1) / 7 + 1);
					// Weekday numbering is fixed with Sunday as 1, whereas SQL Server's
					// DATEPART(weekday) follows the SET DATEFIRST setting of the session.
					case "weekday": return (long)d.DayOfWeek + 1;
					case "hour": return (long)d.Hour;
					case "minute": return (long)d.Minute;
					case "second": return (long)d.Second;
					default: return (long)d.Millisecond;
				}
			}
		}

		[SqliteFunction(Name = "t_charindex", Arguments = -1, FuncType = FunctionType.Scalar)]
		sealed class TCharIndex : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0]) || Null(a[1])) return null;
				string find = Text(a[0]), s = Text(a[1]);
				int start = a.Length > 2 && !Null(a[2]) ? Math.Max(1, (int)Long(a[2])) : 1;
				if (start > s.Length) return 0L;
				// The search always ignores case here, whereas SQL Server's CHARINDEX follows the
				// collation of its arguments and is case-sensitive under a CS collation.
				return (long)(s.IndexOf(find, start - 1, StringComparison.OrdinalIgnoreCase) + 1);
			}
		}

		[SqliteFunction(Name = "t_right", Arguments = 2, FuncType = FunctionType.Scalar)]
		sealed class TRight : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0]) || Null(a[1])) return null;
				string s = Text(a[0]);
				// A negative length is clamped to 0 and gives an empty string, whereas SQL
				// Server's RIGHT raises an invalid length parameter error.
				int n = (int)Math.Max(0, Long(a[1]));
				return n >= s.Length ? s : s.Substring(s.Length - n);
			}
		}

		[SqliteFunction(Name = "t_replicate", Arguments = 2, FuncType = FunctionType.Scalar)]
		sealed class TReplicate : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0]) || Null(a[1])) return null;
				// A negative count gives an empty string here, whereas SQL Server's REPLICATE
				// returns NULL for a negative count.
				return string.Concat(Enumerable.Repeat(Text(a[0]), (int)Math.Max(0, Long(a[1]))));
			}
		}

		[SqliteFunction(Name = "t_space", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TSpace : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				// A negative count gives an empty string here, whereas SQL Server's SPACE returns
				// NULL for a negative length.
				return Null(a[0]) ? null : new string(' ', (int)Math.Max(0, Long(a[0])));
			}
		}

		[SqliteFunction(Name = "t_str", Arguments = -1, FuncType = FunctionType.Scalar)]
		sealed class TStr : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				int len = a.Length > 1 ? (int)Long(a[1]) : 10, dec = a.Length > 2 ? (int)Long(a[2]) : 0;
				string s = Convert.ToDouble(a[0], Inv).ToString("F" + dec, Inv);
				return s.Length > len ? new string('*', len) : s.PadLeft(len);
			}
		}

		[SqliteFunction(Name = "t_reverse", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TReverse : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : new string(Text(a[0]).Reverse().ToArray());
			}
		}

		[SqliteFunction(Name = "t_floor", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TFloor : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : a[0] is long ? a[0] : (object)Math.Floor(Convert.ToDouble(a[0], Inv));
			}
		}

		[SqliteFunction(Name = "t_ceiling", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TCeiling : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : a[0] is long ? a[0] : (object)Math.Ceiling(Convert.ToDouble(a[0], Inv));
			}
		}

		[SqliteFunction(Name = "t_power", Arguments = 2, FuncType = FunctionType.Scalar)]
		sealed class TPower : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) || Null(a[1]) ? null : (object)Math.Pow(Convert.ToDouble(a[0], Inv), Convert.ToDouble(a[1], Inv));
			}
		}

		[SqliteFunction(Name = "t_sign", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TSign : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : (object)(long)Math.Sign(Convert.ToDouble(a[0], Inv));
			}
		}

		[SqliteFunction(Name = "t_newid", Arguments = 0, FuncType = FunctionType.Scalar)]
		sealed class TNewId : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Guid.NewGuid().ToString().ToUpperInvariant();
			}
		}

		[SqliteFunction(Name = "t_quotename", Arguments = -1, FuncType = FunctionType.Scalar)]
		sealed class TQuoteName : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				string q = a.Length > 1 && !Null(a[1]) ? Text(a[1]) : "[";
				string close = q == "[" ? "]" : q;
				// No length limit is checked and any character is accepted as the quote, whereas
				// SQL Server's QUOTENAME returns NULL for input longer than 128 characters or for
				// an unsupported quote character.
				return q + Text(a[0]).Replace(close, close + close) + close;
			}
		}

		[SqliteFunction(Name = "t_stuff", Arguments = 4, FuncType = FunctionType.Scalar)]
		sealed class TStuff : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0]) || Null(a[1]) || Null(a[2])) return null;
				string s = Text(a[0]);
				int start = (int)Long(a[1]) - 1, len = (int)Long(a[2]);
				if (start < 0 || start > s.Length) return null;
				len = Math.Min(len, s.Length - start);
				return s.Substring(0, start) + (Text(a[3]) ?? "") + s.Substring(start + len);
			}
		}

		[SqliteFunction(Name = "t_datalength", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TDataLength : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				if (a[0] is byte[]) return (long)((byte[])a[0]).Length;
				if (a[0] is string) return (long)((string)a[0]).Length * 2;
				// Every value that is neither a string nor binary reports 8 bytes, whereas SQL
				// Server's DATALENGTH gives the storage size of the value's type, such as 4 for
				// int.
				return 8L;
			}
		}

		[SqliteFunction(Name = "t_db_name", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TDbName : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				var d = Server.Catalog.FindById((int)Long(a[0]));
				return d == null ? null : d.Name;
			}
		}

		[SqliteFunction(Name = "t_db_id", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TDbId : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				if (Null(a[0])) return null;
				var d = Server.Catalog.Find(Text(a[0]));
				return d == null ? null : (object)(long)d.Id;
			}
		}

		[SqliteFunction(Name = "t_suser_sname", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class TSuserSname : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				var sid = a[0] as byte[];
				if (sid == null) return null;
				var l = Server.Catalog.FindLoginBySid(sid);
				return l == null ? null : l.Name;
			}
		}

		[SqliteFunction(Name = "upper", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class Upper : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : Text(a[0]).ToUpperInvariant();
			}
		}

		[SqliteFunction(Name = "lower", Arguments = 1, FuncType = FunctionType.Scalar)]
		sealed class Lower : SqliteFunction
		{
			public override object Invoke(object[] a)
			{
				return Null(a[0]) ? null : Text(a[0]).ToLowerInvariant();
			}
		}

		/// <summary>Сравнение строк как в Cyrillic_General_CI_AS: без учёта регистра и хвостовых пробелов.</summary>
		[SqliteFunction(Name = "CI", FuncType = FunctionType.Collation)]
		sealed class CaseInsensitive : SqliteFunction
		{
			public override int Compare(string a, string b)
			{
				return string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase);
			}
		}

		/// <summary>LIKE по правилам T-SQL: %, _, [набор], [^набор], без учёта регистра.</summary>
		[SqliteFunction(Name = "like", Arguments = -1, FuncType = FunctionType.Scalar)]
		sealed class Like : SqliteFunction
		{
			static readonly Dictionary<string, Regex> cache = new Dictionary<string, Regex>();

			public override object Invoke(object[] a)
			{
				if (Null(a[0]) || Null(a[1])) return null;
				string pattern = Text(a[0]);
				char esc = a.Length > 2 && !Null(a[2]) ? Text(a[2])[0] : '\0';
				Regex re;
				lock (cache) {
					string key = esc + pattern;
					if (!cache.TryGetValue(key, out re)) {
						re = new Regex("^" + ToRegex(pattern, esc) + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
						if (cache.Count > 1000) cache.Clear();
						cache[key] = re;
					}
				}
				return re.IsMatch(Text(a[1])) ? 1L : 0L;
			}

			static string ToRegex(string p, char esc)
			{
				var sb = new StringBuilder();
				for (int i = 0; i < p.Length; i++) {
					char c = p[i];
					if (esc != '\0' && c == esc && i + 1 < p.Length) {
						sb.Append(Regex.Escape(p[++i].ToString()));
					}
					else if (c == '%') sb.Append(".*");
					else if (c == '_') sb.Append('.');
					else if (c == '[') {
						int close = p.IndexOf(']', i + 1);
						if (close < 0) { sb.Append("\\["); continue; }
						string set = p.Substring(i + 1, close - i - 1);
						bool neg = set.StartsWith("^");
						if (neg) set = set.Substring(1);
						sb.Append('[').Append(neg ? "^" : "").Append(set.Replace("\\", "\\\\")).Append(']');
						i = close;
					}
					else sb.Append(Regex.Escape(c.ToString()));
				}
				return sb.ToString();
			}
		}
	}
}
