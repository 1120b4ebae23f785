// Замена MS SQL Server (stubs/SqlServer): перевод выражений и запросов T-SQL в SQL для SQLite.
// Правила: имена в [] и без учёта регистра -> имена SQLite в написании схемы; TOP -> LIMIT;
// (NOLOCK) и прочие табличные подсказки убираются; + над строками -> ||; функции T-SQL ->
// функции SQLite или свои (Functions.cs); переменные -> параметры; системные представления
// (sysdatabases, sysprocesses, sysfiles, INFORMATION_SCHEMA...) -> временные таблицы сеанса.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace GaldaTix.Stubs.SqlServer
{
	sealed class Translated
	{
		public string Sql;
		public readonly List<object> Params = new List<object>();
	}

	sealed class Translator
	{
		public const char HintMark = '\u0001';

		static readonly HashSet<string> Keywords = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "NULL", "IS", "IN", "LIKE", "BETWEEN", "EXISTS", "CASE", "WHEN", "THEN",
			"ELSE", "END", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "FULL", "CROSS", "GROUP", "BY", "ORDER", "HAVING",
			"UNION", "ALL", "DISTINCT", "TOP", "INTO", "VALUES", "SET", "UPDATE", "INSERT", "DELETE", "DESC", "ASC", "LIMIT",
			"OFFSET", "WITH", "DEFAULT", "PRIMARY", "KEY", "EXCEPT", "INTERSECT", "ESCAPE", "COLLATE", "OUTPUT", "ANY", "SOME"
		};

		static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "XLOCK", "PAGLOCK", "NOWAIT",
			"READUNCOMMITTED", "READCOMMITTED", "REPEATABLEREAD", "SERIALIZABLE", "FORCESEEK", "NOEXPAND", "READCOMMITTEDLOCK"
		};

		static readonly HashSet<string> TextFuncs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"LTRIM", "RTRIM", "LEFT", "RIGHT", "SUBSTRING", "UPPER", "LOWER", "REPLACE", "REPLICATE", "SPACE", "STR", "CHAR",
			"NCHAR", "DB_NAME", "SUSER_SNAME", "SUSER_NAME", "USER_NAME", "HOST_NAME", "APP_NAME", "STUFF", "REVERSE",
			"QUOTENAME", "CONCAT", "NEWID", "OBJECT_NAME", "TRIM"
		};

		static readonly HashSet<string> ClauseEnd = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"FROM", "INTO", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION", "LIMIT"
		};

		readonly Session s;
		readonly Scope scope;
		readonly Translated result = new Translated();
		readonly Dictionary<string, string> paramNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		readonly List<string> tables = new List<string>();

		public Translator(Session session, Scope scope)
		{
			s = session;
			this.scope = scope;
		}

		/// <summary>Переводит оператор (SELECT, INSERT, UPDATE, DELETE, WITH) целиком.</summary>
		public Translated Statement(List<Token> tokens)
		{
			Tables(tokens);
			var ts = SelectPass(tokens);
			MarkConcat(ts);
			result.Sql = Rw(ts, 0, ts.Count);
			return result;
		}

		/// <summary>Переводит выражение; with select-проходом для подзапросов.</summary>
		public Translated Expression(List<Token> tokens)
		{
			Tables(tokens);
			var ts = SelectPass(tokens, false);
			MarkConcat(ts);
			result.Sql = Rw(ts, 0, ts.Count);
			return result;
		}

		public string Fragment(List<Token> tokens)
		{
			Tables(tokens);
			var ts = SelectPass(tokens, false);
			MarkConcat(ts);
			return Rw(ts, 0, ts.Count);
		}

		#region Помощники по лексемам

		public static int Close(List<Token> ts, int open)
		{
			int depth = 0;
			for (int i = open; i < ts.Count; i++) {
				if (ts[i].IsOp("(")) depth++;
				else if (ts[i].IsOp(")") && --depth == 0) return i;
			}
			throw new SqlError(102, 15, "Incorrect syntax near '('.");
		}

		public static List<List<Token>> SplitArgs(List<Token> ts, int from, int to)
		{
			var args = new List<List<Token>>();
			var cur = new List<Token>();
			int depth = 0;
			for (int i = from; i < to; i++) {
				var x = ts[i];
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) depth--;
				if (depth == 0 && x.IsOp(",")) {
					args.Add(cur);
					cur = new List<Token>();
					continue;
				}
				cur.Add(x);
			}
			if (cur.Count > 0 || args.Count > 0) args.Add(cur);
			return args;
		}

		static string Quote(string name)
		{
			return "\"" + name.Replace("\"", "\"\"") + "\"";
		}

		public static string Literal(object v)
		{
			v = Values.ToSqlite(v);
			if (v is DBNull) return "NULL";
			if (v is string) return "'" + ((string)v).Replace("'", "''") + "'";
			if (v is byte[]) return "x'" + BitConverter.ToString((byte[])v).Replace("-", "") + "'";
			if (v is double) return ((double)v).ToString("R", CultureInfo.InvariantCulture);
			return Convert.ToString(v, CultureInfo.InvariantCulture);
		}

		#endregion

		#region Проход по SELECT: TOP -> LIMIT, псевдонимы и типы колонок верхнего уровня

		List<Token> SelectPass(List<Token> src, bool topLevel = true)
		{
			var ts = new List<Token>(src);
			var selects = new List<int>();
			var depths = new List<int>();
			int depth = 0;
			for (int i = 0; i < ts.Count; i++) {
				if (ts[i].IsOp("(")) depth++;
				else if (ts[i].IsOp(")")) depth--;
				else if (ts[i].Is("SELECT")) {
					selects.Add(i);
					depths.Add(depth);
				}
			}
			// с конца, чтобы вставки не сдвигали ещё не обработанные позиции
			for (int k = selects.Count - 1; k >= 0; k--) {
				int at = selects[k];
				int d = depths[k];
				int end = SelectEnd(ts, at);
				if (topLevel && d == 0) end = Aliases(ts, at, end);
				Top(ts, at, end);
			}
			return ts;
		}

		static int SelectEnd(List<Token> ts, int at)
		{
			int depth = 0;
			for (int i = at + 1; i < ts.Count; i++) {
				var x = ts[i];
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) { if (depth == 0) return i; depth--; }
				else if (depth == 0 && (x.Is("UNION") || x.Is("EXCEPT") || x.Is("INTERSECT"))) return i;
			}
			return ts.Count;
		}

		static void Top(List<Token> ts, int at, int end)
		{
			int i = at + 1;
			if (i < ts.Count && (ts[i].Is("DISTINCT") || ts[i].Is("ALL"))) i++;
			if (i >= ts.Count || !ts[i].Is("TOP")) return;
			int j = i + 1;
			List<Token> limit;
			if (ts[j].IsOp("(")) {
				int c = Close(ts, j);
				limit = ts.GetRange(j, c - j + 1);
				j = c + 1;
			}
			else {
				limit = new List<Token> { ts[j] };
				j++;
			}
			if (j < ts.Count && ts[j].Is("PERCENT")) j++;
			// Unlike SQL Server, TOP n PERCENT becomes LIMIT n, which gives n rows rather than n
			// percent, and WITH TIES is dropped.
			if (j + 1 < ts.Count && ts[j].Is("WITH") && ts[j + 1].Is("TIES")) j += 2;
			// позиция конца SELECT до удаления TOP
			int removed = j - i;
			ts.RemoveRange(i, removed);
			end -= removed;
			var ins = new List<Token> { Token.Make(Tk.Word, "LIMIT") };
			ins.AddRange(limit);
			ts.InsertRange(end, ins);
		}

		int Aliases(List<Token> ts, int at, int end)
		{
			int i = at + 1;
			if (i < end && (ts[i].Is("DISTINCT") || ts[i].Is("ALL"))) i++;
			if (i < end && ts[i].Is("TOP")) {
				i++;
				i = ts[i].IsOp("(") ? Close(ts, i) + 1 : i + 1;
				if (i < end && ts[i].Is("PERCENT")) i++;
				if (i + 1 < end && ts[i].Is("WITH") && ts[i + 1].Is("TIES")) i += 2;
			}
			int listEnd = i, depth = 0;
			for (; listEnd < end; listEnd++) {
				var x = ts[listEnd];
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) depth--;
				else if (depth == 0 && x.Kind == Tk.Word && ClauseEnd.Contains(x.Value)) break;
			}
			var items = SplitArgs(ts, i, listEnd);
			var outList = new List<Token>();
			for (int k = 0; k < items.Count; k++) {
				if (k > 0) outList.Add(Token.Make(Tk.Op, ","));
				outList.AddRange(Item(items[k]));
			}
			int delta = outList.Count - (listEnd - i);
			ts.RemoveRange(i, listEnd - i);
			ts.InsertRange(i, outList);
			return end + delta;
		}

		List<Token> Item(List<Token> item)
		{
			int n = item.Count;
			if (n == 0) return item;
			if (item[n - 1].IsOp("*")) return item;
			// alias = expr
			if (n > 2 && (item[0].IsName || item[0].Kind == Tk.String) && item[1].IsOp("=")) {
				var expr = item.GetRange(2, n - 2);
				return WithAlias(expr, item[0].Value);
			}
			// expr AS alias / expr alias
			if (n > 2 && item[n - 2].Is("AS") && (item[n - 1].IsName || item[n - 1].Kind == Tk.String)) {
				return WithAlias(item.GetRange(0, n - 2), item[n - 1].Value);
			}
			if (n > 1 && item[n - 1].IsName && !Keywords.Contains(item[n - 1].Value) && !item[n - 2].IsOp(".") &&
				(item[n - 2].IsName || item[n - 2].IsOp(")") || item[n - 2].Kind == Tk.String || item[n - 2].Kind == Tk.Number || item[n - 2].Kind == Tk.Var || item[n - 2].Kind == Tk.SysVar)) {
				return WithAlias(item.GetRange(0, n - 1), item[n - 1].Value);
			}
			// имя колонки: SQLite назовёт её сам
			if (IsColumnRef(item)) return item;
			return WithAlias(item, "");
		}

		static bool IsColumnRef(List<Token> item)
		{
			if (!item[0].IsName || !item[item.Count - 1].IsName) return false;
			for (int i = 0; i < item.Count; i++) {
				var x = item[i];
				if (x.IsOp(".")) continue;
				if (!x.IsName || x.Kind == Tk.Word && Keywords.Contains(x.Value) || i > 0 && !item[i - 1].IsOp(".")) return false;
			}
			return true;
		}

		List<Token> WithAlias(List<Token> expr, string alias)
		{
			var hint = HintOf(expr);
			var r = new List<Token>(expr);
			r.Add(Token.Make(Tk.Word, "AS"));
			r.Add(Token.Make(Tk.Quoted, hint != null || alias.Length == 0 ? alias + HintMark + (hint == null ? "" : hint.Name) : alias));
			return r;
		}

		/// <summary>Тип выражения T-SQL, если он виден из текста (CAST, CONVERT, GETDATE, переменная, колонка в ISNULL/MAX...).</summary>
		SqlType HintOf(List<Token> e)
		{
			if (e.Count == 0) return null;
			var f = e[0];
			if (e.Count == 1) {
				if (f.Kind == Tk.Var) {
					Var v;
					return scope.Vars.TryGetValue(f.Value, out v) ? v.Type : null;
				}
				if (f.Kind == Tk.SysVar && (f.Upper == "@@IDENTITY")) return SqlType.Decimal(38, 0);
				if (f.Kind == Tk.SysVar && (f.Upper == "@@SPID" || f.Upper == "@@TRANCOUNT" || f.Upper == "@@NESTLEVEL")) return f.Upper == "@@SPID" ? SqlType.SmallInt : SqlType.Int;
				if (f.Is("CURRENT_TIMESTAMP")) return SqlType.DateTime;
				if (f.IsName) return s.Schema.ColumnType(f.Value);
				return null;
			}
			if (f.Kind == Tk.Word && e.Count > 2 && e[1].IsOp("(") && Close(e, 1) == e.Count - 1) {
				switch (f.Upper) {
					case "CAST": {
							int asAt = LastTopAs(e, 2, e.Count - 1);
							return asAt < 0 ? null : SqlType.Parse(string.Join("", e.GetRange(asAt + 1, e.Count - 2 - asAt).Select(x => x.Text)));
						}
					case "CONVERT": {
							var args = SplitArgs(e, 2, e.Count - 1);
							return SqlType.Parse(string.Join("", args[0].Select(x => x.Text)));
						}
					case "GETDATE":
					case "GETUTCDATE":
					case "SYSDATETIME":
					case "DATEADD":
						// DATEADD is taken as datetime whatever its date argument, while SQL
						// Server returns the type of that argument.
						return SqlType.DateTime;
					case "SCOPE_IDENTITY":
					case "IDENT_CURRENT":
						return SqlType.Decimal(38, 0);
					case "ISNULL":
					case "COALESCE":
					case "MAX":
					// COALESCE takes its first argument's type here, while SQL Server uses the
					// type with the highest precedence among all its arguments.
					case "MIN": {
							var args = SplitArgs(e, 2, e.Count - 1);
							return args.Count > 0 ? HintOf(args[0]) : null;
						}
					case "COUNT":
					case "LEN":
					case "CHARINDEX":
					case "DATEDIFF":
					case "DATEPART":
					case "YEAR":
					case "MONTH":
					case "DAY":
						return SqlType.Int;
				}
			}
			if (e.Count == 3 && e[0].IsName && e[1].IsOp(".") && e[2].IsName) return s.Schema.ColumnType(e[2].Value);
			return null;
		}

		static int LastTopAs(List<Token> ts, int from, int to)
		{
			int depth = 0, found = -1;
			for (int i = from; i < to; i++) {
				if (ts[i].IsOp("(")) depth++;
				else if (ts[i].IsOp(")")) depth--;
				else if (depth == 0 && ts[i].Is("AS")) found = i;
			}
			return found;
		}

		#endregion

		#region Конкатенация строк

		void MarkConcat(List<Token> ts)
		{
			for (int i = 1; i < ts.Count - 1; i++) {
				if (!ts[i].IsOp("+")) continue;
				int ls = OperandStart(ts, i - 1);
				if (ls < 0) continue;
				int re = OperandEnd(ts, i + 1);
				if (Stringy(ts, ls, i) || Stringy(ts, i + 1, re)) ts[i] = Token.Make(Tk.Op, "||");
			}
		}

		static int OperandStart(List<Token> ts, int last)
		{
			var x = ts[last];
			if (x.IsOp(")")) {
				int depth = 0;
				for (int i = last; i >= 0; i--) {
					if (ts[i].IsOp(")")) depth++;
					else if (ts[i].IsOp("(") && --depth == 0) return i > 0 && ts[i - 1].Kind == Tk.Word && !Keywords.Contains(ts[i - 1].Value) ? i - 1 : i;
				}
				return -1;
			}
			int j = last;
			while (j >= 2 && ts[j - 1].IsOp(".") && ts[j - 2].IsName) j -= 2;
			return x.IsName || x.Kind == Tk.String || x.Kind == Tk.Var || x.Kind == Tk.Number || x.Kind == Tk.SysVar ? j : -1;
		}

		static int OperandEnd(List<Token> ts, int first)
		{
			if (first >= ts.Count) return first;
			if (ts[first].IsOp("(")) return Close(ts, first) + 1;
			if (ts[first].Kind == Tk.Word && first + 1 < ts.Count && ts[first + 1].IsOp("(")) return Close(ts, first + 1) + 1;
			int j = first + 1;
			while (j + 1 < ts.Count && ts[j].IsOp(".") && ts[j + 1].IsName) j += 2;
			return j;
		}

		bool Stringy(List<Token> ts, int from, int to)
		{
			if (to <= from) return false;
			var f = ts[from];
			if (to - from == 1) {
				if (f.Kind == Tk.String) return true;
				if (f.Kind == Tk.Var) {
					Var v;
					return scope.Vars.TryGetValue(f.Value, out v) && v.Type.IsText;
				}
				if (f.IsName) {
					var t = s.Schema.ColumnType(f.Value);
					return t != null && t.IsText;
				}
				return false;
			}
			if (f.IsOp("(")) {
				int depth = 0;
				for (int i = from + 1; i < to - 1; i++) {
					if (ts[i].IsOp("(")) depth++;
					else if (ts[i].IsOp(")")) depth--;
					else if (depth == 0 && (ts[i].IsOp("||") || Stringy(ts, i, i + 1))) return true;
					if (depth == 0 && ts[i].Is("SELECT")) return false;
				}
				return false;
			}
			if (f.Kind == Tk.Word && from + 1 < to && ts[from + 1].IsOp("(")) {
				if (TextFuncs.Contains(f.Value)) return true;
				var t = HintOf(ts.GetRange(from, to - from));
				if (t != null) return t.IsText;
				return false;
			}
			if (f.IsName && to - from == 3) {
				var t = s.Schema.ColumnType(ts[to - 1].Value);
				return t != null && t.IsText;
			}
			return false;
		}

		#endregion

		#region Основной проход

		string Param(string varName)
		{
			string p;
			if (!paramNames.TryGetValue(varName, out p)) {
				Var v;
				if (!scope.Vars.TryGetValue(varName, out v)) {
					throw new SqlError(137, 15, string.Format("Must declare the scalar variable \"{0}\".", varName));
				}
				if (v.TableName != null) return Quote(v.TableName);
				p = "@p" + result.Params.Count;
				result.Params.Add(Values.ToSqlite(v.Value));
				paramNames[varName] = p;
			}
			return p;
		}

		string Rw(List<Token> ts, int from, int to)
		{
			var sb = new StringBuilder();
			for (int i = from; i < to; i++) {
				var x = ts[i];
				string piece = null;
				switch (x.Kind) {
					case Tk.String:
						piece = "'" + x.Value.Replace("'", "''") + "'";
						break;
					case Tk.Binary:
						piece = "x'" + (x.Value.Length % 2 == 1 ? "0" : "") + x.Value + "'";
						break;
					case Tk.Number:
						piece = x.Value;
						break;
					case Tk.Var:
						piece = Param(x.Value);
						break;
					case Tk.SysVar:
						piece = s.SysVar(x.Upper, scope);
						break;
					case Tk.Op:
						if (x.Value == "!<") piece = ">=";
						else if (x.Value == "!>") piece = "<=";
						else if (x.Value == "(" && IsHintGroup(ts, i)) {
							i = Close(ts, i);
							continue;
						}
						else piece = x.Value;
						break;
					case Tk.Word:
					case Tk.Quoted:
						if (x.Is("WITH") && i + 1 < to && ts[i + 1].IsOp("(") && IsHintGroup(ts, i + 1)) {
							i = Close(ts, i + 1);
							continue;
						}
						// The collation name after COLLATE is skipped, so a collation the query
						// asks for has no effect, unlike in SQL Server.
						if (x.Is("COLLATE") && i + 1 < to) {
							i++;
							continue;
						}
						if (x.Kind == Tk.Word && i + 1 < to && ts[i + 1].IsOp("(") && (!Keywords.Contains(x.Value) || x.Is("LEFT") || x.Is("RIGHT"))
							&& !x.Value.StartsWith("#") && !s.Schema.HasTable(x.Value)) {
							int close = Close(ts, i + 1);
							piece = Function(x, ts, i + 2, close);
							if (piece != null) {
								i = close;
								break;
							}
							piece = x.Value;
							break;
						}
						if (x.Kind == Tk.Word && x.Is("CURRENT_TIMESTAMP")) {
							piece = Functions.NowSql;
							break;
						}
						if (x.Kind == Tk.Word && Keywords.Contains(x.Value)) {
							piece = x.Value;
							break;
						}
						int next;
						piece = Name(ts, i, to, out next);
						i = next - 1;
						break;
				}
				if (sb.Length > 0) sb.Append(' ');
				sb.Append(piece);
			}
			return sb.ToString();
		}

		static bool IsHintGroup(List<Token> ts, int open)
		{
			int close = Close(ts, open);
			if (close == open + 1) return false;
			for (int i = open + 1; i < close; i++) {
				var x = ts[i];
				if (x.IsOp(",")) continue;
				if (x.Kind == Tk.Word && Hints.Contains(x.Value)) continue;
				if (x.Is("INDEX") && i + 1 < close && ts[i + 1].IsOp("(")) { i = Close(ts, i + 1); continue; }
				return false;
			}
			return true;
		}

		/// <summary>Многочастное имя: [db].[schema].[object].[column] и его варианты.</summary>
		string Name(List<Token> ts, int i, int to, out int next)
		{
			var parts = new List<string> { ts[i].Value };
			int j = i + 1;
			while (j < to && ts[j].IsOp(".")) {
				if (j + 1 < to && ts[j + 1].IsOp(".")) {
					parts.Add("");
					j++;
					continue;
				}
				if (j + 1 < to && (ts[j + 1].IsName)) {
					parts.Add(ts[j + 1].Value);
					j += 2;
					continue;
				}
				if (j + 1 < to && ts[j + 1].IsOp("*")) break;
				break;
			}
			next = j;
			bool afterDot = j < to && ts[j].IsOp(".") && j + 1 < to && ts[j + 1].IsOp("*");
			string db = null, obj, col = null;
			switch (parts.Count) {
				case 1:
					obj = parts[0];
					break;
				case 2:
					if (IsSchema(parts[0])) {
						obj = parts[1];
						if (string.Equals(parts[0], "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) obj = "INFORMATION_SCHEMA." + parts[1];
						else if (string.Equals(parts[0], "sys", StringComparison.OrdinalIgnoreCase)) obj = "sys." + parts[1];
					}
					else {
						return Canon(parts[0]) + "." + Canon(parts[1]);
					}
					break;
				case 3:
					if (string.Equals(parts[0], "dbo", StringComparison.OrdinalIgnoreCase)) {
						return Canon(parts[1]) + "." + Canon(parts[2]);
					}
					db = parts[0];
					obj = SchemaQualified(parts[1], parts[2]);
					break;
				default:
					db = parts[0];
					obj = SchemaQualified(parts[1], parts[2]);
					col = parts[3];
					break;
			}
			string table = Object(db, obj, parts.Count == 1 && !afterDot);
			return col == null ? table : table + "." + Canon(col);
		}

		static string SchemaQualified(string schema, string name)
		{
			if (string.Equals(schema, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) return "INFORMATION_SCHEMA." + name;
			if (string.Equals(schema, "sys", StringComparison.OrdinalIgnoreCase)) return "sys." + name;
			return name;
		}

		static bool IsSchema(string name)
		{
			return string.Equals(name, "dbo", StringComparison.OrdinalIgnoreCase) ||
				string.Equals(name, "sys", StringComparison.OrdinalIgnoreCase) ||
				string.Equals(name, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase);
		}

		string Object(string db, string obj, bool maybeColumn)
		{
			if (db != null && string.Equals(db, s.Database, StringComparison.OrdinalIgnoreCase)) db = null;
			if (db == null && maybeColumn && s.Schema.Has(obj)) return Canon(obj);
			if (SysViews.Known(obj)) {
				return Quote(s.Views.Materialize(obj, db ?? s.Database));
			}
			if (db == null) return Canon(obj);
			if (string.Equals(db, "tempdb", StringComparison.OrdinalIgnoreCase) && obj.StartsWith("#")) return Canon(obj);
			string schema = s.Attach(db);
			return Quote(schema) + "." + Quote(s.CanonIn(schema, obj));
		}

		// таблицы, названные в операторе: по ним выбирается написание колонок
		void Tables(List<Token> ts)
		{
			foreach (var x in ts) {
				if (!x.IsName) continue;
				string t = s.Schema.Table(x.Value);
				if (t != null && !tables.Contains(t)) tables.Add(t);
			}
		}

		string Canon(string name)
		{
			string c = s.Schema.Canonical(name, tables);
			if (c == null) return Quote(name);
			return Quote(c);
		}

		#endregion

		#region Функции

		string Arg(List<Token> a)
		{
			var ts = a;
			MarkConcat(ts);
			return Rw(ts, 0, ts.Count);
		}

		static string TypeText(List<Token> ts)
		{
			return string.Join("", ts.Select(x => x.Text));
		}

		string Function(Token f, List<Token> ts, int from, int close)
		{
			string name = f.Upper;
			List<List<Token>> raw = null;
			Func<int, string> A = k => Arg(raw[k]);
			if (name != "CAST") raw = SplitArgs(ts, from, close);
			int n = raw == null ? 0 : raw.Count;
			switch (name) {
				case "GETDATE":
				case "SYSDATETIME":
					return Functions.NowSql;
				case "GETUTCDATE":
				case "SYSUTCDATETIME":
					return "strftime('%Y-%m-%d %H:%M:%f','now')";
				case "ISNULL":
					return "ifnull(" + A(0) + ", " + A(1) + ")";
				case "LEN":
					return "length(rtrim(" + A(0) + "))";
				case "DATALENGTH":
					return "t_datalength(" + A(0) + ")";
				case "SUBSTRING":
					// SQLite's substr counts a negative start from the right end of the string,
					// while SQL Server's SUBSTRING counts it as positions before the first
					// character.
					return "substr(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
				case "CHARINDEX":
					return "t_charindex(" + A(0) + ", " + A(1) + (n > 2 ? ", " + A(2) : "") + ")";
				case "LEFT":
					return "substr(" + A(0) + ", 1, " + A(1) + ")";
				case "RIGHT":
				case "REPLICATE":
				case "SPACE":
				case "STR":
				case "REVERSE":
				case "FLOOR":
				case "CEILING":
				case "POWER":
				case "NEWID":
				case "SIGN":
				case "QUOTENAME":
				case "STUFF":
					return "t_" + name.ToLowerInvariant() + "(" + string.Join(", ", Enumerable.Range(0, n).Select(A)) + ")";
				case "CHAR":
				case "NCHAR":
					return "char(" + A(0) + ")";
				case "ASCII":
				case "UNICODE":
					return "unicode(" + A(0) + ")";
				case "IIF":
					return "(CASE WHEN " + A(0) + " THEN " + A(1) + " ELSE " + A(2) + " END)";
				case "YEAR":
				case "MONTH":
				case "DAY":
					return "t_datepart('" + name.ToLowerInvariant() + "', " + A(0) + ")";
				case "DATEADD":
					return "t_dateadd('" + raw[0][0].Value.ToLowerInvariant() + "', " + A(1) + ", " + A(2) + ")";
				case "DATEDIFF":
					return "t_datediff('" + raw[0][0].Value.ToLowerInvariant() + "', " + A(1) + ", " + A(2) + ")";
				case "DATEPART":
					return "t_datepart('" + raw[0][0].Value.ToLowerInvariant() + "', " + A(1) + ")";
				case "CAST": {
						int asAt = LastTopAs(ts, from, close);
						if (asAt < 0) throw new SqlError(102, 15, "Incorrect syntax near 'CAST'.");
						var type = SqlType.Parse(TypeText(ts.GetRange(asAt + 1, close - asAt - 1)));
						return Cast(Arg(ts.GetRange(from, asAt - from)), type, null);
					}
				case "CONVERT": {
						var type = SqlType.Parse(TypeText(raw[0]));
						return Cast(A(1), type, n > 2 ? A(2) : null);
					}
				case "SCOPE_IDENTITY":
					// The value comes from the session's LastIdentity at translation time rather
					// than from the current scope as in SQL Server; 0 is read as no identity and
					// gives NULL.
					return s.LastIdentity == 0 ? "NULL" : s.LastIdentity.ToString(CultureInfo.InvariantCulture);
				case "IDENT_CURRENT":
					return "(SELECT seq FROM sqlite_sequence WHERE name = " + Literal(s.Schema.Canonical(raw[0][0].Value) ?? raw[0][0].Value) + ")";
				case "DB_NAME":
					if (n == 0) return Literal(s.Database);
					return "t_db_name(" + A(0) + ")";
				case "DB_ID":
					if (n == 0) return Literal(Server.Catalog.DatabaseId(s.Database));
					return "t_db_id(" + A(0) + ")";
				case "SUSER_SNAME":
				case "SUSER_NAME":
					if (n == 0) return Literal(s.Login);
					return "t_suser_sname(" + A(0) + ")";
				case "SUSER_SID":
					return Literal(Server.Catalog.LoginSid(n == 0 ? s.Login : (string)s.Eval(raw[0], scope)));
				case "USER_NAME":
				case "CURRENT_USER":
					return Literal(s.UserName);
				case "HOST_NAME":
					return Literal(s.HostName);
				case "APP_NAME":
					return Literal(s.AppName);
				case "IS_SRVROLEMEMBER": {
						string role = Convert.ToString(s.Eval(raw[0], scope));
						string login = n > 1 ? Convert.ToString(s.Eval(raw[1], scope)) : s.Login;
						return Literal(Server.Catalog.IsServerRoleMember(login, role));
					}
				case "IS_MEMBER":
					return Literal(s.IsMember(Convert.ToString(s.Eval(raw[0], scope))));
				case "OBJECT_ID":
					return Literal(s.ObjectId(Convert.ToString(s.Eval(raw[0], scope))));
				case "SERVERPROPERTY":
					return Literal(Server.Property(Convert.ToString(s.Eval(raw[0], scope))));
				case "DATABASEPROPERTYEX":
					return Literal(Server.Catalog.DatabaseProperty(Convert.ToString(s.Eval(raw[0], scope)), Convert.ToString(s.Eval(raw[1], scope))));
				case "ERROR_MESSAGE":
					return Literal(scope.Caught == null ? null : scope.Caught.Message);
				case "ERROR_NUMBER":
					return Literal(scope.Caught == null ? (object)null : scope.Caught.Number);
				case "ERROR_SEVERITY":
					return Literal(scope.Caught == null ? (object)null : scope.Caught.Severity);
				case "ERROR_STATE":
					return Literal(scope.Caught == null ? (object)null : scope.Caught.State);
				case "ERROR_LINE":
					return Literal(scope.Caught == null ? (object)null : scope.CaughtLine);
				case "ERROR_PROCEDURE":
					return Literal(scope.Caught == null ? null : scope.Proc);
				case "FILEPROPERTY": {
						// занятое место в файлах текущей базы, страницы по 8 Кб: данные — страницы SQLite без свободных, журнал пуст
						var info = Admin.Info(s.Connection);
						long used;
						using (var cmd = new Mono.Data.Sqlite.SqliteCommand("SELECT (SELECT page_count FROM pragma_page_count) - (SELECT freelist_count FROM pragma_freelist_count), (SELECT page_size FROM pragma_page_size)", s.Connection))
						using (var r = cmd.ExecuteReader()) {
							r.Read();
							used = (r.GetInt64(0) * r.GetInt64(1) + 8191) / 8192;
						}
						// Only the SpaceUsed property is answered here. Any other property, or a
						// file name other than the two listed, gives NULL, unlike SQL Server,
						// which also answers IsReadOnly, IsPrimaryFile and IsLogFile.
						return "(CASE WHEN upper(" + A(1) + ") = 'SPACEUSED' THEN (CASE " + A(0) + " WHEN " + Literal(info.ContainsKey("data_name") ? info["data_name"] : s.Database) +
							" THEN " + used + " WHEN " + Literal(info.ContainsKey("log_name") ? info["log_name"] : s.Database + "_log") + " THEN 0 END) END)";
					}
				case "FN_TRACE_GETTABLE":
					return Quote(s.Views.TraceTable(Admin.PathArg(s.Eval(raw[0], scope))));
				case "COUNT_BIG":
					return "count(" + A(0) + ")";
				default:
					return null;
			}
		}

		static string Cast(string expr, SqlType type, string style)
		{
			if (type == null) throw new SqlError(243, 16, "Type is not a defined system type.");
			switch (type.Kind) {
				case SqlKind.TinyInt:
				case SqlKind.SmallInt:
				case SqlKind.Int:
				case SqlKind.BigInt:
					return "t_int(" + expr + ")";
				case SqlKind.Bit:
					return "t_bit(" + expr + ")";
				case SqlKind.Real:
				case SqlKind.Float:
					return "CAST(" + expr + " AS REAL)";
				case SqlKind.Decimal:
				case SqlKind.Money:
					// Decimal and money become a rounded REAL. Values beyond double precision
					// therefore lose digits, unlike SQL Server's exact decimal type. Money keeps
					// four places, as it does in SQL Server.
					return "round(CAST(" + expr + " AS REAL), " + (type.Kind == SqlKind.Money ? 4 : type.Scale) + ")";
				case SqlKind.Date:
					return "t_date(" + expr + ", " + (style ?? "NULL") + ", 1)";
				case SqlKind.DateTime:
				case SqlKind.DateTime2:
				case SqlKind.Time:
					return "t_date(" + expr + ", " + (style ?? "NULL") + ", 0)";
				case SqlKind.Text:
					return "t_char(" + expr + ", " + (style ?? "NULL") + ", " + type.Length + ")";
				case SqlKind.Binary:
					return "CAST(" + expr + " AS BLOB)";
				default:
					return "CAST(" + expr + " AS TEXT)";
			}
		}

		#endregion
	}
}
