/*
 * Loads, creates and saves the single settings row of the VeerouteНастройки table, which holds the
 * export, rest export and import schedules along with mail, web service and proxy settings. FromDb
 * reads the first row, and when the table is empty it inserts a row with Активный=0 and reads
 * again; only instances it returns carry a nonzero record id. Properties that carry column
 * attributes are compared and written through a shared SqlGenerator. The four CryptData secrets
 * and the three last-run times are written by their own UPDATE statements. Each database method
 * has a connection-string overload that opens a connection, calls the SqlConnection overload and
 * closes it, and each write changes the in-memory properties only after its SQL succeeds.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;

namespace GaldaTix.Utils.VeerouteExchange
{
    /// <summary>
    ///     Настройки синхронизации с системой Veeroute
    /// </summary>
    [SqlTable("VeerouteНастройки")]
    public class VeerouteExchangeInfo
    {
        #region Sql generator

        /// <summary>
        /// Built once from this type's SqlTable and column attributes; Update and HaveChanges treat
        /// an empty or null result from its BuildUpdate as meaning there are no mapped columns to
        /// write.
        /// </summary>
        private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof (VeerouteExchangeInfo));

        #endregion

        #region Sql commands

        /// <summary>
        /// The count CmdTableExists must return for IsSupported to report true: the one table this
        /// class reads and writes.
        /// </summary>
        private const int CountOfSupportedTables = 1;

        /// <summary>
        /// Reads only the first row returned, so the class works with a single settings record;
        /// FromDb needs every column it names to be present in that row.
        /// </summary>
        private const string CmdSelectOne =
            "SELECT TOP 1 * FROM [VeerouteНастройки]";

        /// <summary>
        /// Used by FromDb when the SELECT finds no row. Only Активный is given here, so every other
        /// column gets whatever the table fills in, and FromDb then reads that row back with direct
        /// casts.
        /// </summary>
        private const string CmdCreateNew =
            "INSERT INTO [VeerouteНастройки] ([Активный]) VALUES (0)";

        /// <summary>
        /// Counts tables with this exact name in every schema of the database; the NOLOCK hint
        /// keeps this metadata read from waiting on locks.
        /// </summary>
        private const string CmdTableExists =
            @"SELECT COUNT(*) AS [Количество таблиц]
                FROM (SELECT TABLE_NAME
                    FROM INFORMATION_SCHEMA.TABLES WITH (NOLOCK)
                    WHERE TABLE_NAME IN ('VeerouteНастройки')
                    ) T";

        private const string CmdUpdateUserKey =
            "UPDATE [VeerouteНастройки] SET [Ключ пользователя]=@userKey WHERE [Код записи]=@id";

        /// <summary>
        /// The last-run time commands use composite format slots instead of parameters:
        /// UpdateLastTimeCore fills {0} with the text from ConvertUtils.DateTimeToSqlString and {1}
        /// with the record id.
        /// </summary>
        private const string CmdUpdateLastExportTime =
            "UPDATE [VeerouteНастройки] SET [Время последнего экспорта]={0} WHERE [Код записи]={1}";

        private const string CmdUpdateLastExportRestTime =
            "UPDATE [VeerouteНастройки] SET [Время последнего экспорта остатков]={0} WHERE [Код записи]={1}";

        private const string CmdUpdateLastImportTime =
            "UPDATE [VeerouteНастройки] SET [Время последнего импорта]={0} WHERE [Код записи]={1}";

        private const string CmdUpdateSmtpPassword =
            "UPDATE [VeerouteНастройки] SET [Smtp пароль]=@smtpPsw WHERE [Код записи]=@id";

        private const string CmdUpdateImportPassword =
            "UPDATE [VeerouteНастройки] SET [Импорт пароль]=@importPsw WHERE [Код записи]=@id";

        private const string CmdUpdateProxyPassword =
            "UPDATE [VeerouteНастройки] SET [Прокси пароль]=@proxyPsw WHERE [Код записи]=@id";

        #endregion

        #region Internal variables

        /// <summary>
        /// Holds the value of Код записи for instances returned by FromDb, and 0 for instances
        /// built with the public constructor; every write method throws
        /// VeerouteExchangeInfoException while it is 0.
        /// </summary>
        private readonly int _id;
        #endregion

        #region Constructors
        /// <summary>
        /// Builds a settings value that has no database record: the id is 0 and all three last-run
        /// times are DateTime.MinValue. Such an instance is meant to be the newExchangeInfo
        /// argument to Update, and calling any write method on it throws.
        /// </summary>
        public VeerouteExchangeInfo(bool active, string syncFolderPath, Schedule exportSchedule, Schedule exportRestSchedule,
            Schedule importSchedule, int idMarketUser, CryptData userKey, int filter, int depthDeleteOldDocs, int depthOfFullExport, int contract,
            string emailAddress, string emailSenderAddress, string smtpServer, int smtpPort, string smtpLogin, CryptData smtpPassword, bool smtpIsSslEnabled,
            string importLogin, CryptData importPassword, string webServiceUrl, string proxyHost, int proxyPort, string proxyLogin, CryptData proxyPassword)
            : this(0, active, syncFolderPath, exportSchedule, exportRestSchedule, importSchedule, idMarketUser, userKey, filter, DateTime.MinValue, DateTime.MinValue,
            DateTime.MinValue, depthDeleteOldDocs, depthOfFullExport, contract, emailAddress, emailSenderAddress, smtpServer, smtpPort, smtpLogin, smtpPassword, smtpIsSslEnabled,
            importLogin, importPassword, webServiceUrl, proxyHost, proxyPort, proxyLogin, proxyPassword)
        {
        }

        /// <summary>
        /// Used by FromDb, which supplies the real record id and the stored last-run times, and by
        /// the public constructor, which passes 0 and DateTime.MinValue for them.
        /// </summary>
        private VeerouteExchangeInfo(int id, bool active, string syncFolderPath, Schedule exportSchedule,
        Schedule exportRestSchedule, Schedule importSchedule, int idMarketUser, CryptData userKey, int filter, DateTime lastExportTime, DateTime lastExportRestTime,
        DateTime lastImportTime, int depthDeleteOldDocs, int depthOfFullExport, int contract, string emailAddress, string emailSenderAddress,
        string smtpServer, int smtpPort, string smtpLogin, CryptData smtpPassword, bool smtpIsSslEnabled, string importLogin, CryptData importPassword,
        string webServiceUrl, string proxyHost, int proxyPort, string proxyLogin, CryptData proxyPassword)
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
        #region Properties

        /// <summary>
        /// CmdCreateNew sets this column to 0 when it creates a fresh row.
        /// </summary>
        [SqlColumn("Активный")]
        public bool Active { get; private set; }

        [SqlColumn("Путь к папке синхронизации")]
        public string SyncFolderPath { get; private set; }

        /// <summary>
        /// Each SqlMultiColumns attribute maps one member of the Schedule to its own column, and
        /// Begin, End and Period name TotalMinutes as a third argument. FromDb rebuilds each
        /// Schedule from integer columns in the order period, begin, end, weekday flags, day of
        /// month.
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

        [SqlColumn("Фильтр")]
        public int FormFilter { get; private set; }

        [SqlColumn("Код договора")]
        public int Contract { get; private set; }

        [SqlColumn("Код пользователя")]
        public int IdMarketUser { get; private set; }

        /// <summary>
        /// None of the four CryptData properties has a SqlColumn attribute. Update compares them
        /// and writes them itself as byte arrays, and FromDb reads them through
        /// ConvertUtils.SafeCastBlobToCryptData.
        /// </summary>
        public CryptData UserKey { get; private set; }

        /// <summary>
        /// The last-run times carry no column attribute either. FromDb loads them, only the
        /// matching UpdateLast methods change them, and Update leaves them as they are.
        /// </summary>
        public DateTime LastExportTime { get; private set; }
        public DateTime LastExportRestTime { get; private set; }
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

        public CryptData SmtpPassword { get; private set; }

        [SqlColumn("Smtp SSL включен")]
        public bool SmtpIsSslEnabled { get; private set; }

        [SqlColumn("Импорт логин")]
        public string ImportLogin { get; private set; }

        public CryptData ImportPassword { get; private set; }

        [SqlColumn("Адрес сервиса")]
        public string WebServiceUrl { get; private set; }

        [SqlColumn("Прокси Хост")]
        public string ProxyHost { get; private set; }

        [SqlColumn("Прокси Порт")]
        public int ProxyPort { get; private set; }

        [SqlColumn("Прокси Логин")]
        public string ProxyLogin { get; private set; }

        public CryptData ProxyPassword { get; private set; }

        #endregion

        #region Methods

        /// <summary>
        /// The result depends only on BuildUpdate; unlike Update, this method does not compare the
        /// four CryptData values itself.
        /// </summary>
        public bool HaveChanges(VeerouteExchangeInfo newExchangeInfo)
        {
            return !string.IsNullOrEmpty(TheSqlGenerator.BuildUpdate(this, newExchangeInfo));
        }

        /// <summary>
        ///     Проверка на подерживание базы объекта
        /// </summary>
        /// <param name="connectionString">Строка соединения с базой</param>
        /// <returns>Возвращаемые значения: true - объект поддерживается false- не поддерживается</returns>
        public static bool IsSupported(string connectionString)
        {
            // An empty string is rejected as well, also with ArgumentNullException.
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

            using (var drx = new SqlConnection(connectionString))
            {
                // Open must succeed before the check runs; the finally closes the connection
                // whether the query returns or throws, and the using block then disposes it.
                drx.Open();
                try
                {
                    return VeerouteExchangeInfo.IsSupported(drx);
                }
                finally
                {
                    drx.Close();
                }
            }
        }

        /// <summary>
        ///     Проверка на подерживание базы объекта
        /// </summary>
        /// <returns>Возвращаемые значения: true - объект поддерживается false- не поддерживается</returns>
        public static bool IsSupported(SqlConnection connection)
        {
            // The connection must already be open, because this overload never opens it and
            // ExecuteReader throws on a closed connection.
            if (connection == null) throw new ArgumentNullException("connection");
            var isSupported = false;
            using (var cmd = connection.CreateCommand())
            {
                cmd.CommandText = CmdTableExists;
                cmd.CommandType = CommandType.Text;
                // Set to 360 seconds, like the other read and update commands here;
                // UpdateLastTimeCore leaves its command at the SqlCommand default.
                cmd.CommandTimeout = 360;
                using (var r = cmd.ExecuteReader(CommandBehavior.SingleRow))
                {
                    if (r.Read())
                    {
                        // Example: one table named VeerouteНастройки gives 1 and true; no such
                        // table gives 0 and false; the same name in two schemas gives 2 and also
                        // false.
                        isSupported = r.GetInt32(0) == CountOfSupportedTables;
                    }
                    r.Close();
                }
            }
            return isSupported;
        }

        /// <summary>
        ///     Обновляет настройки в базе
        /// </summary>
        /// <param name="connectionString">строка подключения к базе</param>
        /// <param name="newExchangeInfo">константы с новыми значениями настроек для синхронизации</param>
        public void Update(string connectionString, VeerouteExchangeInfo newExchangeInfo)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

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
        ///     Обновляет настройки в базе
        /// </summary>
        /// <param name="connection">Соединение с базой</param>
        /// <param name="newExchangeInfo">константы с новыми значениями настроек для синхронизации</param>
        public void Update(SqlConnection connection, VeerouteExchangeInfo newExchangeInfo)
        {
            if (connection == null) throw new ArgumentNullException("connection");
            if (newExchangeInfo == null) throw new ArgumentNullException("newExchangeInfo");
            // Only a record loaded by FromDb can be updated, but the argument may be any instance,
            // including one from the public constructor.
            if (_id == 0) throw new VeerouteExchangeInfoException("Попытка обновления не созданого VeerouteExchangeInfo");

            // Holds the SQL for the attribute-mapped columns that differ between this instance and
            // the new one, or an empty string when BuildUpdate finds nothing to write.
            string updateSql = TheSqlGenerator.BuildUpdate(this, newExchangeInfo);

            // When the mapped columns match and each secret compares equal, there is nothing to
            // write, and the method returns without opening a transaction or copying any values.
            if (string.IsNullOrEmpty(updateSql) &&
                UserKey == newExchangeInfo.UserKey &&
                SmtpPassword == newExchangeInfo.SmtpPassword &&
                ImportPassword == newExchangeInfo.ImportPassword &&
                ProxyPassword == newExchangeInfo.ProxyPassword)
            {
                return;
            }

            // All writes share one transaction, so the mapped columns and the secrets are saved
            // together or not at all. SqlConnection allows no parallel transactions, so this call
            // throws if the caller already has one open on the connection.
            using (SqlTransaction t = connection.BeginTransaction())
            {
                try
                {
                    // One command is reused for every statement and bound to the transaction;
                    // SqlClient refuses to run a command without its Transaction set while the
                    // connection has a pending local transaction.
                    using (SqlCommand cmd = connection.CreateCommand())
                    {
                        cmd.Transaction = t;
                        cmd.CommandTimeout = 360;
                        if (!string.IsNullOrEmpty(updateSql))
                        {
                            cmd.CommandText = updateSql;
                            cmd.CommandType = CommandType.Text;
                            cmd.ExecuteNonQuery();
                        }

                        if (UserKey != newExchangeInfo.UserKey)
                        {
                            // Parameters are cleared before each secret statement because the
                            // command is shared; the generated SQL runs first and uses no
                            // parameters.
                            cmd.Parameters.Clear();
                            cmd.CommandText = CmdUpdateUserKey;
                            // ToByteArray is called on the new value, so a new secret that
                            // compares unequal but is null throws here, and the catch rolls back
                            // everything written so far.
                            cmd.Parameters.AddWithValue("@userKey", newExchangeInfo.UserKey.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (SmtpPassword != newExchangeInfo.SmtpPassword)
                        {
                            cmd.Parameters.Clear();
                            cmd.CommandText = CmdUpdateSmtpPassword;
                            cmd.Parameters.AddWithValue("@smtpPsw", newExchangeInfo.SmtpPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (ImportPassword != newExchangeInfo.ImportPassword)
                        {
                            cmd.Parameters.Clear();
                            cmd.CommandText = CmdUpdateImportPassword;
                            cmd.Parameters.AddWithValue("@importPsw", newExchangeInfo.ImportPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }

                        if (ProxyPassword != newExchangeInfo.ProxyPassword)
                        {
                            cmd.Parameters.Clear();
                            cmd.CommandText = CmdUpdateProxyPassword;
                            cmd.Parameters.AddWithValue("@proxyPsw", newExchangeInfo.ProxyPassword.ToByteArray());
                            cmd.Parameters.AddWithValue("@id", _id);
                            cmd.ExecuteNonQuery();
                        }
                    }
                    // Commit happens only after every statement has succeeded. Any exception rolls
                    // back the transaction and is rethrown unchanged, so this instance keeps its
                    // old property values.
                    t.Commit();
                }
                catch
                {
                    t.Rollback();
                    throw;
                }
            }

            // The in-memory copy is updated only after the commit, so it matches the database row.
            // The _id field and the three last-run times are not copied, since Update never writes
            // them.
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

        /// <summary>
        ///     Обновляет настройку "Время последнего экспорта" в базе
        /// </summary>
        /// <param name="connectionString">Строка подключения к базе</param>
        /// <param name="lastExportTime">Время последнего экспорта</param>
        public void UpdateLastExportTime(string connectionString, DateTime lastExportTime)
        {
            // Uses the same pattern as the other connection-string overloads: open a connection,
            // delegate to the SqlConnection overload, close in finally.
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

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
        ///     Обновляет настройку "Время последнего экспорта" в базе
        /// </summary>
        /// <param name="connection">Соединение из базой</param>
        /// <param name="lastExportTime">Время последнего экспорта</param>
        public void UpdateLastExportTime(SqlConnection connection, DateTime lastExportTime)
        {
            if (connection == null) throw new ArgumentNullException("connection");
            if (_id == 0) throw new VeerouteExchangeInfoException("Попытка обновления 'Время последнего экспорта' не созданого VeerouteExchangeInfo");

            // Writes the single column without a transaction; LastExportTime changes only if
            // ExecuteNonQuery did not throw.
            UpdateLastTimeCore(connection, _id, lastExportTime, CmdUpdateLastExportTime);
            LastExportTime = lastExportTime;
        }

        /// <summary>
        ///     Обновляет настройку "Время последнего экспорта остатков" в базе
        /// </summary>
        /// <param name="connectionString">Строка подключения к базе</param>
        /// <param name="lastExportRestTime">Время последнего экспорта</param>
        public void UpdateLastExportRestTime(string connectionString, DateTime lastExportRestTime)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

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
        ///     Обновляет настройку "Время последнего экспорта остатков" в базе
        /// </summary>
        /// <param name="connection">Соединение из базой</param>
        /// <param name="lastExportRestTime">Время последнего экспорта</param>
        public void UpdateLastExportRestTime(SqlConnection connection, DateTime lastExportRestTime)
        {
            if (connection == null) throw new ArgumentNullException("connection");
            if (_id == 0) throw new VeerouteExchangeInfoException("Попытка обновления 'Время последнего экспорта остатков' не созданого VeerouteExchangeInfo");

            // The rest export time is written the same way as the export time, and the property is
            // set only after the write succeeds.
            UpdateLastTimeCore(connection, _id, lastExportRestTime, CmdUpdateLastExportRestTime);
            LastExportRestTime = lastExportRestTime;
        }

        /// <summary>
        ///     Обновляет настройку "Время последнего импорта" в базе
        /// </summary>
        /// <param name="connectionString">Строка подключения к базе</param>
        /// <param name="lastImportTime">Время последнего импорта</param>
        public void UpdateLastImportTime(string connectionString, DateTime lastImportTime)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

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
        ///     Обновляет настройку "Время последнего импорта" в базе
        /// </summary>
        /// <param name="connection">Соединение из базой</param>
        /// <param name="lastImportTime">Время последнего импорта</param>
        public void UpdateLastImportTime(SqlConnection connection, DateTime lastImportTime)
        {
            if (connection == null) throw new ArgumentNullException("connection");
            if (_id == 0) throw new VeerouteExchangeInfoException("Попытка обновления 'Время последнего импорта' не созданого VeerouteExchangeInfo");

            // The column is updated first and the property afterwards, so a failed write leaves
            // LastImportTime at its previous value.
            UpdateLastTimeCore(connection, _id, lastImportTime, CmdUpdateLastImportTime);
            LastImportTime = lastImportTime;
        }


        /// <summary>
        ///     Фабричный метод создающий объект VeerouteExchangeInfo
        /// </summary>
        /// <param name="connectionString">Строка соединения с базой</param>
        public static VeerouteExchangeInfo FromDb(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentNullException("connectionString");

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
        ///     Фабричный метод создающий объект VeerouteExchangeInfo
        /// </summary>
        /// <param name="connection">Соедиинение с базой</param>
        public static VeerouteExchangeInfo FromDb(SqlConnection connection)
        {
            // The connection must already be open, because the SELECT and the INSERT run on it
            // directly.
            if (connection == null) throw new ArgumentNullException("connection");

            VeerouteExchangeInfo res = null;
            // Loops until a row is read. An empty table gets one row inserted by CmdCreateNew and
            // the SELECT runs again, so the second pass normally returns that new row.
            while (res == null)
            {
                using (SqlCommand cmd = connection.CreateCommand())
                {
                    cmd.CommandText = CmdSelectOne;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandTimeout = 360;
                    using (SqlDataReader r = cmd.ExecuteReader(CommandBehavior.SingleRow))
                    {
                        if (r.Read())
                        {
                            // Columns are looked up by name. Every value except the secrets and
                            // last-run times is cast directly, so each of those columns must hold
                            // a non-NULL value of the cast type or the cast throws
                            // InvalidCastException.
                            res = new VeerouteExchangeInfo(
                              (int)r["Код записи"],
                              (bool)r["Активный"],
                              (string)r["Путь к папке синхронизации"],
                              new Schedule(
                                  new ScheduleTime((int)r["Период экспорта"]),
                                  new ScheduleTime((int)r["Начало экспорта"]),
                                  new ScheduleTime((int)r["Конец экспорта"]),
                                  (ScheduleDayOfWeek)r["Дни недели экспорта"],
                                  (int)r["день месяца экспорта"]),
                              new Schedule(
                                  new ScheduleTime((int)r["Период экспорта остатков"]),
                                  new ScheduleTime((int)r["Начало экспорта остатков"]),
                                  new ScheduleTime((int)r["Конец экспорта остатков"]),
                                  (ScheduleDayOfWeek)r["Дни недели экспорта остатков"],
                                  (int)r["день месяца экспорта остатков"]),
                              new Schedule(
                                  new ScheduleTime((int)r["Период импорта"]),
                                  new ScheduleTime((int)r["Начало импорта"]),
                                  new ScheduleTime((int)r["Конец импорта"]),
                                  (ScheduleDayOfWeek)r["Дни недели импорта"],
                                  (int)r["день месяца импорта"]),
                              (int)r["Код пользователя"],
                              ConvertUtils.SafeCastBlobToCryptData(r["Ключ пользователя"]),
                              (int)r["Фильтр"],
                              ConvertUtils.SafeCastDateTime(r["Время последнего экспорта"]),
                              ConvertUtils.SafeCastDateTime(r["Время последнего экспорта остатков"]),
                              ConvertUtils.SafeCastDateTime(r["Время последнего импорта"]),
                              (int)r["Глубина удаления старых документов"],
                              (int)r["Глубина полного экспорта в днях"],
                              (int)r["Код договора"],
                              (string)r["Email адрес для отправки отчетов"],
                              (string)r["Email адрес отправителя"],
                              (string)r["Smtp сервер"],
                              (int)r["Smtp порт"],
                              (string)r["Smtp логин"],
                              ConvertUtils.SafeCastBlobToCryptData(r["Smtp пароль"]),
                              (bool)r["Smtp SSL Включен"],
                              (string)r["Импорт логин"],
                              ConvertUtils.SafeCastBlobToCryptData(r["Импорт пароль"]),
                              (string)r["Адрес сервиса"],
                              (string)r["Прокси Хост"],
                              (int)r["Прокси Порт"],
                              (string)r["Прокси Логин"],
                              ConvertUtils.SafeCastBlobToCryptData(r["Прокси Пароль"])
                              );
                        }
                        r.Close();
                    }
                }
                // A row was read, so continue re-tests the loop condition, which now ends the loop
                // without inserting anything.
                if (res != null) continue;

                using (SqlCommand cmd = connection.CreateCommand())
                {
                    cmd.CommandText = CmdCreateNew;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandTimeout = 360;
                    cmd.ExecuteNonQuery();
                }
            }

            // Not null at this point, because the loop only exits once a row has been read.
            return res;
        }

        /// <summary>
        /// Shared by the three UpdateLast methods. The chosen template gets the formatted time in
        /// {0} and the record id in {1}; for example, CmdUpdateLastImportTime with id 5 ends in
        /// WHERE [Код записи]=5. No transaction or timeout is set on this command.
        /// </summary>
        private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
        {
            using (SqlCommand cmd = connection.CreateCommand())
            {
                cmd.CommandText = string.Format(updateCommandText, ConvertUtils.DateTimeToSqlString(time), cod);
                cmd.ExecuteNonQuery();
            }
        }


        /// <summary>
        /// Returns defaultValue when the reader value is DBNull, and the value unchanged otherwise.
        /// </summary>
        private static object IsDbNull(object value, object defaultValue)
        {
            return value is DBNull ? defaultValue : value;
        }

        #endregion
    }

    /// <summary>
    ///     Исключения для VeerouteExchangeInfo
    /// </summary>
    [Serializable]
    internal class VeerouteExchangeInfoException : Exception
    {
        /// <summary>
        /// Standard exception constructors; the write methods use the message form when the record
        /// id is 0.
        /// </summary>
        public VeerouteExchangeInfoException()
        {
        }

        public VeerouteExchangeInfoException(string message) : base(message)
        {
        }

        public VeerouteExchangeInfoException(string message, Exception inner) : base(message, inner)
        {
        }

        /// <summary>
        /// Lets the Serializable exception be rebuilt from SerializationInfo when it is
        /// deserialized.
        /// </summary>
        protected VeerouteExchangeInfoException(
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }
    }
}
