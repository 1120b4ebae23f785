/*
 * Maps the single settings row of the table vedkНастройки to an object and keeps the two in step.
 * FromDb reads the first row. When the table is empty, it inserts a row with Активный = 0 and
 * reads again, and it is the only shown path that gives an instance a nonzero _id. Update takes a
 * second instance, usually built with the public constructor, and writes the differing attributed
 * columns and encrypted values in one transaction before copying the new values into this
 * instance. The three UpdateLast...Time methods each write one timestamp column, and IsSupported
 * checks that the table exists.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;

namespace GaldaTix.Utils.LordaDor
{
    /// <summary>
    /// Описывает синхронизацию с elnovik
    /// </summary>
    [SqlTable("vedkНастройки")]
    public class LordaDorInfo
    {
        /// <summary>
        /// The SqlColumn name of each property matches the column FromDb reads for it. The
        /// SqlGenerator built from this type produces the UPDATE text that HaveChanges and Update
        /// rely on.
        /// </summary>
        [SqlColumn("Активный")]
        public bool Active { get; private set; }

        [SqlColumn("Путь к папке синхронизации")]
        public string SyncFolderPath { get; private set; }

        /// <summary>
        /// Each SqlMultiColumns pairs one part of the Schedule with its column. FromDb reads the
        /// same five columns as int values, turning the three time parts into ScheduleTime and
        /// casting the day-of-week column to ScheduleDayOfWeek. Only the time parts carry the extra
        /// TotalMinutes argument.
        /// </summary>
        [SqlMultiColumns("Begin", @"Начало экспорта", "TotalMinutes")]
        [SqlMultiColumns("End", @"Конец экспорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", @"Дни недели экспорта")]
        [SqlMultiColumns("Period", @"Период экспорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", @"День месяца экспорта")]
        public Schedule ExportSchedule { get; private set; }

        /// <summary>
        /// Same five-part mapping as ExportSchedule, on the columns for the rest export.
        /// </summary>
        [SqlMultiColumns("Begin", @"Начало экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("End", @"Конец экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", @"Дни недели экспорта остатков")]
        [SqlMultiColumns("Period", @"Период экспорта остатков", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", @"День месяца экспорта остатков")]
        public Schedule ExportRestSchedule { get; private set; }

        /// <summary>
        /// Same five-part mapping as ExportSchedule, on the import columns.
        /// </summary>
        [SqlMultiColumns("Begin", "Начало импорта", "TotalMinutes")]
        [SqlMultiColumns("End", "Конец импорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfWeek", "Дни недели импорта")]
        [SqlMultiColumns("Period", "Период импорта", "TotalMinutes")]
        [SqlMultiColumns("DayOfMonth", @"День месяца импорта")]
        public Schedule ImportSchedule { get; private set; }

        /// <summary>
        /// Filled from the constructor argument named filter and read from the Фильтр column.
        /// </summary>
        [SqlColumn("Фильтр")]
        public int FormFilter { get; private set; }

        [SqlColumn("Код договора")]
        public int Contract { get; private set; }

        [SqlColumn("Код пользователя")]
        public int IdMarketUser { get; private set; }

        /// <summary>
        /// Has no SqlColumn attribute. FromDb reads it from the Ключ пользователя blob, and Update
        /// writes it with its own parameterized command when the != operator reports a difference.
        /// </summary>
        public CryptData UserKey { get; private set; }

        /// <summary>
        /// Update never sets this. The public constructor gives DateTime.MinValue, FromDb reads
        /// Время последнего экспорта, and UpdateLastExportTime writes it.
        /// </summary>
        public DateTime LastExportTime { get; private set; }

        /// <summary>
        /// Handled like LastExportTime, through its own column and UpdateLastExportRestTime.
        /// </summary>
        public DateTime LastExportRestTime { get; private set; }

        /// <summary>
        /// Handled like LastExportTime, through its own column and UpdateLastImportTime.
        /// </summary>
        public DateTime LastImportTime { get; private set; }

        [SqlColumn("Глубина удаления старых документов")]
        public int DepthDeleteOldDocs { get; private set; }

        [SqlColumn("Глубина полного экспорта в днях")]
        public int DepthOfFullExport { get; private set; }

        [SqlColumn("Email адрес для отправки отчетов")]
        public string EmailAddress { get; private set; }

        [SqlColumn("Email адрес отправителя")]
        public string EmailSenderAddress { get; private set; }

        [SqlColumn("Smtp сервер")]
        public string SmtpServer { get; private set; }

        [SqlColumn("Smtp порт")]
        public int SmtpPort { get; private set; }

        [SqlColumn("Smtp логин")]
        public string SmtpLogin { get; private set; }

        /// <summary>
        /// Like UserKey, it comes from a blob column (Smtp пароль) and is written by a separate
        /// command in Update rather than by the generated SQL.
        /// </summary>
        public CryptData SmtpPassword { get; private set; }

        [SqlColumn("Smtp SSL включен")]
        public bool SmtpIsSslEnabled { get; private set; }

        #region Constructors and Private fields

        /// <summary>
        /// Описывает синхронизацию с elnovik
        /// </summary>
        public LordaDorInfo
        (
            bool active,
            string syncFolderPath,
            Schedule exportSchedule,
            Schedule exportRestSchedule,
            Schedule importSchedule,
            int idMarketUser,
            CryptData userKey,
            int filter,
            int depthDeleteOldDocs,
            int depthOfFullExport,
            int contract,
            string emailAddress,
            string emailSenderAddress,
            string smtpServer,
            int smtpPort,
            string smtpLogin,
            CryptData smtpPassword,
            bool smtpIsSslEnabled,
            string importLogin,
            CryptData importPassword,
            string webServiceUrl,
            string proxyHost,
            int proxyPort,
            string proxyLogin,
            CryptData proxyPassword
        )
            : this(
            0,
            active,
            syncFolderPath,
            exportSchedule,
            exportRestSchedule,
            importSchedule,
            idMarketUser,
            userKey,
            filter,
            DateTime.MinValue,
            DateTime.MinValue,
            DateTime.MinValue,
            depthDeleteOldDocs,
            depthOfFullExport,
            contract,
            emailAddress,
            emailSenderAddress,
            smtpServer,
            smtpPort,
            smtpLogin,
            smtpPassword,
            smtpIsSslEnabled,
            importLogin,
            importPassword,
            webServiceUrl,
            proxyHost,
            proxyPort,
            proxyLogin,
            proxyPassword
        )
        {
        }

        /// <summary>
        /// Описывает синхронизацию с elnovik
        /// </summary>
        private LordaDorInfo
        (
            int id,
            bool active,
            string syncFolderPath,
            Schedule exportSchedule,
            Schedule exportRestSchedule,
            Schedule importSchedule,
            int idMarketUser,
            CryptData userKey,
            int filter,
            DateTime lastExportTime,
            DateTime lastExportRestTime,
            DateTime lastImportTime,
            int depthDeleteOldDocs,
            int depthOfFullExport,
            int contract,
            string emailAddress,
            string emailSenderAddress,
            string smtpServer,
            int smtpPort,
            string smtpLogin,
            CryptData smtpPassword,
            bool smtpIsSslEnabled,
            string importLogin,
            CryptData importPassword,
            string webServiceUrl,
            string proxyHost,
            int proxyPort,
            string proxyLogin,
            CryptData proxyPassword
        )
        {
            // _id is the Код записи of the row. Zero means the instance was not read from the
            // database, and every update method refuses it.
            _id = id;

            // The parameter order has to match the argument list in FromDb. Many neighbouring
            // parameters share a type, so a swap would still compile and put values into the wrong
            // properties.
            Active = active;
            SyncFolderPath = syncFolderPath;
            ExportSchedule = exportSchedule;
            ExportRestSchedule = exportRestSchedule;
            ImportSchedule = importSchedule;
            IdMarketUser = idMarketUser;
            UserKey = userKey;
            FormFilter = filter;
            // The public constructor passes DateTime.MinValue for these three, so a fresh instance
            // starts with no recorded export or import.
            LastExportTime = lastExportTime;
            LastExportRestTime = lastExportRestTime;
            LastImportTime = lastImportTime;
            DepthDeleteOldDocs = depthDeleteOldDocs;
            DepthOfFullExport = depthOfFullExport;
            Contract = contract;
            EmailAddress = emailAddress;
            EmailSenderAddress = emailSenderAddress;
            SmtpServer = smtpServer;
            SmtpPort = smtpPort;
            SmtpLogin = smtpLogin;
            SmtpPassword = smtpPassword;
            SmtpIsSslEnabled = smtpIsSslEnabled;
            ImportLogin = importLogin;
            ImportPassword = importPassword;
            WebServiceUrl = webServiceUrl;
            ProxyHost = proxyHost;
            ProxyPort = proxyPort;
            ProxyLogin = proxyLogin;
            ProxyPassword = proxyPassword;
        }
        #endregion

        #region Sql

        /// <summary>
        /// Readonly, so Update never changes which row an instance points to.
        /// </summary>
        private readonly int _id;

        /// <summary>
        /// Number of settings tables IsSupported expects the INFORMATION_SCHEMA query to count.
        /// </summary>
        private const int CountOfSupportedTables = 1;


        /// <summary>
        /// TOP 1 without ORDER BY: FromDb works with one row only, whichever the server returns
        /// first.
        /// </summary>
        private const string CmdSelectOne = @"SELECT TOP 1 * FROM [vedkНастройки]";

        /// <summary>
        /// Shared by all instances and built once from this type. Its BuildUpdate output drives
        /// both HaveChanges and Update.
        /// </summary>
        private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof(LordaDorInfo));

        /// <summary>
        /// Sets only Активный to 0. FromDb runs this when its select finds no row and then reads
        /// again. Every other column FromDb casts directly therefore has to obtain a non-NULL value
        /// some way other than this statement.
        /// </summary>
        private const string CmdCreateNew = @"INSERT INTO [vedkНастройки] ([Активный]) VALUES (0)";

        /// <summary>
        /// Counts rows in INFORMATION_SCHEMA.TABLES named vedkНастройки, with NOLOCK so the check
        /// does not wait on locks. A present table gives 1, an absent one gives 0.
        /// </summary>
        private const string CmdTableExists = @"SELECT COUNT(*) AS [Количество таблиц]
                FROM (SELECT TABLE_NAME
                    FROM INFORMATION_SCHEMA.TABLES WITH (NOLOCK)
                    WHERE TABLE_NAME IN ('vedkНастройки')
                    ) T";

        /// <summary>
        /// The blob columns are written through @ parameters holding byte arrays. The time updates
        /// below instead use {0}/{1} placeholders filled by string.Format.
        /// </summary>
        private const string CmdUpdateUserKey = @"UPDATE [vedkНастройки] SET [Ключ пользователя]=@userKey WHERE [Код записи]=@id";
        /// <summary>
        /// UpdateLastTimeCore puts the text from ConvertUtils.DateTimeToSqlString into {0} and the
        /// row id into {1}.
        /// </summary>
        private const string CmdUpdateLastExportTime = @"UPDATE [vedkНастройки] SET [Время последнего экспорта]={0} WHERE [Код записи]={1}";
        private const string CmdUpdateLastExportRestTime = @"UPDATE [vedkНастройки] SET [Время последнего экспорта остатков]={0} WHERE [Код записи]={1}";
        private const string CmdUpdateLastImportTime = @"UPDATE [vedkНастройки] SET [Время последнего импорта]={0} WHERE [Код записи]={1}";
        private const string CmdUpdateSmtpPassword = @"UPDATE [vedkНастройки] SET [Smtp пароль]=@smtpPsw WHERE [Код записи]=@id";

        /// <summary>
        /// True when BuildUpdate returns non-empty SQL text for the two instances. Unlike Update,
        /// it adds no separate comparison of UserKey and the three passwords.
        /// </summary>
        public bool HaveChanges(LordaDorInfo newExchangeInfo)
        {
            return !String.IsNullOrEmpty(TheSqlGenerator.BuildUpdate(this, newExchangeInfo));
        }

        /// <summary>
        /// Opens a connection for this one call and closes it in finally even when the check
        /// throws. An empty string is rejected just like null. The other string overloads below
        /// follow the same pattern.
        /// </summary>
        public static bool IsSupported(string connectionString)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();
                try
                {
                    return IsSupported(cn);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        /// <summary>
        /// Runs on a connection that is already open and stays owned by the caller. With the table
        /// present, COUNT(*) is 1, equal to CountOfSupportedTables, so the result is true. With it
        /// absent, or if no row is read, the result stays false.
        /// </summary>
        public static bool IsSupported(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            var isExists = false;

            using (var cmd = connection.CreateCommand())
            {
                cmd.CommandText = CmdTableExists;
                cmd.CommandType = CommandType.Text;
                // 360 seconds, the same timeout used by the select and insert in FromDb and by the
                // commands in Update.
                cmd.CommandTimeout = 360;
                using (var reader = cmd.ExecuteReader(CommandBehavior.SingleRow))
                {
                    if (reader.Read())
                    {
                        isExists = reader.GetInt32(0) == CountOfSupportedTables;
                    }
                    reader.Close();
                }
            }
            return isExists;
        }

        /// <summary>
        /// Used by Update for the Импорт пароль blob.
        /// </summary>
        private const string CmdUpdateImportPassword = @"UPDATE [vedkНастройки] SET [Импорт пароль]=@importPsw WHERE [Код записи]=@id";

        public void Update(string connectionString, LordaDorInfo newExchangeInfo)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();
                try
                {
                    Update(cn, newExchangeInfo);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        /// <summary>
        /// Requires this instance to come from FromDb, so that _id is nonzero. newExchangeInfo
        /// carries the wanted values and is only read.
        /// </summary>
        public void Update(SqlConnection connection, LordaDorInfo newExchangeInfo)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            if (newExchangeInfo == null)
            {
                throw new ArgumentNullException("newExchangeInfo");
            }

            if (_id == 0)
            {
                throw new LordaDorInfoException("Попытка обновления не созданого LordaDorInfo");
            }

            // Empty text means BuildUpdate found no difference in the columns it handles. The
            // encrypted values are compared separately just below, because their own commands
            // write them.
            var sqlText = TheSqlGenerator.BuildUpdate(this, newExchangeInfo);

            // Nothing to write, so it returns before opening a transaction and leaves this
            // instance as it is.
            if (String.IsNullOrEmpty(sqlText) &&
                UserKey == newExchangeInfo.UserKey &&
                SmtpPassword == newExchangeInfo.SmtpPassword &&
                ImportPassword == newExchangeInfo.ImportPassword &&
                ProxyPassword == newExchangeInfo.ProxyPassword)
            {
                return;
            }

            // All writes share one transaction, so the row never keeps only some of the new
            // values.
            using (var transaction = connection.BeginTransaction())
            {
                try
                {
                    using (var cmd = connection.CreateCommand())
                    {
                        // SqlClient requires a command on a connection with a pending local
                        // transaction to be enlisted in it, so this must be set before any
                        // ExecuteNonQuery.
                        cmd.Transaction = transaction;
                        cmd.CommandTimeout = 360;
                        // Example: if only SmtpPassword differs, sqlText is empty, this block is
                        // skipped, and only the SMTP password command runs.
                        if (!String.IsNullOrEmpty(sqlText))
                        {
                            cmd.CommandText = sqlText;
                            cmd.CommandType = CommandType.Text;
                            cmd.ExecuteNonQuery();
                        }

                        // This is the first parameterized command on a fresh cmd, so there is
                        // nothing to clear. The later blocks clear first because each one adds @id
                        // again.
                        if (UserKey != newExchangeInfo.UserKey)
                        {
                            cmd.CommandText = CmdUpdateUserKey;
                            cmd.Parameters.AddWithValue("@userKey", newExchangeInfo.UserKey.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (SmtpPassword != newExchangeInfo.SmtpPassword)
                        {
                            cmd.CommandText = CmdUpdateSmtpPassword;
                            // Without this Clear, @id from an earlier block would be declared
                            // twice on the same command.
                            cmd.Parameters.Clear();
                            cmd.Parameters.AddWithValue("@smtpPsw", newExchangeInfo.SmtpPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (ImportPassword != newExchangeInfo.ImportPassword)
                        {
                            cmd.CommandText = CmdUpdateImportPassword;
                            cmd.Parameters.Clear();
                            cmd.Parameters.AddWithValue("@importPsw", newExchangeInfo.ImportPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (ProxyPassword != newExchangeInfo.ProxyPassword)
                        {
                            cmd.CommandText = CmdUpdateProxyPassword;
                            cmd.Parameters.Clear();
                            cmd.Parameters.AddWithValue("@proxyPsw", newExchangeInfo.ProxyPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }
                    }
                    // Commits only after every needed command has succeeded.
                    transaction.Commit();
                }
                catch
                {
                    // Any failure rolls back all writes above and is rethrown. The assignments
                    // below are then skipped, so this instance still matches the unchanged row.
                    transaction.Rollback();
                    throw;
                }
            }

            // Copies every new value into this instance, so a later Update compares against the
            // stored state. _id and the three last times keep their previous values.
            Active = newExchangeInfo.Active;
            ImportSchedule = newExchangeInfo.ImportSchedule;
            ExportSchedule = newExchangeInfo.ExportSchedule;
            ExportRestSchedule = newExchangeInfo.ExportRestSchedule;
            UserKey = newExchangeInfo.UserKey;
            SyncFolderPath = newExchangeInfo.SyncFolderPath;
            IdMarketUser = newExchangeInfo.IdMarketUser;
            FormFilter = newExchangeInfo.FormFilter;
            DepthDeleteOldDocs = newExchangeInfo.DepthDeleteOldDocs;
            DepthOfFullExport = newExchangeInfo.DepthOfFullExport;
            Contract = newExchangeInfo.Contract;
            EmailAddress = newExchangeInfo.EmailAddress;
            EmailSenderAddress = newExchangeInfo.EmailSenderAddress;
            SmtpServer = newExchangeInfo.SmtpServer;
            SmtpPort = newExchangeInfo.SmtpPort;
            SmtpLogin = newExchangeInfo.SmtpLogin;
            SmtpPassword = newExchangeInfo.SmtpPassword;
            SmtpIsSslEnabled = newExchangeInfo.SmtpIsSslEnabled;
            ImportLogin = newExchangeInfo.ImportLogin;
            ImportPassword = newExchangeInfo.ImportPassword;
            WebServiceUrl = newExchangeInfo.WebServiceUrl;
            ProxyHost = newExchangeInfo.ProxyHost;
            ProxyPort = newExchangeInfo.ProxyPort;
            ProxyLogin = newExchangeInfo.ProxyLogin;
            ProxyPassword = newExchangeInfo.ProxyPassword;
        }

        public void UpdateLastExportTime(string connectionString, DateTime lastExportTime)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();               
                try
                {
                    UpdateLastExportTime(cn, lastExportTime);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        public void UpdateLastExportTime(SqlConnection connection, DateTime lastExportTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            // An instance from the public constructor has _id 0 and is refused here before any SQL
            // runs.
            if (_id == 0)
            {
                throw new LordaDorInfoException("Попытка обновления 'Время последнего экспорта' не созданого LordaDorInfo");
            }

            // The timestamp is written first, and the property below changes only if that write
            // did not throw.
            UpdateLastTimeCore(connection, _id, lastExportTime, CmdUpdateLastExportTime);

            LastExportTime = lastExportTime;
        }

        public void UpdateLastExportRestTime(string connectionString, DateTime lastExportRestTime)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();
                try
                {
                    UpdateLastExportRestTime(cn, lastExportRestTime);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        public void UpdateLastExportRestTime(SqlConnection connection, DateTime lastExportRestTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            // Same guard and order as UpdateLastExportTime, for the rest-export timestamp.
            if (_id == 0)
            {
                throw new LordaDorInfoException("Попытка обновления 'Время последнего экспорта остатков' не созданого LordaDorInfo");
            }

            UpdateLastTimeCore(connection, _id, lastExportRestTime, CmdUpdateLastExportRestTime);

            LastExportRestTime = lastExportRestTime;
        }

        public void UpdateLastImportTime(string connectionString, DateTime lastImportTime)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();
                try
                {
                    UpdateLastImportTime(cn, lastImportTime);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        public void UpdateLastImportTime(SqlConnection connection, DateTime lastImportTime)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            // Same guard and order as UpdateLastExportTime, for the import timestamp.
            if (_id == 0)
            {
                throw new LordaDorInfoException("Попытка обновления 'Время последнего импорта' не созданого LordaDorInfo");
            }

            UpdateLastTimeCore(connection, _id, lastImportTime, CmdUpdateLastImportTime);

            LastImportTime = lastImportTime;
        }

        private const string CmdUpdateProxyPassword = @"UPDATE [vedkНастройки] SET [Прокси пароль]=@proxyPsw WHERE [Код записи]=@id";

        public static LordaDorInfo FromDb(string connectionString)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (var cn = new SqlConnection(connectionString))
            {
                cn.Open();
                try
                {
                    return FromDb(cn);
                }
                finally
                {
                    cn.Close();
                }
            }
        }

        /// <summary>
        /// Loops until a row is read. Each pass selects the first row and returns it, or, when the
        /// table is empty, inserts a row and tries again. That means one pass normally, or two when
        /// the row had to be created.
        /// </summary>
        public static LordaDorInfo FromDb(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            while (true)
            {
                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandText = CmdSelectOne;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandTimeout = 360;
                    using (var reader = cmd.ExecuteReader(CommandBehavior.SingleRow))
                    {
                        LordaDorInfo result;
                        // Each plain cast needs a non-NULL value of exactly that type, since
                        // casting DBNull fails. The blob and date columns go through the SafeCast
                        // helpers instead.
                        if (reader.Read())
                        {
                            // Argument order follows the private constructor. Each Schedule is
                            // built from period, begin, end, day-of-week and day-of-month, in that
                            // order.
                            result = new LordaDorInfo(
                                (int) reader["Код записи"],
                                (bool) reader["Активный"],
                                (string) reader["Путь к папке синхронизации"],
                                new Schedule(
                                    new ScheduleTime((int)reader["Период экспорта"]),
                                    new ScheduleTime((int)reader["Начало экспорта"]),
                                    new ScheduleTime((int)reader["Конец экспорта"]),
                                    (ScheduleDayOfWeek)reader["Дни недели экспорта"],
                                    (int)reader["день месяца экспорта"]
                                    ),
                                new Schedule(
                                    new ScheduleTime((int)reader["Период экспорта остатков"]),
                                    new ScheduleTime((int)reader["Начало экспорта остатков"]),
                                    new ScheduleTime((int)reader["Конец экспорта остатков"]),
                                    (ScheduleDayOfWeek)reader["Дни недели экспорта остатков"],
                                    (int)reader["день месяца экспорта остатков"]
                                    ),
                                  new Schedule(
                                    new ScheduleTime((int)reader["Период импорта"]),
                                    new ScheduleTime((int)reader["Начало импорта"]),
                                    new ScheduleTime((int)reader["Конец импорта"]),
                                    (ScheduleDayOfWeek)reader["Дни недели импорта"],
                                    (int)reader["день месяца импорта"]
                                    ),
                                (int) reader["Код пользователя"],
                                reader["Ключ пользователя"].SafeCastBlobToCryptData(),
                                (int) reader["Фильтр"],
                                reader["Время последнего экспорта"].SafeCastDateTime(),
                                reader["Время последнего экспорта остатков"].SafeCastDateTime(),
                                reader["Время последнего импорта"].SafeCastDateTime(),
                                (int) reader["Глубина удаления старых документов"],
                                (int) reader["Глубина полного экспорта в днях"],
                                (int)reader["Код договора"],
                                (string)reader["Email адрес для отправки отчетов"],
                                (string)reader["Email адрес отправителя"],
                                (string)reader["Smtp сервер"],
                                (int)reader["Smtp порт"],
                                (string)reader["Smtp логин"],
                                reader["Smtp пароль"].SafeCastBlobToCryptData(),
                                (bool) reader["Smtp SSL Включен"],
                                (string)reader["Импорт логин"],
                                reader["Импорт пароль"].SafeCastBlobToCryptData(),
                                (string)reader["Адрес сервиса"],
                                (string)reader["Прокси Хост"],
                                (int)reader["Прокси Порт"],
                                (string)reader["Прокси Логин"],
                                reader["Прокси Пароль"].SafeCastBlobToCryptData()
                                );
                        }
                        else
                        {
                            result = null;
                        }
                        // Closed here, before the result is returned or the insert below runs on
                        // the same connection.
                        reader.Close();
                        if (result != null)
                        {
                            return result;
                        }
                    }
                }
                using (var cmd = connection.CreateCommand())
                {
                    // Reached only when the select found no row. The loop then selects again and
                    // picks up the inserted row.
                    cmd.CommandText = CmdCreateNew;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandTimeout = 360;
                    cmd.ExecuteNonQuery();
                }
            }
        }

        [SqlColumn("Импорт логин")]
        public string ImportLogin { get; private set; }

        /// <summary>
        /// Read from the Импорт пароль blob. Update writes it with CmdUpdateImportPassword when it
        /// differs.
        /// </summary>
        public CryptData ImportPassword { get; private set; }

        [SqlColumn("Адрес сервиса")]
        public string WebServiceUrl { get; private set; }

        [SqlColumn("Прокси Хост")]
        public string ProxyHost { get; private set; }

        [SqlColumn("Прокси Порт")]
        public int ProxyPort { get; private set; }

        [SqlColumn("Прокси Логин")]
        public string ProxyLogin { get; private set; }

        /// <summary>
        /// Read from the Прокси Пароль blob and written by CmdUpdateProxyPassword in Update.
        /// </summary>
        public CryptData ProxyPassword { get; private set; }

        /// <summary>
        /// Builds the UPDATE with string.Format rather than parameters. With cod 5, the WHERE
        /// clause becomes [Код записи]=5, and {0} receives whatever text DateTimeToSqlString
        /// produces. Runs outside any transaction with the default command timeout.
        /// </summary>
        private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
        {
            using (var cmd = connection.CreateCommand())
            {
                cmd.CommandText = string.Format(updateCommandText, ConvertUtils.DateTimeToSqlString(time), cod);
                cmd.ExecuteNonQuery();
            }
        }
        #endregion

        #region Service Methods

        /// <summary>
        /// Returns defaultValue when value is DBNull, and value itself otherwise. For example,
        /// IsDbNull(DBNull.Value, 0) gives 0, and IsDbNull(7, 0) gives 7.
        /// </summary>
        private static object IsDbNull(object value, object defaultValue)
        {
            return value is DBNull ? defaultValue : value;
        }

        #endregion
    }

    /// <summary>
    /// Thrown by the update methods when the instance has no row id. The constructor taking
    /// SerializationInfo lets it be rebuilt from serialized data.
    /// </summary>
    [Serializable]
    internal class LordaDorInfoException : Exception
    {
        public LordaDorInfoException()
        {
        }

        public LordaDorInfoException(string message) : base(message)
        {
        }

        public LordaDorInfoException(string message, Exception inner) : base(message, inner)
        {
        }

        protected LordaDorInfoException(
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }
    }
}
