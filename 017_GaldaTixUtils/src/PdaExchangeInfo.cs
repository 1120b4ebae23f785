/*
 * Reads, creates and writes back the single settings row that PER.SelectOne returns, and keeps an
 * in-memory copy of it. FromDb first upgrades version-1 schedule columns, then reads the row,
 * inserting one with PER.CreateNew if none exists. Update diffs this copy against a new one with
 * MySqlGenerator and writes the diff and the user key in one transaction, while the
 * UpdateLast*Time methods each write a single timestamp. Every operation has a connection-string
 * overload that opens and closes its own SqlConnection and an overload that uses a caller's open
 * connection. Instances built by the public constructor carry id 0, which every update method
 * rejects, so write-back needs an instance from FromDb.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;

namespace GaldaTix.Utils
{
	/// <summary>
	/// The table attribute here and the column attributes on the properties below are what
	/// MySqlGenerator is built from; HaveChanges and Update treat a null or empty BuildUpdate
	/// result as no column differences.
	/// </summary>
	[SqlTable("mb_Обмен_с_КПК")]
	public class PdaExchangeInfo
	{
		/// <summary>
		/// IsSupported requires the first column of the PER.TableExists row to equal this count; a
		/// result of 2, for example, makes it return false.
		/// </summary>
		private const int CountOfSupportedTables = 3;
		/// <summary>
		/// Built once from this type's attributes and shared by all instances and both static and
		/// instance methods.
		/// </summary>
		private static readonly SqlGenerator MySqlGenerator = new SqlGenerator(typeof(PdaExchangeInfo));
		/// <summary>
		/// Row key taken from the "Код записи" column; 0 marks an instance that did not come from
		/// FromDb, and the update methods throw PdaExchangeInfoException for it.
		/// </summary>
		private readonly int id;

		/// <summary>
		/// Builds an unsaved value with id 0 and all three last-operation times at
		/// DateTime.MinValue; it can be passed as newExchangeInfo to Update or HaveChanges but
		/// cannot itself be updated.
		/// </summary>
		public PdaExchangeInfo(
			bool active,
			MySqlInfo primaryMySql,
			MySqlInfo secondaryMySql,
			Schedule exportSchedule,
			Schedule exportRestSchedule,
			Schedule importSchedule,
			int idMarketUser,
			CryptData userKey,
			bool canExportTovarGroups,
			bool canExportReports,
			int depthReports,
			int depthDeleteOldDocs)
			: this(
				0,
				active,
				primaryMySql,
				secondaryMySql,
				exportSchedule,
				exportRestSchedule,
				importSchedule,
				idMarketUser,
				userKey,
				DateTime.MinValue,
				DateTime.MinValue,
				DateTime.MinValue,
				canExportTovarGroups,
				canExportReports,
				depthReports,
				depthDeleteOldDocs)
		{
		}

		/// <summary>
		/// Used by FromDb to carry the row id and the stored timestamps, which the public
		/// constructor cannot set.
		/// </summary>
		private PdaExchangeInfo(
			int id,
			bool active,
			MySqlInfo primaryMySql,
			MySqlInfo secondaryMySql,
			Schedule exportSchedule,
			Schedule exportRestSchedule,
			Schedule importSchedule,
			int idMarketUser,
			CryptData userKey,
			DateTime lastExportTime,
			DateTime lastExportRestTime,
			DateTime lastImportTime,
			bool canExportTovarGroups,
			bool canExportReports,
			int depthReports,
			int depthDeleteOldDocs)
		{
			this.id = id;
			Active = active;
			PrimaryMySql = primaryMySql;
			SecondaryMySql = secondaryMySql;
			ExportSchedule = exportSchedule;
			ExportRestSchedule = exportRestSchedule;
			ImportSchedule = importSchedule;
			IdMarketUser = idMarketUser;
			UserKey = userKey;
			LastExportTime = lastExportTime;
			LastExportRestTime = lastExportRestTime;
			LastImportTime = lastImportTime;
			CanExportTovarGroups = canExportTovarGroups;
			CanExportReports = canExportReports;
			DepthReports = depthReports;
			DepthDeleteOldDocs = depthDeleteOldDocs;
		}

		[SqlColumn("Активный")]
		public bool Active { get; private set; }

		/// <summary>
		/// Each attribute maps one MySqlInfo member to its column, so BuildUpdate can compare the
		/// server settings field by field.
		/// </summary>
		[SqlMultiColumns("Url", "Адрес MySql основной", IgnoreCase = true)]
		[SqlMultiColumns("Port", "Порт MySql основной")]
		[SqlMultiColumns("BaseName", "Имя базы MySql основной")]
		[SqlMultiColumns("UserName", "Имя пользователя MySql основной")]
		[SqlMultiColumns("Password", "Пароль MySql основной")]
		public MySqlInfo PrimaryMySql { get; private set; }

		[SqlMultiColumns("Url", "Адрес MySql резервный", IgnoreCase = true)]
		[SqlMultiColumns("Port", "Порт MySql резервный")]
		[SqlMultiColumns("BaseName", "Имя базы MySql резервный")]
		[SqlMultiColumns("UserName", "Имя пользователя MySql резервный")]
		[SqlMultiColumns("Password", "Пароль MySql резервный")]
		public MySqlInfo SecondaryMySql { get; private set; }

		/// <summary>
		/// Begin, End and Period are mapped through TotalMinutes, matching the minute counts that
		/// FromDb turns into ScheduleTime and that UpgradeScheduleVersion writes.
		/// </summary>
		[SqlMultiColumns("Begin", "Начало экспорта", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец экспорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни недели экспорта")]
		[SqlMultiColumns("Period", "Период экспорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День месяца экспорта")]
		public Schedule ExportSchedule { get; private set; }

		[SqlMultiColumns("Begin", "Начало экспорта остатков", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец экспорта остатков", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни недели экспорта остатков")]
		[SqlMultiColumns("Period", "Период экспорта остатков", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День месяца экспорта остатков")]
		public Schedule ExportRestSchedule { get; private set; }

		[SqlMultiColumns("Begin", "Начало импорта", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец импорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни недели импорта")]
		[SqlMultiColumns("Period", "Период импорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День месяца импорта")]
		public Schedule ImportSchedule { get; private set; }

		[SqlColumn("Код пользователя")]
		public int IdMarketUser { get; private set; }

		[SqlColumn("Выгружать товарные группы")]
		public bool CanExportTovarGroups { get; private set; }

		[SqlColumn("Выгружать отчёты")]
		public bool CanExportReports { get; private set; }

		[SqlColumn("Глубина отчётов")]
		public int DepthReports { get; private set; }

		[SqlColumn("Глубина удаления старых документов")]
		public int DepthDeleteOldDocs { get; private set; }

		/// <summary>
		/// Has no column attribute; Update compares and writes it separately through
		/// PER.UpdateUserKey.
		/// </summary>
		public CryptData UserKey { get; private set; }

		/// <summary>
		/// These three times have no column attributes and are not copied by Update; only the
		/// matching UpdateLast*Time method changes each one.
		/// </summary>
		public DateTime LastExportTime { get; private set; }
		public DateTime LastExportRestTime { get; private set; }
		public DateTime LastImportTime { get; private set; }

		/// <summary>
		/// True when BuildUpdate yields any update text; UserKey is not part of this check, unlike
		/// in Update.
		/// </summary>
		public bool HaveChanges(PdaExchangeInfo newExchangeInfo)
		{
			return !string.IsNullOrEmpty(MySqlGenerator.BuildUpdate(this, newExchangeInfo));
		}

		/// <summary>
		/// Opens its own connection for the check and closes it whether the check returns or
		/// throws.
		/// </summary>
		public static bool IsSupported(string connectionString)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					return IsSupported(connection);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Runs two checks in order: the PER.TableExists count must equal CountOfSupportedTables,
		/// then PER.ScheduleVersionColumnExists must return a row; an empty first result counts as
		/// unsupported.
		/// </summary>
		public static bool IsSupported(SqlConnection connection)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			var supported = false;
			using (var cmd = connection.CreateCommand()) {
				cmd.CommandText = PER.TableExists;
				cmd.CommandType = CommandType.Text;
				cmd.CommandTimeout = 360;
				using (var r = cmd.ExecuteReader(CommandBehavior.SingleRow)) {
					if (r.Read()) {
						supported = r.GetInt32(0) == CountOfSupportedTables;
					}
					r.Close();
				}
			}
			// Skips the second query when the table check already failed.
			if (!supported) {
				return false;
			}
			// Any returned row counts as success; the row's values are not read.
			using (var r = connection.ExecuteReader(CommandBehavior.SingleResult, PER.ScheduleVersionColumnExists)) {
				supported = r.Read();
				r.Close();
			}
			return supported;
		}

		public void Update(string connectionString, PdaExchangeInfo newExchangeInfo)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					Update(connection, newExchangeInfo);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Writes only what differs from newExchangeInfo, then copies its settings into this
		/// instance.
		/// </summary>
		public void Update(SqlConnection connection, PdaExchangeInfo newExchangeInfo)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			if (newExchangeInfo == null) {
				throw new ArgumentNullException("newExchangeInfo");
			}
			// Runs after the null checks, so a missing argument reports ArgumentNullException
			// before the unsaved-instance error.
			if (id == 0) {
				throw new PdaExchangeInfoException("Попытка обновления не созданого PdaExchangeInfo");
			}
			var updateText = MySqlGenerator.BuildUpdate(this, newExchangeInfo);
			// Returns without opening a transaction only when no column differs and the keys
			// compare equal with ==.
			if (string.IsNullOrEmpty(updateText) && UserKey == newExchangeInfo.UserKey) {
				return;
			}
			// The diff and the key update commit together; any exception rolls both back and is
			// rethrown.
			using (var transaction = connection.BeginTransaction()) {
				try {
					using (var cmd = connection.CreateCommand()) {
						cmd.Transaction = transaction;
						cmd.CommandText = updateText;
						cmd.CommandType = CommandType.Text;
						cmd.CommandTimeout = 360;
						// The update text is empty when only the key differs; then only the key
						// statement runs.
						if (!string.IsNullOrEmpty(updateText)) {
							cmd.ExecuteNonQuery();
						}
						// The same command object is reused, so its transaction and timeout carry
						// over to the key statement.
						cmd.CommandText = PER.UpdateUserKey;
						cmd.Parameters.AddWithValue("@userKey", newExchangeInfo.UserKey.ToByteArray());
						cmd.Parameters.AddWithValue("@id", id);
						cmd.ExecuteNonQuery();
					}
					transaction.Commit();
				}
				catch {
					transaction.Rollback();
					throw;
				}
			}
			// The in-memory copy changes only after a successful commit, so a failed write leaves
			// this instance as it was.
			Active = newExchangeInfo.Active;
			PrimaryMySql = newExchangeInfo.PrimaryMySql;
			SecondaryMySql = newExchangeInfo.SecondaryMySql;
			ImportSchedule = newExchangeInfo.ImportSchedule;
			ExportSchedule = newExchangeInfo.ExportSchedule;
			ExportRestSchedule = newExchangeInfo.ExportRestSchedule;
			UserKey = newExchangeInfo.UserKey;
			IdMarketUser = newExchangeInfo.IdMarketUser;
			CanExportTovarGroups = newExchangeInfo.CanExportTovarGroups;
			CanExportReports = newExchangeInfo.CanExportReports;
			DepthReports = newExchangeInfo.DepthReports;
			DepthDeleteOldDocs = newExchangeInfo.DepthDeleteOldDocs;
		}

		public void UpdateLastExportTime(string connectionString, DateTime lastExportTime)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					UpdateLastExportTime(connection, lastExportTime);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// The database write happens before the property is set, so an exception leaves
		/// LastExportTime unchanged.
		/// </summary>
		public void UpdateLastExportTime(SqlConnection connection, DateTime lastExportTime)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			if (id == 0) {
				throw new PdaExchangeInfoException("Попытка обновления 'Время последнего экспорта' не созданого PdaExchangeInfo");
			}
			UpdateLastTimeCore(connection, id, lastExportTime, PER.UpdateLastExportTime);
			LastExportTime = lastExportTime;
		}

		public void UpdateLastExportRestTime(string connectionString, DateTime lastExportRestTime)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					UpdateLastExportRestTime(connection, lastExportRestTime);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Same order as UpdateLastExportTime: the database first, then LastExportRestTime.
		/// </summary>
		public void UpdateLastExportRestTime(SqlConnection connection, DateTime lastExportRestTime)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			if (id == 0) {
				throw new PdaExchangeInfoException("Попытка обновления 'Время последнего экспорта остатков' не созданого PdaExchangeInfo");
			}
			UpdateLastTimeCore(connection, id, lastExportRestTime, PER.UpdateLastExportRestTime);
			LastExportRestTime = lastExportRestTime;
		}

		public void UpdateLastImportTime(string connectionString, DateTime lastImportTime)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					UpdateLastImportTime(connection, lastImportTime);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Same order as UpdateLastExportTime: the database first, then LastImportTime.
		/// </summary>
		public void UpdateLastImportTime(SqlConnection connection, DateTime lastImportTime)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			if (id == 0) {
				throw new PdaExchangeInfoException("Попытка обновления 'Время последнего импорта' не созданого PdaExchangeInfo");
			}
			UpdateLastTimeCore(connection, id, lastImportTime, PER.UpdateLastImportTime);
			LastImportTime = lastImportTime;
		}

		public static PdaExchangeInfo FromDb(string connectionString)
		{
			if (string.IsNullOrEmpty(connectionString)) {
				throw new ArgumentNullException("connectionString");
			}
			using (var connection = new SqlConnection(connectionString)) {
				connection.Open();
				try {
					return FromDb(connection);
				}
				finally {
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Upgrades old schedule columns before reading, so the Schedule casts below see the
		/// current format; the loop repeats until a row is read.
		/// </summary>
		public static PdaExchangeInfo FromDb(SqlConnection connection)
		{
			if (connection == null) {
				throw new ArgumentNullException("connection");
			}
			PdaExchangeInfo exchangeInfo = null;
			UpgradeScheduleVersion(connection);
			while (exchangeInfo == null) {
				using (var cmd = connection.CreateCommand()) {
					cmd.CommandText = PER.SelectOne;
					cmd.CommandType = CommandType.Text;
					cmd.CommandTimeout = 360;
					using (var r = cmd.ExecuteReader(CommandBehavior.SingleRow)) {
						if (r.Read()) {
							// Direct casts throw InvalidCastException if a column holds DBNull;
							// only the key and the three timestamps go through ConvertUtils. Each
							// Schedule takes period, begin, end, weekdays and day of month in that
							// order.
							exchangeInfo = new PdaExchangeInfo(
									(int)r["Код записи"],
									(bool)r["Активный"],
									new MySqlInfo(
										(string)r["Адрес MySql основной"],
										(int)r["Порт MySql основной"],
										(string)r["Имя базы MySql основной"],
										(string)r["Имя пользователя MySql основной"],
										(string)r["Пароль MySql основной"]),
									new MySqlInfo(
										(string)r["Адрес MySql резервный"],
										(int)r["Порт MySql резервный"],
										(string)r["Имя базы MySql резервный"],
										(string)r["Имя пользователя MySql резервный"],
										(string)r["Пароль MySql резервный"]),
									new Schedule(
										new ScheduleTime((int)r["Период экспорта"]),
										new ScheduleTime((int)r["Начало экспорта"]),
										new ScheduleTime((int)r["Конец экспорта"]),
										(ScheduleDayOfWeek)r["Дни недели экспорта"],
										(int)r["День месяца экспорта"]),
									new Schedule(
										new ScheduleTime((int)r["Период экспорта остатков"]),
										new ScheduleTime((int)r["Начало экспорта остатков"]),
										new ScheduleTime((int)r["Конец экспорта остатков"]),
										(ScheduleDayOfWeek)r["Дни недели экспорта остатков"],
										(int)r["День месяца экспорта остатков"]),
									new Schedule(
										new ScheduleTime((int)r["Период импорта"]),
										new ScheduleTime((int)r["Начало импорта"]),
										new ScheduleTime((int)r["Конец импорта"]),
										(ScheduleDayOfWeek)r["Дни недели импорта"],
										(int)r["День месяца импорта"]),
									(int)r["Код пользователя"],
									ConvertUtils.SafeCastBlobToCryptData(r["Ключ пользователя"]),
									ConvertUtils.SafeCastDateTime(r["Время последнего экспорта"]),
									ConvertUtils.SafeCastDateTime(r["Время последнего экспорта остатков"]),
									ConvertUtils.SafeCastDateTime(r["Время последнего импорта"]),
									(bool)r["Выгружать товарные группы"],
									(bool)r["Выгружать отчёты"],
									(int)r["Глубина отчётов"],
									(int)r["Глубина удаления старых документов"]);
						}
						r.Close();
					}
				}
				// A row was read, so continue re-tests the loop condition, which is now false and
				// ends the loop.
				if (exchangeInfo != null) {
					continue;
				}
				// No row exists yet: inserts one, and the next pass reads it back.
				using (var cmd = connection.CreateCommand()) {
					cmd.CommandText = PER.CreateNew;
					cmd.CommandType = CommandType.Text;
					cmd.CommandTimeout = 360;
					cmd.ExecuteNonQuery();
				}
			}
			return exchangeInfo;
		}

		/// <summary>
		/// Converts the stored schedules when the row's "Версия расписания" equals 1; with no row
		/// or any other version it returns without writing.
		/// </summary>
		private static void UpgradeScheduleVersion(SqlConnection connection)
		{
			var needUpgrade = false;
			ScheduleOld schedImportOld = default(ScheduleOld);
			ScheduleOld schedExportFullOld = default(ScheduleOld);
			ScheduleOld schedExportRestOld = default(ScheduleOld);
			using (var r = connection.ExecuteReader(CommandBehavior.SingleRow, PER.SelectOne)) {
				if (r.Read()) {
					// Old-version schedules are built from period, begin, end and weekdays only;
					// no day-of-month column is read here.
					if ((int)r["Версия расписания"] == 1) {
						needUpgrade = true;
						schedImportOld = new ScheduleOld(
							(int)r["Период импорта"],
							(int)r["Начало импорта"],
							(int)r["Конец импорта"],
							(ScheduleDayOfWeek)(int)r["Дни недели импорта"]);
						schedExportFullOld = new ScheduleOld(
							(int)r["Период экспорта"],
							(int)r["Начало экспорта"],
							(int)r["Конец экспорта"],
							(ScheduleDayOfWeek)(int)r["Дни недели экспорта"]);
						schedExportRestOld = new ScheduleOld(
							(int)r["Период экспорта остатков"],
							(int)r["Начало экспорта остатков"],
							(int)r["Конец экспорта остатков"],
							(ScheduleDayOfWeek)(int)r["Дни недели экспорта остатков"]);
					}
				}
				r.Close();
			}
			if (!needUpgrade) {
				return;
			}
			// Schedule.FromOldVersion does the conversion; the three schedules are converted
			// before any write starts.
			var schedImport = Schedule.FromOldVersion(schedImportOld);
			var schedExportFull = Schedule.FromOldVersion(schedExportFullOld);
			var schedExportRest = Schedule.FromOldVersion(schedExportRestOld);
			// TimeSpan.MaxValue as the timeout keeps the scope from expiring while the upgrade
			// statement runs.
			using (var scope = new System.Transactions.TransactionScope(System.Transactions.TransactionScopeOption.Required, TimeSpan.MaxValue)) {
				connection.ExecuteNonQuery(
					PER.UpgradeSchedule,
					new SqlParameter("@periodImport", schedImport.Period.TotalMinutes),
					new SqlParameter("@beginImport", schedImport.Begin.TotalMinutes),
					new SqlParameter("@endImport", schedImport.End.TotalMinutes),
					new SqlParameter("@daysOfWeekImport", (int)schedImport.DayOfWeek),
					new SqlParameter("@periodExportFull", schedExportFull.Period.TotalMinutes),
					new SqlParameter("@beginExportFull", schedExportFull.Begin.TotalMinutes),
					new SqlParameter("@endExportFull", schedExportFull.End.TotalMinutes),
					new SqlParameter("@daysOfWeekExportFull", (int)schedExportFull.DayOfWeek),
					new SqlParameter("@periodExportRest", schedExportRest.Period.TotalMinutes),
					new SqlParameter("@beginExportRest", schedExportRest.Begin.TotalMinutes),
					new SqlParameter("@endExportRest", schedExportRest.End.TotalMinutes),
					new SqlParameter("@daysOfWeekExportRest", (int)schedExportRest.DayOfWeek));
				// Without Complete, disposing the scope rolls the transaction back.
				scope.Complete();
			}
		}

		/// <summary>
		/// Fills placeholder {0} of the command text with ConvertUtils.DateTimeToSqlString(time)
		/// and {1} with the row id; unlike the other commands here, it leaves the default command
		/// timeout.
		/// </summary>
		private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
		{
			using (var cmd = connection.CreateCommand()) {
				cmd.CommandText = string.Format(updateCommandText, ConvertUtils.DateTimeToSqlString(time), cod);
				cmd.ExecuteNonQuery();
			}
		}
	}
}
