// Замена MS SQL Server (stubs/SqlServer): операторы уровня сервера над файлами баз —
// CREATE/ALTER/DROP DATABASE, присоединение и отсоединение, BACKUP/RESTORE в файлы копий,
// имена входа, пользователи и роли баз, владелец базы, KILL, DBCC, системные процедуры sp_*.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	static partial class Admin
	{
		static readonly string[] FixedDbRoles = { "db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin", "db_backupoperator", "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter" };

		#region Файлы баз

		public static SqliteConnection Open(string file)
		{
			var c = new SqliteConnection("Data Source=" + file);
			c.Open();
			using (var cmd = new SqliteCommand("PRAGMA busy_timeout = 30000", c)) cmd.ExecuteNonQuery();
			return c;
		}

		/// <summary>Сведения о базе внутри её файла: логические имена файлов, GUID, модель восстановления.</summary>
		public static void SetInfo(SqliteConnection c, string key, string value)
		{
			using (var cmd = new SqliteCommand("CREATE TABLE IF NOT EXISTS __dbinfo(key TEXT PRIMARY KEY, value TEXT); INSERT OR REPLACE INTO __dbinfo VALUES (@k, @v)", c)) {
				cmd.Parameters.Add(new SqliteParameter("@k", key));
				cmd.Parameters.Add(new SqliteParameter("@v", value));
				cmd.ExecuteNonQuery();
			}
		}

		public static Dictionary<string, string> Info(SqliteConnection c)
		{
			var d = new Dictionary<string, string>();
			try {
				using (var cmd = new SqliteCommand("SELECT key, value FROM __dbinfo", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) d[r.GetString(0)] = r.IsDBNull(1) ? null : r.GetString(1);
				}
			}
			catch (SqliteException) {
			}
			return d;
		}

		public static Dictionary<string, string> Info(DbInfo db)
		{
			using (var c = Open(db.DataFile)) return Info(c);
		}

		public static void InitFiles(DbInfo db, string dataName, string logName)
		{
			using (var c = Open(db.DataFile)) {
				SetInfo(c, "db_name", db.Name);
				SetInfo(c, "data_name", dataName);
				SetInfo(c, "log_name", logName);
				SetInfo(c, "guid", Guid.NewGuid().ToString());
				SetInfo(c, "create_date", Values.DateToText(DateTime.Now));
			}
			if (!File.Exists(db.LogFile)) File.WriteAllBytes(db.LogFile, new byte[0]);
		}

		static void Copy(string sourceFile, string target)
		{
			string tmp = target + ".tmp";
			if (File.Exists(tmp)) File.Delete(tmp);
			using (var c = Open(sourceFile))
			using (var cmd = new SqliteCommand("VACUUM INTO @f", c)) {
				cmd.Parameters.Add(new SqliteParameter("@f", tmp));
				cmd.ExecuteNonQuery();
			}
			if (File.Exists(target)) File.Delete(target);
			File.Move(tmp, target);
		}

		internal static string PathArg(object v)
		{
			string p = (Values.ToText(v) ?? "").Replace('\\', '/');
			return Path.GetFullPath(Path.IsPathRooted(p) ? p : Path.Combine(Server.Catalog.DataDir, "Backup", p));
		}

		static List<Session> Users(DbInfo db, Session except = null)
		{
			return Server.Sessions.Where(x => x != except && string.Equals(x.Database, db.Name, StringComparison.OrdinalIgnoreCase)).ToList();
		}

		#endregion

		#region Права

		static void Require(Session s, string role, int number, string message)
		{
			if (!Server.Catalog.IsServerRoleMember(s.Login, role)) throw new SqlError(number, 14, message);
		}

		static void RequireDbAdmin(Session s)
		{
			if (s.UserName == "dbo" || IsRoleMember(s.Connection, s.UserName, "db_owner") || IsRoleMember(s.Connection, s.UserName, "db_accessadmin") || IsRoleMember(s.Connection, s.UserName, "db_securityadmin")) return;
			throw new SqlError(15247, 16, "User does not have permission to perform this action.");
		}

		/// <summary>Пользователь базы для имени входа: dbo (sysadmin или владелец), свой пользователь, guest в master; null — доступа нет.</summary>
		public static string UserFor(SqliteConnection c, DbInfo db, string login)
		{
			if (login == null) return null;
			if (Server.Catalog.IsServerRoleMember(login, "sysadmin") || string.Equals(db.Owner, login, StringComparison.OrdinalIgnoreCase)) return "dbo";
			var p = Principals(c).FirstOrDefault(x => x.Type != "R" && string.Equals(x.Login, login, StringComparison.OrdinalIgnoreCase));
			if (p != null) return p.Name;
			if (db.Id == 1) return "guest";
			return null;
		}

		public sealed class Principal
		{
			public string Name, Type, Login;
			public int Id;
			public DateTime Created;
		}

		static void EnsurePrincipals(SqliteConnection c)
		{
			using (var cmd = new SqliteCommand("CREATE TABLE IF NOT EXISTS __principals(name TEXT, id INTEGER, type TEXT, login TEXT, create_date TEXT); CREATE TABLE IF NOT EXISTS __role_members(role TEXT, member TEXT)", c)) cmd.ExecuteNonQuery();
		}

		public static List<Principal> Principals(SqliteConnection c)
		{
			var list = new List<Principal>();
			try {
				using (var cmd = new SqliteCommand("SELECT name, id, type, login, create_date FROM __principals ORDER BY id", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) {
						DateTime d;
						Values.TryParseDate(Convert.ToString(r.GetValue(4)), out d);
						list.Add(new Principal { Name = r.GetString(0), Id = Convert.ToInt32(r.GetValue(1)), Type = r.GetString(2), Login = r.IsDBNull(3) ? null : r.GetString(3), Created = d });
					}
				}
			}
			catch (SqliteException) {
			}
			return list;
		}

		public static List<KeyValuePair<string, string>> RoleMembers(SqliteConnection c)
		{
			var list = new List<KeyValuePair<string, string>>();
			try {
				using (var cmd = new SqliteCommand("SELECT role, member FROM __role_members", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) list.Add(new KeyValuePair<string, string>(r.GetString(0), r.GetString(1)));
				}
			}
			catch (SqliteException) {
			}
			return list;
		}

		public static bool IsRoleMember(SqliteConnection c, string user, string role)
		{
			if (string.Equals(role, "public", StringComparison.OrdinalIgnoreCase)) return true;
			if (user == "dbo" && string.Equals(role, "db_owner", StringComparison.OrdinalIgnoreCase)) return true;
			return RoleMembers(c).Any(m => string.Equals(m.Key, role, StringComparison.OrdinalIgnoreCase) && string.Equals(m.Value, user, StringComparison.OrdinalIgnoreCase));
		}

		static Principal FindPrincipal(Session s, string name)
		{
			return Principals(s.Connection).FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
		}

		static void AddPrincipal(Session s, string name, string type, string login)
		{
			RequireDbAdmin(s);
			EnsurePrincipals(s.Connection);
			if (FindPrincipal(s, name) != null || string.Equals(name, "dbo", StringComparison.OrdinalIgnoreCase) || FixedDbRoles.Contains(name, StringComparer.OrdinalIgnoreCase)) {
				throw new SqlError(15023, 16, string.Format("User, group, or role '{0}' already exists in the current database.", name));
			}
			if (login != null) {
				var l = Server.Catalog.FindLogin(login);
				if (l == null) throw new SqlError(15007, 16, string.Format("'{0}' is not a valid login or you do not have permission.", login));
				login = l.Name;
				if (Principals(s.Connection).Any(p => string.Equals(p.Login, login, StringComparison.OrdinalIgnoreCase))) {
					throw new SqlError(15063, 16, "The login already has an account under a different user name.");
				}
				var db = Server.Catalog.Find(s.Database);
				if (string.Equals(db.Owner, login, StringComparison.OrdinalIgnoreCase)) throw new SqlError(15063, 16, "The login already has an account under a different user name.");
			}
			int id = Principals(s.Connection).Select(p => p.Id).DefaultIfEmpty(type == "R" ? 16399 : 4).Max() + 1;
			using (var cmd = new SqliteCommand("INSERT INTO __principals VALUES (@n, @i, @t, @l, @d)", s.Connection)) {
				cmd.Parameters.Add(new SqliteParameter("@n", name));
				cmd.Parameters.Add(new SqliteParameter("@i", id));
				cmd.Parameters.Add(new SqliteParameter("@t", type));
				cmd.Parameters.Add(new SqliteParameter("@l", (object)login ?? DBNull.Value));
				cmd.Parameters.Add(new SqliteParameter("@d", Values.DateToText(DateTime.Now)));
				cmd.ExecuteNonQuery();
			}
		}

		static void DropPrincipal(Session s, string name, bool role)
		{
			RequireDbAdmin(s);
			var p = FindPrincipal(s, name);
			if (p == null || (p.Type == "R") != role) {
				if (role) throw new SqlError(15151, 16, string.Format("Cannot drop the role '{0}', because it does not exist or you do not have permission.", name));
				throw new SqlError(15008, 16, string.Format("User '{0}' does not exist in the current database.", name));
			}
			if (role && RoleMembers(s.Connection).Any(m => string.Equals(m.Key, p.Name, StringComparison.OrdinalIgnoreCase))) {
				throw new SqlError(15144, 16, "The role has members. It must be empty before it can be dropped.");
			}
			using (var cmd = new SqliteCommand("DELETE FROM __principals WHERE name = @n; DELETE FROM __role_members WHERE member = @n OR role = @n", s.Connection)) {
				cmd.Parameters.Add(new SqliteParameter("@n", p.Name));
				cmd.ExecuteNonQuery();
			}
		}

		static void RoleMember(Session s, string role, string member, bool add)
		{
			RequireDbAdmin(s);
			EnsurePrincipals(s.Connection);
			string roleName = FixedDbRoles.FirstOrDefault(r => string.Equals(r, role, StringComparison.OrdinalIgnoreCase));
			if (roleName == null) {
				var r = FindPrincipal(s, role);
				if (r == null || r.Type != "R") throw new SqlError(15014, 16, string.Format("The role '{0}' does not exist in the current database.", role));
				roleName = r.Name;
			}
			var m = FindPrincipal(s, member);
			if (m == null) throw new SqlError(15410, 16, string.Format("User or role '{0}' does not exist in this database.", member));
			using (var cmd = new SqliteCommand("DELETE FROM __role_members WHERE role = @r AND member = @m" + (add ? "; INSERT INTO __role_members VALUES (@r, @m)" : ""), s.Connection)) {
				cmd.Parameters.Add(new SqliteParameter("@r", roleName));
				cmd.Parameters.Add(new SqliteParameter("@m", m.Name));
				cmd.ExecuteNonQuery();
			}
		}

		#endregion

		#region Операторы

		public static void Statement(Session s, SimpleStmt st, Scope sc)
		{
			switch (st.Kind) {
				case "CREATE": Ddl.Create(s, st, sc); break;
				case "ALTER": Ddl.Alter(s, st, sc); break;
				case "DROP": Ddl.Drop(s, st, sc); break;
				case "TRUNCATE": Ddl.Truncate(s, st.Tokens); break;
				case "BACKUP": Backup(s, st.Tokens, sc); break;
				case "RESTORE": Restore(s, st.Tokens, sc); break;
				case "KILL": Kill(s, Convert.ToInt32(s.Eval(st.Tokens.GetRange(1, 1), sc))); break;
				case "DBCC": Dbcc(s, st.Tokens, sc); break;
				// CHECKPOINT is accepted and does nothing here, while SQL Server writes the
				// database's dirty pages to disk.
				case "CHECKPOINT": break;
				case "GRANT":
				case "REVOKE":
				case "DENY": Permission(s, st, sc); break;
				default: throw new SqlError(102, 15, string.Format("Incorrect syntax near '{0}'.", st.Tokens[0].Text));
			}
		}

		/// <summary>Пары КЛЮЧ = значение в скобках или после WITH (NAME=, FILENAME=, PASSWORD=...).</summary>
		static Dictionary<string, object> Options(Session s, Scope sc, List<Token> t, int from, int to, List<KeyValuePair<string, string>> moves = null)
		{
			var d = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
			foreach (var o in Translator.SplitArgs(t, from, to)) {
				if (o.Count == 0) continue;
				if (o[0].Is("MOVE") && moves != null) {
					int to2 = o.FindIndex(x => x.Is("TO"));
					moves.Add(new KeyValuePair<string, string>(Values.ToText(s.Eval(o.GetRange(1, to2 - 1), sc)), Values.ToText(s.Eval(o.GetRange(to2 + 1, o.Count - to2 - 1), sc))));
					continue;
				}
				int eq = o.FindIndex(x => x.IsOp("="));
				if (eq < 0) d[o[0].Value] = true;
				else {
					var v = o.GetRange(eq + 1, o.Count - eq - 1);
					d[o[0].Value] = v.Count == 1 && v[0].IsName && !v[0].Is("NULL") ? v[0].Value : s.Eval(v, sc);
				}
			}
			return d;
		}

		static string Opt(Dictionary<string, object> o, string key)
		{
			object v;
			return o.TryGetValue(key, out v) ? Values.ToText(v) : null;
		}

		public static void Create(Session s, SimpleStmt st, Scope sc, string what, int i)
		{
			var t = st.Tokens;
			switch (what) {
				case "DATABASE":
					CreateDatabase(s, t, sc, i + 1);
					break;
				case "LOGIN": {
						Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						string name = t[i + 1].Value;
						int with = t.FindIndex(i, x => x.Is("WITH"));
						var o = with < 0 ? new Dictionary<string, object>() : Options(s, sc, t, with + 1, t.Count);
						bool windows = t.Any(x => x.Is("WINDOWS"));
						if (!windows && !o.ContainsKey("PASSWORD")) throw new SqlError(102, 15, "Incorrect syntax near 'LOGIN'.");
						Server.Catalog.AddLogin(name, windows ? "U" : "S", Opt(o, "PASSWORD"), Opt(o, "DEFAULT_DATABASE"));
						break;
					}
				case "USER": {
						string name = t[i + 1].Value;
						int forAt = t.FindIndex(i, x => x.Is("LOGIN"));
						bool without = t.Any(x => x.Is("WITHOUT"));
						string login = without ? null : forAt > 0 ? t[forAt + 1].Value : name;
						AddPrincipal(s, name, login != null && login.Contains("\\") ? "U" : "S", login);
						break;
					}
				case "ROLE":
					AddPrincipal(s, t[i + 1].Value, "R", null);
					break;
				// CREATE SCHEMA is accepted without creating anything, and so is DROP SCHEMA in
				// Drop. SQL Server instead records the schema and its owner.
				case "SCHEMA":
					break;
				default:
					throw new SqlError(343, 15, string.Format("Unknown object type '{0}' used in a CREATE, DROP, or ALTER statement.", t[i].Value));
			}
		}

		public static void Drop(Session s, SimpleStmt st, Scope sc, string what, int i)
		{
			var t = st.Tokens;
			switch (what) {
				case "DATABASE":
					foreach (var part in Translator.SplitArgs(t, i, t.Count)) DropDatabase(s, part[0].Value);
					break;
				case "LOGIN":
					DropLogin(s, t[i].Value);
					break;
				case "USER":
					DropPrincipal(s, t[i].Value, false);
					break;
				case "ROLE":
					DropPrincipal(s, t[i].Value, true);
					break;
				case "SCHEMA":
					break;
				default:
					throw new SqlError(343, 15, string.Format("Unknown object type '{0}' used in a CREATE, DROP, or ALTER statement.", t[1].Value));
			}
		}

		public static void Alter(Session s, SimpleStmt st, Scope sc)
		{
			var t = st.Tokens;
			switch (t[1].Upper) {
				case "DATABASE": AlterDatabase(s, t, sc); break;
				case "LOGIN": {
						Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						var l = Server.Catalog.FindLogin(t[2].Value);
						if (l == null) throw new SqlError(15151, 16, string.Format("Cannot alter the login '{0}', because it does not exist or you do not have permission.", t[2].Value));
						if (t[3].Is("ENABLE") || t[3].Is("DISABLE")) l.Disabled = t[3].Is("DISABLE");
						else {
							var o = Options(s, sc, t, 4, t.Count);
							if (o.ContainsKey("PASSWORD")) Server.Catalog.SetPassword(l, Opt(o, "PASSWORD"));
							if (o.ContainsKey("DEFAULT_DATABASE")) l.DefaultDb = Opt(o, "DEFAULT_DATABASE");
						}
						Server.Catalog.SaveLogin(l);
						break;
					}
				case "ROLE":
					RoleMember(s, t[2].Value, t[5].Value, t[3].Is("ADD"));
					break;
				case "SERVER":
					Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
					Server.Catalog.SetServerRole(t[6].Value, t[3].Value, t[4].Is("ADD"));
					break;
				case "USER": {
						var p = FindPrincipal(s, t[2].Value);
						if (p == null) throw new SqlError(15151, 16, string.Format("Cannot alter the user '{0}', because it does not exist or you do not have permission.", t[2].Value));
						var o = Options(s, sc, t, 4, t.Count);
						// Only the LOGIN option of ALTER USER is applied. Other options such as
						// NAME are parsed and silently dropped, whereas SQL Server renames the
						// user.
						if (o.ContainsKey("LOGIN")) {
							RequireDbAdmin(s);
							using (var cmd = new SqliteCommand("UPDATE __principals SET login = @l WHERE name = @n", s.Connection)) {
								cmd.Parameters.Add(new SqliteParameter("@l", Opt(o, "LOGIN")));
								cmd.Parameters.Add(new SqliteParameter("@n", p.Name));
								cmd.ExecuteNonQuery();
							}
						}
						break;
					}
				case "AUTHORIZATION": {
						// ALTER AUTHORIZATION ON DATABASE::имя TO имя_входа
						int to = t.FindIndex(x => x.Is("TO"));
						// Only the name just before TO is read, so the securable class after ON is
						// not checked and the statement always changes a database owner. SQL
						// Server also accepts other securables, such as schemas.
						ChangeOwner(s, t[to - 1].Value, t[to + 1].Value);
						break;
					}
				default:
					throw new SqlError(343, 15, string.Format("Unknown object type '{0}' used in a CREATE, DROP, or ALTER statement.", t[1].Value));
			}
		}

		static void Permission(Session s, SimpleStmt st, Scope sc)
		{
			RequireDbAdmin(s);
			var t = st.Tokens;
			int on = t.FindIndex(x => x.Is("ON"));
			int to = t.FindIndex(x => x.Is("TO") || x.Is("FROM"));
			if (to < 0) throw new SqlError(102, 15, "Incorrect syntax near '" + t[0].Text + "'.");
			string obj = on > 0 ? string.Join("", t.GetRange(on + 1, to - on - 1).Select(x => x.Value)) : "";
			var perms = Translator.SplitArgs(t, 1, on > 0 ? on : to).Select(p => string.Join(" ", p.Select(x => x.Upper))).ToList();
			using (var cmd = new SqliteCommand("CREATE TABLE IF NOT EXISTS __permissions(state TEXT, permission TEXT, object TEXT, principal TEXT)", s.Connection)) cmd.ExecuteNonQuery();
			foreach (var principal in Translator.SplitArgs(t, to + 1, t.Count).Where(x => x.Count > 0 && !x[0].Is("WITH") && !x[0].Is("CASCADE")).Select(x => x[0].Value)) {
				if (FindPrincipal(s, principal) == null && !string.Equals(principal, "public", StringComparison.OrdinalIgnoreCase)) {
					throw new SqlError(15151, 16, string.Format("Cannot find the user '{0}', because it does not exist or you do not have permission.", principal));
				}
				foreach (var p in perms) {
					using (var cmd = new SqliteCommand("DELETE FROM __permissions WHERE permission = @p AND object = @o AND principal = @u" + (st.Kind == "REVOKE" ? "" : "; INSERT INTO __permissions VALUES (@s, @p, @o, @u)"), s.Connection)) {
						cmd.Parameters.Add(new SqliteParameter("@s", st.Kind));
						cmd.Parameters.Add(new SqliteParameter("@p", p));
						cmd.Parameters.Add(new SqliteParameter("@o", obj));
						cmd.Parameters.Add(new SqliteParameter("@u", principal));
						cmd.ExecuteNonQuery();
					}
				}
			}
		}

		#endregion

		#region Базы: создание, присоединение, отсоединение

		static void CreateDatabase(Session s, List<Token> t, Scope sc, int i)
		{
			Require(s, "dbcreator", 262, "CREATE DATABASE permission denied in database 'master'.");
			string name = t[i].Value;
			string dataFile = null, logFile = null, dataName = null, logName = null;
			bool attach = false, rebuild = false;
			bool log = false;
			for (int k = i + 1; k < t.Count; k++) {
				if (t[k].Is("LOG") && k + 1 < t.Count && t[k + 1].Is("ON")) log = true;
				if (t[k].Is("ATTACH")) attach = true;
				if (t[k].Is("ATTACH_REBUILD_LOG")) attach = rebuild = true;
				if (t[k].IsOp("(")) {
					int close = Translator.Close(t, k);
					var o = Options(s, sc, t, k + 1, close);
					if (log) {
						if (logFile == null) { logFile = Opt(o, "FILENAME"); logName = Opt(o, "NAME"); }
					}
					else if (dataFile == null) { dataFile = Opt(o, "FILENAME"); dataName = Opt(o, "NAME"); }
					else if (logFile == null && attach) logFile = Opt(o, "FILENAME");
					k = close;
				}
			}
			if (attach) {
				if (dataFile == null) throw new SqlError(1829, 16, "The FOR ATTACH option requires that at least the primary file be specified.");
				AttachDatabase(s, name, dataFile, rebuild ? null : logFile);
				return;
			}
			if (Server.Catalog.Find(name) != null) throw new SqlError(1801, 16, string.Format("Database '{0}' already exists. Choose a different database name.", name));
			dataFile = dataFile == null ? Path.Combine(Server.Catalog.DataDir, name + ".mdf") : Path.GetFullPath(dataFile.Replace('\\', '/'));
			logFile = logFile == null ? Path.Combine(Path.GetDirectoryName(dataFile), name + "_log.ldf") : Path.GetFullPath(logFile.Replace('\\', '/'));
			if (File.Exists(dataFile)) throw new SqlError(5170, 16, string.Format("Cannot create file '{0}' because it already exists. Change the file path or the file name, and retry the operation.", dataFile));
			var model = Server.Catalog.Find("model");
			Copy(model.DataFile, dataFile);
			var db = Server.Catalog.Add(name, dataFile, logFile, s.Login, model.Recovery);
			InitFiles(db, dataName ?? name, logName ?? name + "_log");
		}

		static void AttachDatabase(Session s, string name, string dataFile, string logFile)
		{
			Require(s, "dbcreator", 262, "CREATE DATABASE permission denied in database 'master'.");
			dataFile = Path.GetFullPath(dataFile.Replace('\\', '/'));
			if (Server.Catalog.Find(name) != null) throw new SqlError(1801, 16, string.Format("Database '{0}' already exists. Choose a different database name.", name));
			if (!File.Exists(dataFile)) throw new SqlError(5120, 16, string.Format("Unable to open the physical file \"{0}\". Operating system error 2: \"2(The system cannot find the file specified.)\".", dataFile));
			var other = Server.Catalog.FindByFile(dataFile);
			if (other != null) throw new SqlError(5120, 16, string.Format("Unable to open the physical file \"{0}\". Operating system error 32: \"32(The process cannot access the file because it is being used by another process.)\".", dataFile));
			Dictionary<string, string> info;
			try {
				using (var c = Open(dataFile)) info = Info(c);
			}
			catch (SqliteException) {
				info = new Dictionary<string, string>();
			}
			if (!info.ContainsKey("data_name")) throw new SqlError(5172, 16, string.Format("The header for file '{0}' is not a valid database file header.", dataFile));
			if (logFile != null) logFile = Path.GetFullPath(logFile.Replace('\\', '/'));
			else logFile = Path.Combine(Path.GetDirectoryName(dataFile), name + "_log.ldf");
			string recovery;
			if (!info.TryGetValue("recovery", out recovery) || recovery == null) recovery = "FULL";
			var db = Server.Catalog.Add(name, dataFile, logFile, s.Login, recovery);
			if (!File.Exists(logFile)) {
				File.WriteAllBytes(logFile, new byte[0]);
				s.Info(string.Format("New log file '{0}' was created.", logFile), 5135);
			}
		}

		static void DetachDatabase(Session s, string name)
		{
			var db = Server.Catalog.Find(name);
			if (db == null) throw new SqlError(15010, 16, string.Format("The database '{0}' does not exist. Supply a valid database name. To see available databases, use sys.databases.", name));
			if (!Server.Catalog.IsServerRoleMember(s.Login, "sysadmin") && !string.Equals(db.Owner, s.Login, StringComparison.OrdinalIgnoreCase)) {
				throw new SqlError(15247, 16, "User does not have permission to perform this action.");
			}
			if (db.IsSystem) throw new SqlError(7940, 16, "System databases master, model, msdb, and tempdb cannot be detached.");
			if (Users(db).Count > 0) throw new SqlError(3703, 16, string.Format("Cannot detach the database '{0}' because it is currently in use.", db.Name));
			if (db.State == "ONLINE") {
				using (var c = Open(db.DataFile)) {
					SetInfo(c, "recovery", db.Recovery);
					SetInfo(c, "db_name", db.Name);
				}
			}
			Server.Catalog.Remove(db);
		}

		static void DropDatabase(Session s, string name)
		{
			var db = Server.Catalog.Find(name);
			if (db == null) throw new SqlError(3701, 11, string.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", name));
			if (!Server.Catalog.IsServerRoleMember(s.Login, "dbcreator") && !string.Equals(db.Owner, s.Login, StringComparison.OrdinalIgnoreCase)) {
				throw new SqlError(3701, 14, string.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", name));
			}
			if (db.IsSystem) throw new SqlError(3708, 16, string.Format("Cannot drop the database '{0}' because it is a system database.", db.Name));
			if (Users(db).Count > 0) throw new SqlError(3702, 16, string.Format("Cannot drop database \"{0}\" because it is currently in use.", db.Name));
			Server.Catalog.Remove(db);
			File.Delete(db.DataFile);
			if (File.Exists(db.LogFile)) File.Delete(db.LogFile);
		}

		static void AlterDatabase(Session s, List<Token> t, Scope sc)
		{
			var db = Server.Catalog.Find(t[2].Value);
			if (db == null) throw new SqlError(5011, 14, string.Format("User does not have permission to alter database '{0}', the database does not exist, or the database is not in a state that allows access checks.", t[2].Value));
			if (!Server.Catalog.IsServerRoleMember(s.Login, "sysadmin") && !string.Equals(db.Owner, s.Login, StringComparison.OrdinalIgnoreCase)) {
				throw new SqlError(5011, 14, string.Format("User does not have permission to alter database '{0}', the database does not exist, or the database is not in a state that allows access checks.", db.Name));
			}
			if (t[3].Is("SET") && t[4].Is("RECOVERY")) {
				string model = t[5].Upper;
				if (model != "FULL" && model != "SIMPLE" && model != "BULK_LOGGED") throw new SqlError(102, 15, "Incorrect syntax near '" + t[5].Text + "'.");
				if (model == "SIMPLE") db.ChainLsn = null;
				db.Recovery = model;
				Server.Catalog.Save(db);
				return;
			}
			// SINGLE_USER and RESTRICTED_USER are not stored: other sessions are killed or the
			// statement fails, but later connections are not limited. SQL Server keeps the access
			// mode until MULTI_USER, and MULTI_USER and ONLINE are no-ops below.
			if (t[3].Is("SET") && (t[4].Is("SINGLE_USER") || t[4].Is("RESTRICTED_USER"))) {
				// WITH ROLLBACK IMMEDIATE: остальные сеансы в базе закрываются
				if (t.Any(x => x.Is("ROLLBACK"))) foreach (var u in Users(db, s)) u.Kill();
				else if (Users(db, s).Count > 0) throw new SqlError(5070, 16, string.Format("Database state cannot be changed while other users are using the database '{0}'", db.Name));
				return;
			}
			if (t[3].Is("SET") && (t[4].Is("MULTI_USER") || t[4].Is("ONLINE"))) return;
			if (t[3].Is("MODIFY") && t[4].Is("NAME")) {
				string newName = t[6].Value;
				if (Server.Catalog.Find(newName) != null) throw new SqlError(1801, 16, string.Format("Database '{0}' already exists. Choose a different database name.", newName));
				if (Users(db, s).Count > 0) throw new SqlError(5030, 16, "The database could not be exclusively locked to perform the operation.");
				db.Name = newName;
				Server.Catalog.Save(db);
				s.Info(string.Format("The database name '{0}' has been set.", newName), 5021);
				return;
			}
			throw new SqlError(50000, 16, "This form of ALTER DATABASE is not supported by this server.");
		}

		static void ChangeOwner(Session s, string dbName, string login)
		{
			var db = Server.Catalog.Find(dbName);
			if (db == null) throw new SqlError(15010, 16, string.Format("The database '{0}' does not exist.", dbName));
			if (!Server.Catalog.IsServerRoleMember(s.Login, "sysadmin") && !string.Equals(db.Owner, s.Login, StringComparison.OrdinalIgnoreCase)) {
				throw new SqlError(15247, 16, "User does not have permission to perform this action.");
			}
			if (db.IsSystem) throw new SqlError(15109, 16, "Cannot change the owner of the master, model, tempdb or distribution database.");
			var l = Server.Catalog.FindLogin(login);
			if (l == null) throw new SqlError(15007, 16, string.Format("'{0}' is not a valid login or you do not have permission.", login));
			using (var c = Open(db.DataFile)) {
				if (Principals(c).Any(p => string.Equals(p.Login, l.Name, StringComparison.OrdinalIgnoreCase))) {
					throw new SqlError(15110, 16, "The proposed new database owner is already a user or aliased in the database.");
				}
			}
			db.Owner = l.Name;
			Server.Catalog.Save(db);
		}

		#endregion

		#region Имена входа, сеансы

		static void DropLogin(Session s, string name)
		{
			Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
			var l = Server.Catalog.FindLogin(name);
			if (l == null) throw new SqlError(15151, 16, string.Format("Cannot drop the login '{0}', because it does not exist or you do not have permission.", name));
			if (Server.Catalog.Databases.Any(d => string.Equals(d.Owner, l.Name, StringComparison.OrdinalIgnoreCase))) {
				throw new SqlError(15174, 16, string.Format("Login '{0}' owns one or more database(s). Change the owner of the database(s) before dropping the login.", l.Name));
			}
			if (Server.Sessions.Any(x => string.Equals(x.Login, l.Name, StringComparison.OrdinalIgnoreCase))) {
				throw new SqlError(15434, 16, string.Format("Could not drop login '{0}' as the user is currently logged in.", l.Name));
			}
			Server.Catalog.DropLogin(l);
		}

		static void Kill(Session s, int spid)
		{
			Require(s, "processadmin", 6102, "User does not have permission to use the KILL statement.");
			if (spid == s.Spid) throw new SqlError(6104, 16, "Cannot use KILL to kill your own process.");
			var target = Server.FindSession(spid);
			if (target == null) throw new SqlError(6106, 16, string.Format("Process ID {0} is not an active process ID.", spid));
			target.Kill();
		}

		static void Dbcc(Session s, List<Token> t, Scope sc)
		{
			string cmd = t[1].Upper;
			int open = t.FindIndex(x => x.IsOp("("));
			var args = open < 0 ? new List<List<Token>>() : Translator.SplitArgs(t, open + 1, Translator.Close(t, open));
			switch (cmd) {
				case "CHECKPRIMARYFILE": {
						string file = Path.GetFullPath(Values.ToText(s.Eval(args[0], sc)).Replace('\\', '/'));
						int mode = args.Count > 1 ? Convert.ToInt32(s.Eval(args[1], sc)) : 0;
						Dictionary<string, string> info = null;
						try {
							if (File.Exists(file)) using (var c = Open(file)) info = Info(c);
						}
						catch (SqliteException) {
						}
						bool primary = info != null && info.ContainsKey("data_name");
						var rs = new ResultSet();
						if (mode == 0) {
							rs.Columns.Add(new Column("IsMDF", SqlType.Int));
							rs.Rows.Add(new object[] { primary ? 1L : 0L });
						}
						else {
							if (!primary) throw new SqlError(5172, 16, string.Format("The header for file '{0}' is not a valid database file header.", file));
							if (mode == 2) {
								rs.Columns.Add(new Column("property", SqlType.NVarChar(128)));
								rs.Columns.Add(new Column("value", SqlType.NVarChar(260)));
								rs.Rows.Add(new object[] { "Database name", info.ContainsKey("db_name") ? info["db_name"] : info["data_name"] });
								// Database version and collation are fixed values here rather than
								// read from the file header as SQL Server does.
								rs.Rows.Add(new object[] { "Database version", "706" });
								rs.Rows.Add(new object[] { "Collation", "Cyrillic_General_CI_AS" });
							}
							else {
								rs.Columns.Add(new Column("status", SqlType.Int));
								rs.Columns.Add(new Column("fileid", SqlType.Int));
								rs.Columns.Add(new Column("name", SqlType.NVarChar(128)));
								rs.Columns.Add(new Column("filename", SqlType.NVarChar(260)));
								// The status and fileid values are fixed, and the log path is
								// built from the data file name (D:/x/a.mdf gives D:/x/a_log.ldf)
								// instead of being read from the file. It can therefore differ
								// from the log file the database actually used.
								rs.Rows.Add(new object[] { 2L, 1L, info["data_name"], file });
								string log;
								info.TryGetValue("log_name", out log);
								rs.Rows.Add(new object[] { 0x42L, 2L, log ?? "", Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file) + "_log.ldf") });
							}
						}
						s.SendResult(rs, sc.InProc);
						break;
					}
				case "CHECKDB": {
						var res = new List<string>();
						using (var c = new SqliteCommand("PRAGMA integrity_check", s.Connection))
						using (var r = c.ExecuteReader()) {
							while (r.Read()) res.Add(r.GetString(0));
						}
						if (res.Count != 1 || res[0] != "ok") throw new SqlError(8928, 16, "Database check failed: " + string.Join("; ", res));
						s.Info(string.Format("CHECKDB found 0 allocation errors and 0 consistency errors in database '{0}'.", s.Database), 8989);
						break;
					}
				case "SHRINKDATABASE":
				case "SHRINKFILE":
					if (s.TranCount > 0) throw new SqlError(3031, 16, "DBCC SHRINK cannot run inside a user transaction.");
					// Both shrink commands ignore their arguments, such as target size and file,
					// and VACUUM the whole file, whereas SQL Server shrinks to the requested
					// target.
					s.Sqlite("VACUUM");
					break;
				default:
					// Only CHECKPRIMARYFILE, CHECKDB, SHRINKDATABASE and SHRINKFILE are handled.
					// Any other DBCC command, which SQL Server would run, raises error 2526.
					throw new SqlError(2526, 16, string.Format("Incorrect DBCC statement. Check the documentation for the correct DBCC syntax and options."));
			}
			s.Info("DBCC execution completed. If DBCC printed error messages, contact your system administrator.", 2528);
		}

		#endregion

		#region Системные процедуры

		static object A(List<ProcArg> args, int pos, string name)
		{
			var a = args.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
			if (a == null && pos < args.Count && args[pos].Name == null) a = args[pos];
			return a == null || a.Default ? null : a.Value;
		}

		static string S(List<ProcArg> args, int pos, string name)
		{
			return Values.ToText(A(args, pos, name));
		}

		/// <summary>Системная процедура; null — такой нет.</summary>
		public static int? SystemProc(Session s, string proc, List<ProcArg> args, Scope sc)
		{
			switch (proc.ToLowerInvariant()) {
				case "sp_attach_db": {
						// Up to 16 @filenameN arguments are collected, but only the first is used,
						// as the data file, and the second, as the log. SQL Server attaches every
						// listed file.
						var files = Enumerable.Range(1, 16).Select(k => S(args, k, "@filename" + k)).Where(f => f != null).ToList();
						if (files.Count == 0) throw new SqlError(201, 16, "Procedure or function 'sp_attach_db' expects parameter '@filename1', which was not supplied.");
						AttachDatabase(s, S(args, 0, "@dbname"), files[0], files.Count > 1 ? files[1] : null);
						return 0;
					}
				case "sp_attach_single_file_db":
					AttachDatabase(s, S(args, 0, "@dbname"), S(args, 1, "@physname"), null);
					return 0;
				case "sp_detach_db":
					// @skipchecks is ignored, so no statistics update runs before detaching. In
					// SQL Server, @skipchecks = 'false' runs UPDATE STATISTICS first.
					DetachDatabase(s, S(args, 0, "@dbname"));
					return 0;
				case "sp_addlogin": {
						Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						var sid = A(args, 4, "@sid") as byte[];
						Server.Catalog.AddLogin(S(args, 0, "@loginame"), "S", S(args, 1, "@passwd"), S(args, 2, "@defdb"), sid);
						return 0;
					}
				case "sp_grantlogin":
					Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
					Server.Catalog.AddLogin(S(args, 0, "@loginame"), "U", null, "master");
					return 0;
				case "sp_droplogin":
				case "sp_revokelogin":
					DropLogin(s, S(args, 0, "@loginame"));
					return 0;
				case "sp_denylogin": {
						Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						var l = Server.Catalog.FindLogin(S(args, 0, "@loginame"));
						if (l == null) throw new SqlError(15007, 16, string.Format("'{0}' is not a valid login or you do not have permission.", S(args, 0, "@loginame")));
						l.Disabled = true;
						Server.Catalog.SaveLogin(l);
						return 0;
					}
				case "sp_password": {
						string name = S(args, 2, "@loginame") ?? s.Login;
						var l = Server.Catalog.FindLogin(name);
						if (l == null || l.IsWindows) throw new SqlError(15007, 16, string.Format("'{0}' is not a valid login or you do not have permission.", name));
						if (!string.Equals(name, s.Login, StringComparison.OrdinalIgnoreCase)) Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						else if (!Server.Catalog.CheckPassword(l, S(args, 0, "@old"))) throw new SqlError(15151, 16, "Cannot alter the login '" + name + "', because it does not exist or you do not have permission.");
						Server.Catalog.SetPassword(l, S(args, 1, "@new") ?? "");
						Server.Catalog.SaveLogin(l);
						return 0;
					}
				case "sp_defaultdb": {
						Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
						var l = Server.Catalog.FindLogin(S(args, 0, "@loginame"));
						if (l == null) throw new SqlError(15007, 16, string.Format("'{0}' is not a valid login or you do not have permission.", S(args, 0, "@loginame")));
						l.DefaultDb = S(args, 1, "@defdb");
						Server.Catalog.SaveLogin(l);
						return 0;
					}
				case "sp_addsrvrolemember":
				case "sp_dropsrvrolemember":
					Require(s, "securityadmin", 15247, "User does not have permission to perform this action.");
					Server.Catalog.SetServerRole(S(args, 0, "@loginame"), S(args, 1, "@rolename"), proc.ToLowerInvariant() == "sp_addsrvrolemember");
					return 0;
				case "sp_grantdbaccess": {
						string login = S(args, 0, "@loginame");
						AddPrincipal(s, S(args, 1, "@name_in_db") ?? login, login.Contains("\\") ? "U" : "S", login);
						return 0;
					}
				case "sp_adduser": {
						string login = S(args, 0, "@loginame");
						string user = S(args, 1, "@name_in_db") ?? login;
						AddPrincipal(s, user, login.Contains("\\") ? "U" : "S", login);
						string group = S(args, 2, "@grpname");
						if (group != null) RoleMember(s, group, user, true);
						return 0;
					}
				case "sp_revokedbaccess":
				case "sp_dropuser":
					DropPrincipal(s, S(args, 0, "@name_in_db"), false);
					return 0;
				case "sp_addrole":
					AddPrincipal(s, S(args, 0, "@rolename"), "R", null);
					return 0;
				case "sp_droprole":
					DropPrincipal(s, S(args, 0, "@rolename"), true);
					return 0;
				case "sp_addrolemember":
				case "sp_droprolemember":
					RoleMember(s, S(args, 0, "@rolename"), S(args, 1, "@membername"), proc.ToLowerInvariant() == "sp_addrolemember");
					return 0;
				case "sp_changedbowner":
					ChangeOwner(s, s.Database, S(args, 0, "@loginame"));
					return 0;
				case "sp_who": {
						var rs = new ResultSet();
						foreach (var c in new[] { "spid", "ecid", "status", "loginame", "hostname", "blk", "dbname", "cmd", "request_id" }) {
							rs.Columns.Add(new Column(c, c == "spid" || c == "ecid" || c == "blk" ? SqlType.SmallInt : c == "request_id" ? SqlType.Int : SqlType.NVarChar(128)));
						}
						foreach (var x in Server.Sessions) {
							// blk is always '0', and ecid and request_id are 0, so blocking
							// between sessions is never shown, whereas SQL Server reports the
							// blocking session id.
							rs.Rows.Add(new object[] { (long)x.Spid, 0L, x.Status, x.Login, x.HostName, "0", x.Database, x.Command, 0L });
						}
						s.SendResult(rs, sc.InProc);
						return 0;
					}
				case "sp_databases": {
						var rs = new ResultSet();
						rs.Columns.Add(new Column("DATABASE_NAME", SqlType.NVarChar(128)));
						rs.Columns.Add(new Column("DATABASE_SIZE", SqlType.Int));
						rs.Columns.Add(new Column("REMARKS", SqlType.NVarChar(254)));
						foreach (var d in Server.Catalog.Databases) {
							rs.Rows.Add(new object[] { d.Name, File.Exists(d.DataFile) ? new FileInfo(d.DataFile).Length / 1024 : 0L, null });
						}
						s.SendResult(rs, sc.InProc);
						return 0;
					}
				default:
					return Trace.Proc(proc.ToLowerInvariant(), args, (pos, name) => A(args, pos, name), PathArg);
			}
		}

		#endregion
	}
}
