/*
 * Loads, creates and updates one settings row for the exchange in a SQL Server table. FromDb first
 * converts schedules still stored in schedule version 1 to version 2, then reads the top row,
 * inserting a default row and reading again when the table is empty. Only instances from FromDb
 * carry the row key in _id, which every Update method needs; instances from the public constructor
 * serve as the new state passed to Update. Update compares the two instances through the
 * attribute-driven SqlGenerator, writes the changed columns and the user key in one
 * SqlTransaction, and then copies the new values in memory. Each operation has a connection-string
 * overload that opens and closes its own connection, and a SqlConnection overload that expects an
 * already open connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;

namespace GaldaTix.Utils.ChicagoExchange
{
    /// <summary>
    /// Table name for the attribute mapping. The SQL strings below hard-code the same name, so
    /// renaming the table means changing both.
    /// </summary>
    [SqlTable("chicagoНастройки")]
    public class ChicagoExchangeInfo
    {
        /// <summary>
        /// Public upper bound in days for export depth. Nothing in this class compares
        /// DepthOfFullExport against it, so callers have to apply it themselves.
        /// </summary>
        public const int MaxExportDepthInDays = 365;
        /// <summary>
        /// IsSupported compares the row count from CmdTableExists with this value. The IN list
        /// there holds one name, so this value must track the length of that list.
        /// </summary>
        private const int CountOfSupportedTables = 1;
        /// <summary>
        /// SqlCommand timeout in seconds, so 360 is six minutes. It is set on the reader, insert
        /// and update commands that build a SqlCommand here; UpdateLastTimeCore leaves its command
        /// at the default.
        /// </summary>
        private const int CommandTimeOut = 360;

        /// <summary>
        /// The class works with a single row. TOP 1 has no ORDER BY, so if the table ever holds
        /// several rows, which one is returned is not fixed.
        /// </summary>
        private const string CmdSelectOne = @"SELECT TOP 1 * FROM [chicagoНастройки]";
        /// <summary>
        /// Creates a row with the Active column off and schedule version 2, so
        /// UpgradeScheduleVersion leaves it alone; all other columns take their database defaults.
        /// </summary>
        private const string CmdCreateNew = @"INSERT INTO [chicagoНастройки] ([Активный], [Версия расписания]) VALUES (0,2)";

        /// <summary>
        /// Returns one count of the schema tables whose name is in the IN list. A result of 1 means
        /// the settings table exists.
        /// </summary>
        private const string CmdTableExists =
            @"SELECT COUNT(*) AS [Количество таблиц]
                FROM (SELECT TABLE_NAME
                    FROM INFORMATION_SCHEMA.TABLES WITH (NOLOCK)
                    WHERE TABLE_NAME IN ('chicagoНастройки')
                    ) T";

        /// <summary>
        /// Parameterised so the key goes in as a byte array. Update runs it after the generated
        /// statement, on the same command object.
        /// </summary>
        private const string CmdUpdateUserKey = @"UPDATE [chicagoНастройки] SET [Ключ пользователя]=@userKey WHERE [Код записи]=@id";
        /// <summary>
        /// Format templates shared by UpdateLastTimeCore: {0} receives the text from
        /// ConvertUtils.DateTimeToSqlString and {1} receives the row key.
        /// </summary>
        private const string CmdUpdateLastExportTime = @"UPDATE [chicagoНастройки] SET [Время последнего экспорта]={0} WHERE [Код записи]={1}";
        private const string CmdUpdateLastExportRestTime = @"UPDATE [chicagoНастройки] SET [Время последнего экспорта остатков]={0} WHERE [Код записи]={1}";
        private const string CmdUpdateLastImportTime = @"UPDATE [chicagoНастройки] SET [Время последнего импорта]={0} WHERE [Код записи]={1}";

        /// <summary>
        /// Rewrites period, begin, end and weekday for all three schedules as minute counts and
        /// sets the version to 2. There is no WHERE clause, so it applies to every row.
        /// Day-of-month columns are not touched.
        /// </summary>
        private const string CmdUpgradeSchedule = @"UPDATE [chicagoНастройки] SET
                    [Период импорта]=@periodImport,
                    [Начало импорта]=@beginImport,
	                [Конец импорта]=@endImport,
	                [Дни недели импорта]=@daysOfWeekImport,
	                [Период экспорта]=@periodExportFull,
	                [Начало экспорта]=@beginExportFull,
	                [Конец экспорта]=@endExportFull,
	                [Дни недели экспорта]=@daysOfWeekExportFull,
	                [Период экспорта остатков]=@periodExportRest,
	                [Начало экспорта остатков]=@beginExportRest,
	                [Конец экспорта остатков]=@endExportRest,
	                [Дни недели экспорта остатков]=@daysOfWeekExportRest,
	                [Версия расписания]=2";

        /// <summary>
        /// Built once for the type from the mapping attributes. The code here treats an empty
        /// BuildUpdate result as meaning no mapped column differs between two instances.
        /// </summary>
        private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof (ChicagoExchangeInfo));

        /// <summary>
        /// Primary key of the loaded row. The value 0 marks an instance that did not come from
        /// FromDb, and every Update method throws for it.
        /// </summary>
        private readonly int _id;

        /// <summary>
        /// Builds an unsaved instance with id 0 and all three last times set to DateTime.MinValue.
        /// Such an instance cannot be written itself, but it can be passed as newExchangeInfo to
        /// Update or HaveChanges.
        /// </summary>
        public ChicagoExchangeInfo(bool active, string syncFolderPath, Schedule exportSchedule,
            Schedule exportRestSchedule, Schedule importSchedule, int idMarketUser, CryptData userKey, int filter,
            int depthDeleteOldDocs, int depthOfFullExport, int priceList)
            : this(0, active, syncFolderPath, exportSchedule, exportRestSchedule, importSchedule, idMarketUser, userKey,
                filter, DateTime.MinValue, DateTime.MinValue, DateTime.MinValue, depthDeleteOldDocs, depthOfFullExport,
                priceList)
        {
        }

        /// <summary>
        /// Used by FromDb with the row key and stored timestamps. It only assigns the values and
        /// checks no ranges or nulls.
        /// </summary>
        private ChicagoExchangeInfo(int id, bool active, string syncFolderPath, Schedule exportSchedule,
            Schedule exportRestSchedule, Schedule importSchedule, int idMarketUser, CryptData userKey, int filter,
            DateTime lastExportTime, DateTime lastExportRestTime, DateTime lastImportTime, int depthDeleteOldDocs,
            int depthOfFullExport, int priceList)
        {
            _id = id;
            Active = active;
            SyncFolderPath = syncFolderPath;
            ExportSchedule = exportSchedule;
            ExportRestSchedule = exportRestSchedule;
            ImportSchedule = importSchedule;
            IdMarketUser = idMarketUser;
            UserKey = userKey;
            FormFilter = filter;
            LastExportTime = lastExportTime;
            LastExportRestTime = lastExportRestTime;
            LastImportTime = lastImportTime;
            DepthDeleteOldDocs = depthDeleteOldDocs;
            DepthOfFullExport = depthOfFullExport;
            PriceList = priceList;
        }

        [SqlColumn("Активный")]
        public bool Active { get; private set; }

        [SqlColumn("Путь к папке синхронизации")]
        public string SyncFolderPath { get; private set; }

        /// <summary>
        /// Each attribute maps one Schedule member to a column. The optional third argument names
        /// the member whose value is stored, so ScheduleTime values are compared as minute counts.
        /// FromDb reads these same column names by hand, so the two lists must change together.
        /// </summary>
        [SqlMultiColumns("Begin", "Начало экспорта", "TotalMinutes")]
        [SqlMultiColumns("End", "Конец экспорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", "Дни недели экспорта")]
        [SqlMultiColumns("Period", "Период экспорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", "День месяца экспорта")]
        public Schedule ExportSchedule { get; private set; }

        /// <summary>
        /// Same mapping as ExportSchedule, applied to the rest-export columns. It must stay in step
        /// with the reads in FromDb and with CmdUpgradeSchedule.
        /// </summary>
        [SqlMultiColumns("Begin", "Начало экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("End", "Конец экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", "Дни недели экспорта остатков")]
        [SqlMultiColumns("Period", "Период экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", "День месяца экспорта остатков")]
        public Schedule ExportRestSchedule { get; private set; }

        /// <summary>
        /// Same mapping for the import columns. The names must stay in step with FromDb and
        /// CmdUpgradeSchedule.
        /// </summary>
        [SqlMultiColumns("Begin", "Начало импорта", "TotalMinutes")]
        [SqlMultiColumns("End", "Конец импорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", "Дни недели импорта")]
        [SqlMultiColumns("Period", "Период импорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", "День месяца импорта")]
        public Schedule ImportSchedule { get; private set; }

        [SqlColumn("Фильтр")]
        public int FormFilter { get; private set; }

        [SqlColumn("Код пользователя")]
        public int IdMarketUser { get; private set; }


        /// <summary>
        /// Has no column attribute. Update checks it separately and always writes it through
        /// CmdUpdateUserKey.
        /// </summary>
        public CryptData UserKey { get; private set; }


        /// <summary>
        /// Has no column attribute. It changes only through UpdateLastExportTime, and it is
        /// DateTime.MinValue on unsaved instances.
        /// </summary>
        public DateTime LastExportTime { get; private set; }


        /// <summary>
        /// Has no column attribute. It changes only through UpdateLastExportRestTime.
        /// </summary>
        public DateTime LastExportRestTime { get; private set; }


        /// <summary>
        /// Has no column attribute. It changes only through UpdateLastImportTime.
        /// </summary>
        public DateTime LastImportTime { get; private set; }

        [SqlColumn("Глубина удаления старых документов")]
        public int DepthDeleteOldDocs { get; private set; }

        [SqlColumn("Глубина полного экспорта в днях")]
        public int DepthOfFullExport { get; private set; }

        [SqlColumn("Код прайса")]
        public int PriceList { get; private set; }

        /// <summary>
        /// Runtime-only flag. It has no column attribute, FromDb does not set it, and Update does
        /// not copy it.
        /// </summary>
        public bool IsAdvancedLogging
        {
            get; set;
        }

        /// <summary>
        /// Looks only at the BuildUpdate result, while Update also checks UserKey separately. A
        /// change to the key alone can therefore give false here and still be written by Update.
        /// </summary>
        public bool HaveChanges(ChicagoExchangeInfo newExchangeInfo)
        {
            return !string.IsNullOrEmpty(TheSqlGenerator.BuildUpdate(this, newExchangeInfo));
        }

        /// <summary>
        /// A null or empty string throws ArgumentNullException in both cases. The connection is
        /// opened only for this check and is closed in finally even if the query throws.
        /// </summary>
        public static bool IsSupported(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    return IsSupported(connection);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Needs an open connection. supported stays false if the reader returns no row; otherwise
        /// a count of 0 means the table is missing.
        /// </summary>
        public static bool IsSupported(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            bool supported = false;
            using (SqlCommand cmdFindTables = connection.CreateCommand())
            {
                cmdFindTables.CommandText = CmdTableExists;
                cmdFindTables.CommandType = CommandType.Text;
                cmdFindTables.CommandTimeout = CommandTimeOut;
                using (SqlDataReader exchangeInfoReader = cmdFindTables.ExecuteReader(CommandBehavior.SingleRow))
                {
                    if (exchangeInfoReader.Read())
                    {
                        // GetInt32 matches COUNT(*), which SQL Server returns as int.
                        supported = exchangeInfoReader.GetInt32(0) == CountOfSupportedTables;
                    }
                    exchangeInfoReader.Close();
                }
            }
            return supported;
        }

        /// <summary>
        /// Same argument rule as IsSupported. The connection is opened just for the update and
        /// closed whether it succeeds or not.
        /// </summary>
        public void Update(string connectionString, ChicagoExchangeInfo newExchangeInfo)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();

                try
                {
                    Update(connection, newExchangeInfo);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Writes the differences between this instance and newExchangeInfo, together with the new
        /// user key, then adopts the new values in memory.
        /// </summary>
        public void Update(SqlConnection connection, ChicagoExchangeInfo newExchangeInfo)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (newExchangeInfo == null)
            {
                throw new ArgumentNullException("newExchangeInfo");
            }
            // With _id 0 there is no stored row to target, because only FromDb supplies a real
            // key.
            if (_id == 0)
            {
                throw new ChicagoExchangeInfoException("Попытка обновления не созданого ChicagoExchangeInfo");
            }

            // The SQL for the changed mapped columns; it may be empty when nothing mapped differs.
            string updateCommand = TheSqlGenerator.BuildUpdate(this, newExchangeInfo);
            // Skips the database only when no mapped column changed and the keys compare equal
            // under CryptData's == operator.
            if (string.IsNullOrEmpty(updateCommand) && UserKey == newExchangeInfo.UserKey)
            {
                return;
            }

            // The column update and the key update run in one SqlTransaction. On any exception the
            // transaction rolls back, the exception is rethrown, and the in-memory copy below
            // never runs.
            using (SqlTransaction transaction = connection.BeginTransaction())
            {
                try
                {
                    using (SqlCommand updateCommandWithKeys = connection.CreateCommand())
                    {
                        updateCommandWithKeys.Transaction = transaction;
                        // The text may be empty here. It is executed only when non-empty, but the
                        // command object is still needed for the key update.
                        updateCommandWithKeys.CommandText = updateCommand;
                        updateCommandWithKeys.CommandType = CommandType.Text;
                        updateCommandWithKeys.CommandTimeout = CommandTimeOut;
                        if (!string.IsNullOrEmpty(updateCommand))
                        {
                            updateCommandWithKeys.ExecuteNonQuery();
                        }

                        // The same command is reused with new text and parameters. The key is
                        // written whenever this point is reached, and ToByteArray is called on the
                        // new key, so newExchangeInfo.UserKey must not be null.
                        updateCommandWithKeys.CommandText = CmdUpdateUserKey;
                        updateCommandWithKeys.Parameters.AddWithValue("@userKey",
                            newExchangeInfo.UserKey.ToByteArray());
                        updateCommandWithKeys.Parameters.AddWithValue("@id", _id);
                        updateCommandWithKeys.ExecuteNonQuery();
                    }

                    transaction.Commit();
                }
                catch
                {
                    transaction.Rollback();
                    throw;
                }
            }

            // Runs only after a successful commit. _id, the three last times and IsAdvancedLogging
            // keep their current values.
            Active = newExchangeInfo.Active;
            ImportSchedule = newExchangeInfo.ImportSchedule;
            ExportSchedule = newExchangeInfo.ExportSchedule;
            ExportRestSchedule = newExchangeInfo.ExportRestSchedule;
            UserKey = newExchangeInfo.UserKey;
            SyncFolderPath = newExchangeInfo.SyncFolderPath;
            FormFilter = newExchangeInfo.FormFilter;
            IdMarketUser = newExchangeInfo.IdMarketUser;
            DepthDeleteOldDocs = newExchangeInfo.DepthDeleteOldDocs;
            DepthOfFullExport = newExchangeInfo.DepthOfFullExport;
            PriceList = newExchangeInfo.PriceList;
        }

        /// <summary>
        /// Same pattern: the connection is opened here and closed in finally around the connection
        /// overload.
        /// </summary>
        public void UpdateLastExportTime(string connectionString, DateTime lastExportTime)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();

                try
                {
                    UpdateLastExportTime(connection, lastExportTime);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Fails before writing when the instance has no key.
        /// </summary>
        public void UpdateLastExportTime(SqlConnection connection, DateTime lastExportTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (_id == 0)
            {
                throw new ChicagoExchangeInfoException("Попытка обновления 'Время последнего экспорта' не созданого ChicagoExchangeInfo");
            }

            // The write comes first and the property is set only if it succeeds, so a failed write
            // leaves LastExportTime unchanged.
            UpdateLastTimeCore(connection, _id, lastExportTime, CmdUpdateLastExportTime);
            LastExportTime = lastExportTime;
        }


        /// <summary>
        /// Same pattern as UpdateLastExportTime, for the rest-export timestamp.
        /// </summary>
        public void UpdateLastExportRestTime(string connectionString, DateTime lastExportRestTime)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();

                try
                {
                    UpdateLastExportRestTime(connection, lastExportRestTime);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Fails before writing when the instance has no key.
        /// </summary>
        public void UpdateLastExportRestTime(SqlConnection connection, DateTime lastExportRestTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (_id == 0)
            {
                throw new ChicagoExchangeInfoException("Попытка обновления 'Время последнего экспорта остатков' не созданого ChicagoExchangeInfo");
            }

            // The property changes only after the database write returns without an exception.
            UpdateLastTimeCore(connection, _id, lastExportRestTime, CmdUpdateLastExportRestTime);
            LastExportRestTime = lastExportRestTime;
        }


        /// <summary>
        /// Same pattern, for the import timestamp.
        /// </summary>
        public void UpdateLastImportTime(string connectionString, DateTime lastImportTime)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();

                try
                {
                    UpdateLastImportTime(connection, lastImportTime);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Fails before writing when the instance has no key.
        /// </summary>
        public void UpdateLastImportTime(SqlConnection connection, DateTime lastImportTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (_id == 0)
            {
                throw new ChicagoExchangeInfoException("Попытка обновления 'Время последнего импорта' не созданого ChicagoExchangeInfo");
            }

            // The property changes only after the database write returns without an exception.
            UpdateLastTimeCore(connection, _id, lastImportTime, CmdUpdateLastImportTime);
            LastImportTime = lastImportTime;
        }

        /// <summary>
        /// Opens its own connection, returns the loaded instance and closes the connection in
        /// finally.
        /// </summary>
        public static ChicagoExchangeInfo FromDb(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();

                try
                {
                    return FromDb(connection);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Needs an open connection. The result is never null: the loop below exits only after a
        /// row has been read.
        /// </summary>
        public static ChicagoExchangeInfo FromDb(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            ChicagoExchangeInfo exchangeInfo = null;
            // Runs before the read so the row built below always has version-2 schedule values.
            UpgradeScheduleVersion(connection);

            // The first pass reads the row. If the table is empty, it inserts a default row and
            // loops, so the second pass normally reads that new row.
            while (true)
            {
                using (SqlCommand cmdSelectExchangeInfo = connection.CreateCommand())
                {
                    cmdSelectExchangeInfo.CommandText = CmdSelectOne;
                    cmdSelectExchangeInfo.CommandType = CommandType.Text;
                    cmdSelectExchangeInfo.CommandTimeout = CommandTimeOut;
                    using (SqlDataReader exchangeInfoReader =
                        cmdSelectExchangeInfo.ExecuteReader(CommandBehavior.SingleRow))
                    {
                        if (exchangeInfoReader.Read())
                        {
                            // The direct casts need each column to be non-NULL and of the exact
                            // CLR type (int, bool, string); a NULL there throws
                            // InvalidCastException. Only the key and the three timestamps go
                            // through ConvertUtils helpers.
                            exchangeInfo = new ChicagoExchangeInfo(
                                id: (int) exchangeInfoReader["Код записи"],
                                active: (bool) exchangeInfoReader["Активный"],
                                syncFolderPath: (string) exchangeInfoReader["Путь к папке синхронизации"],
                                exportSchedule: new Schedule(
                                    period: new ScheduleTime((int) exchangeInfoReader["Период экспорта"]),
                                    begin: new ScheduleTime((int) exchangeInfoReader["Начало экспорта"]),
                                    end: new ScheduleTime((int) exchangeInfoReader["Конец экспорта"]),
                                    dayOfWeek: (ScheduleDayOfWeek) exchangeInfoReader["Дни недели экспорта"],
                                    dayOfMonth: (int) exchangeInfoReader["День месяца экспорта"]),
                                exportRestSchedule: new Schedule(
                                    period: new ScheduleTime((int) exchangeInfoReader["Период экспорта остатков"]),
                                    begin: new ScheduleTime((int) exchangeInfoReader["Начало экспорта остатков"]),
                                    end: new ScheduleTime((int) exchangeInfoReader["Конец экспорта остатков"]),
                                    dayOfWeek: (ScheduleDayOfWeek) exchangeInfoReader["Дни недели экспорта остатков"],
                                    dayOfMonth: (int) exchangeInfoReader["День месяца экспорта остатков"]),
                                importSchedule: new Schedule(
                                    period: new ScheduleTime((int) exchangeInfoReader["Период импорта"]),
                                    begin: new ScheduleTime((int) exchangeInfoReader["Начало импорта"]),
                                    end: new ScheduleTime((int) exchangeInfoReader["Конец импорта"]),
                                    dayOfWeek: (ScheduleDayOfWeek) exchangeInfoReader["Дни недели импорта"],
                                    dayOfMonth: (int) exchangeInfoReader["День месяца импорта"]),
                                idMarketUser: (int) exchangeInfoReader["Код пользователя"],
                                userKey: ConvertUtils.SafeCastBlobToCryptData(exchangeInfoReader["Ключ пользователя"]),
                                filter: (int) exchangeInfoReader["Фильтр"],
                                lastExportTime: ConvertUtils.SafeCastDateTime(exchangeInfoReader["Время последнего экспорта"]),
                                lastExportRestTime: ConvertUtils.SafeCastDateTime(exchangeInfoReader["Время последнего экспорта остатков"]),
                                lastImportTime: ConvertUtils.SafeCastDateTime(exchangeInfoReader["Время последнего импорта"]),
                                depthDeleteOldDocs: (int)exchangeInfoReader["Глубина удаления старых документов"],
                                depthOfFullExport: (int) exchangeInfoReader["Глубина полного экспорта в днях"],
                                priceList: (int) exchangeInfoReader["Код прайса"]);
                        }
                        exchangeInfoReader.Close();
                    }
                }

                // A row was found, so no insert is needed.
                if (exchangeInfo != null)
                {
                    break;
                }

                // Reached only when the SELECT returned no row. After the insert the loop repeats
                // the SELECT.
                using (SqlCommand cmdCreateEx = connection.CreateCommand())
                {
                    cmdCreateEx.CommandText = CmdCreateNew;
                    cmdCreateEx.CommandType = CommandType.Text;
                    cmdCreateEx.CommandTimeout = CommandTimeOut;
                    cmdCreateEx.ExecuteNonQuery();
                }
            }

            return exchangeInfo;
        }

        /// <summary>
        /// Checks whether the stored row still uses schedule version 1. If so, it converts all
        /// three schedules with Schedule.FromOldVersion and writes them back as version 2.
        /// </summary>
        private static void UpgradeScheduleVersion(SqlConnection connection)
        {
            bool isFirstVersionSchedule = false;

            ScheduleOld importScheduleOld = default(ScheduleOld);
            ScheduleOld exportScheduleOld = default(ScheduleOld);
            ScheduleOld exportRestScheduleOld = default(ScheduleOld);

            using (SqlDataReader exchangeInfoReader = connection.ExecuteReader(CommandBehavior.SingleRow, CmdSelectOne))
            {
                // An empty table, or any version other than 1, leaves the flag false and the
                // method returns without writing.
                if (exchangeInfoReader.Read() && (int)exchangeInfoReader["Версия расписания"] == 1)
                {
                    isFirstVersionSchedule = true;

                    // Version-1 rows hold plain ints, which ScheduleOld takes as they are. The
                    // weekday is unboxed as int first and then converted to the enum. The
                    // conversion rules live in Schedule.FromOldVersion.
                    importScheduleOld = new ScheduleOld(
                        period: (int) exchangeInfoReader["Период импорта"],
                        begin: (int) exchangeInfoReader["Начало импорта"],
                        end: (int) exchangeInfoReader["Конец импорта"],
                        dayOfWeek: (ScheduleDayOfWeek) (int) exchangeInfoReader["Дни недели импорта"]);

                    exportScheduleOld = new ScheduleOld(
                        period: (int) exchangeInfoReader["Период экспорта"],
                        begin: (int) exchangeInfoReader["Начало экспорта"],
                        end: (int) exchangeInfoReader["Конец экспорта"],
                        dayOfWeek: (ScheduleDayOfWeek) (int) exchangeInfoReader["Дни недели экспорта"]);

                    exportRestScheduleOld = new ScheduleOld(
                        period: (int) exchangeInfoReader["Период экспорта остатков"],
                        begin: (int) exchangeInfoReader["Начало экспорта остатков"],
                        end: (int) exchangeInfoReader["Конец экспорта остатков"],
                        dayOfWeek: (ScheduleDayOfWeek) (int) exchangeInfoReader["Дни недели экспорта остатков"]);
                }
                exchangeInfoReader.Close();
            }

            if (!isFirstVersionSchedule)
            {
                return;
            }

            // The old values are converted only after the reader is closed, so the same connection
            // is free for the update.
            Schedule newImportSchedule = Schedule.FromOldVersion(importScheduleOld);
            Schedule newExportFullSchedule = Schedule.FromOldVersion(exportScheduleOld);
            Schedule newExportRestSchedule = Schedule.FromOldVersion(exportRestScheduleOld);

            // TimeSpan.MaxValue is passed as the scope timeout. Calling Complete before disposal
            // marks the scope as successful.
            using (var transaction = new System.Transactions.TransactionScope(
                System.Transactions.TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                // Values are passed as minute counts through TotalMinutes, matching the attribute
                // mapping, and weekdays are passed as int. Day of month is not part of this
                // statement.
                connection.ExecuteNonQuery(CmdUpgradeSchedule,
                    new SqlParameter("@periodImport", newImportSchedule.Period.TotalMinutes),
                    new SqlParameter("@beginImport", newImportSchedule.Begin.TotalMinutes),
                    new SqlParameter("@endImport", newImportSchedule.End.TotalMinutes),
                    new SqlParameter("@daysOfWeekImport", (int)newImportSchedule.DayOfWeek),
                    new SqlParameter("@periodExportFull", newExportFullSchedule.Period.TotalMinutes),
                    new SqlParameter("@beginExportFull", newExportFullSchedule.Begin.TotalMinutes),
                    new SqlParameter("@endExportFull", newExportFullSchedule.End.TotalMinutes),
                    new SqlParameter("@daysOfWeekExportFull", (int)newExportFullSchedule.DayOfWeek),
                    new SqlParameter("@periodExportRest", newExportRestSchedule.Period.TotalMinutes),
                    new SqlParameter("@beginExportRest", newExportRestSchedule.Begin.TotalMinutes),
                    new SqlParameter("@endExportRest", newExportRestSchedule.End.TotalMinutes),
                    new SqlParameter("@daysOfWeekExportRest", (int)newExportRestSchedule.DayOfWeek));

                transaction.Complete();
            }
        }

        /// <summary>
        /// Places the SQL text of the timestamp from DateTimeToSqlString and the int key into the
        /// template with string.Format. No parameters are used and no timeout is set, so the
        /// command runs with the default.
        /// </summary>
        private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
        {
            using (SqlCommand cmdUpdateLastImportTime = connection.CreateCommand())
            {
                cmdUpdateLastImportTime.CommandText = string.Format(updateCommandText,
                    ConvertUtils.DateTimeToSqlString(time), cod);
                cmdUpdateLastImportTime.ExecuteNonQuery();
            }
        }
    }

    /// <summary>
    /// Thrown by the Update methods when _id is 0. The four constructors follow the standard
    /// exception pattern, including the serialization constructor that [Serializable] uses.
    /// </summary>
    [Serializable]
    internal class ChicagoExchangeInfoException : Exception
    {
        public ChicagoExchangeInfoException ()
		{
		}

		public ChicagoExchangeInfoException (string message) : base (message)
		{
		}

		public ChicagoExchangeInfoException (string message, Exception inner) : base(message, inner)
		{
		}

		protected ChicagoExchangeInfoException (
			System.Runtime.Serialization.SerializationInfo info,
			System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
    }
}
