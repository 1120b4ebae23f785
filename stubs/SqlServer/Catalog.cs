// Замена MS SQL Server (stubs/SqlServer): база master — список баз с их файлами, владельцами,
// моделью восстановления и цепочкой LSN резервных копий; имена входа и серверные роли.
// Хранится в файле master.mdf (SQLite) в папке данных.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	sealed class DbInfo
	{
		public string Name, DataFile, LogFile, Owner, Recovery = "FULL", State = "ONLINE";
		public int Id;
		public DateTime Created;
		public long Lsn = 10000000000001000;  // текущая точка журнала (растёт с каждой копией; номера одной длины, как у SQL Server)
		public long? ChainLsn;         // начало следующей копии журнала; null — полной копии ещё нет
		public bool IsSystem { get { return Id <= 4; } }
	}

	sealed class LoginInfo
	{
		public string Name, Type, Hash, Salt, DefaultDb;
		public byte[] Sid;
		public DateTime Created;
		public bool Disabled;
		public int Id;
		public bool IsWindows { get { return Type == "U"; } }
	}

	sealed class Catalog
	{
		public static readonly string[] ServerRoles = { "sysadmin", "securityadmin", "serveradmin", "setupadmin", "processadmin", "diskadmin", "dbcreator", "bulkadmin" };

		readonly object sync = new object();
		readonly SqliteConnection master;
		readonly List<DbInfo> databases = new List<DbInfo>();
		readonly List<LoginInfo> logins = new List<LoginInfo>();
		readonly List<KeyValuePair<string, string>> roleMembers = new List<KeyValuePair<string, string>>();
		public readonly string DataDir;

		public Catalog(string dataDir)
		{
			DataDir = dataDir;
			Directory.CreateDirectory(dataDir);
			master = Admin.Open(MasterFile);
			Exec(@"CREATE TABLE IF NOT EXISTS __databases(name TEXT PRIMARY KEY, id INTEGER, data_file TEXT, log_file TEXT, owner TEXT,
					recovery TEXT, state TEXT, create_date TEXT, lsn INTEGER, chain_lsn INTEGER);
				CREATE TABLE IF NOT EXISTS __logins(name TEXT PRIMARY KEY, id INTEGER, type TEXT, hash TEXT, salt TEXT, default_db TEXT,
					sid BLOB, create_date TEXT, disabled INTEGER);
				CREATE TABLE IF NOT EXISTS __server_role_members(role TEXT, login TEXT);");
			using (var cmd = new SqliteCommand("SELECT name, id, data_file, log_file, owner, recovery, state, create_date, lsn, chain_lsn FROM __databases", master))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) {
					databases.Add(new DbInfo {
						Name = r.GetString(0), Id = Convert.ToInt32(r.GetValue(1)), DataFile = r.GetString(2), LogFile = r.GetString(3),
						Owner = r.GetString(4), Recovery = r.GetString(5), State = r.GetString(6), Created = Date(r.GetValue(7)),
						Lsn = Convert.ToInt64(r.GetValue(8)), ChainLsn = r.IsDBNull(9) ? (long?)null : Convert.ToInt64(r.GetValue(9))
					});
				}
			}
			using (var cmd = new SqliteCommand("SELECT name, id, type, hash, salt, default_db, sid, create_date, disabled FROM __logins", master))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) {
					logins.Add(new LoginInfo {
						Name = r.GetString(0), Id = Convert.ToInt32(r.GetValue(1)), Type = r.GetString(2), Hash = r.IsDBNull(3) ? null : r.GetString(3),
						Salt = r.IsDBNull(4) ? null : r.GetString(4), DefaultDb = r.GetString(5), Sid = (byte[])r.GetValue(6),
						Created = Date(r.GetValue(7)), Disabled = Convert.ToInt64(r.GetValue(8)) != 0
					});
				}
			}
			using (var cmd = new SqliteCommand("SELECT role, login FROM __server_role_members", master))
			using (var r = cmd.ExecuteReader()) {
				while (r.Read()) roleMembers.Add(new KeyValuePair<string, string>(r.GetString(0), r.GetString(1)));
			}
		}

		public string MasterFile { get { return Path.Combine(DataDir, "master.mdf"); } }

		static DateTime Date(object v)
		{
			DateTime d;
			return v is DateTime ? (DateTime)v : Values.TryParseDate(Convert.ToString(v), out d) ? d : DateTime.Now;
		}

		void Exec(string sql, params object[] args)
		{
			using (var cmd = new SqliteCommand(sql, master)) {
				for (int i = 0; i < args.Length; i++) cmd.Parameters.Add(new SqliteParameter("@" + i, Values.ToSqlite(args[i])));
				cmd.ExecuteNonQuery();
			}
		}

		#region Базы

		public List<DbInfo> Databases
		{
			get { lock (sync) return databases.OrderBy(d => d.Id).ToList(); }
		}

		public DbInfo Find(string name)
		{
			lock (sync) return databases.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
		}

		public DbInfo FindById(int id)
		{
			lock (sync) return databases.FirstOrDefault(d => d.Id == id);
		}

		public DbInfo FindByFile(string file)
		{
			string full = Path.GetFullPath(file);
			lock (sync) return databases.FirstOrDefault(d => Path.GetFullPath(d.DataFile) == full || Path.GetFullPath(d.LogFile) == full);
		}

		public int? DatabaseId(string name)
		{
			var d = Find(name);
			return d == null ? (int?)null : d.Id;
		}

		public DbInfo Add(string name, string dataFile, string logFile, string owner, string recovery, int id = 0)
		{
			lock (sync) {
				if (Find(name) != null) throw new SqlError(1801, 16, string.Format("Database '{0}' already exists. Choose a different database name.", name));
				var d = new DbInfo {
					Name = name, Id = id > 0 ? id : Math.Max(4, databases.Count == 0 ? 0 : databases.Max(x => x.Id)) + 1,
					DataFile = Path.GetFullPath(dataFile), LogFile = Path.GetFullPath(logFile), Owner = owner, Recovery = recovery, Created = DateTime.Now
				};
				databases.Add(d);
				Save(d);
				return d;
			}
		}

		public void Save(DbInfo d)
		{
			lock (sync) {
				Exec("DELETE FROM __databases WHERE id = @0", d.Id);
				Exec("INSERT INTO __databases VALUES(@0, @1, @2, @3, @4, @5, @6, @7, @8, @9)",
					d.Name, d.Id, d.DataFile, d.LogFile, d.Owner, d.Recovery, d.State, d.Created, d.Lsn, d.ChainLsn);
			}
		}

		public void Remove(DbInfo d)
		{
			lock (sync) {
				databases.Remove(d);
				Exec("DELETE FROM __databases WHERE id = @0", d.Id);
			}
		}

		public object DatabaseProperty(string db, string property)
		{
			var d = Find(db);
			if (d == null) return null;
			switch (property.ToLowerInvariant()) {
				case "recovery": return d.Recovery;
				case "status": return d.State;
				// Collation, updateability and user access are fixed answers for every database
				// here, whereas SQL Server reports each database's own settings; the version is
				// likewise a constant.
				case "collation": return "Cyrillic_General_CI_AS";
				case "updateability": return "READ_WRITE";
				case "useraccess": return "MULTI_USER";
				case "version": return 706;
				default: return null;
			}
		}

		#endregion

		#region Имена входа и роли

		public List<LoginInfo> Logins
		{
			get { lock (sync) return logins.OrderBy(l => l.Id).ToList(); }
		}

		public LoginInfo FindLogin(string name)
		{
			lock (sync) return logins.FirstOrDefault(l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));
		}

		public LoginInfo FindLoginBySid(byte[] sid)
		{
			lock (sync) return logins.FirstOrDefault(l => l.Sid.SequenceEqual(sid));
		}

		public byte[] LoginSid(string name)
		{
			var l = FindLogin(name);
			return l == null ? null : l.Sid;
		}

		public LoginInfo AddLogin(string name, string type, string password, string defaultDb, byte[] sid = null)
		{
			lock (sync) {
				if (FindLogin(name) != null) throw new SqlError(15025, 16, string.Format("The server principal '{0}' already exists.", name));
				// A Windows login is only checked for a backslash in its name, and its SID is
				// computed from the upper-cased name. SQL Server instead looks the account up in
				// Windows and takes its SID from there.
				if (type == "U" && name.IndexOf('\\') < 0) throw new SqlError(15401, 16, string.Format("Windows NT user or group '{0}' not found. Check the name again.", name));
				var l = new LoginInfo {
					Name = name, Type = type, DefaultDb = defaultDb ?? "master", Created = DateTime.Now,
					Id = logins.Count == 0 ? 256 : logins.Max(x => x.Id) + 1,
					Sid = sid ?? (type == "U" ? MD5.Create().ComputeHash(Encoding.Unicode.GetBytes(name.ToUpperInvariant())) : Guid.NewGuid().ToByteArray())
				};
				if (type == "S") SetPassword(l, password ?? "");
				logins.Add(l);
				SaveLogin(l);
				return l;
			}
		}

		public void SetPassword(LoginInfo l, string password)
		{
			var salt = new byte[8];
			using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(salt);
			l.Salt = Convert.ToBase64String(salt);
			l.Hash = Hash(l.Salt, password);
		}

		static string Hash(string salt, string password)
		{
			using (var sha = SHA256.Create()) {
				return Convert.ToBase64String(sha.ComputeHash(Encoding.Unicode.GetBytes(salt + password)));
			}
		}

		public bool CheckPassword(LoginInfo l, string password)
		{
			return l.Type == "S" && l.Hash == Hash(l.Salt, password ?? "");
		}

		public void SaveLogin(LoginInfo l)
		{
			lock (sync) {
				Exec("DELETE FROM __logins WHERE id = @0", l.Id);
				Exec("INSERT INTO __logins VALUES(@0, @1, @2, @3, @4, @5, @6, @7, @8)",
					l.Name, l.Id, l.Type, l.Hash, l.Salt, l.DefaultDb, l.Sid, l.Created, l.Disabled);
			}
		}

		public void DropLogin(LoginInfo l)
		{
			lock (sync) {
				logins.Remove(l);
				roleMembers.RemoveAll(m => string.Equals(m.Value, l.Name, StringComparison.OrdinalIgnoreCase));
				Exec("DELETE FROM __logins WHERE id = @0", l.Id);
				Exec("DELETE FROM __server_role_members WHERE login = @0", l.Name);
			}
		}

		public bool IsServerRoleMember(string login, string role)
		{
			// An unknown role name gives false here, whereas SQL Server answers NULL when asked
			// about a server role that is not valid.
			if (!ServerRoles.Contains(role, StringComparer.OrdinalIgnoreCase) && !string.Equals(role, "public", StringComparison.OrdinalIgnoreCase)) return false;
			if (string.Equals(role, "public", StringComparison.OrdinalIgnoreCase)) return true;
			lock (sync) {
				return roleMembers.Any(m => string.Equals(m.Value, login, StringComparison.OrdinalIgnoreCase) &&
					(string.Equals(m.Key, role, StringComparison.OrdinalIgnoreCase) || string.Equals(m.Key, "sysadmin", StringComparison.OrdinalIgnoreCase)));
			}
		}

		public List<KeyValuePair<string, string>> RoleMembers
		{
			get { lock (sync) return roleMembers.ToList(); }
		}

		public void SetServerRole(string login, string role, bool member)
		{
			var fixedRole = ServerRoles.FirstOrDefault(r => string.Equals(r, role, StringComparison.OrdinalIgnoreCase));
			// Only the fixed server roles can be granted here; SQL Server also accepts
			// user-defined server roles.
			if (fixedRole == null) throw new SqlError(15402, 16, "'" + role + "' is not a fixed server role.");
			role = fixedRole;
			var l = FindLogin(login);
			if (l == null) throw new SqlError(15151, 16, string.Format("Cannot alter the server role '{0}', because it does not exist or you do not have permission.", login));
			lock (sync) {
				roleMembers.RemoveAll(m => m.Key == role && string.Equals(m.Value, l.Name, StringComparison.OrdinalIgnoreCase));
				Exec("DELETE FROM __server_role_members WHERE role = @0 AND login = @1", role, l.Name);
				if (member) {
					roleMembers.Add(new KeyValuePair<string, string>(role, l.Name));
					Exec("INSERT INTO __server_role_members VALUES(@0, @1)", role, l.Name);
				}
			}
		}

		#endregion
	}
}
