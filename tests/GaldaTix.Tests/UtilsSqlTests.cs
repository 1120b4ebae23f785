/*
 * Runs the settings classes against a real SQL Server database named by GALDATIX_TEST_BASE, or
 * Market by default. PDA and Chicago exchange settings are saved and read back. A money column
 * goes through both export readers. A Market exchange schema is inserted with its schedules,
 * edited and deleted. The PDA and Chicago tests overwrite the stored settings they read. The
 * schema test inserts a uniquely named schema and removes it in a finally block.
 */
using System;
using System.Linq;
using GaldaTix.Utils;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.MarketExchange;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// Настройки в базе Маркет на SQL Server (GALDATIX_SQL_SERVER, база GALDATIX_TEST_BASE или "Market").
    /// </summary>
    [Trait("Category", "SqlServer")]
    public class UtilsSqlTests
    {
        /// <summary>
        /// Built once per test class by DbUtils; only the database name comes from the environment.
        /// </summary>
        private static readonly string ConnectionString = DbUtils.CreateServiceConnectionString(
            Environment.GetEnvironmentVariable("GALDATIX_TEST_BASE") ?? "Market");

        [Fact]
        public void PdaExchangeInfoIsCreatedReadAndUpdated()
        {
            // IsSupported has to pass first, because everything after it assumes the database
            // holds the PDA exchange settings.
            Assert.True(PdaExchangeInfo.IsSupported(ConnectionString));
            var info = PdaExchangeInfo.FromDb(ConnectionString);

            // A settings object that differs from whatever is stored. It carries two MySQL
            // servers, three schedules and an encrypted user key, and Update writes it whole.
            var changed = new PdaExchangeInfo(true, new MySqlInfo("localhost", 3306, "pda", "user", "пароль"),
                new MySqlInfo("127.0.0.1", 3307, "pda2", "user2", ""), Schedule.Parse("[08:00;20:00],00:30,031"),
                Schedule.Parse("[00:00;00:00],01:00,127"), Schedule.Parse("[00:00;00:00],10:15,255"),
                5, CryptUtils.EncryptString("ключ"), true, false, 7, 30);
            // HaveChanges is true before Update and false after it, which shows that Update also
            // copies the new values into info.
            Assert.True(info.HaveChanges(changed));
            info.Update(ConnectionString, changed);
            Assert.False(info.HaveChanges(changed));
            var now = new DateTime(2024, 3, 5, 7, 8, 9);
            // The last import time is written by its own call, so it is read back below even
            // though it is not part of changed.
            info.UpdateLastImportTime(ConnectionString, now);

            // A fresh read proves the values reached the database: the password, the export
            // schedule, the decrypted key, the import time and the depth all round-trip.
            var read = PdaExchangeInfo.FromDb(ConnectionString);
            Assert.False(read.HaveChanges(changed));
            Assert.Equal("пароль", read.PrimaryMySql.Password);
            Assert.Equal(Schedule.Parse("[08:00;20:00],00:30,031"), read.ExportSchedule);
            Assert.Equal("ключ", read.UserKey.DecryptString());
            Assert.Equal(now, read.LastImportTime);
            Assert.Equal(30, read.DepthDeleteOldDocs);
        }

        [Fact]
        public void ChangedUserKeyAloneIsSaved()
        {
            // Ключ пользователя не входит в генерируемое обновление: смена одного ключа тоже сохраняется
            var pda = PdaExchangeInfo.FromDb(ConnectionString);
            // Copies every current value and swaps in only a new encrypted key, so the key is the
            // only difference Update has to save.
            pda.Update(ConnectionString, new PdaExchangeInfo(pda.Active, pda.PrimaryMySql, pda.SecondaryMySql, pda.ExportSchedule,
                pda.ExportRestSchedule, pda.ImportSchedule, pda.IdMarketUser, CryptUtils.EncryptString("ключ КПК"),
                pda.CanExportTovarGroups, pda.CanExportReports, pda.DepthReports, pda.DepthDeleteOldDocs));
            Assert.Equal("ключ КПК", PdaExchangeInfo.FromDb(ConnectionString).UserKey.DecryptString());

            var chicago = ChicagoExchangeInfo.FromDb(ConnectionString);
            // The same check for the Chicago settings: every value is kept except the encrypted
            // user key.
            chicago.Update(ConnectionString, new ChicagoExchangeInfo(chicago.Active, chicago.SyncFolderPath, chicago.ExportSchedule,
                chicago.ExportRestSchedule, chicago.ImportSchedule, chicago.IdMarketUser, CryptUtils.EncryptString("ключ Чикаго"),
                chicago.FormFilter, chicago.DepthDeleteOldDocs, chicago.DepthOfFullExport, chicago.PriceList));
            Assert.Equal("ключ Чикаго", ChicagoExchangeInfo.FromDb(ConnectionString).UserKey.DecryptString());
        }

        [Fact]
        public void MoneyColumnIsExportedAsItsDecimalValue()
        {
            // SqlClient отдаёт money как decimal: выгрузки ST-Chicago и LordaDor читают его так же, как numeric
            using (var cn = new System.Data.SqlClient.SqlConnection(ConnectionString))
            using (var cmd = new System.Data.SqlClient.SqlCommand("SELECT CAST(12.5 AS money)", cn))
            {
                cn.Open();
                using (var reader = cmd.ExecuteReader())
                {
                    Assert.True(reader.Read());
                    // Both readers get the same money value 12.5000. The Chicago reader is
                    // compared with the comma form from Formater, the other reader with the point
                    // form.
                    Assert.Equal(Formater.ToString(12.5000m, true), ChicagoExchangeUtils.Export.ExportUtils.ExtractString(reader, 0));
                    Assert.Equal(Formater.ToString(12.5000m), NorsaLio.Export.ExportUtils.ExtractString(reader, 0));
                }
            }
        }

        [Fact]
        public void MarketExchangeSchemaIsInsertedWithSchedulesReadAndUpdated()
        {
            Assert.True(MarketExchangeSchema.IsSupported(ConnectionString));
            var schema = NewSchema(false, "Новая схема", "");
            // Schedules added before Insert are saved with it. The one flagged true comes back as
            // the import schedule, the one flagged false as the export schedule.
            schema.AddSchedule(new MarketExchangeSchedule(0, 0, 1, true, Schedule.Parse("[00:00;00:00],00:05,127")));
            schema.AddSchedule(new MarketExchangeSchedule(0, 0, 2, false, Schedule.Parse("[00:00;00:00],06:00,255")));
            // The GUID makes the name unique, so repeated runs do not clash and SelectAllActive
            // can be checked for this row.
            var name = "Тест " + Guid.NewGuid();
            // Insert takes its values from the second schema. Afterwards schema holds the new Id
            // and the unique name instead of its own placeholder name.
            schema.Insert(ConnectionString, NewSchema(true, name, "веб-пароль"));
            try
            {
                Assert.NotEqual(0, schema.Id);
                Assert.Equal(name, schema.Name);

                var read = MarketExchangeSchema.SelectById(ConnectionString, schema.Id);
                Assert.True(read.Active);
                Assert.Equal("веб-пароль", read.WebServicePassword.DecryptString());
                Assert.Equal(2, read.Schedules.Count);
                Assert.Equal(Schedule.Parse("[00:00;00:00],00:05,127"), read.ImportSchedules.Single().Schedule);
                Assert.Contains(MarketExchangeSchema.SelectAllActive(ConnectionString), s => s.Id == schema.Id);

                // Removes the import schedule and edits the export one in memory. Update with
                // edited then has to save both schedule changes along with the new active flag and
                // name.
                read.RemoveSchedule(read.ImportSchedules.Single());
                read.ExportSchedules.Single().Schedule = Schedule.Parse("[07:00;19:00],01:00,031");
                var edited = NewSchema(false, name + " изменена", "веб-пароль");
                Assert.True(read.HaveChanges(edited));
                read.Update(ConnectionString, edited);

                var again = MarketExchangeSchema.SelectById(ConnectionString, schema.Id);
                Assert.False(again.Active);
                Assert.Equal(name + " изменена", again.Name);
                // Only the edited export schedule is left, which shows the removal was saved as
                // well.
                Assert.Equal(Schedule.Parse("[07:00;19:00],01:00,031"), again.Schedules.Single().Schedule);
            }
            finally
            {
                // Runs even if an assertion fails. SelectById returns null once the schema is
                // deleted.
                MarketExchangeSchema.Delete(ConnectionString, schema.Id);
            }
            Assert.Null(MarketExchangeSchema.SelectById(ConnectionString, schema.Id));
        }

        private static MarketExchangeSchema NewSchema(bool active, string name, string webServicePassword)
        {
            // Only the active flag, the name and the web service password vary. The other
            // positional values are fixed, and empty encrypted fields are given as
            // CryptData.Empty.
            return new MarketExchangeSchema(active, name, 0, 0, 1, CryptUtils.EncryptString("пользователь"), "/tmp/sync",
                30, 30, false, "", "", "", 25, "", CryptData.Empty, false, "login",
                CryptUtils.EncryptString(webServicePassword), "http://localhost/", "", 0, "", CryptData.Empty);
        }
    }
}
