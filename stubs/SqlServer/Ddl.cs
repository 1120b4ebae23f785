// Замена MS SQL Server (stubs/SqlServer): определения объектов базы — CREATE/ALTER/DROP TABLE,
// INDEX, VIEW, PROCEDURE, TRUNCATE — в SQLite; имена и типы колонок для перевода запросов.
using System;
using System.Collections.Generic;
using System.Linq;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	/// <summary>Имена таблиц и колонок базы (без учёта регистра) и объявленные типы колонок.</summary>
	sealed class SchemaCache
	{
		readonly Dictionary<string, string> names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		readonly Dictionary<string, string> tables = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		readonly Dictionary<string, SqlType> columns = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
		// написания колонки по таблицам, если в разных таблицах они различаются регистром
		readonly Dictionary<string, Dictionary<string, string>> byTable = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

		public static SchemaCache Load(SqliteConnection c)
		{
			var s = new SchemaCache();
			var list = new List<KeyValuePair<string, string>>();
			foreach (var schema in new[] { "temp", "main" }) {
				using (var cmd = new SqliteCommand("SELECT name FROM " + schema + ".sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%'", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) list.Add(new KeyValuePair<string, string>(schema, r.GetString(0)));
				}
			}
			foreach (var t in list) {
				if (!s.tables.ContainsKey(t.Value)) s.tables[t.Value] = t.Value;
				var cols = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
				s.byTable[t.Value] = cols;
				using (var cmd = new SqliteCommand("PRAGMA " + t.Key + ".table_info(" + Session.Quote(t.Value) + ")", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) {
						string col = r.GetString(1);
						cols[col] = col;
						if (!s.names.ContainsKey(col)) s.names[col] = col;
						var type = SqlType.Parse(r.IsDBNull(2) ? null : r.GetString(2));
						SqlType old;
						if (type != null && (!s.columns.TryGetValue(col, out old) || type.IsText && !old.IsText)) s.columns[col] = type;
					}
				}
			}
			foreach (var t in s.tables) s.names[t.Key] = t.Value;
			return s;
		}

		public string Canonical(string name)
		{
			string c;
			return names.TryGetValue(name, out c) ? c : null;
		}

		/// <summary>Написание имени с учётом таблиц оператора (колонки разных таблиц могут различаться регистром).</summary>
		public string Canonical(string name, ICollection<string> statementTables)
		{
			foreach (var t in statementTables) {
				Dictionary<string, string> cols;
				string c;
				if (byTable.TryGetValue(t, out cols) && cols.TryGetValue(name, out c)) return c;
			}
			return Canonical(name);
		}

		public bool Has(string name)
		{
			return names.ContainsKey(name);
		}

		public bool HasTable(string name)
		{
			return tables.ContainsKey(name);
		}

		public string Table(string name)
		{
			string c;
			return tables.TryGetValue(name, out c) ? c : null;
		}

		public SqlType ColumnType(string name)
		{
			SqlType t;
			return columns.TryGetValue(name, out t) ? t : null;
		}
	}

	static class Ddl
	{
		static readonly HashSet<string> ColumnWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"CONSTRAINT", "NOT", "NULL", "PRIMARY", "UNIQUE", "REFERENCES", "CHECK", "COLLATE", "IDENTITY", "ROWGUIDCOL", "DEFAULT", "FOREIGN", "SPARSE"
		};

		public static void Create(Session s, SimpleStmt st, Scope sc)
		{
			var t = st.Tokens;
			int i = 1;
			bool orAlter = false;
			if (t[i].Is("OR")) { orAlter = true; i += 2; }
			string what = t[i].Upper;
			if (what == "UNIQUE" || what == "CLUSTERED" || what == "NONCLUSTERED") what = "INDEX";
			switch (what) {
				case "TABLE": {
						string name = ObjectName(t, i + 1, out i);
						string target = name.StartsWith("#") ? "temp." + Session.Quote(name) : Session.Quote(name);
						if (!name.StartsWith("#") && s.Schema.HasTable(name)) throw new SqlError(2714, 16, string.Format("There is already an object named '{0}' in the database.", name));
						int close = Translator.Close(t, i);
						CreateTable(s, sc, t.GetRange(i, close - i + 1), target);
						break;
					}
				case "INDEX":
					CreateIndex(s, t);
					break;
				case "PROC":
				case "PROCEDURE":
					SaveProc(s, st, orAlter || st.Kind == "ALTER", st.Kind == "ALTER");
					break;
				case "VIEW": {
						string name = ObjectName(t, i + 1, out i);
						int asAt = t.FindIndex(i, x => x.Is("AS"));
						if (orAlter || st.Kind == "ALTER") s.Sqlite("DROP VIEW IF EXISTS " + Session.Quote(name));
						var tr = new Translator(s, sc).Statement(t.GetRange(asAt + 1, t.Count - asAt - 1));
						if (tr.Params.Count > 0) throw new SqlError(4408, 16, "Views cannot reference variables.");
						s.Sqlite("CREATE VIEW " + Session.Quote(name) + " AS " + tr.Sql);
						break;
					}
				default:
					Admin.Create(s, st, sc, what, i);
					break;
			}
			s.SchemaChanged();
		}

		/// <summary>Имя объекта с необязательными [база].[схема]; возвращает последнюю часть.</summary>
		public static string ObjectName(List<Token> t, int i, out int next)
		{
			string name = t[i].Value;
			while (i + 1 < t.Count && t[i + 1].IsOp(".")) {
				i++;
				if (i + 1 < t.Count && t[i + 1].IsName) {
					i++;
					name = t[i].Value;
				}
			}
			next = i + 1;
			return name;
		}

		/// <summary>CREATE TABLE: колонки и ограничения T-SQL в SQLite; IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
		public static void CreateTable(Session s, Scope sc, List<Token> defs, string target)
		{
			var parts = Translator.SplitArgs(defs, 1, defs.Count - 1);
			var cols = new List<string>();
			var constraints = new List<string>();
			var indexes = new List<List<Token>>();
			string identity = null;
			long seed = 1;
			var pk = new List<string>();
			foreach (var d in parts) {
				if (d.Count == 0) continue;
				int k = 0;
				if (d[0].Is("CONSTRAINT")) k = 2;
				if (d[k].Is("PRIMARY") || d[k].Is("UNIQUE") || d[k].Is("FOREIGN") || d[k].Is("CHECK") || d[k].Is("INDEX")) {
					if (d[k].Is("INDEX")) { indexes.Add(d.GetRange(k + 1, d.Count - k - 1)); continue; }
					if (d[k].Is("PRIMARY")) { pk = KeyColumns(d, k); continue; }
					constraints.Add(TableConstraint(s, sc, d, k));
					continue;
				}
				long colSeed;
				bool isPk;
				var col = Column(s, sc, d, out colSeed, out isPk);
				if (colSeed > 0) {
					identity = d[0].Value;
					seed = colSeed;
				}
				if (isPk) pk = new List<string> { d[0].Value };
				cols.Add(col);
			}
			if (identity != null) {
				int at = parts.FindIndex(d => d.Count > 0 && d[0].Value == identity);
				cols = cols.Select(c => c.StartsWith(Session.Quote(identity) + " ") ? Session.Quote(identity) + " INTEGER PRIMARY KEY AUTOINCREMENT" + NotNullTail(c) : c).ToList();
				if (pk.Count > 0 && !(pk.Count == 1 && string.Equals(pk[0], identity, StringComparison.OrdinalIgnoreCase))) {
					constraints.Add("UNIQUE (" + string.Join(", ", pk.Select(Session.Quote)) + ")");
				}
			}
			else if (pk.Count > 0) {
				constraints.Insert(0, "PRIMARY KEY (" + string.Join(", ", pk.Select(Session.Quote)) + ")");
			}
			s.Sqlite("CREATE TABLE " + target + " (" + string.Join(", ", cols.Concat(constraints)) + ")");
			if (identity != null && seed != 1) {
				string plain = target.StartsWith("temp.") ? target.Substring(5) : target;
				s.Sqlite("INSERT INTO " + (target.StartsWith("temp.") ? "temp." : "") + "sqlite_sequence(name, seq) VALUES (" + Translator.Literal(plain.Trim('"').Replace("\"\"", "\"")) + ", " + (seed - 1) + ")");
			}
			foreach (var ix in indexes) {
				var name = ix[0].Value;
				int open = ix.FindIndex(x => x.IsOp("("));
				s.Sqlite("CREATE INDEX " + IndexTarget(target, name) + " ON " + TableOnly(target) + " (" + string.Join(", ", KeyColumns(ix, open - 1).Select(Session.Quote)) + ")");
			}
			s.SchemaChanged();
		}

		static string NotNullTail(string col)
		{
			return col.EndsWith(" NOT NULL") ? " NOT NULL" : "";
		}

		static string TableOnly(string target)
		{
			return target.StartsWith("temp.") ? target.Substring(5) : target;
		}

		static string IndexTarget(string target, string index)
		{
			string table = TableOnly(target).Trim('"');
			return (target.StartsWith("temp.") ? "temp." : "") + Session.Quote(table + "$" + index);
		}

		static List<string> KeyColumns(List<Token> d, int k)
		{
			int open = d.FindIndex(k, x => x.IsOp("("));
			int close = Translator.Close(d, open);
			return Translator.SplitArgs(d, open + 1, close).Where(c => c.Count > 0).Select(c => c[0].Value).ToList();
		}

		static string TableConstraint(Session s, Scope sc, List<Token> d, int k)
		{
			if (d[k].Is("UNIQUE")) return "UNIQUE (" + string.Join(", ", KeyColumns(d, k).Select(Session.Quote)) + ")";
			if (d[k].Is("CHECK")) {
				int open = d.FindIndex(k, x => x.IsOp("("));
				return "CHECK (" + new Translator(s, sc).Fragment(d.GetRange(open + 1, Translator.Close(d, open) - open - 1)) + ")";
			}
			// FOREIGN KEY (a) REFERENCES t (b) [ON DELETE ...]
			var cols = KeyColumns(d, k);
			int refAt = d.FindIndex(x => x.Is("REFERENCES"));
			string refTable = d[refAt + 1].Value;
			int j = refAt + 2;
			while (j + 1 < d.Count && d[j].IsOp(".")) { refTable = d[j + 1].Value; j += 2; }
			var refCols = j < d.Count && d[j].IsOp("(") ? KeyColumns(d, j) : new List<string>();
			// Any ON DELETE or ON UPDATE action after a table-level foreign key is left out of the
			// generated clause, so the key gets no referential action, unlike in SQL Server.
			string sql = "FOREIGN KEY (" + string.Join(", ", cols.Select(Session.Quote)) + ") REFERENCES " + Session.Quote(refTable);
			if (refCols.Count > 0) sql += " (" + string.Join(", ", refCols.Select(Session.Quote)) + ")";
			return sql;
		}

		/// <summary>Колонка: имя, тип (без (max)), NULL/NOT NULL, DEFAULT, UNIQUE, CHECK.</summary>
		static string Column(Session s, Scope sc, List<Token> d, out long identitySeed, out bool primaryKey)
		{
			identitySeed = 0;
			primaryKey = false;
			string name = d[0].Value;
			int i = 1;
			// Computed columns are refused outright, whereas SQL Server accepts them.
			if (i < d.Count && d[i].Is("AS")) throw new SqlError(50000, 16, "Computed columns are not supported by this server.");
			var type = new List<string>();
			if (i < d.Count && d[i].IsName && !ColumnWords.Contains(d[i].Value)) {
				if (i + 1 < d.Count && d[i + 1].IsOp(".")) i += 2;
				type.Add(d[i].Value);
				i++;
				if (i < d.Count && d[i].IsOp("(")) {
					int close = Translator.Close(d, i);
					var args = string.Join("", d.GetRange(i, close - i + 1).Select(x => x.Text));
					if (!args.Equals("(max)", StringComparison.OrdinalIgnoreCase)) type.Add(args);
					i = close + 1;
				}
			}
			var sb = new System.Text.StringBuilder(Session.Quote(name) + " " + string.Join("", type));
			var sqlType = SqlType.Parse(string.Join("", type));
			if (sqlType != null && sqlType.IsText && !d.Any(x => x.Is("COLLATE") || x.Is("IDENTITY"))) sb.Append(" COLLATE CI");
			while (i < d.Count) {
				var x = d[i];
				if (x.Is("CONSTRAINT")) { i += 2; continue; }
				if (x.Is("IDENTITY")) {
					identitySeed = 1;
					i++;
					if (i < d.Count && d[i].IsOp("(")) {
						int close = Translator.Close(d, i);
						var args = Translator.SplitArgs(d, i + 1, close);
						// Only the seed of IDENTITY(seed, increment) is read, so every increment
						// acts as 1. A seed of zero or below is raised to 1, whereas SQL Server
						// honours both values, including negative ones.
						identitySeed = long.Parse(args[0][args[0].Count - 1].Value) * (args[0][0].IsOp("-") ? -1 : 1);
						if (identitySeed <= 0) identitySeed = 1;
						i = close + 1;
					}
					continue;
				}
				if (x.Is("NOT") && i + 1 < d.Count && d[i + 1].Is("NULL")) { sb.Append(" NOT NULL"); i += 2; continue; }
				if (x.Is("NOT") && i + 2 < d.Count && d[i + 1].Is("FOR") && d[i + 2].Is("REPLICATION")) { i += 3; continue; }
				if (x.Is("NULL") || x.Is("ROWGUIDCOL") || x.Is("SPARSE") || x.Is("CLUSTERED") || x.Is("NONCLUSTERED") || x.Is("ASC") || x.Is("DESC")) { i++; continue; }
				if (x.Is("PRIMARY")) { primaryKey = true; i += 2; continue; }
				if (x.Is("UNIQUE")) { sb.Append(" UNIQUE"); i++; continue; }
				// An explicit COLLATE name is dropped. Because of the check above, the column then
				// also gets no CI collation, so it compares by the default rule instead of by the
				// named collation as SQL Server would.
				if (x.Is("COLLATE")) { i += 2; continue; }
				if (x.Is("DEFAULT")) {
					int j = i + 1, depth = 0;
					while (j < d.Count && (depth > 0 || !(d[j].Kind == Tk.Word && ColumnWords.Contains(d[j].Value)))) {
						if (d[j].IsOp("(")) depth++;
						else if (d[j].IsOp(")")) depth--;
						j++;
					}
					var expr = d.GetRange(i + 1, j - i - 1);
					string text = new Translator(s, sc).Fragment(expr);
					bool literal = expr.All(e => e.Kind == Tk.Number || e.Kind == Tk.String || e.IsOp("(") || e.IsOp(")") || e.IsOp("-") || e.Is("NULL"));
					sb.Append(" DEFAULT ").Append(literal ? Unwrap(text) : "(" + text + ")");
					i = j;
					continue;
				}
				if (x.Is("CHECK")) {
					int close = Translator.Close(d, i + 1);
					sb.Append(" CHECK (").Append(new Translator(s, sc).Fragment(d.GetRange(i + 2, close - i - 2))).Append(")");
					i = close + 1;
					continue;
				}
				if (x.Is("REFERENCES")) {
					int j = i + 1;
					string refTable = d[j].Value;
					while (j + 2 < d.Count && d[j + 1].IsOp(".")) { j += 2; refTable = d[j].Value; }
					j++;
					sb.Append(" REFERENCES ").Append(Session.Quote(refTable));
					if (j < d.Count && d[j].IsOp("(")) {
						int close = Translator.Close(d, j);
						sb.Append(" (").Append(string.Join(", ", KeyColumns(d, j).Select(Session.Quote))).Append(")");
						j = close + 1;
					}
					i = j;
					continue;
				}
				// Any clause not handled above ends here as a syntax error, though SQL Server
				// accepts it. One example is ON DELETE after a column-level REFERENCES.
				throw new SqlError(102, 15, string.Format("Incorrect syntax near '{0}'.", x.Text));
			}
			return sb.ToString();
		}

		static string Unwrap(string text)
		{
			text = text.Trim();
			while (text.StartsWith("(") && text.EndsWith(")")) text = text.Substring(1, text.Length - 2).Trim();
			return text.Length == 0 ? "NULL" : text;
		}

		static void CreateIndex(Session s, List<Token> t)
		{
			int i = 1;
			bool unique = false;
			while (!t[i].Is("INDEX")) {
				if (t[i].Is("UNIQUE")) unique = true;
				i++;
			}
			string index = t[i + 1].Value;
			int on = t.FindIndex(i, x => x.Is("ON"));
			int next;
			string table = Ddl.ObjectName(t, on + 1, out next);
			string target = table.StartsWith("#") ? "temp." + Session.Quote(table) : Session.Quote(s.Schema.Table(table) ?? table);
			// Only the first token of each key column is kept, so ASC/DESC is lost. INCLUDE
			// columns and a WHERE filter after the column list are ignored, so a filtered unique
			// index applies to every row, unlike in SQL Server.
			var cols = KeyColumns(t, next);
			s.Sqlite("CREATE " + (unique ? "UNIQUE " : "") + "INDEX " + IndexTarget(target, index) + " ON " + TableOnly(target) + " (" +
				string.Join(", ", cols.Select(c => Session.Quote(s.Schema.Canonical(c) ?? c))) + ")");
		}

		static void SaveProc(Session s, SimpleStmt st, bool replace, bool mustExist)
		{
			var t = st.Tokens;
			var def = Session.ParseProc(t);
			string text = string.Join(" ", t.Select(x => x.Text));
			if (t[1].Is("OR")) text = "CREATE " + string.Join(" ", t.Skip(3).Select(x => x.Text));
			else if (t[0].Is("ALTER")) text = "CREATE " + string.Join(" ", t.Skip(1).Select(x => x.Text));
			s.Sqlite("CREATE TABLE IF NOT EXISTS __procedures(name TEXT PRIMARY KEY, definition TEXT, create_date TEXT)");
			bool exists = s.ObjectId(def.Name) != null;
			if (exists && !replace) throw new SqlError(2714, 16, string.Format("There is already an object named '{0}' in the database.", def.Name));
			if (!exists && mustExist) throw new SqlError(208, 16, string.Format("Invalid object name '{0}'.", def.Name));
			DropProc(s, def.Name);
			using (var cmd = new SqliteCommand("INSERT INTO __procedures VALUES (@n, @d, @t)", s.Connection)) {
				cmd.Parameters.Add(new SqliteParameter("@n", def.Name));
				cmd.Parameters.Add(new SqliteParameter("@d", text));
				cmd.Parameters.Add(new SqliteParameter("@t", Values.DateToText(DateTime.Now)));
				cmd.ExecuteNonQuery();
			}
		}

		static bool DropProc(Session s, string name)
		{
			if (!s.HasTable("__procedures")) return false;
			var names = new List<string>();
			using (var cmd = new SqliteCommand("SELECT name FROM __procedures", s.Connection))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) names.Add(r.GetString(0));
			}
			bool found = false;
			foreach (var n in names.Where(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase))) {
				using (var cmd = new SqliteCommand("DELETE FROM __procedures WHERE name = @n", s.Connection)) {
					cmd.Parameters.Add(new SqliteParameter("@n", n));
					cmd.ExecuteNonQuery();
				}
				found = true;
			}
			return found;
		}

		public static void Drop(Session s, SimpleStmt st, Scope sc)
		{
			var t = st.Tokens;
			string what = t[1].Upper;
			int i = 2;
			bool ifExists = false;
			if (i + 1 < t.Count && t[i].Is("IF") && t[i + 1].Is("EXISTS")) { ifExists = true; i += 2; }
			switch (what) {
				case "TABLE":
				case "VIEW":
				case "PROC":
				case "PROCEDURE":
				case "INDEX":
					foreach (var part in Translator.SplitArgs(t, i, t.Count)) {
						int next;
						string name = ObjectName(part, 0, out next);
						if (what == "INDEX") {
							string table = part[0].Value;
							if (next < part.Count && part[next].Is("ON")) table = ObjectName(part, next + 1, out next);
							string target = table.StartsWith("#") ? "temp." + Session.Quote(table) : Session.Quote(s.Schema.Table(table) ?? table);
							s.Sqlite("DROP INDEX " + (ifExists ? "IF EXISTS " : "") + IndexTarget(target, name));
							continue;
						}
						bool ok;
						if (what == "PROC" || what == "PROCEDURE") ok = DropProc(s, name);
						else {
							string canon = name.StartsWith("#") ? s.TempTables().FirstOrDefault(x => string.Equals(x, name, StringComparison.OrdinalIgnoreCase)) : s.Schema.Table(name);
							ok = canon != null;
							if (ok) s.Sqlite("DROP " + what + " " + (name.StartsWith("#") ? "temp." : "") + Session.Quote(canon));
						}
						if (!ok && !ifExists) {
							throw new SqlError(3701, 11, string.Format("Cannot drop the {0} '{1}', because it does not exist or you do not have permission.", what == "PROC" ? "procedure" : what.ToLowerInvariant(), name));
						}
					}
					break;
				default:
					Admin.Drop(s, st, sc, what, i);
					break;
			}
			s.SchemaChanged();
		}

		public static void Alter(Session s, SimpleStmt st, Scope sc)
		{
			var t = st.Tokens;
			switch (t[1].Upper) {
				case "PROC":
				case "PROCEDURE":
				case "VIEW":
					Create(s, st, sc);
					return;
				case "TABLE":
					break;
				default:
					Admin.Alter(s, st, sc);
					return;
			}
			int i;
			string table = ObjectName(t, 2, out i);
			string target = table.StartsWith("#") ? "temp." + Session.Quote(table) : Session.Quote(s.Schema.Table(table) ?? table);
			if (t[i].Is("ADD")) {
				foreach (var d in Translator.SplitArgs(t, i + 1, t.Count)) {
					if (d[0].Is("CONSTRAINT") || d[0].Is("PRIMARY") || d[0].Is("FOREIGN") || d[0].Is("UNIQUE") || d[0].Is("CHECK")) {
						// Constraints cannot be added by ALTER TABLE here, although SQL Server
						// allows it.
						throw new SqlError(50000, 16, "ALTER TABLE ADD CONSTRAINT is not supported by this server.");
					}
					if (d[0].Is("COLUMN")) d.RemoveAt(0);
					long seed;
					bool pk;
					s.Sqlite("ALTER TABLE " + target + " ADD COLUMN " + Column(s, sc, d, out seed, out pk));
				}
			}
			else if (t[i].Is("DROP")) {
				int j = i + 1;
				if (t[j].Is("COLUMN")) j++;
				foreach (var d in Translator.SplitArgs(t, j, t.Count)) {
					s.Sqlite("ALTER TABLE " + target + " DROP COLUMN " + Session.Quote(s.Schema.Canonical(d[0].Value) ?? d[0].Value));
				}
			}
			else {
				// Other forms, such as ALTER COLUMN, are refused here, although SQL Server
				// supports them.
				throw new SqlError(50000, 16, "This form of ALTER TABLE is not supported by this server.");
			}
			s.SchemaChanged();
		}

		public static void Truncate(Session s, List<Token> t)
		{
			int i;
			string table = ObjectName(t, 2, out i);
			string canon = table.StartsWith("#") ? table : s.Schema.Table(table);
			if (canon == null) throw new SqlError(4701, 16, string.Format("Cannot find the object \"{0}\" because it does not exist or you do not have permissions.", table));
			string prefix = table.StartsWith("#") ? "temp." : "";
			// Unlike SQL Server, nothing refuses a table that a foreign key references. Also,
			// deleting the sqlite_sequence row below restarts an identity at 1 instead of at the
			// column's declared seed.
			s.Sqlite("DELETE FROM " + prefix + Session.Quote(canon));
			try {
				using (var cmd = new SqliteCommand("DELETE FROM " + prefix + "sqlite_sequence WHERE name = @n", s.Connection)) {
					cmd.Parameters.Add(new SqliteParameter("@n", canon));
					cmd.ExecuteNonQuery();
				}
			}
			catch (SqliteException) {
			}
		}
	}
}
