/*
 * Exercises the shared utilities against the Market database on the configured SQL Server. It
 * lists user databases and reads every settings table through the service login, and logs in with
 * a SQL login limited to one database. It also restores a backup of Market under a new name and
 * calls the report-filter procedures that return a status and a message. Logins and database
 * copies get a random suffix, keeping runs apart.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using GaldaTix.Utils;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.EgaisExchange;
using GaldaTix.Utils.LordaDor;
using GaldaTix.Utils.VeerouteExchange;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// Код 017 на замене SQL Server (stubs/SqlServer, её запускает test.sh): список баз и настройки
    /// по проверке подлинности Windows, вход по имени SQL, копия базы под другим именем, процедура
    /// с выходным параметром и кодом возврата.
    /// </summary>
    [Trait("Category", "SqlServer")]
    public class SqlServerTests
    {
        /// <summary>
        /// Service-login connection string to Market, shared by the tests that read settings.
        /// </summary>
        private static readonly string MarketConnectionString = DbUtils.CreateServiceConnectionString("Market");

        [Fact]
        public void DatabasesAndEverySettingsTableAreReadAsTheServicesLogIn()
        {
            // Only user databases are listed: Market is present and master is not.
            var databases = new List<string>(DbUtils.GetSqlDatabases());
            Assert.Contains("Market", databases);
            Assert.DoesNotContain("master", databases);

            // Each settings reader must find its table in Market; the SMTP ports read as 25 and
            // the store list is not null.
            Assert.True(ChicagoExchangeInfo.IsSupported(MarketConnectionString));
            Assert.True(LordaDorInfo.IsSupported(MarketConnectionString));
            Assert.True(VeerouteExchangeInfo.IsSupported(MarketConnectionString));
            Assert.True(EgaisExchangeInfo.IsSupported(MarketConnectionString));
            Assert.True(WebMagazin.IsWebMagazinSupported(MarketConnectionString));
            Assert.Equal(25, LordaDorInfo.FromDb(MarketConnectionString).SmtpPort);
            Assert.Equal(25, VeerouteExchangeInfo.FromDb(MarketConnectionString).SmtpPort);
            Assert.NotNull(EgaisExchangeInfo.FromDb(MarketConnectionString).Stores);
        }

        [Fact]
        public void SqlLoginReachesOnlyTheDatabaseItIsUserOf()
        {
            // The login name is made of hex digits only, so formatting it into brackets below
            // needs no escaping.
            var login = "market_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            int userId;
            using (var admin = DbUtils.CreateServiceConnection("Market"))
            {
                admin.Open();
                // Creates a server login whose default database is Market, plus a matching
                // database user. The role membership and a Пользователи row follow, and the row's
                // identity is read back through SCOPE_IDENTITY.
                admin.ExecuteNonQueryFmt("CREATE LOGIN [{0}] WITH PASSWORD = 'Пароль-1', DEFAULT_DATABASE = [Market]; CREATE USER [{0}] FOR LOGIN [{0}]", login);
                admin.ExecuteNonQuery("EXEC sp_addrolemember N'Market_Client', @user", new SqlParameter("@user", login));
                userId = Convert.ToInt32(admin.ExecuteScalar(
                    "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (@name); SELECT SCOPE_IDENTITY()", new SqlParameter("@name", login)));
            }

            // Connects with the SQL login instead of the service login: the new user finds its own
            // row by id and is not sysadmin.
            var builder = new SqlConnectionStringBuilder { DataSource = DbUtils.SqlServerName, InitialCatalog = "Market", UserID = login, Password = "Пароль-1" };
            using (var connection = new SqlConnection(builder.ConnectionString))
            {
                connection.Open();
                Assert.Equal(login, connection.GetUserNameById(userId));
                Assert.Equal(0, connection.ExecuteScalar("SELECT IS_SRVROLEMEMBER('sysadmin')"));
            }
            // 4060 клиент считает временной ошибкой и без ConnectRetryCount = 0 повторяет вход через 10 с
            builder.InitialCatalog = "model";
            builder.ConnectRetryCount = 0;
            // The login has no user in model, so opening that database fails.
            Assert.Throws<SqlException>(() => new SqlConnection(builder.ConnectionString).Open());
            builder.InitialCatalog = "Market";
            builder.Password = "Пароль-2";
            // A wrong password fails as well.
            Assert.Throws<SqlException>(() => new SqlConnection(builder.ConnectionString).Open());
        }

        [Fact]
        public void BackupIsRestoredUnderAnotherName()
        {
            // The copy's name gets a random suffix; the folder holds the backup and the copy's
            // data and log files.
            var copy = "Копия_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var folder = Path.Combine(Path.GetTempPath(), copy);
            Directory.CreateDirectory(folder);
            var marker = "/tmp/sync/" + copy;
            // A marker path is written into Market's settings before the backup, so finding it in
            // the copy shows the copy holds Market's data. The other fields are passed back as
            // read, with a null user key replaced by the empty one.
            var info = ChicagoExchangeInfo.FromDb(MarketConnectionString);
            info.Update(MarketConnectionString, new ChicagoExchangeInfo(false, marker, info.ExportSchedule, info.ExportRestSchedule,
                info.ImportSchedule, info.IdMarketUser, info.UserKey ?? CryptData.Empty, info.FormFilter, info.DepthDeleteOldDocs, info.DepthOfFullExport, info.PriceList));

            using (var master = DbUtils.CreateServiceConnection("master"))
            {
                master.Open();
                var file = new SqlParameter("@file", Path.Combine(folder, "Market.bak"));
                // WITH INIT overwrites any backup set already in the file.
                master.ExecuteNonQuery("BACKUP DATABASE [Market] TO DISK = @file WITH INIT", file);
                var names = new List<string>();
                // Logical file names are taken from the backup itself. The restore treats the
                // first as data and the second as log and moves both to new files in the folder,
                // apart from Market's own files.
                using (var reader = master.ExecuteReader("RESTORE FILELISTONLY FROM DISK = @file", new SqlParameter("@file", file.Value)))
                {
                    while (reader.Read())
                        names.Add((string)reader["LogicalName"]);
                }
                // Each command gets new SqlParameter objects with the path copied, because
                // SqlClient won't add a parameter that another command's collection still holds.
                master.ExecuteNonQuery(string.Format("RESTORE DATABASE [{0}] FROM DISK = @file WITH MOVE @data TO @dataFile, MOVE @log TO @logFile", copy),
                    new SqlParameter("@file", file.Value), new SqlParameter("@data", names[0]), new SqlParameter("@log", names[1]),
                    new SqlParameter("@dataFile", Path.Combine(folder, copy + ".mdf")), new SqlParameter("@logFile", Path.Combine(folder, copy + "_log.ldf")));
            }
            try
            {
                Assert.Contains(copy, DbUtils.GetSqlDatabases());
                Assert.Equal(marker, ChicagoExchangeInfo.FromDb(DbUtils.CreateServiceConnectionString(copy)).SyncFolderPath);
            }
            finally
            {
                // Pooled connections to the copy would keep it in use and make DROP DATABASE fail,
                // so the pools are cleared first.
                SqlConnection.ClearAllPools();
                using (var master = DbUtils.CreateServiceConnection("master"))
                {
                    master.Open();
                    master.ExecuteNonQueryFmt("DROP DATABASE [{0}]", copy);
                }
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ReportFilterProcedureGivesStatusAndMessage()
        {
            using (var connection = DbUtils.CreateServiceConnection("Market"))
            {
                connection.Open();
                string message;
                // A negative report code is refused: the call returns false, with the code in the
                // message.
                Assert.False(MarketDbUtils.Настраиваемый_отчет_запись_фильтра(connection, 1, -5, out message));
                Assert.Contains("-5", message);

                var report = Convert.ToInt32(connection.ExecuteScalar(
                    "INSERT INTO [Настраиваемые отчеты] ([Наименование отчета]) VALUES (N'Тест'); SELECT SCOPE_IDENTITY()"));
                // Filter rows are keyed by process code, here the session's own spid.
                var spid = connection.GetSpid();
                connection.ExecuteNonQuery("INSERT INTO [Фильтр] ([Код процесса], [Код аналитики], [Наименование]) VALUES (@spid, 3, N'Склад')",
                    new SqlParameter("@spid", spid));
                Assert.True(MarketDbUtils.Настраиваемый_отчет_запись_фильтра(connection, spid, report, out message));
                // Restoring the saved filter under a different process code succeeds with a null
                // message and yields the Склад row for that code.
                Assert.True(MarketDbUtils.Настраиваемый_отчет_восстановление_фильтра(connection, spid + 1000, report, out message));
                Assert.Null(message);
                Assert.Equal("Склад", connection.ExecuteScalar("SELECT [Наименование] FROM [Фильтр] WHERE [Код процесса] = @spid",
                    new SqlParameter("@spid", spid + 1000)));
            }
        }
    }
}
