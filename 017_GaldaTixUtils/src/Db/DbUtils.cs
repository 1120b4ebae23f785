using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading;
using GaldaTix.Utils.Logging;
using MySql.Data.MySqlClient;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Соединения с SQL Server (от имени службы) и с MySQL.
    /// </summary>
    public static class DbUtils
    {
        /// <summary>
        /// Переменная окружения с именем SQL Server; без нее - имя этого компьютера.
        /// </summary>
        public const string SqlServerVariable = "GALDATIX_SQL_SERVER";

        /// <summary>
        /// Время на открытие соединения с MySQL.
        /// </summary>
        public static readonly TimeSpan MySqlConnectionOpenTimeout = TimeSpan.FromSeconds(30);

        // время выполнения команд MySQL (полная выгрузка идет долго)
        private const int MySqlCommandTimeout = 30 * 60;

        // пауза между попытками открыть соединение с MySQL
        private static readonly TimeSpan MySqlRetryDelay = TimeSpan.FromSeconds(1);

        /// <summary>
        /// Имя SQL Server, с которым работают службы.
        /// </summary>
        public static string SqlServerName
        {
            get
            {
                var name = Environment.GetEnvironmentVariable(SqlServerVariable);
                return string.IsNullOrEmpty(name) ? Environment.MachineName : name;
            }
        }

        #region SQL Server

        /// <summary>
        /// Строка соединения с базой на SQL Server с проверкой подлинности Windows.
        /// </summary>
        public static string CreateServiceConnectionString(string baseName)
        {
            return CreateServiceConnectionString(baseName, null, false);
        }

        /// <summary>
        /// Соединение (не открытое) с базой на SQL Server.
        /// </summary>
        public static SqlConnection CreateServiceConnection(string baseName)
        {
            return new SqlConnection(CreateServiceConnectionString(baseName));
        }

        /// <summary>
        /// Соединение (не открытое) с базой на SQL Server с именем приложения.
        /// </summary>
        public static SqlConnection CreateServiceConnection(string baseName, string applicationName)
        {
            return CreateServiceConnection(baseName, applicationName, false);
        }

        /// <summary>
        /// Соединение (не открытое) с базой на SQL Server с именем приложения;
        /// <paramref name="multipleActiveResultSets"/> - несколько открытых читателей на одном соединении.
        /// </summary>
        public static SqlConnection CreateServiceConnection(string baseName, string applicationName, bool multipleActiveResultSets)
        {
            return new SqlConnection(CreateServiceConnectionString(baseName, applicationName, multipleActiveResultSets));
        }

        /// <summary>
        /// Имена пользовательских баз SQL Server.
        /// </summary>
        public static IEnumerable<string> GetSqlDatabases()
        {
            var result = new List<string>();
            using (var connection = CreateServiceConnection("master"))
            {
                connection.Open();
                using (var reader = connection.ExecuteReader(
                    "SELECT name FROM sys.databases WHERE name NOT IN ('master', 'tempdb', 'model', 'msdb') ORDER BY name"))
                {
                    while (reader.Read())
                        result.Add(reader.GetString(0));
                }
            }
            return result;
        }

        /// <summary>
        /// Выходной строковый параметр.
        /// </summary>
        public static SqlParameter NewOutputStringSqlParameter(int size, string name)
        {
            return new SqlParameter(name, SqlDbType.NVarChar, size) { Direction = ParameterDirection.Output };
        }

        /// <summary>
        /// Закрывает и освобождает соединение (SQL Server или MySQL); null и ошибки пропускаются.
        /// </summary>
        public static void SafeCloseConnection(this DbConnection connection)
        {
            if (connection == null)
                return;
            try
            {
                connection.Close();
            }
            catch
            {
            }
            try
            {
                connection.Dispose();
            }
            catch
            {
            }
        }

        private static string CreateServiceConnectionString(string baseName, string applicationName, bool multipleActiveResultSets)
        {
            var builder = new SqlConnectionStringBuilder
                {
                    DataSource = SqlServerName,
                    InitialCatalog = baseName,
                    IntegratedSecurity = true
                };
            if (!string.IsNullOrEmpty(applicationName))
                builder.ApplicationName = applicationName;
            if (multipleActiveResultSets)
                builder.MultipleActiveResultSets = true;
            // под Mono соединение не вступает в окружающую транзакцию (TransactionScope): делегированные
            // транзакции System.Transactions там не работают, команды выполняются сами по себе
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                builder.Enlist = false;
            return builder.ConnectionString;
        }

        #endregion

        #region MySQL

        /// <summary>
        /// Строка соединения с MySQL (кодировка utf8).
        /// </summary>
        public static string CreateMySqlConnectionString(MySqlInfo info)
        {
            var builder = new MySqlConnectionStringBuilder
                {
                    Server = info.Url,
                    Port = (uint)info.Port,
                    Database = info.BaseName,
                    UserID = info.UserName,
                    Password = info.Password,
                    CharacterSet = "utf8",
                    DefaultCommandTimeout = MySqlCommandTimeout
                };
            return builder.ConnectionString;
        }

        /// <summary>
        /// Открывает соединение с MySQL, делая до <paramref name="maxRetry"/> попыток;
        /// ошибки пишутся в лог, если открыть не удалось - null.
        /// </summary>
        public static MySqlConnection OpenMySqlConnection(TimeSpan timeout, int maxRetry, ILog log, MySqlInfo info)
        {
            var builder = new MySqlConnectionStringBuilder(CreateMySqlConnectionString(info))
                {
                    ConnectionTimeout = (uint)Math.Max(1, timeout.TotalSeconds)
                };
            for (var attempt = 1; attempt <= Math.Max(1, maxRetry); attempt++)
            {
                var connection = new MySqlConnection(builder.ConnectionString);
                try
                {
                    connection.Open();
                    return connection;
                }
                catch (Exception ex)
                {
                    connection.Dispose();
                    if (log != null)
                        log.WriteException(ex, "Попытка {0} из {1}: не удалось открыть соединение с MySql {2}:{3}",
                            attempt, maxRetry, info.Url, info.Port);
                }
                if (attempt < maxRetry)
                    Thread.Sleep(MySqlRetryDelay);
            }
            return null;
        }

        #endregion
    }
}
