/*
 * Maps one row of [Схемы Обмена], with its schedules, to an object, and writes it back. Columns
 * with SqlColumn attributes go through a shared SqlGenerator for INSERT/UPDATE text and through
 * DataUtils for reading. The four CryptData values carry no such attribute: they are written as
 * varbinary parameters by a separate UPDATE in the same transaction and read by column name.
 * Insert and Update take a second instance holding the desired values, write them, commit, and
 * only then copy them into this instance. Schedules are saved afterwards, outside the transaction.
 * Id 0 marks a schema not yet stored.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    using GaldaTix.Utils.Cryptography;
    using GaldaTix.Utils.Data;
    using GaldaTix.Utils.Db;

    /// <summary>
    /// Схема обмена: настройки обмена базы Маркет (таблица [Схемы Обмена]) и ее расписания.
    /// </summary>
    [SqlTable("Схемы Обмена")]
    public class MarketExchangeSchema
    {
        /// <summary>
        /// Расширения файлов шаблонов, с которыми работает обмен.
        /// </summary>
        public static readonly string[] SupportedExtensions = { ".txt", ".csv", ".xls", ".xlsx", ".xml" };

        private const string CmdUpdatePasswords = @"UPDATE [Схемы Обмена] SET [Ключ пользователя]=@userKey, [Smtp пароль]=@smtpPassword,
                [Веб сервис пароль]=@webServicePassword, [Прокси Пароль]=@proxyPassword WHERE [Код схемы]=@id";

        /// <summary>
        /// One generator for the type, shared by every instance and by all Insert, Update and
        /// HaveChanges calls.
        /// </summary>
        private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof(MarketExchangeSchema));

        /// <summary>
        /// The current schedules. SaveSchedules writes each of them after Insert or Update.
        /// </summary>
        private readonly List<MarketExchangeSchedule> schedules = new List<MarketExchangeSchedule>();

        /// <summary>
        /// Schedules removed after they were stored, i.e. with a non-zero Id. The next Update
        /// deletes them from the database; until then they stay queued.
        /// </summary>
        private readonly List<MarketExchangeSchedule> removedSchedules = new List<MarketExchangeSchedule>();

        private MarketExchangeSchema()
        {
        }

        /// <summary>
        /// Builds a schema with Id 0. Such an instance can be passed as newExchangeSchema to Insert
        /// or Update, which copy its values into the target schema.
        /// </summary>
        public MarketExchangeSchema(bool active, string name, int contractId, int priceListId, int marketUserId,
            CryptData marketUserPassword, string syncFolderPath, int fullExportPeriod, int oldDocsDeletePeriod,
            bool useCommaDecimalSeparator, string emailAddress, string emailSenderAddress, string smtpServer, int smtpPort,
            string smtpLogin, CryptData smtpPassword, bool smtpIsSslEnabled, string webServiceLogin,
            CryptData webServicePassword, string webServiceUrl, string proxyHost, int proxyPort, string proxyLogin,
            CryptData proxyPassword)
        {
            Active = active;
            Name = name;
            ContractId = contractId;
            PriceListId = priceListId;
            MarketUserId = marketUserId;
            MarketUserPassword = marketUserPassword;
            SyncFolderPath = syncFolderPath;
            FullExportPeriod = fullExportPeriod;
            OldDocsDeletePeriod = oldDocsDeletePeriod;
            UseCommaDecimalSeparator = useCommaDecimalSeparator;
            EmailAddress = emailAddress;
            EmailSenderAddress = emailSenderAddress;
            SmtpServer = smtpServer;
            SmtpPort = smtpPort;
            SmtpLogin = smtpLogin;
            SmtpPassword = smtpPassword;
            SmtpIsSslEnabled = smtpIsSslEnabled;
            WebServiceLogin = webServiceLogin;
            WebServicePassword = webServicePassword;
            WebServiceUrl = webServiceUrl;
            ProxyHost = proxyHost;
            ProxyPort = proxyPort;
            ProxyLogin = proxyLogin;
            ProxyPassword = proxyPassword;
        }

        #region Properties

        /// <summary>
        /// The database assigns this value; Insert reads it back. 0 means not stored, and both
        /// Insert and Update check it.
        /// </summary>
        [SqlColumn("Код схемы", AutoIncrement = true)]
        public int Id { get; private set; }

        [SqlColumn("Активная")]
        public bool Active { get; private set; }

        [SqlColumn("Наименование схемы")]
        public string Name { get; private set; }

        [SqlColumn("Код договора")]
        public int ContractId { get; private set; }

        [SqlColumn("Код прайса")]
        public int PriceListId { get; private set; }

        [SqlColumn("Код пользователя")]
        public int MarketUserId { get; private set; }

        /// <summary>
        /// Has no SqlColumn. UpdatePasswords writes it to [Ключ пользователя], and Select reads it
        /// from there.
        /// </summary>
        public CryptData MarketUserPassword { get; private set; }

        [SqlColumn("Путь к папке синхронизации")]
        public string SyncFolderPath { get; private set; }

        [SqlColumn("Глубина полного экспорта в днях")]
        public int FullExportPeriod { get; private set; }

        [SqlColumn("Глубина удаления старых документов")]
        public int OldDocsDeletePeriod { get; private set; }

        [SqlColumn("Разделитель дроби запятая")]
        public bool UseCommaDecimalSeparator { get; private set; }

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
        /// Has no SqlColumn. Stored in [Smtp пароль] by UpdatePasswords.
        /// </summary>
        public CryptData SmtpPassword { get; private set; }

        [SqlColumn("Smtp SSL включен")]
        public bool SmtpIsSslEnabled { get; private set; }

        [SqlColumn("Веб сервис логин")]
        public string WebServiceLogin { get; private set; }

        /// <summary>
        /// Has no SqlColumn. Stored in [Веб сервис пароль] by UpdatePasswords.
        /// </summary>
        public CryptData WebServicePassword { get; private set; }

        [SqlColumn("Адрес сервиса")]
        public string WebServiceUrl { get; private set; }

        [SqlColumn("Прокси Хост")]
        public string ProxyHost { get; private set; }

        [SqlColumn("Прокси Порт")]
        public int ProxyPort { get; private set; }

        [SqlColumn("Прокси Логин")]
        public string ProxyLogin { get; private set; }

        /// <summary>
        /// Has no SqlColumn. Stored in [Прокси Пароль] by UpdatePasswords.
        /// </summary>
        public CryptData ProxyPassword { get; private set; }

        /// <summary>
        /// Все расписания схемы.
        /// </summary>
        public List<MarketExchangeSchedule> Schedules
        {
            get { return schedules; }
        }

        /// <summary>
        /// Расписания схем импорта (новый список).
        /// </summary>
        public List<MarketExchangeSchedule> ImportSchedules
        {
            // FindAll builds a new list on every call, so adding to the result does not change
            // Schedules. Use AddSchedule for that.
            get { return schedules.FindAll(s => s.IsImportSchema); }
        }

        /// <summary>
        /// Расписания схем экспорта (новый список).
        /// </summary>
        public List<MarketExchangeSchedule> ExportSchedules
        {
            get { return schedules.FindAll(s => !s.IsImportSchema); }
        }

        #endregion

        #region Instance methods

        public bool HaveChanges(MarketExchangeSchema newExchangeSchema)
        {
            // Compares by asking the generator for UPDATE text between this schema and the new
            // one. Empty text means no mapped column differs.
            return !string.IsNullOrEmpty(TheSqlGenerator.BuildUpdate(this, newExchangeSchema));
        }

        /// <summary>
        /// Добавляет расписание (сохраняется при Insert/Update).
        /// </summary>
        public void AddSchedule(MarketExchangeSchedule schedule)
        {
            if (schedule == null)
                throw new ArgumentNullException("schedule");
            schedules.Add(schedule);
        }

        /// <summary>
        /// Убирает расписание (из базы удаляется при Update).
        /// </summary>
        public void RemoveSchedule(MarketExchangeSchedule schedule)
        {
            // Remove returns false for a schedule that is not in the list, and then nothing is
            // recorded. A schedule never saved (Id 0) is simply dropped, with no database delete.
            if (schedules.Remove(schedule) && schedule.Id != 0)
                removedSchedules.Add(schedule);
        }

        /// <summary>
        /// Создает в базе схему со значениями <paramref name="newExchangeSchema"/>, берет эти значения и код
        /// новой записи себе и сохраняет свои расписания.
        /// </summary>
        public void Insert(string connectionString, MarketExchangeSchema newExchangeSchema)
        {
            if (newExchangeSchema == null)
                throw new ArgumentNullException("newExchangeSchema");
            // A non-zero Id means the schema was already inserted or loaded, so a second insert is
            // refused.
            if (Id != 0)
                throw new MarketExchangeSchemaException("Схема обмена уже создана");
            using (var connection = OpenConnection(connectionString))
            {
                int id;
                using (var transaction = connection.BeginTransaction())
                {
                    // ExecuteAndGetIdentity wraps the INSERT text, and the scalar returned is
                    // taken as the new [Код схемы].
                    using (var command = CreateCommand(connection, transaction,
                        MarketExchangeSchemaCommandText.ExecuteAndGetIdentity(TheSqlGenerator.BuildInsert(newExchangeSchema))))
                    {
                        id = Convert.ToInt32(command.ExecuteScalar());
                    }
                    // The secret columns are set by a second statement in the same transaction. If
                    // it fails, the transaction is disposed without Commit and the inserted row is
                    // rolled back with it.
                    UpdatePasswords(connection, transaction, id, newExchangeSchema);
                    transaction.Commit();
                }
                // This instance changes only after Commit. If anything above throws, it keeps its
                // old values and Id 0.
                CopyFrom(newExchangeSchema);
                Id = id;
                // Schedules are saved after the transaction, on the same connection. If this
                // fails, the schema row already exists and Id is already set.
                SaveSchedules(connection);
            }
        }

        /// <summary>
        /// Записывает в базу изменения <paramref name="newExchangeSchema"/> относительно этой схемы, берет
        /// новые значения себе и сохраняет свои расписания (удаленные - удаляет).
        /// </summary>
        public void Update(string connectionString, MarketExchangeSchema newExchangeSchema)
        {
            if (newExchangeSchema == null)
                throw new ArgumentNullException("newExchangeSchema");
            if (Id == 0)
                throw new MarketExchangeSchemaException("Попытка обновления не созданной схемы обмена");
            using (var connection = OpenConnection(connectionString))
            {
                // The text is built from the old values (this) and the new ones before they are
                // copied. If only Name changed, it updates that one column; if nothing changed,
                // the text is empty.
                var updateText = TheSqlGenerator.BuildUpdate(this, newExchangeSchema);
                using (var transaction = connection.BeginTransaction())
                {
                    // With no column changes the UPDATE is skipped, but the passwords are
                    // rewritten on every Update.
                    if (!string.IsNullOrEmpty(updateText))
                    {
                        // The row is selected by @id, which is bound to this schema's stored Id.
                        using (var command = CreateCommand(connection, transaction,
                            updateText + " WHERE [Код схемы]=@id"))
                        {
                            command.Parameters.AddWithValue("@id", Id);
                            command.ExecuteNonQuery();
                        }
                    }
                    UpdatePasswords(connection, transaction, Id, newExchangeSchema);
                    transaction.Commit();
                }
                // Values are copied only after Commit succeeds.
                CopyFrom(newExchangeSchema);
                // Removed schedules are deleted outside the transaction. The list is cleared only
                // after every delete succeeds, so a failure leaves them queued for the next
                // Update.
                foreach (var schedule in removedSchedules)
                    schedule.Delete(connection);
                removedSchedules.Clear();
                SaveSchedules(connection);
            }
        }

        public override string ToString()
        {
            return Name;
        }

        #endregion

        #region Static methods

        /// <summary>
        /// Opens its own connection for the check and disposes it afterwards.
        /// </summary>
        public static bool IsSupported(string connectionString)
        {
            using (var connection = OpenConnection(connectionString))
                return IsSupported(connection);
        }

        public static bool IsSupported(SqlConnection connection)
        {
            if (connection == null)
                throw new ArgumentNullException("connection");
            // Tables are supported when the TableExists query returns at least one row.
            using (var reader = connection.ExecuteReader(MarketExchangeSchemaCommandText.TableExists()))
                return reader.Read();
        }

        /// <summary>
        /// Each returned schema already has its schedules loaded.
        /// </summary>
        public static IList<MarketExchangeSchema> SelectAll(string connectionString)
        {
            using (var connection = OpenConnection(connectionString))
                return Select(connection, MarketExchangeSchemaCommandText.SelectAll());
        }

        public static IList<MarketExchangeSchema> SelectAllActive(string connectionString)
        {
            using (var connection = OpenConnection(connectionString))
                return SelectAllActive(connection);
        }

        public static IList<MarketExchangeSchema> SelectAllActive(SqlConnection connection)
        {
            if (connection == null)
                throw new ArgumentNullException("connection");
            return Select(connection, MarketExchangeSchemaCommandText.SelectAllActive());
        }

        /// <summary>
        /// Схема по коду; если ее нет - null.
        /// </summary>
        public static MarketExchangeSchema SelectById(string connectionString, int id)
        {
            using (var connection = OpenConnection(connectionString))
            {
                // Takes the first row. An id with no matching row gives null.
                var result = Select(connection, MarketExchangeSchemaCommandText.SelectById(id));
                return result.Count == 0 ? null : result[0];
            }
        }

        /// <summary>
        /// Удаляет схему и ее расписания.
        /// </summary>
        public static void Delete(string connectionString, int id)
        {
            using (var connection = OpenConnection(connectionString))
            {
                // Schedules are deleted one by one before the schema row, with no transaction. A
                // failure part way leaves the remaining schedules and the row in place.
                foreach (var schedule in MarketExchangeSchedule.SelectAllByParentId(connection, id))
                    schedule.Delete(connection);
                connection.ExecuteNonQuery(MarketExchangeSchemaCommandText.Delete(id));
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Copies every mapped and secret value. Id and both schedule lists are left as they are.
        /// </summary>
        private void CopyFrom(MarketExchangeSchema source)
        {
            Active = source.Active;
            Name = source.Name;
            ContractId = source.ContractId;
            PriceListId = source.PriceListId;
            MarketUserId = source.MarketUserId;
            MarketUserPassword = source.MarketUserPassword;
            SyncFolderPath = source.SyncFolderPath;
            FullExportPeriod = source.FullExportPeriod;
            OldDocsDeletePeriod = source.OldDocsDeletePeriod;
            UseCommaDecimalSeparator = source.UseCommaDecimalSeparator;
            EmailAddress = source.EmailAddress;
            EmailSenderAddress = source.EmailSenderAddress;
            SmtpServer = source.SmtpServer;
            SmtpPort = source.SmtpPort;
            SmtpLogin = source.SmtpLogin;
            SmtpPassword = source.SmtpPassword;
            SmtpIsSslEnabled = source.SmtpIsSslEnabled;
            WebServiceLogin = source.WebServiceLogin;
            WebServicePassword = source.WebServicePassword;
            WebServiceUrl = source.WebServiceUrl;
            ProxyHost = source.ProxyHost;
            ProxyPort = source.ProxyPort;
            ProxyLogin = source.ProxyLogin;
            ProxyPassword = source.ProxyPassword;
        }

        private void SaveSchedules(SqlConnection connection)
        {
            foreach (var schedule in schedules)
            {
                // The parent id is set on every save, which new schedules need once Insert has
                // assigned Id. UpdateInsert is called for each schedule, changed or not.
                schedule.ExchangeSchemaId = Id;
                schedule.UpdateInsert(connection);
            }
        }

        private static void UpdatePasswords(SqlConnection connection, SqlTransaction transaction, int id, MarketExchangeSchema source)
        {
            using (var command = CreateCommand(connection, transaction, CmdUpdatePasswords))
            {
                // The keys come from source, the new values, because CopyFrom has not run yet when
                // this executes.
                command.Parameters.Add(BlobParameter("@userKey", source.MarketUserPassword));
                command.Parameters.Add(BlobParameter("@smtpPassword", source.SmtpPassword));
                command.Parameters.Add(BlobParameter("@webServicePassword", source.WebServicePassword));
                command.Parameters.Add(BlobParameter("@proxyPassword", source.ProxyPassword));
                command.Parameters.AddWithValue("@id", id);
                command.ExecuteNonQuery();
            }
        }

        private static SqlParameter BlobParameter(string name, CryptData value)
        {
            // Size -1 gives varbinary(max). A null CryptData is stored as NULL.
            return new SqlParameter(name, SqlDbType.VarBinary, -1)
                {
                    Value = value == null ? (object)DBNull.Value : value.ToByteArray()
                };
        }

        private static IList<MarketExchangeSchema> Select(SqlConnection connection, string commandText)
        {
            var result = new List<MarketExchangeSchema>();
            // All rows are read first, and schedules are loaded only after the reader is closed.
            // The same connection runs the schedule queries, and an open reader would block
            // another command unless MARS is enabled.
            using (var reader = connection.ExecuteReader(commandText))
            {
                while (reader.Read())
                {
                    // Fills the properties from the record. The four secrets, which have no
                    // SqlColumn, are then read by column name.
                    var schema = DataUtils.CreateObjectFromDataRecord<MarketExchangeSchema>(reader);
                    schema.MarketUserPassword = reader["Ключ пользователя"].SafeCastBlobToCryptData();
                    schema.SmtpPassword = reader["Smtp пароль"].SafeCastBlobToCryptData();
                    schema.WebServicePassword = reader["Веб сервис пароль"].SafeCastBlobToCryptData();
                    schema.ProxyPassword = reader["Прокси Пароль"].SafeCastBlobToCryptData();
                    result.Add(schema);
                }
            }
            foreach (var schema in result)
                schema.schedules.AddRange(MarketExchangeSchedule.SelectAllByParentId(connection, schema.Id));
            return result;
        }

        /// <summary>
        /// The caller owns the returned open connection. Every caller in this class wraps it in
        /// using.
        /// </summary>
        private static SqlConnection OpenConnection(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
                throw new ArgumentNullException("connectionString");
            var connection = new SqlConnection(connectionString);
            connection.Open();
            return connection;
        }

        /// <summary>
        /// Enlists the command in the transaction. SqlClient refuses to run a command on a
        /// connection with a pending transaction unless the command is enlisted in it.
        /// </summary>
        private static SqlCommand CreateCommand(SqlConnection connection, SqlTransaction transaction, string commandText)
        {
            var command = connection.CreateMsSqlCommand(commandText);
            command.Transaction = transaction;
            return command;
        }

        #endregion
    }
}
