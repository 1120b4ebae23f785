// Замена MS SQL Server (stubs/SqlServer): BACKUP DATABASE/LOG в файл копии и RESTORE из него.
// Файл копии — последовательность наборов: заголовок (ключ=значение) и снимок файла базы SQLite.
// Копия журнала тоже хранит снимок базы на момент копии; цепочка LSN проверяется как в SQL Server.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace GaldaTix.Stubs.SqlServer
{
	sealed class BackupSet
	{
		public readonly Dictionary<string, string> H = new Dictionary<string, string>();
		public byte[] Data;
		public int Position;

		public string this[string key]
		{
			get { string v; return H.TryGetValue(key, out v) ? v : null; }
			set { H[key] = value; }
		}

		public long Long(string key)
		{
			return long.Parse(this[key] ?? "0", CultureInfo.InvariantCulture);
		}

		public DateTime Date(string key)
		{
			DateTime d;
			return Values.TryParseDate(this[key] ?? "", out d) ? d : DateTime.MinValue;
		}
	}

	static partial class Admin
	{
		static readonly byte[] Magic = Encoding.ASCII.GetBytes("GTXBAK01");

		static List<BackupSet> ReadSets(string file)
		{
			if (!File.Exists(file)) throw new SqlError(3201, 16, string.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", file));
			var sets = new List<BackupSet>();
			using (var f = File.OpenRead(file))
			using (var r = new BinaryReader(f)) {
				var magic = r.ReadBytes(Magic.Length);
				if (!magic.SequenceEqual(Magic)) throw new SqlError(3241, 16, string.Format("The media family on device '{0}' is incorrectly formed. SQL Server cannot process this media family.", file));
				while (f.Position < f.Length) {
					var set = new BackupSet { Position = sets.Count + 1 };
					var header = Encoding.UTF8.GetString(r.ReadBytes(r.ReadInt32()));
					foreach (var line in header.Split('\n')) {
						int eq = line.IndexOf('=');
						if (eq > 0) set[line.Substring(0, eq)] = line.Substring(eq + 1);
					}
					set.Data = r.ReadBytes((int)r.ReadInt64());
					sets.Add(set);
				}
			}
			return sets;
		}

		static void WriteSet(string file, BackupSet set, bool init)
		{
			Directory.CreateDirectory(Path.GetDirectoryName(file));
			bool fresh = init || !File.Exists(file) || new FileInfo(file).Length == 0;
			if (!fresh) ReadSets(file);
			using (var f = new FileStream(file, fresh ? FileMode.Create : FileMode.Append))
			using (var w = new BinaryWriter(f)) {
				if (fresh) w.Write(Magic);
				var header = Encoding.UTF8.GetBytes(string.Join("\n", set.H.Select(kv => kv.Key + "=" + (kv.Value ?? "").Replace("\n", " "))));
				w.Write(header.Length);
				w.Write(header);
				w.Write((long)set.Data.Length);
				w.Write(set.Data);
			}
		}

		static void Stats(Session s, Dictionary<string, object> o)
		{
			object v;
			if (!o.TryGetValue("STATS", out v)) return;
			int step = v is bool ? 10 : Math.Max(1, Convert.ToInt32(v));
			for (int p = step; p < 100; p += step) s.Info(p + " percent processed.", 3211);
			s.Info("100 percent processed.", 3211);
		}

		static string Device(Session s, Scope sc, List<Token> t, int from, out int next)
		{
			// TO|FROM DISK = 'файл' [, DISK = ...]
			int eq = t.FindIndex(from, x => x.IsOp("="));
			int end = eq + 1;
			int depth = 0;
			while (end < t.Count && !(depth == 0 && (t[end].Is("WITH") || t[end].IsOp(",")))) {
				if (t[end].IsOp("(")) depth++;
				else if (t[end].IsOp(")")) depth--;
				end++;
			}
			next = end;
			while (next < t.Count && !t[next].Is("WITH")) next++;
			return PathArg(s.Eval(t.GetRange(eq + 1, end - eq - 1), sc));
		}

		static void Backup(Session s, List<Token> t, Scope sc)
		{
			bool log = t[1].Is("LOG");
			var db = Server.Catalog.Find(t[2].Value);
			if (db == null) throw new SqlError(911, 16, string.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", t[2].Value));
			using (var c = Open(db.DataFile)) {
				string user = UserFor(c, db, s.Login);
				if (user != "dbo" && !IsRoleMember(c, user, "db_backupoperator") && !IsRoleMember(c, user, "db_owner")) {
					throw new SqlError(262, 14, string.Format("BACKUP {0} permission denied in database '{1}'.", log ? "LOG" : "DATABASE", db.Name));
				}
			}
			if (db.State != "ONLINE") throw new SqlError(927, 14, string.Format("Database '{0}' cannot be opened. It is in the middle of a restore.", db.Name));
			int next;
			string file = Device(s, sc, t, 3, out next);
			var o = next < t.Count ? Options(s, sc, t, next + 1, t.Count) : new Dictionary<string, object>();
			if (o.ContainsKey("DIFFERENTIAL")) throw new SqlError(50000, 16, "Differential backups are not supported by this server.");
			if (log) {
				if (db.Recovery == "SIMPLE") throw new SqlError(4208, 16, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE.");
				if (db.ChainLsn == null) throw new SqlError(4214, 16, "BACKUP LOG cannot be performed because there is no current database backup.");
			}
			var start = DateTime.Now;
			var info = Info(db);
			var set = new BackupSet();
			string tmp = Path.Combine(Path.GetTempPath(), "gtxbak-" + Guid.NewGuid().ToString("N"));
			try {
				using (var c = Open(db.DataFile))
				using (var cmd = new SqliteCommand("VACUUM INTO @f", c)) {
					cmd.Parameters.Add(new SqliteParameter("@f", tmp));
					cmd.ExecuteNonQuery();
				}
				set.Data = File.ReadAllBytes(tmp);
			}
			finally {
				if (File.Exists(tmp)) File.Delete(tmp);
			}
			bool copyOnly = o.ContainsKey("COPY_ONLY");
			long first = log ? db.ChainLsn.Value : db.ChainLsn ?? db.Lsn;
			// The new last LSN is simply the previous one plus a fixed 1000, whereas SQL Server
			// takes LSNs from positions in the real transaction log. Consecutive log backups
			// therefore chain as 1000 to 2000, then 2000 to 3000.
			long last = db.Lsn + 1000;
			if (!copyOnly) {
				db.Lsn = last;
				if (log) db.ChainLsn = last;
				else if (db.ChainLsn == null) db.ChainLsn = first;
				if (log && o.ContainsKey("NORECOVERY")) {
					if (Users(db, s).Count > 0) throw new SqlError(3101, 16, "Exclusive access could not be obtained because the database is in use.");
					s.Release(db);
					db.State = "RESTORING";
				}
				Server.Catalog.Save(db);
			}
			set["BackupName"] = Opt(o, "NAME");
			set["BackupDescription"] = Opt(o, "DESCRIPTION");
			set["BackupType"] = log ? "2" : "1";
			set["DatabaseName"] = db.Name;
			set["UserName"] = s.Login;
			set["Owner"] = db.Owner;
			set["ServerName"] = Server.Name;
			set["MachineName"] = Server.Name;
			set["FirstLSN"] = first.ToString(CultureInfo.InvariantCulture);
			set["LastLSN"] = last.ToString(CultureInfo.InvariantCulture);
			set["RecoveryModel"] = db.Recovery;
			set["DataName"] = info.ContainsKey("data_name") ? info["data_name"] : db.Name;
			set["LogName"] = info.ContainsKey("log_name") ? info["log_name"] : db.Name + "_log";
			set["DataFile"] = db.DataFile;
			set["LogFile"] = db.LogFile;
			set["DatabaseCreationDate"] = Values.DateToText(db.Created);
			set["BackupStartDate"] = Values.DateToText(start);
			set["BackupFinishDate"] = Values.DateToText(DateTime.Now);
			set["FamilyGUID"] = info.ContainsKey("guid") ? info["guid"] : Guid.Empty.ToString();
			set["BackupSetGUID"] = Guid.NewGuid().ToString();
			set["IsCopyOnly"] = copyOnly ? "1" : "0";
			WriteSet(file, set, o.ContainsKey("INIT") || o.ContainsKey("FORMAT"));
			int position = ReadSets(file).Count;
			Stats(s, o);
			// The page count is estimated from the snapshot size rather than counted, unlike SQL
			// Server, which reports the pages it actually processed. For example, a 40960-byte
			// snapshot gives 40960 / 8192 + 1 = 6 pages.
			long pages = set.Data.Length / 8192 + 1;
			s.Info(string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", log ? 0 : pages, db.Name, set["DataName"], position), 4035);
			s.Info(string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", log ? pages : 1, db.Name, set["LogName"], position), 4035);
			double secs = Math.Max(0.001, (DateTime.Now - start).TotalSeconds);
			s.Info(string.Format(CultureInfo.InvariantCulture, "BACKUP {0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).",
				log ? "LOG" : "DATABASE", pages + 1, secs, set.Data.Length / 1048576.0 / secs), 3014);
		}

		static void Restore(Session s, List<Token> t, Scope sc)
		{
			string kind = t[1].Upper;
			if (kind == "HEADERONLY" || kind == "FILELISTONLY" || kind == "VERIFYONLY" || kind == "LABELONLY") {
				int nx;
				string f = Device(s, sc, t, 2, out nx);
				var oo = nx < t.Count ? Options(s, sc, t, nx + 1, t.Count) : new Dictionary<string, object>();
				// For VERIFYONLY only the header magic and the framing of each set are read, and
				// the snapshot bytes are never checked. SQL Server, by contrast, checks that the
				// backup set is complete and that all volumes are readable.
				var sets = ReadSets(f);
				int pos = oo.ContainsKey("FILE") ? Convert.ToInt32(oo["FILE"]) : 0;
				if (pos > sets.Count) throw new SqlError(3206, 16, string.Format("No entry in sysdevices for backup device '{0}'. Update sysdevices and rerun statement.", f));
				if (kind == "HEADERONLY") s.SendResult(Header(sets.Where(x => pos == 0 || x.Position == pos)), sc.InProc);
				else if (kind == "FILELISTONLY") s.SendResult(FileList(sets[Math.Max(pos, 1) - 1]), sc.InProc);
				else if (kind == "LABELONLY") s.SendResult(Label(f, sets.Count), sc.InProc);
				else s.Info(string.Format("The backup set on file {0} is valid.", Math.Max(pos, 1)), 3262);
				return;
			}
			bool log = kind == "LOG";
			string name = t[2].Value;
			Require(s, "dbcreator", 3110, string.Format("User does not have permission to RESTORE database '{0}'.", name));
			var db = Server.Catalog.Find(name);
			var moves = new List<KeyValuePair<string, string>>();
			int next = 3;
			string file = null;
			if (t.Count > 3 && t[3].Is("FROM")) file = Device(s, sc, t, 4, out next);
			var o = next < t.Count ? Options(s, sc, t, next + 1, t.Count, moves) : new Dictionary<string, object>();
			bool recovery = !o.ContainsKey("NORECOVERY") && !o.ContainsKey("STANDBY");
			if (db != null && Users(db).Count > 0) throw new SqlError(3101, 16, "Exclusive access could not be obtained because the database is in use.");
			if (file == null) {
				// RESTORE DATABASE имя WITH RECOVERY
				if (db == null) throw new SqlError(3701, 16, string.Format("Database '{0}' does not exist.", name));
				if (db.State == "RESTORING" && recovery) {
					db.State = "ONLINE";
					Server.Catalog.Save(db);
					s.Info(string.Format("RESTORE DATABASE successfully processed 0 pages in 0.001 seconds (0.000 MB/sec)."), 3014);
				}
				return;
			}
			var all = ReadSets(file);
			int position = o.ContainsKey("FILE") ? Convert.ToInt32(o["FILE"]) : 1;
			if (position < 1 || position > all.Count) throw new SqlError(3206, 16, string.Format("The backup set at position {0} does not exist on device '{1}'.", position, file));
			var set = all[position - 1];
			var start = DateTime.Now;
			if (log) {
				if (set["BackupType"] != "2") throw new SqlError(3241, 16, "The backup set is not a log backup.");
				if (db == null || db.State != "RESTORING") throw new SqlError(3117, 16, "The log or differential backup cannot be restored because no files are ready to rollforward.");
				long first = set.Long("FirstLSN"), last = set.Long("LastLSN");
				if (first > db.Lsn) throw new SqlError(4305, 16, string.Format("The log in this backup set begins at LSN {0}, which is too recent to apply to the database. An earlier log backup that includes LSN {1} can be restored.", first, db.Lsn));
				if (last <= db.Lsn) throw new SqlError(4326, 16, string.Format("The log in this backup set terminates at LSN {0}, which is too early to apply to the database. A more recent log backup that includes LSN {1} can be restored.", last, db.Lsn));
				WriteImage(db.DataFile, set.Data);
				db.Lsn = last;
				db.ChainLsn = last;
			}
			else {
				if (set["BackupType"] != "1") throw new SqlError(3136, 16, "This differential or log backup cannot be restored because no files are ready to rollforward.");
				bool replace = o.ContainsKey("REPLACE");
				if (db != null && !replace) {
					if (!string.Equals(set["DatabaseName"], db.Name, StringComparison.OrdinalIgnoreCase)) {
						throw new SqlError(3154, 16, string.Format("The backup set holds a backup of a database other than the existing '{0}' database.", db.Name));
					}
					if (db.State == "ONLINE" && db.Recovery != "SIMPLE") {
						throw new SqlError(3159, 16, string.Format("The tail of the log for the database \"{0}\" has not been backed up. Use BACKUP LOG WITH NORECOVERY to backup the log if it contains work you do not want to lose. Use the WITH REPLACE or WITH STOPAT clause of the RESTORE statement to just overwrite the contents of the log.", db.Name));
					}
				}
				Func<string, string, string> target = (logical, orig) => {
					var mv = moves.FirstOrDefault(m => string.Equals(m.Key, logical, StringComparison.OrdinalIgnoreCase));
					return Path.GetFullPath((mv.Value ?? orig).Replace('\\', '/'));
				};
				string dataFile = target(set["DataName"], db != null ? db.DataFile : set["DataFile"]);
				string logFile = target(set["LogName"], db != null ? db.LogFile : set["LogFile"]);
				foreach (var f in new[] { dataFile, logFile }) {
					var owner = Server.Catalog.FindByFile(f);
					if (owner != null && owner != db) {
						throw new SqlError(1834, 16, string.Format("The file '{0}' cannot be overwritten.  It is being used by database '{1}'.", f, owner.Name));
					}
				}
				if (!Directory.Exists(Path.GetDirectoryName(dataFile))) throw new SqlError(5133, 16, string.Format("Directory lookup for the file \"{0}\" failed with the operating system error 2(The system cannot find the file specified.).", dataFile));
				WriteImage(dataFile, set.Data);
				// The log file is always recreated empty, because the copy holds no log contents.
				// SQL Server instead restores the log file from the backup.
				File.WriteAllBytes(logFile, new byte[0]);
				if (db == null) {
					// владелец (пользователь dbo внутри базы) приходит из копии
					db = Server.Catalog.Add(name, dataFile, logFile, set["Owner"] ?? s.Login, set["RecoveryModel"] ?? "FULL");
				}
				else {
					if (db.DataFile != dataFile && File.Exists(db.DataFile)) File.Delete(db.DataFile);
					db.DataFile = dataFile;
					db.LogFile = logFile;
					db.Recovery = set["RecoveryModel"] ?? db.Recovery;
					db.Owner = set["Owner"] ?? db.Owner;
				}
				db.Lsn = set.Long("LastLSN");
				db.ChainLsn = db.Lsn;
			}
			db.State = recovery ? "ONLINE" : "RESTORING";
			Server.Catalog.Save(db);
			Stats(s, o);
			long pages = set.Data.Length / 8192 + 1;
			s.Info(string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", log ? 0 : pages, db.Name, set["DataName"], position), 4035);
			s.Info(string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", log ? pages : 1, db.Name, set["LogName"], position), 4035);
			double secs = Math.Max(0.001, (DateTime.Now - start).TotalSeconds);
			s.Info(string.Format(CultureInfo.InvariantCulture, "RESTORE {0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).",
				log ? "LOG" : "DATABASE", pages + 1, secs, set.Data.Length / 1048576.0 / secs), 3014);
		}

		static void WriteImage(string file, byte[] data)
		{
			string tmp = file + ".restore";
			File.WriteAllBytes(tmp, data);
			if (File.Exists(file)) File.Delete(file);
			File.Move(tmp, file);
		}

		static ResultSet Header(IEnumerable<BackupSet> sets)
		{
			var rs = new ResultSet();
			var lsn = SqlType.Decimal(25, 0);
			var cols = new[] {
				Tuple.Create("BackupName", SqlType.NVarChar(128)), Tuple.Create("BackupDescription", SqlType.NVarChar(255)),
				Tuple.Create("BackupType", SqlType.SmallInt), Tuple.Create("ExpirationDate", SqlType.DateTime), Tuple.Create("Compressed", SqlType.TinyInt),
				Tuple.Create("Position", SqlType.SmallInt), Tuple.Create("DeviceType", SqlType.TinyInt), Tuple.Create("UserName", SqlType.NVarChar(128)),
				Tuple.Create("ServerName", SqlType.NVarChar(128)), Tuple.Create("DatabaseName", SqlType.NVarChar(128)), Tuple.Create("DatabaseVersion", SqlType.Int),
				Tuple.Create("DatabaseCreationDate", SqlType.DateTime), Tuple.Create("BackupSize", SqlType.Decimal(20, 0)), Tuple.Create("FirstLSN", lsn),
				Tuple.Create("LastLSN", lsn), Tuple.Create("CheckpointLSN", lsn), Tuple.Create("DatabaseBackupLSN", lsn),
				Tuple.Create("BackupStartDate", SqlType.DateTime), Tuple.Create("BackupFinishDate", SqlType.DateTime), Tuple.Create("SortOrder", SqlType.SmallInt),
				Tuple.Create("CodePage", SqlType.SmallInt), Tuple.Create("UnicodeLocaleId", SqlType.Int), Tuple.Create("UnicodeComparisonStyle", SqlType.Int),
				Tuple.Create("CompatibilityLevel", SqlType.TinyInt), Tuple.Create("SoftwareVendorId", SqlType.Int), Tuple.Create("SoftwareVersionMajor", SqlType.Int),
				Tuple.Create("SoftwareVersionMinor", SqlType.Int), Tuple.Create("SoftwareVersionBuild", SqlType.Int), Tuple.Create("MachineName", SqlType.NVarChar(128)),
				Tuple.Create("Flags", SqlType.Int), Tuple.Create("BindingID", SqlType.UniqueIdentifier), Tuple.Create("RecoveryForkID", SqlType.UniqueIdentifier),
				Tuple.Create("Collation", SqlType.NVarChar(128)), Tuple.Create("FamilyGUID", SqlType.UniqueIdentifier), Tuple.Create("HasBulkLoggedData", SqlType.Bit),
				Tuple.Create("IsSnapshot", SqlType.Bit), Tuple.Create("IsReadOnly", SqlType.Bit), Tuple.Create("IsSingleUser", SqlType.Bit),
				Tuple.Create("HasBackupChecksums", SqlType.Bit), Tuple.Create("IsDamaged", SqlType.Bit), Tuple.Create("BeginsLogChain", SqlType.Bit),
				Tuple.Create("HasIncompleteMetaData", SqlType.Bit), Tuple.Create("IsForceOffline", SqlType.Bit), Tuple.Create("IsCopyOnly", SqlType.Bit),
				Tuple.Create("FirstRecoveryForkID", SqlType.UniqueIdentifier), Tuple.Create("ForkPointLSN", lsn), Tuple.Create("RecoveryModel", SqlType.NVarChar(60)),
				Tuple.Create("DifferentialBaseLSN", lsn), Tuple.Create("DifferentialBaseGUID", SqlType.UniqueIdentifier), Tuple.Create("BackupTypeDescription", SqlType.NVarChar(60)),
				Tuple.Create("BackupSetGUID", SqlType.UniqueIdentifier), Tuple.Create("CompressedBackupSize", SqlType.BigInt)
			};
			foreach (var c in cols) rs.Columns.Add(new Column(c.Item1, c.Item2));
			foreach (var x in sets) {
				bool isLog = x["BackupType"] == "2";
				var family = new Guid(x["FamilyGUID"] ?? Guid.Empty.ToString());
				// Version, code page, locale, collation and software build are fixed constants
				// here, not values taken from the backed-up database. SQL Server reports the
				// actual ones. The GUID of the family copy is reused for the binding and
				// recovery-fork columns.
				rs.Rows.Add(new object[] {
					x["BackupName"], x["BackupDescription"], x.Long("BackupType"), null, 0L, (long)x.Position, 2L, x["UserName"],
					x["ServerName"], x["DatabaseName"], 706L, x.Date("DatabaseCreationDate"), (decimal)x.Data.Length, (decimal)x.Long("FirstLSN"),
					(decimal)x.Long("LastLSN"), (decimal)x.Long("LastLSN"), (decimal)x.Long("FirstLSN"), x.Date("BackupStartDate"), x.Date("BackupFinishDate"), 52L,
					1251L, 1049L, 196609L, 110L, 4608L, 11L, 0L, 2100L, x["MachineName"],
					512L, family, family, "Cyrillic_General_CI_AS", family, false,
					false, false, false, false, false, false, false, false, x["IsCopyOnly"] == "1",
					family, null, x["RecoveryModel"], null, null, isLog ? "Transaction Log" : "Database",
					new Guid(x["BackupSetGUID"] ?? Guid.Empty.ToString()), (long)x.Data.Length
				});
			}
			return rs;
		}

		static ResultSet FileList(BackupSet x)
		{
			var rs = new ResultSet();
			var lsn = SqlType.Decimal(25, 0);
			var cols = new[] {
				Tuple.Create("LogicalName", SqlType.NVarChar(128)), Tuple.Create("PhysicalName", SqlType.NVarChar(260)), Tuple.Create("Type", SqlType.NVarChar(1)),
				Tuple.Create("FileGroupName", SqlType.NVarChar(128)), Tuple.Create("Size", SqlType.Decimal(20, 0)), Tuple.Create("MaxSize", SqlType.Decimal(20, 0)),
				Tuple.Create("FileId", SqlType.BigInt), Tuple.Create("CreateLSN", lsn), Tuple.Create("DropLSN", lsn), Tuple.Create("UniqueId", SqlType.UniqueIdentifier),
				Tuple.Create("ReadOnlyLSN", lsn), Tuple.Create("ReadWriteLSN", lsn), Tuple.Create("BackupSizeInBytes", SqlType.BigInt), Tuple.Create("SourceBlockSize", SqlType.Int),
				Tuple.Create("FileGroupId", SqlType.Int), Tuple.Create("LogGroupGUID", SqlType.UniqueIdentifier), Tuple.Create("DifferentialBaseLSN", lsn),
				Tuple.Create("DifferentialBaseGUID", SqlType.UniqueIdentifier), Tuple.Create("IsReadOnly", SqlType.Bit), Tuple.Create("IsPresent", SqlType.Bit),
				Tuple.Create("TDEThumbprint", SqlType.VarBinary(32))
			};
			foreach (var c in cols) rs.Columns.Add(new Column(c.Item1, c.Item2));
			var family = new Guid(x["FamilyGUID"] ?? Guid.Empty.ToString());
			rs.Rows.Add(new object[] { x["DataName"], x["DataFile"], "D", "PRIMARY", (decimal)x.Data.Length, 35184372080640m, 1L, 0m, 0m, family, 0m, 0m, (long)x.Data.Length, 512L, 1L, null, 0m, null, false, true, null });
			// The log row always reports a fixed 1 MB size and a zero backup size. SQL Server
			// lists the real size of the log file.
			rs.Rows.Add(new object[] { x["LogName"], x["LogFile"], "L", null, 1048576m, 2199023255552m, 2L, 0m, 0m, family, 0m, 0m, 0L, 512L, 0L, null, 0m, null, false, true, null });
			return rs;
		}

		static ResultSet Label(string file, int count)
		{
			var rs = new ResultSet();
			rs.Columns.Add(new Column("MediaName", SqlType.NVarChar(128)));
			rs.Columns.Add(new Column("MediaSetId", SqlType.UniqueIdentifier));
			rs.Columns.Add(new Column("FamilyCount", SqlType.Int));
			rs.Columns.Add(new Column("FamilySequenceNumber", SqlType.Int));
			rs.Columns.Add(new Column("MediaFamilyId", SqlType.UniqueIdentifier));
			rs.Columns.Add(new Column("MediaSequenceNumber", SqlType.Int));
			rs.Columns.Add(new Column("MediaLabelPresent", SqlType.TinyInt));
			rs.Columns.Add(new Column("MediaDescription", SqlType.NVarChar(255)));
			rs.Columns.Add(new Column("SoftwareName", SqlType.NVarChar(128)));
			rs.Columns.Add(new Column("SoftwareVendorId", SqlType.Int));
			rs.Columns.Add(new Column("MediaDate", SqlType.DateTime));
			rs.Columns.Add(new Column("MirrorCount", SqlType.Int));
			// The media set and family IDs are always empty GUIDs, and the media date is the
			// last-write time of the file. SQL Server reports the GUIDs and the date recorded in
			// the media header.
			rs.Rows.Add(new object[] { null, Guid.Empty, 1L, 1L, Guid.Empty, 1L, 0L, null, "Microsoft SQL Server", 4608L, File.GetLastWriteTime(file), 1L });
			return rs;
		}
	}
}
