// Замена MS SQL Server (stubs/SqlServer): исполнение пакетов T-SQL — переменные, IF/WHILE/TRY,
// SELECT/INSERT/UPDATE/DELETE через SQLite, EXEC хранимых процедур (текст процедур лежит в базе),
// sp_executesql, RETURN и выходные параметры, транзакции и смена базы.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	sealed class Var
	{
		public SqlType Type;
		public object Value;
		public string TableName;
	}

	sealed class Scope
	{
		public readonly Dictionary<string, Var> Vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
		public string Proc;
		public int Level;
		public SqlError Caught;
		public int CaughtLine;
		public bool InProc { get { return Level > 0; } }
	}

	sealed class ReturnSignal : Exception
	{
		public int Value;
	}

	sealed class LoopSignal : Exception
	{
		public bool Break;
	}

	sealed class ProcArg
	{
		public string Name;
		public object Value;
		public SqlType Type;
		public bool Output;
		public bool Default;
		public string OutVar;
	}

	sealed class ProcDef
	{
		public string Name;
		public readonly List<ProcParam> Params = new List<ProcParam>();
		public BlockStmt Body;
	}

	sealed class ProcParam
	{
		public string Name;
		public SqlType Type;
		public List<Token> Default;
		public bool Output;
	}

	sealed partial class Session
	{
		bool noCount, fmtOnly, schemaChecked;
		long rowCount;
		int lastError, currentLine;
		public long LastIdentity;
		SchemaCache schema;
		long schemaStamp = -1;
		SysViews views;
		readonly List<string> attached = new List<string>();
		static readonly Dictionary<string, ProcDef> procCache = new Dictionary<string, ProcDef>();

		public SysViews Views { get { return views ?? (views = new SysViews(this)); } }

		#region Пакеты

		/// <summary>Исполняет сценарий с разделителями GO; ошибки бросает (служебные сеансы).</summary>
		public void RunScript(string script)
		{
			foreach (var batch in Lexer.SplitGo(script)) {
				RunBatch(batch, new Scope(), true);
			}
		}

		void RunBatch(string sql, Scope scope, bool throwErrors)
		{
			try {
				var block = Parser.Parse(sql);
				foreach (var st in block.Body) Exec(st, scope);
			}
			catch (ReturnSignal) {
			}
			catch (LoopSignal) {
			}
			catch (SqlError e) {
				// An error here abandons the rest of the batch. In SQL Server, many severity-16
				// errors, such as a duplicate key (2627), end only the failing statement, and the
				// batch goes on with the next one.
				lastError = e.Number;
				if (throwErrors || internalOnly) throw;
				Message(e, scope.Proc, currentLine);
				w.Done(scope.InProc ? TokenType.DoneInProc : TokenType.Done, 0x01 | 0x02, 0, 0);
			}
		}

		void Exec(Stmt st, Scope sc)
		{
			try {
				ExecCore(st, sc);
			}
			catch (SqliteException ex) {
				throw MapError(ex);
			}
			catch (Exception ex) when (!(ex is SqlError || ex is ReturnSignal || ex is LoopSignal)) {
				Console.Error.WriteLine("Сеанс {0}: {1}", Spid, ex);
				throw new SqlError(50000, 16, ex.Message);
			}
		}

		void ExecCore(Stmt st, Scope sc)
		{
			var block = st as BlockStmt;
			if (block != null) {
				foreach (var x in block.Body) Exec(x, sc);
				return;
			}
			var ifs = st as IfStmt;
			if (ifs != null) {
				currentLine = ifs.Line;
				if (Cond(ifs.Cond, sc)) Exec(ifs.Then, sc);
				else if (ifs.Else != null) Exec(ifs.Else, sc);
				return;
			}
			var wh = st as WhileStmt;
			if (wh != null) {
				while (Cond(wh.Cond, sc)) {
					try {
						Exec(wh.Body, sc);
					}
					catch (LoopSignal l) {
						if (l.Break) break;
					}
				}
				return;
			}
			var tr = st as TryStmt;
			if (tr != null) {
				try {
					tryDepth++;
					try {
						Exec(tr.Try, sc);
					}
					finally {
						tryDepth--;
					}
				}
				catch (SqlError e) {
					var prev = sc.Caught;
					var prevLine = sc.CaughtLine;
					sc.Caught = e;
					sc.CaughtLine = currentLine;
					lastError = e.Number;
					try {
						Exec(tr.Catch, sc);
					}
					finally {
						sc.Caught = prev;
						sc.CaughtLine = prevLine;
					}
				}
				return;
			}
			var simple = (SimpleStmt)st;
			currentLine = simple.Line;
			schemaChecked = false;
			try {
				Simple(simple, sc);
				if (simple.Kind != "SET" && simple.Kind != "DECLARE") lastError = 0;
			}
			finally {
				DetachAll();
			}
		}

		void Simple(SimpleStmt st, Scope sc)
		{
			var t = st.Tokens;
			switch (st.Kind) {
				case "SELECT":
				case "WITH":
					Select(t, sc);
					break;
				case "INSERT":
				case "UPDATE":
				case "DELETE":
				case "MERGE":
					Dml(st.Kind, t, sc);
					break;
				case "DECLARE":
					Declare(t, sc);
					break;
				case "SET":
					Set(t, sc);
					break;
				case "EXEC":
					ExecStatement(t, sc);
					break;
				case "RETURN":
					throw new ReturnSignal { Value = t.Count > 1 ? Convert.ToInt32(Values.Coerce(SqlType.Int, Eval(t.GetRange(1, t.Count - 1), sc)) ?? 0L) : 0 };
				case "BREAK":
					throw new LoopSignal { Break = true };
				case "CONTINUE":
					throw new LoopSignal();
				case "PRINT":
					Info(Values.ToText(Eval(t.GetRange(1, t.Count - 1), sc)) ?? "");
					break;
				case "RAISERROR":
					RaisError(t, sc);
					break;
				case "THROW":
					if (t.Count == 1) {
						if (sc.Caught == null) throw new SqlError(10704, 16, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
						throw sc.Caught;
					}
					var ta = Translator.SplitArgs(t, 1, t.Count);
					throw new SqlError(Convert.ToInt32(Eval(ta[0], sc)), 16, Values.ToText(Eval(ta[1], sc))) { State = Convert.ToInt32(Eval(ta[2], sc)) };
				case "BEGIN":
					BeginTran();
					break;
				case "COMMIT":
					CommitTran();
					break;
				case "ROLLBACK":
					RollbackTran();
					break;
				case "SAVE":
					// SAVE TRANSACTION is accepted but records nothing in this stub. In SQL Server
					// it sets a named savepoint that a later ROLLBACK TRANSACTION with that name
					// returns to.
					break;
				case "USE":
					Use(t[1].Value, false);
					break;
				case "WAITFOR":
					// WAITFOR DELAY 'чч:мм:сс[.мс]' — пауза; сеанс, снятый KILL, прерывается
					if (t.Count > 2 && t[1].Is("DELAY")) {
						var delay = TimeSpan.Parse(Values.ToText(Eval(t.GetRange(2, t.Count - 2), sc)), CultureInfo.InvariantCulture);
						if (killed.Wait(delay)) throw new SqlError(6106, 16, "The session was killed.");
					}
					// Only WAITFOR DELAY pauses in this stub; WAITFOR TIME and other forms fall
					// through and return at once. SQL Server's WAITFOR TIME blocks until the given
					// time of day.
					break;
				case "GOTO":
					// GOTO always fails here as a syntax error. SQL Server accepts GOTO and jumps
					// to a label in the same batch or procedure.
					throw new SqlError(102, 15, "Incorrect syntax near 'GOTO'.");
				default:
					Admin.Statement(this, st, sc);
					break;
			}
		}

		#endregion

		#region SELECT и DML

		static bool IsAssignSelect(List<Token> t, out int first)
		{
			first = 1;
			if (first + 1 < t.Count && t[first].Is("TOP")) first = t[first + 1].IsOp("(") ? Translator.Close(t, first + 1) + 1 : first + 2;
			return first + 1 < t.Count && t[first].Kind == Tk.Var && (t[first + 1].IsOp("=") || t[first + 1].Value.Length == 2 && t[first + 1].Value[1] == '=');
		}

		void Select(List<Token> t, Scope sc)
		{
			int first;
			if (t[0].Is("SELECT") && IsAssignSelect(t, out first)) {
				AssignSelect(t, first, sc);
				return;
			}
			int into = -1, depth = 0;
			for (int i = 1; i < t.Count; i++) {
				if (t[i].IsOp("(")) depth++;
				else if (t[i].IsOp(")")) depth--;
				else if (depth == 0 && t[i].Is("INTO") && t[0].Is("SELECT")) { into = i; break; }
				else if (depth == 0 && t[i].Is("FROM")) break;
			}
			if (into >= 0) {
				var target = t[into + 1].Value;
				var rest = new List<Token>(t);
				rest.RemoveRange(into, 2);
				var rsInto = Query(rest, sc);
				CreateTable(target, rsInto);
				rowCount = rsInto.Rows.Count;
				SendCount(rowCount, 0xC3, sc.InProc);
				return;
			}
			var rs = Query(t, sc);
			rowCount = rs.Rows.Count;
			SendResult(rs, sc.InProc);
		}

		void AssignSelect(List<Token> t, int first, Scope sc)
		{
			// конец списка присваиваний: FROM/WHERE/... вне скобок
			int listEnd = t.Count, depth = 0;
			for (int i = first; i < t.Count; i++) {
				if (t[i].IsOp("(")) depth++;
				else if (t[i].IsOp(")")) depth--;
				else if (depth == 0 && (t[i].Is("FROM") || t[i].Is("WHERE") || t[i].Is("GROUP") || t[i].Is("ORDER") || t[i].Is("HAVING") || t[i].Is("UNION"))) { listEnd = i; break; }
			}
			var items = Translator.SplitArgs(t, first, listEnd);
			var q = new List<Token>(t.GetRange(0, first));
			var targets = new List<KeyValuePair<string, string>>();
			for (int k = 0; k < items.Count; k++) {
				var it = items[k];
				if (k > 0) q.Add(Token.Make(Tk.Op, ","));
				targets.Add(new KeyValuePair<string, string>(it[0].Value, it[1].Value));
				q.AddRange(it.GetRange(2, it.Count - 2));
			}
			q.AddRange(t.GetRange(listEnd, t.Count - listEnd));
			var tr = new Translator(this, sc).Statement(q);
			using (var cmd = Cmd(tr))
			using (var r = cmd.ExecuteReader()) {
				int rows = 0;
				while (r.Read()) {
					rows++;
					for (int i = 0; i < targets.Count; i++) Assign(sc, targets[i].Key, targets[i].Value, Raw(r, i));
				}
				rowCount = rows;
			}
		}

		void Assign(Scope sc, string name, string op, object value)
		{
			var v = GetVar(sc, name);
			if (op != "=") {
				var cur = v.Value;
				if (v.Type.IsText) value = (Values.ToText(cur) ?? "") + Values.ToText(value);
				else {
					// Compound assignment to a non-text variable is computed in double and only
					// then coerced to the variable's type. SQL Server works in the operand types,
					// so bigint values beyond 2^53 can lose digits here but not there.
					var a = Values.Coerce(SqlType.Float, cur);
					var b = Values.Coerce(SqlType.Float, value);
					if (a == null || b == null) value = null;
					else {
						double x = (double)a, y = (double)b;
						value = op == "+=" ? x + y : op == "-=" ? x - y : op == "*=" ? x * y : op == "/=" ? x / y : x % y;
					}
				}
			}
			v.Value = Values.Coerce(v.Type, value);
		}

		Var GetVar(Scope sc, string name)
		{
			Var v;
			if (!sc.Vars.TryGetValue(name, out v)) throw new SqlError(137, 15, string.Format("Must declare the scalar variable \"{0}\".", name));
			return v;
		}

		public ResultSet Query(List<Token> t, Scope sc)
		{
			var tr = new Translator(this, sc).Statement(t);
			using (var cmd = Cmd(tr))
			using (var r = cmd.ExecuteReader()) {
				return Read(r);
			}
		}

		public SqliteCommand Cmd(Translated tr)
		{
			var cmd = new SqliteCommand(tr.Sql, conn);
			for (int i = 0; i < tr.Params.Count; i++) cmd.Parameters.Add(new SqliteParameter("@p" + i, tr.Params[i]));
			return cmd;
		}

		static object Raw(SqliteDataReader r, int i)
		{
			try {
				var v = r.GetValue(i);
				return v is DBNull ? null : v;
			}
			catch {
				try {
					return r.GetString(i);
				}
				catch {
					return null;
				}
			}
		}

		public static ResultSet Read(SqliteDataReader r)
		{
			var rs = new ResultSet();
			int n = r.FieldCount;
			var names = new string[n];
			var types = new SqlType[n];
			for (int i = 0; i < n; i++) {
				string name = r.GetName(i);
				int m = name.IndexOf(Translator.HintMark);
				if (m >= 0) {
					types[i] = SqlType.Parse(name.Substring(m + 1));
					name = name.Substring(0, m);
				}
				names[i] = name;
				if (types[i] == null) types[i] = SqlType.Parse(r.GetDataTypeName(i));
			}
			while (r.Read()) {
				var row = new object[n];
				for (int i = 0; i < n; i++) row[i] = Raw(r, i);
				rs.Rows.Add(row);
			}
			// колонки IDENTITY (в SQLite — INTEGER PRIMARY KEY AUTOINCREMENT) помечаются в метаданных результата
			var identity = new bool[n];
			try {
				var st = r.GetSchemaTable();
				for (int i = 0; i < n && i < st.Rows.Count; i++) identity[i] = st.Rows[i]["IsAutoIncrement"] as bool? == true;
			}
			catch {
			}
			for (int i = 0; i < n; i++) {
				var t = types[i] ?? Infer(rs.Rows, i);
				foreach (var row in rs.Rows) row[i] = Values.Coerce(t, row[i]);
				if (t.IsText && !t.Max && rs.Rows.Any(x => x[i] != null && ((string)x[i]).Length > t.Length)) t = SqlType.NVarChar(4000);
				if (t.IsText && !t.Max && rs.Rows.Any(x => x[i] != null && ((string)x[i]).Length > 4000)) t = SqlType.NVarCharMax;
				if (t.Kind == SqlKind.Binary && !t.Max && rs.Rows.Any(x => x[i] != null && ((byte[])x[i]).Length > 8000)) t = SqlType.VarBinaryMax;
				rs.Columns.Add(new Column(names[i], t) { Identity = identity[i] });
			}
			return rs;
		}

		static SqlType Infer(List<object[]> rows, int i)
		{
			SqlType t = null;
			foreach (var row in rows) {
				var x = Values.TypeOf(row[i]);
				if (x == null) continue;
				if (t == null) t = x;
				else if (t.Kind != x.Kind) {
					if (t.IsInteger && x.IsInteger) t = SqlType.BigInt;
					else if ((t.IsInteger || t.Kind == SqlKind.Float) && (x.IsInteger || x.Kind == SqlKind.Float)) t = SqlType.Float;
					else t = SqlType.NVarChar(4000);
				}
			}
			return t ?? SqlType.Int;
		}

		void Dml(string kind, List<Token> t, Scope sc)
		{
			t = new List<Token>(t);
			int curCmd = kind == "INSERT" ? 0xC3 : kind == "DELETE" ? 0xC4 : 0xC5;
			if (kind == "INSERT") {
				if (!t[1].Is("INTO")) t.Insert(1, Token.Make(Tk.Word, "INTO"));
				int exec = t.FindIndex(x => x.Is("EXEC") || x.Is("EXECUTE"));
				if (exec > 0) {
					InsertExec(t, exec, sc);
					return;
				}
			}
			if (kind == "DELETE" && !t[1].Is("FROM")) t.Insert(1, Token.Make(Tk.Word, "FROM"));
			if (kind == "UPDATE") UnqualifySet(t);
			var tr = new Translator(this, sc).Statement(t);
			long count;
			using (var cmd = Cmd(tr)) count = cmd.ExecuteNonQuery();
			// @@IDENTITY here takes SQLite's last_insert_rowid after any INSERT that affected
			// rows, even on a table with no IDENTITY column. In SQL Server an insert into such a
			// table does not set @@IDENTITY.
			if (kind == "INSERT" && count > 0) LastIdentity = LastRowId();
			rowCount = count;
			SendCount(count, curCmd, sc.InProc);
		}

		long LastRowId()
		{
			using (var cmd = new SqliteCommand("SELECT last_insert_rowid()", conn)) return Convert.ToInt64(cmd.ExecuteScalar());
		}

		// UPDATE t SET t.col = ... — SQLite не принимает имя таблицы слева от '='
		static void UnqualifySet(List<Token> t)
		{
			int set = t.FindIndex(x => x.Is("SET"));
			if (set < 0) return;
			int depth = 0;
			bool start = true;
			for (int i = set + 1; i < t.Count; i++) {
				var x = t[i];
				if (depth == 0 && (x.Is("FROM") || x.Is("WHERE"))) break;
				if (x.IsOp("(")) depth++;
				else if (x.IsOp(")")) depth--;
				if (depth == 0 && x.IsOp(",")) { start = true; continue; }
				if (start && x.IsName) {
					int j = i;
					while (j + 2 < t.Count && t[j + 1].IsOp(".") && t[j + 2].IsName) j += 2;
					if (j > i) {
						t.RemoveRange(i, j - i);
					}
				}
				start = false;
			}
		}

		void InsertExec(List<Token> t, int exec, Scope sc)
		{
			var captured = new List<ResultSet>();
			var saved = w;
			w = new TdsWriter();
			capture = captured;
			try {
				ExecStatement(t.GetRange(exec, t.Count - exec), sc);
			}
			finally {
				capture = null;
				w = saved;
			}
			var target = t.GetRange(0, exec);
			long count = 0;
			foreach (var rs in captured) {
				foreach (var row in rs.Rows) {
					var tr = new Translator(this, sc).Statement(target);
					var sql = tr.Sql + " VALUES (" + string.Join(", ", row.Select((v, i) => "@v" + i)) + ")";
					using (var cmd = Cmd(tr)) {
						cmd.CommandText = sql;
						for (int i = 0; i < row.Length; i++) cmd.Parameters.Add(new SqliteParameter("@v" + i, Values.ToSqlite(row[i])));
						count += cmd.ExecuteNonQuery();
					}
				}
			}
			rowCount = count;
			SendCount(count, 0xC3, sc.InProc);
		}

		List<ResultSet> capture;

		/// <summary>Создаёт таблицу (временную для #имени) по колонкам результата и заполняет её.</summary>
		public void CreateTable(string name, ResultSet rs, bool temp = false)
		{
			string table = (temp || name.StartsWith("#") ? "temp." : "") + Quote(name);
			Sqlite("CREATE TABLE " + table + " (" + string.Join(", ", rs.Columns.Select(c => Quote(c.Name.Length == 0 ? "column" : c.Name) + " " + c.Type.Name.Replace("(max)", "") + (c.Type.IsText ? " COLLATE CI" : ""))) + ")");
			foreach (var row in rs.Rows) {
				using (var cmd = new SqliteCommand("INSERT INTO " + table + " VALUES (" + string.Join(", ", row.Select((v, i) => "@v" + i)) + ")", conn)) {
					for (int i = 0; i < row.Length; i++) cmd.Parameters.Add(new SqliteParameter("@v" + i, Values.ToSqlite(row[i])));
					cmd.ExecuteNonQuery();
				}
			}
		}

		#endregion

		#region Переменные и выражения

		void Declare(List<Token> t, Scope sc)
		{
			foreach (var d in Translator.SplitArgs(t, 1, t.Count)) {
				if (d.Count < 2 || d[0].Kind != Tk.Var) throw new SqlError(102, 15, "Incorrect syntax near 'DECLARE'.");
				int i = 1;
				if (d[i].Is("AS")) i++;
				if (d[i].Is("TABLE")) {
					string table = "@" + Spid + "_" + sc.Level + "_" + d[0].Value.Substring(1);
					Sqlite("DROP TABLE IF EXISTS temp." + Quote(table));
					Ddl.CreateTable(this, sc, d.GetRange(i + 1, d.Count - i - 1), "temp." + Quote(table));
					sc.Vars[d[0].Value] = new Var { Type = SqlType.Int, TableName = table };
					continue;
				}
				int eq = d.FindIndex(i, x => x.IsOp("="));
				var type = SqlType.Parse(string.Join("", d.GetRange(i, (eq < 0 ? d.Count : eq) - i).Select(x => x.Text)));
				if (type == null) throw new SqlError(2715, 16, string.Format("Column, parameter, or variable #1: Cannot find data type {0}.", d[i].Value));
				var v = new Var { Type = type };
				sc.Vars[d[0].Value] = v;
				if (eq > 0) v.Value = Values.Coerce(type, Eval(d.GetRange(eq + 1, d.Count - eq - 1), sc));
			}
		}

		void Set(List<Token> t, Scope sc)
		{
			if (t.Count >= 3 && t[1].Kind == Tk.Var) {
				string op = t[2].Value;
				if (op != "=" && !(op.Length == 2 && op[1] == '=')) throw new SqlError(102, 15, "Incorrect syntax near '" + op + "'.");
				Assign(sc, t[1].Value, op, Eval(t.GetRange(3, t.Count - 3), sc));
				return;
			}
			string option = t.Count > 1 ? t[1].Upper : "";
			bool on = t.Count > 2 && t[t.Count - 1].Is("ON");
			switch (option) {
				case "NOCOUNT": noCount = on; break;
				case "FMTONLY": fmtOnly = on; break;
				default: break; // ANSI_*, QUOTED_IDENTIFIER, XACT_ABORT, TRANSACTION ISOLATION LEVEL, LANGUAGE, DATEFORMAT... не влияют на SQLite
			}
		}

		public object Eval(List<Token> expr, Scope sc)
		{
			if (expr.Count == 1) {
				var x = expr[0];
				if (x.Kind == Tk.String) return x.Value;
				if (x.Kind == Tk.Var) return GetVar(sc, x.Value).Value;
				if (x.Kind == Tk.Number) return x.Value.Contains(".") || x.Value.Contains("e") || x.Value.Contains("E") ? (object)decimal.Parse(x.Value, NumberStyles.Float, CultureInfo.InvariantCulture) : long.Parse(x.Value, CultureInfo.InvariantCulture);
				if (x.Is("NULL")) return null;
			}
			var tr = new Translator(this, sc).Expression(expr);
			tr.Sql = "SELECT " + tr.Sql;
			using (var cmd = Cmd(tr))
			using (var r = cmd.ExecuteReader()) {
				return r.Read() ? Raw(r, 0) : null;
			}
		}

		bool Cond(List<Token> cond, Scope sc)
		{
			var tr = new Translator(this, sc).Expression(cond);
			tr.Sql = "SELECT CASE WHEN " + tr.Sql + " THEN 1 ELSE 0 END";
			using (var cmd = Cmd(tr)) return Convert.ToInt64(cmd.ExecuteScalar()) == 1;
		}

		public string SysVar(string name, Scope sc)
		{
			switch (name) {
				case "@@SPID": return Spid.ToString();
				case "@@ROWCOUNT": return rowCount.ToString();
				case "@@ERROR": return lastError.ToString();
				case "@@IDENTITY": return LastIdentity == 0 ? "NULL" : LastIdentity.ToString();
				case "@@TRANCOUNT": return tranCount.ToString();
				case "@@NESTLEVEL": return sc.Level.ToString();
				case "@@VERSION": return Translator.Literal("Microsoft SQL Server 2012 - " + Server.ProductVersion + " (X64) Express Edition (замена GaldaTix на SQLite)");
				case "@@SERVERNAME": return Translator.Literal(Server.Name);
				case "@@SERVICENAME": return "'MSSQLSERVER'";
				case "@@LANGUAGE": return "'us_english'";
				// @@DATEFIRST and @@LANGUAGE are fixed values, since Set ignores SET DATEFIRST and
				// SET LANGUAGE. In SQL Server both follow those session settings.
				case "@@DATEFIRST": return "7";
				case "@@MAX_CONNECTIONS": return "32767";
				// @@PROCID is always 0 and @@FETCH_STATUS always -1 in this stub. SQL Server
				// returns the object id of the running module and the status of the session's last
				// cursor FETCH.
				case "@@PROCID": return "0";
				case "@@FETCH_STATUS": return "-1";
				default: throw new SqlError(137, 15, string.Format("Must declare the scalar variable \"{0}\".", name));
			}
		}

		void RaisError(List<Token> t, Scope sc)
		{
			int open = t.FindIndex(x => x.IsOp("("));
			var args = Translator.SplitArgs(t, open + 1, Translator.Close(t, open));
			var first = Eval(args[0], sc);
			int severity = Convert.ToInt32(Eval(args[1], sc));
			int state = Convert.ToInt32(Eval(args[2], sc));
			string msg;
			int number = 50000;
			if (first is long) {
				// A numeric first argument becomes the text "Error N" with no lookup. SQL Server
				// takes the message text for that number from sys.messages.
				number = (int)(long)first;
				msg = "Error " + number;
			}
			else {
				msg = Values.ToText(first) ?? "";
				var fmt = args.Skip(3).Select(a => Eval(a, sc)).ToArray();
				msg = Format(msg, fmt);
			}
			var e = new SqlError(number, severity, msg) { State = state };
			if (severity > 10) {
				lastError = number;
				if (tryDepth > 0) throw e;
			}
			Message(e, sc.Proc, currentLine);
		}

		int tryDepth;

		// printf-подобная подстановка RAISERROR: %s, %d, %i, %u
		static string Format(string msg, object[] args)
		{
			var sb = new System.Text.StringBuilder();
			int k = 0;
			for (int i = 0; i < msg.Length; i++) {
				if (msg[i] == '%' && i + 1 < msg.Length) {
					int j = i + 1;
					while (j < msg.Length && "-+ #0123456789.".IndexOf(msg[j]) >= 0) j++;
					// Flags, width and precision are skipped, and x, X and o print the argument as
					// plain text. SQL Server's RAISERROR applies width and precision and formats
					// x/X/o as hexadecimal or octal.
					if (j < msg.Length && "sdiuxXo".IndexOf(msg[j]) >= 0) {
						sb.Append(k < args.Length ? Values.ToText(args[k++]) ?? "(null)" : "");
						i = j;
						continue;
					}
					if (msg[i + 1] == '%') { sb.Append('%'); i++; continue; }
				}
				sb.Append(msg[i]);
			}
			return sb.ToString();
		}

		#endregion

		#region Процедуры

		void ExecStatement(List<Token> t, Scope sc)
		{
			int i = 1;
			if (t.Count > 1 && t[1].IsOp("(")) {
				var sql = Values.ToText(Eval(t.GetRange(2, Translator.Close(t, 1) - 2), sc));
				RunNested(sql, new Scope { Level = sc.Level + 1, Proc = sc.Proc }, sc);
				return;
			}
			string rcVar = null;
			if (t.Count > 2 && t[1].Kind == Tk.Var && t[2].IsOp("=")) {
				rcVar = t[1].Value;
				i = 3;
			}
			// имя процедуры: [база.][схема.]имя
			var parts = new List<string>();
			while (i < t.Count) {
				if (t[i].IsOp(".")) { if (i > 0 && t[i - 1].IsOp(".")) parts.Add(""); i++; continue; }
				if (parts.Count > 0 && !t[i - 1].IsOp(".")) break;
				if (!t[i].IsName && t[i].Kind != Tk.Var) break;
				parts.Add(t[i].Value);
				i++;
			}
			string proc = parts[parts.Count - 1];
			string db = parts.Count >= 3 ? parts[0] : null;
			if (proc.StartsWith("@")) proc = Values.ToText(GetVar(sc, proc).Value);
			var args = new List<ProcArg>();
			foreach (var a in Translator.SplitArgs(t, i, t.Count)) {
				if (a.Count == 0) continue;
				var arg = new ProcArg();
				int k = 0;
				if (a.Count > 2 && a[0].Kind == Tk.Var && a[1].IsOp("=")) {
					arg.Name = a[0].Value;
					k = 2;
				}
				int end = a.Count;
				if (end - k > 1 && (a[end - 1].Is("OUTPUT") || a[end - 1].Is("OUT"))) {
					arg.Output = true;
					end--;
				}
				if (end - k == 1 && a[k].Is("DEFAULT")) arg.Default = true;
				else {
					var expr = a.GetRange(k, end - k);
					if (arg.Output && expr.Count == 1 && expr[0].Kind == Tk.Var) arg.OutVar = expr[0].Value;
					arg.Value = expr.Count == 1 && expr[0].Kind == Tk.Word && !expr[0].Is("NULL") ? expr[0].Value : Eval(expr, sc);
					if (arg.OutVar != null) arg.Type = GetVar(sc, arg.OutVar).Type;
				}
				args.Add(arg);
			}
			int rc = CallIn(db, proc, args, sc);
			foreach (var a in args) {
				if (a.OutVar != null) Assign(sc, a.OutVar, "=", a.Value);
			}
			if (rcVar != null) Assign(sc, rcVar, "=", (long)rc);
		}

		int CallIn(string db, string proc, List<ProcArg> args, Scope sc)
		{
			if (db == null || db.Length == 0 || string.Equals(db, Database, StringComparison.OrdinalIgnoreCase)) return Call(proc, args, sc);
			string back = Database;
			// Calling a procedure in another database while a transaction is open is refused with
			// 3701. SQL Server allows cross-database procedure calls inside a transaction.
			if (tranCount > 0) throw new SqlError(3701, 16, "Cross-database procedure calls are not supported inside a transaction.");
			Use(db, true);
			try {
				return Call(proc, args, sc);
			}
			finally {
				Use(back, true);
			}
		}

		void RunNested(string sql, Scope inner, Scope outer)
		{
			var block = Parser.Parse(sql);
			bool savedNoCount = noCount;
			try {
				foreach (var st in block.Body) Exec(st, inner);
			}
			catch (ReturnSignal) {
			}
			finally {
				noCount = savedNoCount;
			}
		}

		/// <summary>Вызов процедуры: системной (Admin) или из текста в базе.</summary>
		public int Call(string proc, List<ProcArg> args, Scope sc)
		{
			if (sc.Level >= 32) throw new SqlError(217, 16, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).");
			if (string.Equals(proc, "sp_executesql", StringComparison.OrdinalIgnoreCase)) return ExecuteSql(args, sc);
			var def = FindProc(proc);
			if (def == null) {
				int? sys = Admin.SystemProc(this, proc, args, sc);
				if (sys.HasValue) return sys.Value;
				throw new SqlError(2812, 16, string.Format("Could not find stored procedure '{0}'.", proc));
			}
			var inner = new Scope { Proc = def.Name, Level = sc.Level + 1 };
			int pos = 0;
			foreach (var p in def.Params) inner.Vars[p.Name] = new Var { Type = p.Type };
			var given = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
			foreach (var a in args) {
				ProcParam p;
				if (a.Name != null) {
					p = def.Params.FirstOrDefault(x => string.Equals(x.Name, a.Name, StringComparison.OrdinalIgnoreCase));
					if (p == null) throw new SqlError(8145, 16, string.Format("{0} is not a parameter for procedure {1}.", a.Name, def.Name));
				}
				else {
					if (pos >= def.Params.Count) throw new SqlError(8144, 16, string.Format("Procedure or function {0} has too many arguments specified.", def.Name));
					p = def.Params[pos++];
				}
				a.Name = p.Name;
				if (!a.Default) {
					inner.Vars[p.Name].Value = Values.Coerce(p.Type, a.Value);
					given.Add(p.Name);
				}
			}
			foreach (var p in def.Params) {
				if (given.Contains(p.Name)) continue;
				if (p.Default == null) throw new SqlError(201, 16, string.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", def.Name, p.Name));
				inner.Vars[p.Name].Value = Values.Coerce(p.Type, Eval(p.Default, inner));
			}
			int rc = 0;
			bool savedNoCount = noCount;
			var temps = TempTables();
			try {
				foreach (var st in def.Body.Body) Exec(st, inner);
			}
			catch (ReturnSignal r) {
				rc = r.Value;
			}
			finally {
				noCount = savedNoCount;
				// локальные временные таблицы (#), созданные процедурой, удаляются по её завершении
				foreach (var t in TempTables().Where(x => x.StartsWith("#") && !x.StartsWith("##") && !temps.Contains(x))) Sqlite("DROP TABLE temp." + Quote(t));
			}
			foreach (var a in args) {
				if (a.Output) a.Value = inner.Vars[a.Name].Value;
			}
			return rc;
		}

		int ExecuteSql(List<ProcArg> args, Scope sc)
		{
			if (args.Count == 0) throw new SqlError(201, 16, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
			string sql = Values.ToText(args[0].Value);
			var inner = new Scope { Level = sc.Level + 1, Proc = sc.Proc };
			if (args.Count > 1) {
				var decl = Lexer.Tokenize(Values.ToText(args[1].Value) ?? "");
				int pos = 2;
				foreach (var d in Translator.SplitArgs(decl, 0, decl.Count)) {
					if (d.Count == 0) continue;
					int end = d.Count;
					if (d[end - 1].Is("OUTPUT") || d[end - 1].Is("OUT")) end--;
					var type = SqlType.Parse(string.Join("", d.GetRange(1, end - 1).Select(x => x.Text)));
					var v = new Var { Type = type ?? SqlType.NVarCharMax };
					inner.Vars[d[0].Value] = v;
					var a = args.Skip(2).FirstOrDefault(x => string.Equals(x.Name, d[0].Value, StringComparison.OrdinalIgnoreCase));
					if (a == null && pos < args.Count && args[pos].Name == null) a = args[pos];
					pos++;
					if (a != null) {
						a.Name = d[0].Value;
						v.Value = Values.Coerce(v.Type, a.Value);
					}
				}
			}
			RunNested(sql, inner, sc);
			foreach (var a in args.Skip(2)) {
				Var v;
				if (a.Output && a.Name != null && inner.Vars.TryGetValue(a.Name, out v)) a.Value = v.Value;
			}
			return 0;
		}

		ProcDef FindProc(string name)
		{
			if (!HasTable("__procedures")) return null;
			string text = null;
			using (var cmd = new SqliteCommand("SELECT definition FROM __procedures WHERE name = @n", conn)) {
				cmd.Parameters.Add(new SqliteParameter("@n", name));
				text = cmd.ExecuteScalar() as string;
			}
			if (text == null) {
				using (var cmd = new SqliteCommand("SELECT name, definition FROM __procedures", conn))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) {
						if (string.Equals(r.GetString(0), name, StringComparison.OrdinalIgnoreCase)) text = r.GetString(1);
					}
				}
			}
			if (text == null) return null;
			lock (procCache) {
				ProcDef def;
				if (!procCache.TryGetValue(text, out def)) {
					def = ParseProc(Lexer.Tokenize(text));
					procCache[text] = def;
				}
				return def;
			}
		}

		/// <summary>Разбирает CREATE PROCEDURE: имя, параметры, тело.</summary>
		public static ProcDef ParseProc(List<Token> t)
		{
			int i = 1;
			if (t[i].Is("OR")) i += 2;
			i++;
			var def = new ProcDef();
			while (i + 1 < t.Count && t[i + 1].IsOp(".")) i += 2;
			def.Name = t[i++].Value;
			if (i < t.Count && t[i].IsOp(";")) i += 2;
			int asAt = i;
			int depth = 0;
			for (; asAt < t.Count; asAt++) {
				if (t[asAt].IsOp("(")) depth++;
				else if (t[asAt].IsOp(")")) depth--;
				else if (depth == 0 && t[asAt].Is("AS")) break;
			}
			if (asAt >= t.Count) throw new SqlError(102, 15, "Incorrect syntax near the keyword 'PROCEDURE'.");
			int pEnd = asAt;
			int with = t.FindIndex(i, asAt - i, x => x.Is("WITH"));
			if (with >= 0 && with < pEnd && !(with + 1 < t.Count && t[with + 1].IsOp("("))) pEnd = with;
			int pStart = i;
			if (pStart < pEnd && t[pStart].IsOp("(") && Translator.Close(t, pStart) == pEnd - 1) {
				pStart++;
				pEnd--;
			}
			foreach (var p in Translator.SplitArgs(t, pStart, pEnd)) {
				if (p.Count == 0) continue;
				var pp = new ProcParam { Name = p[0].Value };
				int end = p.Count;
				while (end > 1 && (p[end - 1].Is("OUTPUT") || p[end - 1].Is("OUT") || p[end - 1].Is("READONLY"))) {
					if (!p[end - 1].Is("READONLY")) pp.Output = true;
					end--;
				}
				int eq = p.FindIndex(x => x.IsOp("="));
				int typeStart = p[1].Is("AS") ? 2 : 1;
				pp.Type = SqlType.Parse(string.Join("", p.GetRange(typeStart, (eq < 0 ? end : eq) - typeStart).Select(x => x.Text))) ?? SqlType.NVarCharMax;
				if (eq > 0) pp.Default = p.GetRange(eq + 1, end - eq - 1);
				def.Params.Add(pp);
			}
			def.Body = Parser.Parse(t.GetRange(asAt + 1, t.Count - asAt - 1));
			return def;
		}

		/// <summary>Вызов RPC: процедура с параметрами, RETURNSTATUS, выходные параметры, DONEPROC.</summary>
		void CallRpc(string proc, List<RpcArg> rpcArgs)
		{
			var args = rpcArgs.Select(a => new ProcArg { Name = a.Name.Length == 0 ? null : a.Name, Value = a.Value, Type = a.Type, Output = a.Output, Default = a.Default }).ToList();
			var sc = new Scope();
			int rc;
			try {
				if (proc.StartsWith("#")) throw new SqlError(2812, 16, "Could not find stored procedure '" + proc + "'.");
				var parts = proc.Split('.');
				string db = parts.Length >= 3 ? parts[0].Trim('[', ']') : null;
				rc = CallIn(db, parts[parts.Length - 1].Trim('[', ']'), args, sc);
			}
			catch (SqlError e) {
				lastError = e.Number;
				Message(e, proc, currentLine);
				w.Done(TokenType.DoneProc, 0x02, 0xE0, 0);
				return;
			}
			catch (SqliteException ex) {
				Message(MapError(ex), proc, currentLine);
				w.Done(TokenType.DoneProc, 0x02, 0xE0, 0);
				return;
			}
			catch (ReturnSignal r) {
				rc = r.Value;
			}
			w.ReturnStatus(rc);
			for (int i = 0; i < rpcArgs.Count; i++) {
				if (!rpcArgs[i].Output) continue;
				w.ReturnValue(i, rpcArgs[i].Name, rpcArgs[i].Type, Values.Coerce(rpcArgs[i].Type, args[i].Value));
			}
			w.Done(TokenType.DoneProc, 0, 0xE0, 0);
		}

		#endregion

		#region База, схема, ошибки

		public void Use(string name, bool silent)
		{
			var db = Server.Catalog.Find(name);
			if (db == null) throw new SqlError(911, 16, string.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name));
			if (db.State != "ONLINE") throw new SqlError(927, 14, string.Format("Database '{0}' cannot be opened. It is in the middle of a restore.", db.Name));
			// USE inside an open transaction is refused with 3701. SQL Server lets USE change the
			// database context while a transaction is open.
			if (tranCount > 0) throw new SqlError(3701, 16, "USE is not supported inside a transaction by this server.");
			if (!File.Exists(db.DataFile)) throw new SqlError(5120, 16, string.Format("Unable to open the physical file \"{0}\".", db.DataFile));
			var c = Admin.Open(db.DataFile);
			string user = Admin.UserFor(c, db, Login);
			if (user == null) {
				c.Close();
				throw new SqlError(916, 14, string.Format("The server principal \"{0}\" is not able to access the database \"{1}\" under the current security context.", Login, db.Name));
			}
			string old = Database;
			if (conn != null) conn.Close();
			conn = c;
			Database = db.Name;
			UserName = user;
			schema = null;
			schemaStamp = -1;
			views = null;
			if (!silent && !internalOnly) {
				w.EnvChange(1, Database, old ?? "");
				Info(string.Format("Changed database context to '{0}'.", Database), 5701);
			}
		}

		/// <summary>Закрывает соединение сеанса с базой (перед отключением или восстановлением её файла).</summary>
		public void Release(DbInfo db)
		{
			if (conn != null && string.Equals(Database, db.Name, StringComparison.OrdinalIgnoreCase)) {
				conn.Close();
				conn = null;
				Database = null;
			}
		}

		public string UserName = "dbo";

		public SchemaCache Schema
		{
			get {
				if (schema == null || !schemaChecked) {
					long stamp;
					using (var cmd = new SqliteCommand("PRAGMA schema_version", conn)) stamp = Convert.ToInt64(cmd.ExecuteScalar()) << 20;
					using (var cmd = new SqliteCommand("PRAGMA temp.schema_version", conn)) stamp += Convert.ToInt64(cmd.ExecuteScalar());
					if (schema == null || stamp != schemaStamp) {
						schema = SchemaCache.Load(conn);
						schemaStamp = stamp;
					}
					schemaChecked = true;
				}
				return schema;
			}
		}

		public void SchemaChanged()
		{
			schemaChecked = false;
		}

		public bool HasTable(string name)
		{
			using (var cmd = new SqliteCommand("SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @n", conn)) {
				cmd.Parameters.Add(new SqliteParameter("@n", name));
				return Convert.ToInt64(cmd.ExecuteScalar()) > 0;
			}
		}

		public List<string> TempTables()
		{
			var list = new List<string>();
			using (var cmd = new SqliteCommand("SELECT name FROM sqlite_temp_master WHERE type = 'table'", conn))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) list.Add(r.GetString(0));
			}
			return list;
		}

		public void Sqlite(string sql)
		{
			using (var cmd = new SqliteCommand(sql, conn)) cmd.ExecuteNonQuery();
		}

		public static string Quote(string name)
		{
			return "\"" + name.Replace("\"", "\"\"") + "\"";
		}

		/// <summary>Подключает другую базу на время оператора (имена вида база..таблица).</summary>
		public string Attach(string db)
		{
			var info = Server.Catalog.Find(db);
			if (info == null || info.State != "ONLINE") throw new SqlError(208, 16, string.Format("Invalid object name '{0}'.", db));
			string alias = "db$" + info.Name;
			if (!attached.Contains(alias)) {
				// A cross-database reference that needs a new ATTACH while a transaction is open
				// is refused. SQL Server allows cross-database references inside a transaction.
				if (tranCount > 0) throw new SqlError(3701, 16, "Cross-database references are not supported inside a transaction by this server.");
				using (var c = Admin.Open(info.DataFile)) {
					if (Admin.UserFor(c, info, Login) == null) throw new SqlError(916, 14, string.Format("The server principal \"{0}\" is not able to access the database \"{1}\" under the current security context.", Login, info.Name));
				}
				using (var cmd = new SqliteCommand("ATTACH DATABASE @f AS " + Quote(alias), conn)) {
					cmd.Parameters.Add(new SqliteParameter("@f", info.DataFile));
					cmd.ExecuteNonQuery();
				}
				attached.Add(alias);
			}
			return alias;
		}

		public string CanonIn(string schemaName, string obj)
		{
			using (var cmd = new SqliteCommand("SELECT name FROM " + Quote(schemaName) + ".sqlite_master WHERE type IN ('table', 'view')", conn))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) {
					if (string.Equals(r.GetString(0), obj, StringComparison.OrdinalIgnoreCase)) return r.GetString(0);
				}
			}
			return obj;
		}

		void DetachAll()
		{
			foreach (var a in attached) {
				try { Sqlite("DETACH DATABASE " + Quote(a)); } catch { }
			}
			attached.Clear();
		}

		public bool IsMember(string role)
		{
			if (Server.Catalog.IsServerRoleMember(Login, "sysadmin") || UserName == "dbo") return true;
			return Admin.IsRoleMember(conn, UserName, role);
		}

		public object ObjectId(string name)
		{
			if (name == null) return null;
			var parts = name.Split('.').Select(p => p.Trim().Trim('[', ']')).ToArray();
			string obj = parts[parts.Length - 1];
			bool found;
			if (obj.StartsWith("#")) {
				found = TempTables().Any(x => string.Equals(x, obj, StringComparison.OrdinalIgnoreCase));
			}
			else {
				found = Schema.HasTable(obj) || FindProc(obj) != null;
			}
			if (!found) return null;
			// The id is a hash of the upper-cased last name part, not a stored id. The same name
			// therefore gives the same id in every schema and database, and a dropped and
			// re-created object keeps it. SQL Server assigns object ids when objects are created.
			uint h = 2166136261;
			foreach (char c in obj.ToUpperInvariant()) h = (h ^ c) * 16777619;
			return (int)(h & 0x7FFFFFFF);
		}

		public static SqlError MapError(SqliteException ex)
		{
			string m = ex.Message;
			int nl = m.LastIndexOf('\n');
			if (nl >= 0) m = m.Substring(nl + 1);
			Func<string, string> after = prefix => m.Substring(m.IndexOf(prefix, StringComparison.Ordinal) + prefix.Length).Trim();
			if (m.Contains("no such table:")) return new SqlError(208, 16, string.Format("Invalid object name '{0}'.", after("no such table:")));
			if (m.Contains("no such column:")) return new SqlError(207, 16, string.Format("Invalid column name '{0}'.", after("no such column:")));
			if (m.Contains("no such function:")) return new SqlError(195, 15, string.Format("'{0}' is not a recognized built-in function name.", after("no such function:")));
			if (m.Contains("UNIQUE constraint failed:")) return new SqlError(2627, 14, string.Format("Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key ({0}).", after("UNIQUE constraint failed:")));
			if (m.Contains("NOT NULL constraint failed:")) {
				var col = after("NOT NULL constraint failed:");
				return new SqlError(515, 16, string.Format("Cannot insert the value NULL into column '{0}'; column does not allow nulls.", col.Substring(col.IndexOf('.') + 1)));
			}
			if (m.Contains("already exists")) return new SqlError(2714, 16, "There is already an object named " + m.Replace("table ", "").Replace(" already exists", "") + " in the database.");
			if (m.Contains("syntax error")) return new SqlError(102, 15, "Incorrect syntax: " + m);
			if (m.Contains("database is locked")) return new SqlError(1222, 16, "Lock request time out period exceeded.");
			return new SqlError(50000, 16, m);
		}

		#endregion
	}
}
