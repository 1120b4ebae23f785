/*
 * Runs the WebMagazinSync service end to end against one throwaway shop. The Shop fixture creates
 * a Market database and a MySQL shop database and seeds both with clients, orders and files. It
 * then makes the shop's FTP folder with one attachment, saves the shop's settings with their
 * schedules, and starts the service in a host process. Finally it gets the shop's job object over
 * IPC and waits for the first scheduled import. The first class's tests check what that import and
 * a forced export left in both databases, on FTP and in the mail folder. The second class reuses
 * the fixture with the two schedules swapped.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using GaldaTix.Remoting.WebMagazinSync;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using MySql.Data.MySqlClient;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The WebMagazinSync service in the host (child process) with one web shop: a Market database of its own on the
    /// SQL Server stand-in, the shop's MySQL database (006's MySql/WebMagazin.sql), its files on the FTP server and
    /// its mails through the SMTP server. The import runs on its schedule, the export is forced over IPC. The shop's FTP
    /// port is a setting of its own, not part of its FTP address.
    /// </summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    [Trait("Category", "Hosts")]
    public class WebMagazinSyncTests : IClassFixture<WebMagazinSyncTests.Shop>
    {
        public class Shop : IDisposable
        {
            /// <summary>
            /// Eight hex characters after Web name the Market database, the MySQL database (with a
            /// prefix, lowercased), the FTP folder, the local directory and the mail domain. This
            /// keeps the fixtures of the two classes apart.
            /// </summary>
            public readonly string BaseName = "Web" + Guid.NewGuid().ToString("N").Substring(0, 8);
            public readonly string Market, MySql, Domain, LocalDirectory;
            public readonly Uri FtpFolder;
            public readonly NetworkCredential FtpUser = new NetworkCredential(HostProcess.Env("GALDATIX_FTP_USER", "galdatixftp"), HostProcess.Env("GALDATIX_FTP_PASSWORD", ""));
            public readonly IWebMagazin Jobs;
            private readonly HostProcess host;

            public Shop() : this(false)
            {
            }

            /// <param name="exportEveryMinute">the export also runs on its schedule, every minute</param>
            protected Shop(bool exportEveryMinute)
            {
                // For example, the base name Web0f3a9c12 gives @web0f3a9c12.test. The mail test
                // filters received mails by this suffix.
                Domain = "@" + BaseName.ToLower() + ".test";
                LocalDirectory = Path.Combine(Path.GetTempPath(), BaseName);
                // The trailing slash makes new Uri(FtpFolder, "att/") resolve inside the shop
                // folder. Without it, the last path segment would be replaced.
                FtpFolder = new Uri("ftp://localhost:" + HostProcess.Env("FTP_PORT", "21") + "/" + BaseName + "/");
                // The new database is created through master, since no connection to it can open
                // before it exists.
                using (var cnn = new SqlConnection(DbUtils.CreateServiceConnectionString("master")))
                {
                    cnn.Open();
                    cnn.ExecuteNonQuery("CREATE DATABASE [" + BaseName + "]");
                }
                Market = DbUtils.CreateServiceConnectionString(BaseName);
                string client = "client" + Domain;
                using (var cnn = new SqlConnection(Market))
                {
                    cnn.Open();
                    // Market side: partner 1 has the mail address and password pw1 that the site's
                    // client 1 matches, and partner 2 holds the login taken that the site's third
                    // client collides with. There is also a product with a file of type 1,
                    // documents Р-7 (GUID w0) and Р-8, a person with password pw2, three export
                    // tables, and a queued change of w0 to status 5.
                    cnn.ExecuteNonQuery(@"
                        INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (@user)
                        INSERT INTO [Фирмы] ([Наименование фирмы]) VALUES ('ООО Маркет')
                        INSERT INTO [Партнеры] ([Наименование партнера], [Адрес], [Адрес_электронной_почты_партнера], [Логин], [Пароль]) VALUES ('Ромашка', 'ул. Полевая, 1', @client, 'romashka', 'pw1')
                        INSERT INTO [Партнеры] ([Наименование партнера], [Логин], [Пароль]) VALUES ('Занято', 'taken', 'pw')
                        INSERT INTO [Договора] ([Код партнера], [Код фирмы]) VALUES (1, 1)
                        INSERT INTO [Товарные группы] ([Наименование группы]) VALUES ('Бакалея')
                        INSERT INTO [Товары] ([Наименование товара], [Код группы], [Цена], [Остаток], [GUID]) VALUES ('Хлеб', 1, 45.50, 10, 't1')
                        INSERT INTO [Товары] ([Наименование товара], [Код группы], [Цена], [Остаток], [GUID]) VALUES ('Молоко', 1, 80, 3, 't2')
                        INSERT INTO [Файлы] ([GUID в таблице], [Код вида файла], [Название файла], [GUID файла]) VALUES ('t1', 1, 'bread.jpg', 'f1')
                        INSERT INTO [Документы] ([Номер документа], [Код договора], [Код партнера], [Сумма], [GUID]) VALUES ('Р-7', 1, 1, 91, 'w0')
                        INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена]) VALUES (1, 1, 2, 45.5)
                        INSERT INTO [Документы] ([Номер документа], [Код договора], [Код партнера], [Сумма], [GUID]) VALUES ('Р-8', 1, 1, 10, 'm8')
                        INSERT INTO [Физические_лица] ([ФИО], [Код партнера], [Логин], [Пароль]) VALUES ('Иванов', 1, 'ivanov', 'pw2')
                        INSERT INTO [wm_Таблицы_экспорта_Веб_магазина] ([Наименование таблицы в MySql], [Хранимая процедура]) VALUES ('товары', 'wm_Товары')
                        INSERT INTO [wm_Таблицы_экспорта_Веб_магазина] ([Наименование таблицы в MySql], [Хранимая процедура]) VALUES ('договора', 'wm_Договора')
                        INSERT INTO [wm_Таблицы_экспорта_Веб_магазина] ([Наименование таблицы в MySql], [Хранимая процедура]) VALUES ('фирмы', 'wm_Фирмы')
                        INSERT INTO [wm_Измененные_документы] ([GUID], [Статус], [Код статуса], [Код веб магазина]) VALUES ('w0', 'Собран', 5, 1)",
                        new SqlParameter("@user", FtpUser.UserName), new SqlParameter("@client", client));
                }

                // The MySQL connection string is kept for the query helpers and for Dispose.
                MySql = HostProcess.CreateMySqlDatabase("galdatix_" + BaseName.ToLower());
                using (var cnn = new MySqlConnection(MySql))
                {
                    cnn.Open();
                    // Loads the shop schema script found under the repository root. In the seed
                    // that follows, {0} is the client's mail, {1} the shifted bytes of pw1, {2}
                    // the domain and {3} the shifted bytes of secret.
                    cnn.ExecuteNonQuery(File.ReadAllText(Path.Combine(Repository, "006_GaldaTixWebMagazinSync", "src", "MySql", "WebMagazin.sql")));
                    // a changed client, a new one with an account and an order, one whose login is taken, one gone from the Market
                    cnn.ExecuteNonQuery(string.Format(@"
                        INSERT INTO `статусы` VALUES (5, 'Собран', 5);
                        INSERT INTO `договора` VALUES (1, 1, 1, 1, 0);
                        INSERT INTO `фирмы` VALUES (1, 'ООО Маркет');
                        INSERT INTO `партнеры` (`Внутренний_код`, `код_партнера`, `Наименование_партнера`, `Адрес`, `Электронная_почта`, `логин`, `bp`, `Изменен`) VALUES
                            (1, 1, 'Ромашка', 'ул. Садовая, 5', '{0}', 'romashka', {1}, 1), (2, 0, 'Новый', 'ул. Новая, 1', 'new{2}', 'newbie', {3}, 1),
                            (3, 0, 'Дубль', '', 'dup{2}', 'taken', {1}, 1), (4, 9, 'Ушедший', '', '', 'gone', NULL, 0);
                        INSERT INTO `расчетные счета` (`Внутренний_код_партнера`, `РС`, `Наименование_банка`, `БИК`) VALUES (2, '40702810900000000001', 'Банк', '044525225');
                        INSERT INTO `документы` (`Код_документа`, `Номер_документа`, `Дата`, `Примечание_к_документу`, `Код_договора`, `guid`, `Код_статуса`, `Код_партнера`, `Внутренний_код_партнера`) VALUES
                            (1, 'W-1', '2026-03-05 10:00:00', 'позвонить', 1, 'w1', 3, 1, 1), (2, 'W-2', '2026-03-06 11:00:00', '', 0, 'w2', 3, 0, 2),
                            (3, 'Р-7', NOW(), '', 1, 'w0', 4, 1, 1), (4, 'W-9', NOW(), '', 0, 'w9', 4, 9, 4);
                        INSERT INTO `товарооборот` (`Код_документа`, `Код_товара`, `Количество`, `Примечание`, `guid`) VALUES (1, 1, 2, 'с фото', 'l1'), (1, 2, 0, '', NULL), (2, 2, 1, '', NULL);
                        INSERT INTO `файлы` (`имя_на_фтп`, `guid_в_таблице`, `тип_файла`, `реальное_имя`) VALUES ('a1.jpg', 'l1', 8, 'photo.jpg');",
                        client, Bp("pw1"), Domain, Bp("secret")));
                }

                // The shop folder is made before att/ inside it, so the order of the loop matters.
                // The uploaded a1.jpg is the file that the site's row for order line l1 points to.
                var ftp = new WebClient { Credentials = FtpUser };
                foreach (string folder in new[] { "", "att/" })
                {
                    var request = (FtpWebRequest)WebRequest.Create(new Uri(FtpFolder, folder));
                    request.Method = WebRequestMethods.Ftp.MakeDirectory;
                    request.Credentials = FtpUser;
                    request.GetResponse().Close();
                }
                ftp.UploadData(new Uri(FtpFolder, "att/a1.jpg"), Encoding.ASCII.GetBytes("JPEG"));

                // the import runs every minute and the export only when forced, or for the exporting shop the other way round
                // (the job that is not scheduled has its day of the week three days off)
                var elsewhen = (ScheduleDayOfWeek)(1 << ((int)DateTime.Now.AddDays(3).DayOfWeek + 6) % 7);
                var builder = new MySqlConnectionStringBuilder(MySql);
                // The first schedule is the import and the second the export; whichever is not
                // meant to run gets only the elsewhen day. The FTP address carries no port, which
                // goes in its own argument from FTP_PORT. The MySQL host, port, database and
                // credentials come from the created database's connection string.
                var shop = new WebMagazin("Тестовый магазин", "", true, 1, false, "localhost", (int)builder.Port, builder.Database, builder.UserID, builder.Password,
                    0, 0, new Schedule(new ScheduleTime(1), ScheduleTime.Zero, ScheduleTime.Zero, exportEveryMinute ? elsewhen : ScheduleDayOfWeek.EveryDay),
                    new Schedule(new ScheduleTime(exportEveryMinute ? 1 : 60), ScheduleTime.Zero, ScheduleTime.Zero, exportEveryMinute ? ScheduleDayOfWeek.EveryDay : elsewhen), false,
                    "ftp://localhost", FtpUser.UserName, FtpUser.Password, int.Parse(HostProcess.Env("FTP_PORT", "21")),
                    "/" + BaseName + "/", LocalDirectory, 0, false, "shop.test", 3, true, "localhost", int.Parse(HostProcess.Env("SMTP_PORT", "25")), "shop" + Domain,
                    false, false, 0, true, "manager" + Domain, true, "manager" + Domain, false, true, false);
                shop.Insert(Market);
                // Keyed by shop.Cod, so it has to follow Insert. The stored key is the encrypted
                // FTP password.
                WebMagazin.UpdateUserKey(Market, shop.Cod, CryptUtils.EncryptString(FtpUser.Password));

                host = new HostProcess("GaldaTix.WebMagazinSync.dll");
                // Connect is given a factory that asks the hosted service over IPC for this shop's
                // job object, by base name and shop code.
                Jobs = host.Connect(() => ((IService)Activator.GetObject(typeof(IService),
                    "ipc://" + RemotingSettings.PortName + "/" + RemotingSettings.ObjectName)).GetWebMagazin(BaseName, shop.Cod));
                // Only the default fixture waits, for up to three minutes, until the scheduled
                // import has cleared every Изменен flag on the site. MySQL's SUM comes back as a
                // decimal, hence 0m; a boxed decimal never equals the int 0.
                if (!exportEveryMinute)
                    Assert.True(WaitFor(TimeSpan.FromMinutes(3), () => Scalar("SELECT SUM(`Изменен`) FROM `партнеры`").Equals(0m)));
            }

            public static string Repository
            {
                get
                {
                    // Walks up from the test output directory until a folder holds GaldaTix.sln.
                    // TrimEnd drops the trailing separator; without it, GetDirectoryName would
                    // return the same directory and the loop would never move up.
                    string path = AppDomain.CurrentDomain.BaseDirectory;
                    while (!File.Exists(Path.Combine(path, "GaldaTix.sln")))
                        path = Path.GetDirectoryName(path.TrimEnd(Path.DirectorySeparatorChar));
                    return path;
                }
            }

            // the web site keeps passwords as UTF-8 bytes shifted by their index
            public static string Bp(string password)
            {
                // Worked case: pw1 is the bytes 70 77 31 in hex, and adding the indexes 0, 1, 2
                // gives 70 78 33, returned as 0x707833. The result is a MySQL hex literal spliced
                // unquoted into SQL. The byte cast wraps any sum above 255.
                byte[] bytes = Encoding.UTF8.GetBytes(password);
                return "0x" + string.Concat(bytes.Select((b, i) => ((byte)(b + i)).ToString("X2")));
            }

            /// <summary>
            /// Opens a new connection per call and returns the provider's raw value. Callers
            /// therefore compare with the boxed type MySQL gives: decimal for SUM, long for COUNT.
            /// </summary>
            public object Scalar(string sql)
            {
                using (var cnn = new MySqlConnection(MySql))
                {
                    cnn.Open();
                    return cnn.ExecuteScalar(sql);
                }
            }

            /// <summary>Rows of a query on the Market database: values joined by '|', rows by ';'.</summary>
            public string MarketRows(string sql)
            {
                // Dates are cut to the minute and other values are written in the invariant
                // culture, so decimals show a point. A NULL, such as a missing LEFT JOIN row,
                // becomes an empty field.
                var rows = new System.Collections.Generic.List<string>();
                using (var cnn = new SqlConnection(Market))
                {
                    cnn.Open();
                    using (var reader = cnn.ExecuteReader(sql))
                    {
                        while (reader.Read())
                            rows.Add(string.Join("|", Enumerable.Range(0, reader.FieldCount).Select(i => reader[i] is DateTime
                                ? ((DateTime)reader[i]).ToString("yyyy-MM-dd HH:mm") : Convert.ToString(reader[i], System.Globalization.CultureInfo.InvariantCulture))));
                    }
                }
                return string.Join(";", rows);
            }

            /// <summary>
            /// Same as Scalar but on the Market database. SQL Server returns COUNT(*) as int, so
            /// callers compare with plain 0.
            /// </summary>
            public object MarketScalar(string sql)
            {
                using (var cnn = new SqlConnection(Market))
                {
                    cnn.Open();
                    return cnn.ExecuteScalar(sql);
                }
            }

            public static bool WaitFor(TimeSpan time, Func<bool> condition)
            {
                // The condition is checked before any sleep, so one that already holds returns at
                // once. Otherwise it is rechecked every second, and false is returned once the
                // deadline has passed.
                for (DateTime until = DateTime.Now + time; !condition(); Thread.Sleep(1000))
                {
                    if (DateTime.Now > until)
                        return false;
                }
                return true;
            }

            public void Dispose()
            {
                // Stops the host first, then drops the MySQL database and deletes the local
                // directory the service writes files into.
                host.Dispose();
                HostProcess.DropMySqlDatabase(MySql);
                if (Directory.Exists(LocalDirectory))
                    Directory.Delete(LocalDirectory, true);
            }
        }

        private readonly Shop shop;

        public WebMagazinSyncTests(Shop shop)
        {
            // xUnit hands every test of the class the same fixture instance, so all tests see the
            // same two databases.
            this.shop = shop;
        }

        [Fact]
        public void ScheduledImportCreatesOrdersAndSendsStatusesBack()
        {
            // These figures only add up if W-1's zero-quantity line counts as one: 2 × 45.50 + 1 ×
            // 80 = 171.00 and 2 + 1 = 3. W-2 goes to the new partner 3 under a new contract 2.
            Assert.Equal("W-1|2026-03-05 10:00|1|1|171.00|позвонить|3;W-2|2026-03-06 11:00|3|2|80.00||1", shop.MarketRows(@"
                SELECT Д.[Номер документа], Д.[Дата], Д.[Код партнера], Д.[Код договора], Д.[Сумма], Д.[Примечание к документу],
                    (SELECT SUM(Т.[Количество]) FROM [Товарооборот] Т WHERE Т.[Код документа] = Д.[Код документа])
                FROM [Документы] Д WHERE Д.[GUID] IN ('w1', 'w2') ORDER BY Д.[GUID]"));
            // Site orders not yet sent: w0 takes status 5 from the queued change, and the imported
            // w1 and w2 get status 4. w9, the order of the client gone from the Market, is left
            // out of the check.
            Assert.Equal("w0:5;w1:4;w2:4", shop.Scalar("SELECT GROUP_CONCAT(CONCAT(`guid`, ':', `Код_статуса`) ORDER BY `guid` SEPARATOR ';') FROM `документы` WHERE `Дата_отправки` IS NULL AND `guid` LIKE 'w_' AND `guid` <> 'w9'"));
            // The queued status change has been consumed.
            Assert.Equal(0, shop.MarketScalar("SELECT COUNT(*) FROM [wm_Измененные_документы]"));
        }

        [Fact]
        public void NewAndChangedClientsAreRegisteredInTheMarket()
        {
            // Partner 1 takes the site's new address and keeps pw1. The new client is registered
            // as partner 3 with the password secret recovered from its bytes, together with its
            // bank account.
            Assert.Equal("1|Ромашка|ул. Садовая, 5|pw1|;3|Новый|ул. Новая, 1|secret|40702810900000000001", shop.MarketRows(@"
                SELECT П.[Код партнера], П.[Наименование партнера], П.[Адрес], П.[Пароль], С.[РС]
                FROM [Партнеры] П LEFT JOIN [Расчетные счета] С ON С.[Код партнера] = П.[Код партнера]
                WHERE П.[Код партнера] IN (1, 3) ORDER BY П.[Код партнера]"));
            // Site side: client 1 keeps code 1 and client 2 gets code 3. Client 3 stays at 0, with
            // a login-taken message and error code -2.
            Assert.Equal("1:1::0;2:3::0;3:0:Логин taken уже занят:-2", shop.Scalar(
                "SELECT GROUP_CONCAT(CONCAT(`Внутренний_код`, ':', `код_партнера`, ':', IFNULL(`Ошибка_регистрации`, ''), ':', `Код_ошибки`) ORDER BY `Внутренний_код` SEPARATOR ';') FROM `партнеры` WHERE `Внутренний_код` < 4"));
            // The new client's order w2 is relinked to the new partner code.
            Assert.Equal(3, shop.Scalar("SELECT `Код_партнера` FROM `документы` WHERE `guid` = 'w2'"));
        }

        [Fact]
        public void AttachedFileIsFetchedOverFtpAndRegistered()
        {
            // The file lands under the local directory, in a folder named after the order line's
            // GUID l1, with the real name photo.jpg.
            string local = Path.Combine(shop.LocalDirectory, "l1", "photo.jpg");
            // Waits up to 30 seconds for the FTP queue table to empty before checking the results.
            Assert.True(Shop.WaitFor(TimeSpan.FromSeconds(30), () => shop.MarketScalar("SELECT COUNT(*) FROM [wm_ФТП_обмен]").Equals(0)));
            Assert.Equal("JPEG", File.ReadAllText(local));
            Assert.Equal(local, shop.MarketScalar("SELECT [Путь] FROM [Файлы] WHERE [GUID в таблице] = 'l1' AND [Код вида файла] = 8 AND [Название файла] = 'photo.jpg'"));
            Assert.Equal(true, shop.Scalar("SELECT `скачан` FROM `файлы` WHERE `имя_на_фтп` = 'a1.jpg'"));
            // The attachment is removed from the site's att/ folder after download, so the listing
            // comes back empty.
            var list = (FtpWebRequest)WebRequest.Create(new Uri(shop.FtpFolder, "att/"));
            list.Method = WebRequestMethods.Ftp.ListDirectory;
            list.Credentials = shop.FtpUser;
            using (var reader = new StreamReader(list.GetResponse().GetResponseStream()))
                Assert.Equal("", reader.ReadToEnd().Trim());
        }

        [Fact]
        public void MailsOfTheQueueAreSentOverSmtp()
        {
            // Reads the new subfolder of the maildir given by GALDATIX_MAILDIR. Each mail's
            // X-RcptTo header gives the recipient, and Substring(10) drops the ten characters of
            // the header name. Only addresses ending in this shop's domain count, so mails from
            // the other fixture are ignored.
            string maildir = Path.Combine(HostProcess.Env("GALDATIX_MAILDIR", ""), "new");
            Func<string[]> recipients = () => Directory.GetFiles(maildir).Select(File.ReadAllText)
                .Select(m => m.Split('\n').FirstOrDefault(l => l.StartsWith("X-RcptTo: ")))
                .Where(r => r != null && r.EndsWith(shop.Domain)).Select(r => r.Substring(10).Trim()).OrderBy(r => r).ToArray();
            // Waits up to 30 seconds for the SMTP queue table to empty.
            Assert.True(Shop.WaitFor(TimeSpan.FromSeconds(30), () => shop.MarketScalar("SELECT COUNT(*) FROM [wm_SMTP]").Equals(0)));
            // new orders W-1 and W-2 and the new client to the manager, the account to the new client, W-0's status to its client
            Assert.Equal(new[] { "client", "manager", "manager", "manager", "new" }.Select(r => r + shop.Domain), recipients());
        }

        [Fact]
        public void ExportForcedOverIpcFillsTheShopDatabase()
        {
            // Runs the export now over IPC instead of waiting for its schedule, which falls three
            // days ahead.
            shop.Jobs.ForceExport(false, false);
            // The mail host, port and user, and the guest price code 3 from the shop's settings,
            // are copied into the site's common settings.
            Assert.Equal("localhost:" + HostProcess.Env("SMTP_PORT", "25") + ":shop" + shop.Domain + ":3", shop.Scalar(
                "SELECT CONCAT((SELECT `значение` FROM `общие_настройки` WHERE `параметр` = 'mail_host'), ':', (SELECT `значение` FROM `общие_настройки` WHERE `параметр` = 'mail_port'), ':', " +
                "(SELECT `значение` FROM `общие_настройки` WHERE `параметр` = 'mail_user'), ':', (SELECT `значение` FROM `общие_настройки` WHERE `параметр` = 'код_гостевого_прайса'))"));
            Assert.Equal("Хлеб 45.50;Молоко 80.00", shop.Scalar("SELECT GROUP_CONCAT(CONCAT(`Наименование`, ' ', `Цена`) ORDER BY `Код_товара` SEPARATOR ';') FROM `товары`"));
            // Contract 2, created by the import for the new partner 3, is exported alongside
            // contract 1.
            Assert.Equal("1:1;2:3", shop.Scalar("SELECT GROUP_CONCAT(CONCAT(`Код_договора`, ':', `код_партнера`) ORDER BY `Код_договора` SEPARATOR ';') FROM `договора`"));
            Assert.Equal("Бакалея:2", shop.Scalar("SELECT CONCAT(GROUP_CONCAT(`Наименование`), ':', (SELECT COUNT(*) FROM `дерево_ссылки`)) FROM `группы_товаров`"));
            // The colliding client Дубль stays at code 0 and inactive. The client gone from the
            // Market, code 9, no longer appears.
            Assert.Equal("0:Дубль:0;1:Ромашка:1;2:Занято:1;3:Новый:1", shop.Scalar(
                "SELECT GROUP_CONCAT(CONCAT(`код_партнера`, ':', `Наименование_партнера`, ':', `Активный`) ORDER BY `код_партнера` SEPARATOR ';') FROM `партнеры`"));
            Assert.Equal("Иванов:ivanov", shop.Scalar("SELECT CONCAT(`ФИО`, ':', `логин`) FROM `физлица` WHERE `bp` = " + Shop.Bp("pw2")));
            // Type 1 is the Market product picture and type 8 the photo imported with the order.
            Assert.Equal("1:bread.jpg;8:photo.jpg", shop.Scalar("SELECT GROUP_CONCAT(CONCAT(`тип_файла`, ':', `реальное_имя`) ORDER BY `тип_файла` SEPARATOR ';') FROM `файлы`"));
            Assert.Equal("m8:1:1;w0:1:1;w1:1:1;w2:3:2", shop.Scalar(
                "SELECT GROUP_CONCAT(CONCAT(`guid`, ':', `Код_партнера`, ':', `Код_договора`) ORDER BY `guid` SEPARATOR ';') FROM `документы`"));
            // The reports add up all orders. Product 1 has 2 in Р-7 and 2 in W-1, so 4 × 45.50 =
            // 182.00. Product 2 has 1 in each of W-1 and W-2, so 2 × 80 = 160.00.
            Assert.Equal("1:4.000:182.00;2:2.000:160.00", shop.Scalar("SELECT GROUP_CONCAT(CONCAT(`Код_товара`, ':', `Количество`, ':', `Сумма`) ORDER BY `Код_товара` SEPARATOR ';') FROM `отчеты`"));
            Assert.Equal(4, shop.MarketScalar("SELECT COUNT(*) FROM [wm_Экспорт]"));
            // The site's update lock is released once the export finishes.
            Assert.Equal(false, shop.Scalar("SELECT `блокировка_обновления` FROM `настройки`"));
        }
    }

    /// <summary>The shop of <see cref="WebMagazinSyncTests"/> whose export runs every minute, its import only when forced.</summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    [Trait("Category", "Hosts")]
    public class WebMagazinScheduledExportTests : IClassFixture<WebMagazinScheduledExportTests.ExportingShop>
    {
        /// <summary>
        /// The base constructor with true moves the import three days ahead, makes the export run
        /// every minute, and skips the wait for a first import.
        /// </summary>
        public sealed class ExportingShop : WebMagazinSyncTests.Shop
        {
            public ExportingShop() : base(true)
            {
            }
        }

        private readonly ExportingShop shop;

        public WebMagazinScheduledExportTests(ExportingShop shop)
        {
            this.shop = shop;
        }

        [Fact]
        public void ScheduledExportAfterAForcedResetKeepsAPendingOrder()
        {
            // Forces one export with the second argument set, then leaves the next export to the
            // schedule.
            shop.Jobs.ForceExport(false, true);
            // an order the site has not sent yet; the reports, cleared here, are written again after the documents
            shop.Scalar("INSERT INTO `документы` (`Номер_документа`, `guid`, `Код_статуса`) VALUES ('W-5', 'p5', 2); DELETE FROM `отчеты`");
            // Reports coming back show that a scheduled export has run since they were cleared.
            // MySQL's COUNT is a long, hence 0L. The pending order W-5 must have survived that
            // export.
            Assert.True(WebMagazinSyncTests.Shop.WaitFor(TimeSpan.FromMinutes(3), () => !shop.Scalar("SELECT COUNT(*) FROM `отчеты`").Equals(0L)));
            Assert.Equal("W-5", shop.Scalar("SELECT `Номер_документа` FROM `документы` WHERE `guid` = 'p5'"));
        }
    }
}
