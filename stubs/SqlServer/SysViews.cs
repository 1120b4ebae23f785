// Замена MS SQL Server (stubs/SqlServer): системные представления (sysdatabases, sys.databases,
// sysprocesses, sysfiles, syslogins, sysusers, sysobjects, INFORMATION_SCHEMA.TABLES/COLUMNS...).
// Каждое вычисляется из каталога, сеансов и схем баз и кладётся во временную таблицу сеанса,
// к которой обращается переведённый запрос.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	/// <summary>
	/// Builds each supported catalog view on demand. Materialize finds the target database and
	/// calls Build: it uses the session's own connection when that database is current, and
	/// otherwise opens a connection to the database file. It then drops and refills a session temp
	/// table named from the view and the database id, and returns that name for the translated
	/// query to read. Build and its helpers take rows from the shared server catalog, the live
	/// session list and the database's sqlite_master and __procedures tables, so every call builds
	/// a fresh snapshot.
	/// </summary>
	sealed class SysViews
	{
		static readonly HashSet<string> Names = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
			"sysdatabases", "sys.databases", "sysprocesses", "sys.dm_exec_sessions", "sysfiles", "sys.database_files", "sysaltfiles", "sys.master_files",
			"syslogins", "sys.server_principals", "sys.sql_logins", "sys.server_role_members", "sysusers", "sys.database_principals",
			"sys.database_role_members", "sysmembers", "sysobjects", "sys.objects", "sys.tables", "sys.procedures", "sys.views",
			"INFORMATION_SCHEMA.TABLES", "INFORMATION_SCHEMA.COLUMNS", "INFORMATION_SCHEMA.ROUTINES"
		};

		readonly Session s;

		public SysViews(Session session)
		{
			s = session;
		}

		static string Norm(string name)
		{
			return name.StartsWith("sys.sys", StringComparison.OrdinalIgnoreCase) ? name.Substring(4) : name;
		}

		public static bool Known(string name)
		{
			return Names.Contains(Norm(name));
		}

		/// <summary>Заполняет временную таблицу представления и возвращает её имя.</summary>
		public string Materialize(string view, string dbName)
		{
			view = Norm(view).ToLowerInvariant();
			var db = Server.Catalog.Find(dbName);
			if (db == null) throw new SqlError(208, 16, string.Format("Invalid object name '{0}.{1}'.", dbName, view));
			string table = "sys$" + view + "$" + db.Id;
			ResultSet rs;
			if (string.Equals(db.Name, s.Database, StringComparison.OrdinalIgnoreCase)) rs = Build(view, db, s.Connection);
			else {
				if (db.State != "ONLINE" && (view.Contains("files") || view.Contains("user") || view.Contains("princ") || view.Contains("object") || view.StartsWith("information"))) {
					throw new SqlError(927, 14, string.Format("Database '{0}' cannot be opened. It is in the middle of a restore.", db.Name));
				}
				using (var c = Admin.Open(db.DataFile)) rs = Build(view, db, c);
			}
			s.Sqlite("DROP TABLE IF EXISTS temp." + Session.Quote(table));
			s.CreateTable(table, rs, true);
			return table;
		}

		/// <summary>fn_trace_gettable: события файла трассировки во временной таблице сеанса.</summary>
		public string TraceTable(string file)
		{
			s.Sqlite("DROP TABLE IF EXISTS temp.\"sys$fn_trace_gettable\"");
			s.CreateTable("sys$fn_trace_gettable", Trace.Table(file), true);
			return "sys$fn_trace_gettable";
		}

		static ResultSet Make(params object[] cols)
		{
			var rs = new ResultSet();
			for (int i = 0; i < cols.Length; i += 2) rs.Columns.Add(new Column((string)cols[i], SqlType.Parse((string)cols[i + 1])));
			return rs;
		}

		public static int Hash(string name)
		{
			// Object ids here are an FNV-1a hash of the upper-cased name, not numbers stored per
			// object as in SQL Server. The same name therefore gets the same id in every database
			// and on every run.
			uint h = 2166136261;
			foreach (char c in name.ToUpperInvariant()) h = (h ^ c) * 16777619;
			return (int)(h & 0x7FFFFFFF);
		}

		static long Pages(string file)
		{
			return File.Exists(file) ? Math.Max(1, (new FileInfo(file).Length + 8191) / 8192) : 0;
		}

		ResultSet Build(string view, DbInfo db, SqliteConnection c)
		{
			var cat = Server.Catalog;
			switch (view) {
				case "sysdatabases": {
						var rs = Make("name", "nvarchar(128)", "dbid", "smallint", "sid", "varbinary(85)", "mode", "smallint", "status", "int", "status2", "int",
							"crdate", "datetime", "reserved", "datetime", "category", "int", "cmptlevel", "tinyint", "filename", "nvarchar(260)", "version", "smallint");
						foreach (var d in cat.Databases) {
							long status = (d.Recovery == "SIMPLE" ? 8 : 0) | (d.State == "RESTORING" ? 32 : 0) | 65536;
							// cmptlevel is fixed at 110 and version at 706 for every database,
							// whereas SQL Server reports each database's own level and version.
							rs.Rows.Add(new object[] { d.Name, (long)d.Id, cat.LoginSid(d.Owner), 0L, status, 1090520064L, d.Created, d.Created, 0L, 110L, d.DataFile, 706L });
						}
						return rs;
					}
				case "sys.databases": {
						var rs = Make("name", "nvarchar(128)", "database_id", "int", "source_database_id", "int", "owner_sid", "varbinary(85)", "create_date", "datetime",
							"compatibility_level", "tinyint", "collation_name", "nvarchar(128)", "user_access", "tinyint", "user_access_desc", "nvarchar(60)",
							"is_read_only", "bit", "is_auto_close_on", "bit", "is_auto_shrink_on", "bit", "state", "tinyint", "state_desc", "nvarchar(60)",
							"is_in_standby", "bit", "recovery_model", "tinyint", "recovery_model_desc", "nvarchar(60)", "is_fulltext_enabled", "bit");
						foreach (var d in cat.Databases) {
							int rm = d.Recovery == "FULL" ? 1 : d.Recovery == "BULK_LOGGED" ? 2 : 3;
							// Collation, MULTI_USER access and is_read_only false are fixed for
							// every database. state is 0 for ONLINE and 1 for any other state,
							// whereas SQL Server uses distinct codes for its other states, such as
							// 6 for OFFLINE.
							rs.Rows.Add(new object[] { d.Name, (long)d.Id, null, cat.LoginSid(d.Owner), d.Created, 110L, "Cyrillic_General_CI_AS", 0L, "MULTI_USER",
								false, false, false, d.State == "ONLINE" ? 0L : 1L, d.State, false, (long)rm, d.Recovery, false });
						}
						return rs;
					}
				case "sysprocesses":
				case "sys.dm_exec_sessions": {
						var rs = Make("spid", "smallint", "kpid", "smallint", "blocked", "smallint", "waittime", "bigint", "dbid", "smallint", "uid", "smallint",
							"cpu", "int", "physical_io", "bigint", "memusage", "int", "login_time", "datetime", "last_batch", "datetime", "ecid", "smallint",
							"open_tran", "smallint", "status", "nchar(30)", "sid", "varbinary(86)", "hostname", "nchar(128)", "program_name", "nchar(128)",
							"hostprocess", "nchar(10)", "cmd", "nchar(16)", "nt_domain", "nchar(128)", "nt_username", "nchar(128)", "net_address", "nchar(12)",
							"net_library", "nchar(12)", "loginame", "nchar(128)", "session_id", "smallint", "login_name", "nvarchar(128)", "host_name", "nvarchar(128)",
							"database_id", "smallint");
						foreach (var x in Server.Sessions) {
							var d = x.Database == null ? null : cat.Find(x.Database);
							long dbid = d == null ? 0 : d.Id;
							// blocked, waittime, cpu, physical_io and memusage are always 0, uid
							// is always 1 and net_library is always TCP/IP, while SQL Server
							// reports live per-session values.
							rs.Rows.Add(new object[] { (long)x.Spid, 0L, 0L, 0L, dbid, 1L, 0L, 0L, 0L, x.LoginTime, x.LastBatch, 0L, (long)x.TranCount, x.Status,
								cat.LoginSid(x.Login), x.HostName, x.AppName, x.HostPid.ToString(), x.Command, x.NtDomain, x.NtUser, x.ClientAddress, "TCP/IP",
								x.Login, (long)x.Spid, x.Login, x.HostName, dbid });
						}
						return rs;
					}
				case "sysfiles":
				case "sys.database_files": {
						var info = Admin.Info(c);
						string dn = info.ContainsKey("data_name") ? info["data_name"] : db.Name, ln = info.ContainsKey("log_name") ? info["log_name"] : db.Name + "_log";
						if (view == "sysfiles") {
							var rs = Make("fileid", "smallint", "groupid", "smallint", "size", "int", "maxsize", "int", "growth", "int", "status", "int", "perf", "int",
								"name", "nchar(128)", "filename", "nchar(260)");
							rs.Rows.Add(new object[] { 1L, 1L, Pages(db.DataFile), -1L, 128L, 2L, 0L, dn, db.DataFile });
							rs.Rows.Add(new object[] { 2L, 0L, Pages(db.LogFile), 268435456L, 10L, 0x42L, 0L, ln, db.LogFile });
							return rs;
						}
						var r2 = Make("file_id", "int", "type", "tinyint", "type_desc", "nvarchar(60)", "data_space_id", "int", "name", "nvarchar(128)",
							"physical_name", "nvarchar(260)", "state", "tinyint", "state_desc", "nvarchar(60)", "size", "int", "max_size", "int", "growth", "int");
						r2.Rows.Add(new object[] { 1L, 0L, "ROWS", 1L, dn, db.DataFile, 0L, "ONLINE", Pages(db.DataFile), -1L, 128L });
						r2.Rows.Add(new object[] { 2L, 1L, "LOG", 0L, ln, db.LogFile, 0L, "ONLINE", Pages(db.LogFile), 268435456L, 10L });
						return r2;
					}
				case "sysaltfiles":
				case "sys.master_files": {
						var rs = Make("dbid", "smallint", "database_id", "int", "fileid", "smallint", "file_id", "int", "type", "tinyint", "name", "nvarchar(128)",
							"filename", "nvarchar(260)", "physical_name", "nvarchar(260)", "size", "int");
						foreach (var d in cat.Databases) {
							rs.Rows.Add(new object[] { (long)d.Id, (long)d.Id, 1L, 1L, 0L, Path.GetFileNameWithoutExtension(d.DataFile), d.DataFile, d.DataFile, Pages(d.DataFile) });
							rs.Rows.Add(new object[] { (long)d.Id, (long)d.Id, 2L, 2L, 1L, Path.GetFileNameWithoutExtension(d.LogFile), d.LogFile, d.LogFile, Pages(d.LogFile) });
						}
						return rs;
					}
				case "syslogins":
				case "sys.server_principals":
				case "sys.sql_logins": {
						if (view == "syslogins") {
							var rs = Make("sid", "varbinary(85)", "status", "smallint", "createdate", "datetime", "updatedate", "datetime", "name", "nvarchar(128)",
								"dbname", "nvarchar(128)", "language", "nvarchar(128)", "denylogin", "int", "hasaccess", "int", "isntname", "int", "isntgroup", "int",
								"isntuser", "int", "sysadmin", "int", "securityadmin", "int", "serveradmin", "int", "setupadmin", "int", "processadmin", "int",
								"diskadmin", "int", "dbcreator", "int", "bulkadmin", "int", "loginname", "nvarchar(128)");
							foreach (var l in cat.Logins) {
								var row = new List<object> { l.Sid, 9L, l.Created, l.Created, l.Name, l.DefaultDb, "us_english", l.Disabled ? 1L : 0L, l.Disabled ? 0L : 1L,
									l.IsWindows ? 1L : 0L, 0L, l.IsWindows ? 1L : 0L };
								row.AddRange(Catalog.ServerRoles.Select(r => (object)(cat.RoleMembers.Any(m => m.Key == r && string.Equals(m.Value, l.Name, StringComparison.OrdinalIgnoreCase)) ? 1L : 0L)));
								row.Add(l.Name);
								rs.Rows.Add(row.ToArray());
							}
							return rs;
						}
						var r2 = Make("name", "nvarchar(128)", "principal_id", "int", "sid", "varbinary(85)", "type", "char(1)", "type_desc", "nvarchar(60)",
							"is_disabled", "bit", "create_date", "datetime", "modify_date", "datetime", "default_database_name", "nvarchar(128)", "default_language_name", "nvarchar(128)");
						foreach (var l in cat.Logins.Where(x => view != "sys.sql_logins" || !x.IsWindows)) {
							r2.Rows.Add(new object[] { l.Name, (long)l.Id, l.Sid, l.Type, l.IsWindows ? "WINDOWS_LOGIN" : "SQL_LOGIN", l.Disabled, l.Created, l.Created, l.DefaultDb, "us_english" });
						}
						if (view == "sys.server_principals") {
							r2.Rows.Add(new object[] { "public", 2L, new byte[] { 2 }, "R", "SERVER_ROLE", false, DateTime.Today, DateTime.Today, null, null });
							for (int i = 0; i < Catalog.ServerRoles.Length; i++) {
								r2.Rows.Add(new object[] { Catalog.ServerRoles[i], (long)(3 + i), new byte[] { (byte)(3 + i) }, "R", "SERVER_ROLE", false, DateTime.Today, DateTime.Today, null, null });
							}
						}
						return r2;
					}
				case "sys.server_role_members": {
						var rs = Make("role_principal_id", "int", "member_principal_id", "int");
						foreach (var m in cat.RoleMembers) {
							var l = cat.FindLogin(m.Value);
							if (l != null) rs.Rows.Add(new object[] { (long)(3 + Array.IndexOf(Catalog.ServerRoles, m.Key)), (long)l.Id });
						}
						return rs;
					}
				case "sysusers":
				case "sys.database_principals":
				case "sys.database_role_members":
				case "sysmembers":
					return Principals(view, db, c);
				case "sysobjects":
				case "sys.objects":
				case "sys.tables":
				case "sys.procedures":
				case "sys.views":
					return Objects(view, c);
				case "information_schema.tables": {
						var rs = Make("TABLE_CATALOG", "nvarchar(128)", "TABLE_SCHEMA", "nvarchar(128)", "TABLE_NAME", "nvarchar(128)", "TABLE_TYPE", "varchar(10)");
						// Every object is listed under schema dbo, while SQL Server gives each
						// object its own schema.
						foreach (var o in UserObjects(c).Where(o => o.Value != "P")) rs.Rows.Add(new object[] { db.Name, "dbo", o.Key, o.Value == "V" ? "VIEW" : "BASE TABLE" });
						return rs;
					}
				case "information_schema.columns":
					return Columns(db, c);
				case "information_schema.routines": {
						var rs = Make("ROUTINE_CATALOG", "nvarchar(128)", "ROUTINE_SCHEMA", "nvarchar(128)", "ROUTINE_NAME", "nvarchar(128)", "ROUTINE_TYPE", "nvarchar(20)",
							"ROUTINE_DEFINITION", "nvarchar(4000)", "CREATED", "datetime");
						foreach (var p in Procedures(c)) rs.Rows.Add(new object[] { db.Name, "dbo", p.Item1, "PROCEDURE", p.Item2.Length > 4000 ? p.Item2.Substring(0, 4000) : p.Item2, p.Item3 });
						return rs;
					}
				default:
					throw new SqlError(208, 16, string.Format("Invalid object name '{0}'.", view));
			}
		}

		ResultSet Principals(string view, DbInfo db, SqliteConnection c)
		{
			var cat = Server.Catalog;
			var list = new List<Tuple<string, long, string, string>> {
				Tuple.Create("public", 0L, "R", (string)null), Tuple.Create("dbo", 1L, "U", db.Owner), Tuple.Create("guest", 2L, "S", (string)null)
			};
			string[] fixedRoles = { "db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin", "db_backupoperator", "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter" };
			for (int i = 0; i < fixedRoles.Length; i++) list.Add(Tuple.Create(fixedRoles[i], 16384L + i, "R", (string)null));
			foreach (var p in Admin.Principals(c)) list.Add(Tuple.Create(p.Name, (long)p.Id, p.Type, p.Login));
			if (view == "sysmembers" || view == "sys.database_role_members") {
				var rs = view == "sysmembers" ? Make("memberuid", "smallint", "groupuid", "smallint") : Make("role_principal_id", "int", "member_principal_id", "int");
				foreach (var m in Admin.RoleMembers(c)) {
					var role = list.FirstOrDefault(x => string.Equals(x.Item1, m.Key, StringComparison.OrdinalIgnoreCase));
					var member = list.FirstOrDefault(x => string.Equals(x.Item1, m.Value, StringComparison.OrdinalIgnoreCase));
					if (role != null && member != null) {
						rs.Rows.Add(view == "sysmembers" ? new object[] { member.Item2, role.Item2 } : new object[] { role.Item2, member.Item2 });
					}
				}
				if (view == "sys.database_role_members") rs.Rows.Add(new object[] { 16384L, 1L });
				return rs;
			}
			if (view == "sysusers") {
				var rs = Make("uid", "smallint", "status", "smallint", "name", "nvarchar(128)", "sid", "varbinary(85)", "createdate", "datetime", "updatedate", "datetime",
					"gid", "smallint", "hasdbaccess", "int", "islogin", "int", "isntname", "int", "isntgroup", "int", "isntuser", "int", "issqluser", "int",
					"isaliased", "int", "issqlrole", "int", "isapprole", "int");
				foreach (var p in list) {
					var l = p.Item4 == null ? null : cat.FindLogin(p.Item4);
					bool role = p.Item3 == "R", nt = l != null && l.IsWindows;
					rs.Rows.Add(new object[] { p.Item2, role ? 0L : 2L, p.Item1, l == null ? null : l.Sid, db.Created, db.Created, role ? p.Item2 : 0L,
						role || p.Item1 == "guest" ? 0L : 1L, l != null ? 1L : 0L, nt ? 1L : 0L, 0L, nt ? 1L : 0L, !role && !nt ? 1L : 0L, 0L, role ? 1L : 0L, 0L });
				}
				return rs;
			}
			var r2 = Make("name", "nvarchar(128)", "principal_id", "int", "type", "char(1)", "type_desc", "nvarchar(60)", "default_schema_name", "nvarchar(128)",
				"create_date", "datetime", "modify_date", "datetime", "owning_principal_id", "int", "sid", "varbinary(85)", "is_fixed_role", "bit");
			foreach (var p in list) {
				var l = p.Item4 == null ? null : cat.FindLogin(p.Item4);
				string desc = p.Item3 == "R" ? "DATABASE_ROLE" : p.Item3 == "U" && (l == null || l.IsWindows) && p.Item1 != "dbo" ? "WINDOWS_USER" : "SQL_USER";
				r2.Rows.Add(new object[] { p.Item1, p.Item2, p.Item3, desc, p.Item3 == "R" ? null : "dbo", db.Created, db.Created, p.Item3 == "R" ? (object)1L : null,
					l == null ? null : l.Sid, p.Item2 >= 16384 && p.Item2 < 16400 });
			}
			return r2;
		}

		static List<KeyValuePair<string, string>> UserObjects(SqliteConnection c)
		{
			var list = new List<KeyValuePair<string, string>>();
			using (var cmd = new SqliteCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\\_\\_%' ESCAPE '\\' ORDER BY name", c))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) list.Add(new KeyValuePair<string, string>(r.GetString(0), r.GetString(1) == "view" ? "V" : "U"));
			}
			foreach (var p in Procedures(c)) list.Add(new KeyValuePair<string, string>(p.Item1, "P"));
			return list;
		}

		static List<Tuple<string, string, DateTime>> Procedures(SqliteConnection c)
		{
			var list = new List<Tuple<string, string, DateTime>>();
			try {
				using (var cmd = new SqliteCommand("SELECT name, definition, create_date FROM __procedures ORDER BY name", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) {
						DateTime d;
						Values.TryParseDate(Convert.ToString(r.GetValue(2)), out d);
						list.Add(Tuple.Create(r.GetString(0), r.GetString(1), d));
					}
				}
			}
			catch (SqliteException) {
			}
			return list;
		}

		static ResultSet Objects(string view, SqliteConnection c)
		{
			var objs = UserObjects(c).Where(o => view == "sysobjects" || view == "sys.objects" || (view == "sys.tables" ? o.Value == "U" : view == "sys.views" ? o.Value == "V" : o.Value == "P"));
			if (view == "sysobjects") {
				var rs = Make("name", "nvarchar(128)", "id", "int", "xtype", "char(2)", "uid", "smallint", "parent_obj", "int", "crdate", "datetime", "type", "char(2)", "category", "int");
				// crdate is always today's date, unlike SQL Server, which keeps each object's
				// creation time.
				foreach (var o in objs) rs.Rows.Add(new object[] { o.Key, (long)Hash(o.Key), o.Value, 1L, 0L, DateTime.Today, o.Value, 0L });
				return rs;
			}
			var r2 = Make("name", "nvarchar(128)", "object_id", "int", "principal_id", "int", "schema_id", "int", "parent_object_id", "int", "type", "char(2)",
				"type_desc", "nvarchar(60)", "create_date", "datetime", "modify_date", "datetime", "is_ms_shipped", "bit");
			foreach (var o in objs) {
				string desc = o.Value == "U" ? "USER_TABLE" : o.Value == "V" ? "VIEW" : "SQL_STORED_PROCEDURE";
				// create_date and modify_date are today's date for every object, not stored times
				// as in SQL Server.
				r2.Rows.Add(new object[] { o.Key, (long)Hash(o.Key), null, 1L, 0L, o.Value, desc, DateTime.Today, DateTime.Today, false });
			}
			return r2;
		}

		static ResultSet Columns(DbInfo db, SqliteConnection c)
		{
			var rs = Make("TABLE_CATALOG", "nvarchar(128)", "TABLE_SCHEMA", "nvarchar(128)", "TABLE_NAME", "nvarchar(128)", "COLUMN_NAME", "nvarchar(128)",
				"ORDINAL_POSITION", "int", "COLUMN_DEFAULT", "nvarchar(4000)", "IS_NULLABLE", "varchar(3)", "DATA_TYPE", "nvarchar(128)",
				"CHARACTER_MAXIMUM_LENGTH", "int", "CHARACTER_OCTET_LENGTH", "int", "NUMERIC_PRECISION", "tinyint", "NUMERIC_SCALE", "int",
				"DATETIME_PRECISION", "smallint", "COLLATION_NAME", "nvarchar(128)");
			foreach (var o in UserObjects(c).Where(x => x.Value != "P")) {
				using (var cmd = new SqliteCommand("PRAGMA table_info(" + Session.Quote(o.Key) + ")", c))
				using (var r = cmd.ExecuteReader()) {
					while (r.Read()) {
						string decl = r.IsDBNull(2) ? "" : r.GetString(2);
						var t = SqlType.Parse(decl) ?? SqlType.NVarCharMax;
						string baseName = decl.Split('(')[0].Trim().ToLowerInvariant();
						if (baseName == "integer") baseName = "int";
						if (baseName.Length == 0) baseName = "sql_variant";
						bool isText = t.IsText, isBin = t.Kind == SqlKind.Binary;
						object maxLen = isText || isBin ? (object)(long)(t.Max ? -1 : t.Length) : null;
						object octets = maxLen == null ? null : (object)((long)maxLen < 0 ? -1L : (long)maxLen * (baseName.StartsWith("n") ? 2 : 1));
						object prec = null, scale = null;
						if (t.IsInteger && t.Kind != SqlKind.Bit) prec = (long)(t.Kind == SqlKind.TinyInt ? 3 : t.Kind == SqlKind.SmallInt ? 5 : t.Kind == SqlKind.Int ? 10 : 19);
						if (t.IsInteger && t.Kind != SqlKind.Bit) scale = 0L;
						if (t.Kind == SqlKind.Decimal) { prec = (long)t.Precision; scale = (long)t.Scale; }
						if (t.Kind == SqlKind.Money) { prec = 19L; scale = 4L; }
						if (t.Kind == SqlKind.Float) prec = 53L;
						// DATETIME_PRECISION is 3 for every date type and COLLATION_NAME is always
						// Cyrillic_General_CI_AS. SQL Server reports each type's own
						// fractional-second precision and the column's actual collation.
						rs.Rows.Add(new object[] { db.Name, "dbo", o.Key, r.GetString(1), Convert.ToInt64(r.GetValue(0)) + 1, r.IsDBNull(4) ? null : "(" + r.GetValue(4) + ")",
							Convert.ToInt64(r.GetValue(3)) != 0 || Convert.ToInt64(r.GetValue(5)) != 0 ? "NO" : "YES", baseName, maxLen, octets, prec, scale,
							t.IsDate ? (object)3L : null, isText ? "Cyrillic_General_CI_AS" : null });
					}
				}
			}
			return rs;
		}
	}
}
