/*
 * Runs the PdaExchange service in a child host process against a newly created Market database and
 * two MySQL databases, then checks what its three jobs leave behind. The class fixture seeds
 * Market and the primary MySQL database. It points the service's settings at both MySQL databases,
 * starts the host and, still in its constructor, launches the forced stock export and order import
 * on pool threads. One fixture instance serves every test of the class, so each test only waits on
 * a task or polls the databases. Disposing the fixture stops the host before the MySQL databases
 * are dropped.
 */
using System;
using System.Data.SqlClient;
using System.Threading.Tasks;
using GaldaTix.Remoting.PdaExchange;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using MySql.Data.MySqlClient;
using PdaExchangeUtils;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The PdaExchange service in the host (child process): a Market database of its own on the SQL Server stand-in,
    /// primary and backup MySQL databases made by 015's schema creator, the full export on its schedule and the
    /// stock export and order import forced over the service's IPC endpoint as the manager does.
    /// </summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    [Trait("Category", "Hosts")]
    public class PdaExchangeTests : IClassFixture<PdaExchangeTests.Exchange>
    {
        public sealed class Exchange : IDisposable
        {
            /// <summary>
            /// The random eight-hex-digit suffix keeps this run's SQL Server database and its MySQL
            /// databases apart from other runs. It is also the name the job is looked up by over
            /// IPC.
            /// </summary>
            public readonly string BaseName = "Pda" + Guid.NewGuid().ToString("N").Substring(0, 8);
            public readonly string Market, Primary, Backup;
            /// <summary>
            /// Both start in the constructor and yield the job's own success flag, which the tests
            /// read after waiting up to three minutes.
            /// </summary>
            public readonly Task<bool> RestExport, Import;
            private readonly HostProcess host;

            public Exchange()
            {
                using (var cnn = new SqlConnection(DbUtils.CreateServiceConnectionString("master")))
                {
                    cnn.Open();
                    // The inserts below go straight into Market's tables, so the plain CREATE
                    // DATABASE must yield a database that already has them.
                    cnn.ExecuteNonQuery("CREATE DATABASE [" + BaseName + "]");
                }
                Market = DbUtils.CreateServiceConnectionString(BaseName);
                using (var cnn = new SqlConnection(Market))
                {
                    cnn.Open();
                    // In the fresh database, insert order gives the identities: agents 1 and 2,
                    // partners 1 and 2, contracts 1 and 2 open and 3 closed, goods 1 and 2 with
                    // stock 10 and 3.5, and export tables 1 to 5. So the parameter rows bind
                    // @Kod_agenta to partners (3), and the agent and date range to sales (5);
                    // Лютик's address has its quotes doubled for T-SQL and stores single quotes,
                    // and Р-1 has no GUID.
                    cnn.ExecuteNonQuery(@"
                        INSERT INTO [Пользователи] ([Имя пользователя]) VALUES ('pda')
                        INSERT INTO [Торговые агенты] ([ФИО агента]) VALUES ('Агент 1')
                        INSERT INTO [Торговые агенты] ([ФИО агента]) VALUES ('Агент 2')
                        INSERT INTO [Партнеры] ([Наименование партнера], [Адрес]) VALUES ('Ромашка', 'ул. Полевая, 1')
                        INSERT INTO [Партнеры] ([Наименование партнера], [Адрес]) VALUES ('Лютик', 'ул. ''Луговая'', 2')
                        INSERT INTO [Договора] ([Код партнера], [Торговый агент в договоре]) VALUES (1, 1)
                        INSERT INTO [Договора] ([Код партнера], [Торговый агент в договоре]) VALUES (2, 2)
                        INSERT INTO [Договора] ([Код партнера], [Торговый агент в договоре], [Договор закрыт]) VALUES (2, 2, 1)
                        INSERT INTO [Товарные группы] ([Наименование группы]) VALUES ('Бакалея')
                        INSERT INTO [Товары] ([Наименование товара], [Код группы], [Цена], [Остаток]) VALUES ('Хлеб', 1, 45.50, 10)
                        INSERT INTO [Товары] ([Наименование товара], [Код группы], [Цена], [Остаток]) VALUES ('Молоко', 1, 80, 3.5)
                        INSERT INTO [Документы] ([Номер документа], [Код договора], [Код партнера], [Сумма]) VALUES ('Р-1', 2, 2, 160)
                        INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Товары', 'mb_Экспорт_товаров', 'Основная')
                        INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Остатки', 'mb_Экспорт_остатков', 'Остатки')
                        INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Партнеры', 'mb_Экспорт_партнеров', 'Основная')
                        INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Группы', 'mb_Экспорт_товарных_групп', 'Товарные группы')
                        INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Продажи', 'mb_Экспорт_продаж_агента', 'Отчеты')
                        INSERT INTO [mb_Параметры_экспорта] ([Код таблицы], [Имя параметра]) VALUES (3, '@Kod_agenta')
                        INSERT INTO [mb_Параметры_экспорта] ([Код таблицы], [Имя параметра]) VALUES (5, '@Kod_agenta')
                        INSERT INTO [mb_Параметры_экспорта] ([Код таблицы], [Имя параметра]) VALUES (5, '@nach_data')
                        INSERT INTO [mb_Параметры_экспорта] ([Код таблицы], [Имя параметра]) VALUES (5, '@kon_data')");
                }
                // Both MySQL database names derive from BaseName in lower case, the backup with an
                // extra suffix; the returned connection strings feed Scalar and MySqlInfo.
                Primary = HostProcess.CreateMySqlDatabase("galdatix_" + BaseName.ToLower());
                Backup = HostProcess.CreateMySqlDatabase("galdatix_" + BaseName.ToLower() + "_2");
                // Each schema creator is given Market's connection string as its source and one
                // MySQL database as its target.
                new PdaExchangeMySqlSchemaCreator(Market, Primary).CreateSchema();
                new PdaExchangeMySqlSchemaCreator(Market, Backup).CreateSchema();
                using (var cnn = new MySqlConnection(Primary))
                {
                    // The orders get identities 1 to 4 in insert order (К-1, К-2, К-3, К-0), which
                    // the line rows point at: document 1 has 2 × 45.5 + 1 × 80 = 171 over two
                    // lines, document 2 has one line, and the 40-day-old document 4 has one line.
                    cnn.Open();
                    // a good order, one on a closed contract, one still being written by the handheld, one processed long ago;
                    // and a sale of agent 1 that the Market database no longer gives him
                    cnn.ExecuteNonQuery(@"
                        INSERT INTO `mbдокументы` (`Номер документа`, `Дата`, `Примечание к заказу`, `Код договора`, `Код агента`, `GUID`)
                            VALUES ('К-1', '2026-03-05', 'до обеда', 1, 1, 'g1'), ('К-2', NOW(), '', 3, 2, 'g2'), ('К-3', NOW(), '', 1, 1, 'g3');
                        UPDATE `mbдокументы` SET `Блокировка` = 1 WHERE `GUID` = 'g3';
                        INSERT INTO `mbдокументы` (`Номер документа`, `Дата`, `Код договора`, `GUID`, `Обработка`, `Дата вставки`)
                            VALUES ('К-0', NOW(), 1, 'g0', 1, NOW() - INTERVAL 40 DAY);
                        INSERT INTO `mbтоварооборот` (`Код записи документа`, `Код товара`, `Количество`, `Цена шт`)
                            VALUES (1, 1, 2, 45.5), (1, 2, 1, 80), (2, 1, 1, 45.5), (4, 2, 1, 80);
                        INSERT INTO `продажи` (`Код документа`, `Номер документа`, `Дата`, `Код партнера`, `Сумма`, `Код агента`)
                            VALUES (9, 'Р-0', NOW(), 1, 50, 1);");
                }

                // the full export runs every minute, the others only when forced (their day of the week is three days off)
                var elsewhen = (ScheduleDayOfWeek)(1 << ((int)DateTime.Now.AddDays(3).DayOfWeek + 6) % 7);
                // The shift count in elsewhen is (day + 6) % 7, because << binds looser than + and
                // %; this puts Monday at bit 0 and Sunday at bit 6. For example, on a Wednesday
                // the day three days on is Saturday (6), (6 + 6) % 7 = 5, giving 1 << 5 = 32.
                var info = PdaExchangeInfo.FromDb(Market);
                // The full export gets a one-minute period every day, while the stock export and
                // import get a 60-minute period on the elsewhen day only, so within the test they
                // run only when forced.
                info.Update(Market, new PdaExchangeInfo(true, MySqlInfo(Primary), MySqlInfo(Backup),
                    new Schedule(new ScheduleTime(1), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay),
                    new Schedule(new ScheduleTime(60), ScheduleTime.Zero, ScheduleTime.Zero, elsewhen),
                    new Schedule(new ScheduleTime(60), ScheduleTime.Zero, ScheduleTime.Zero, elsewhen),
                    1, CryptUtils.EncryptString("pda"), true, true, 7, 30));

                // Connect is handed a factory that fetches the job for BaseName from the service
                // object published on the IPC port and object names.
                host = new HostProcess("GaldaTix.PdaExchange.dll");
                IPdaExchangeJob job = host.Connect(() => ((IService)Activator.GetObject(typeof(IService),
                    "ipc://" + RemotingSettings.PortName + "/" + RemotingSettings.ObjectName)).GetDatabaseJob(BaseName));
                // ForceExport(true) is the run the stock-export test checks through RestExport;
                // both forced jobs start at once.
                RestExport = Task.Run(() => job.ForceExport(true));
                Import = Task.Run(() => job.ForceImport());
            }

            /// <summary>
            /// Builds server info for the service settings from a MySQL connection string; the host
            /// is always written as localhost, and the unsigned port is cast to int.
            /// </summary>
            private static MySqlInfo MySqlInfo(string connectionString)
            {
                var builder = new MySqlConnectionStringBuilder(connectionString);
                return new MySqlInfo("localhost", (int)builder.Port, builder.Database, builder.UserID, builder.Password);
            }

            public void Dispose()
            {
                // The host goes first, so the service stops working on the MySQL databases before
                // they are dropped.
                host.Dispose();
                HostProcess.DropMySqlDatabase(Primary);
                HostProcess.DropMySqlDatabase(Backup);
            }
        }

        private readonly Exchange exchange;

        public PdaExchangeTests(Exchange exchange)
        {
            this.exchange = exchange;
        }

        /// <summary>
        /// Opens a fresh MySQL connection for each query and returns the first value as the
        /// connector gives it, DBNull included, for the asserts to compare.
        /// </summary>
        private static object Scalar(string mySql, string sql)
        {
            using (var cnn = new MySqlConnection(mySql))
            {
                cnn.Open();
                return cnn.ExecuteScalar(sql);
            }
        }

        [Fact]
        public void ScheduledFullExportFillsPrimaryAndBackupServers()
        {
            // Polls once a second for up to three minutes until the backup's full-export date is
            // set; if time runs out, the asserts below fail on the missing date.
            for (DateTime until = DateTime.Now.AddMinutes(3); DateTime.Now < until; System.Threading.Thread.Sleep(1000))
            {
                if (!(Scalar(exchange.Backup, "SELECT `Дата полной выгрузки` FROM `служебная`") is DBNull))
                    break;
            }
            foreach (string mySql in new[] { exchange.Primary, exchange.Backup })
            {
                // On both databases the date is today's, the active flag is cleared, and prices
                // keep two decimals (45.5 reads as 45.50).
                Assert.Equal(DateTime.Today, Scalar(mySql, "SELECT `Дата полной выгрузки` FROM `служебная`"));
                Assert.Equal(false, Scalar(mySql, "SELECT `Полная выгрузка активна` FROM `служебная`"));
                Assert.Equal("Хлеб 45.50;Молоко 80.00", Scalar(mySql,
                    "SELECT GROUP_CONCAT(CONCAT(`Наименование товара`, ' ', `Цена`) ORDER BY `Код товара` SEPARATOR ';') FROM `товары`"));
                // Partners come per agent: agent 1 gets contract 1 and agent 2 gets contract 2,
                // while closed contract 3 is left out. The IF shows the name for agent 1 and the
                // address, with its single quotes, for agent 2.
                Assert.Equal("1:1:Ромашка;2:2:ул. 'Луговая', 2", Scalar(mySql,
                    "SELECT GROUP_CONCAT(CONCAT(`Код агента`, ':', `Код договора`, ':', IF(`Код агента` = 1, `Наименование партнера`, `Адрес`)) ORDER BY `Код договора` SEPARATOR ';') FROM `партнеры`"));
                Assert.Equal("Бакалея", Scalar(mySql, "SELECT GROUP_CONCAT(`Наименование группы`) FROM `группы`"));
                // Only Р-1 of agent 2 remains; the Р-0 sale seeded for agent 1 is gone after the
                // export.
                Assert.Equal("2:Р-1:160.00", Scalar(mySql, "SELECT GROUP_CONCAT(CONCAT(`Код агента`, ':', `Номер документа`, ':', `Сумма`)) FROM `продажи`"));
            }
            using (var cnn = new SqlConnection(exchange.Market))
            {
                cnn.Open();
                // The service also stores its last export time back in Market's settings.
                Assert.NotEqual(DateTime.MinValue, PdaExchangeInfo.FromDb(cnn).LastExportTime);
            }
        }

        [Fact]
        public void StockExportForcedOverIpcWritesRestsAndItsDate()
        {
            // The && keeps Result from being read, which would block, when the three-minute wait
            // runs out.
            Assert.True(exchange.RestExport.Wait(TimeSpan.FromMinutes(3)) && exchange.RestExport.Result);
            foreach (string mySql in new[] { exchange.Primary, exchange.Backup })
            {
                Assert.Equal(DateTime.Today, Scalar(mySql, "SELECT `Дата выгрузки остатков` FROM `служебная`"));
                Assert.Equal(false, Scalar(mySql, "SELECT `Выгрузка остатков активна` FROM `служебная`"));
                // 10 + 3.5 from the two goods gives 13.5.
                Assert.Equal(13.5m, Scalar(mySql, "SELECT SUM(`Остаток`) FROM `остатки`"));
            }
        }

        [Fact]
        public void ImportForcedOverIpcCreatesDocumentsMarksOrdersAndDropsOldOnes()
        {
            Assert.True(exchange.Import.Wait(TimeSpan.FromMinutes(3)) && exchange.Import.Result);
            using (var cnn = new SqlConnection(exchange.Market))
            {
                cnn.Open();
                // Only imported documents carry a GUID, since the seeded Р-1 has none. Exactly one
                // is expected: К-1 on contract 1, hence partner 1, with the handheld's date and
                // note, a sum of 171 and two lines.
                using (var reader = cnn.ExecuteReader(@"SELECT Д.[Номер документа], Д.[Дата], Д.[Код партнера], Д.[Сумма], Д.[Примечание к документу],
                        (SELECT COUNT(*) FROM [Товарооборот] Т WHERE Т.[Код документа] = Д.[Код документа]) AS Строк
                    FROM [Документы] Д WHERE Д.[GUID] IS NOT NULL"))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("К-1", reader[0]);
                    Assert.Equal(new DateTime(2026, 3, 5), reader[1]);
                    Assert.Equal(1, reader[2]);
                    Assert.Equal(171m, reader[3]);
                    Assert.Equal("до обеда", reader[4]);
                    Assert.Equal(2, reader[5]);
                    Assert.False(reader.Read());
                }
            }
            // g1 is marked processed without error, and g2 is processed with an error because
            // contract 3 is closed. g3, locked as still being written, is untouched, and g0,
            // processed 40 days ago, is deleted.
            Assert.Equal("g1:1:0: ;g2:1:1:Договор 3 не найден или закрыт;g3:0:0:", Scalar(exchange.Primary,
                "SELECT GROUP_CONCAT(CONCAT(`GUID`, ':', `Обработка`, ':', `Ошибка`, ':', `Сообщение`) ORDER BY `GUID` SEPARATOR ';') FROM `mbдокументы`"));
            // The four seeded lines, less the one of deleted document 4, leave 3.
            Assert.Equal(3L, Scalar(exchange.Primary, "SELECT COUNT(*) FROM `mbтоварооборот`"));
        }
    }
}
