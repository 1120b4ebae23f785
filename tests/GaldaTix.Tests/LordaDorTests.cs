/*
 * Runs the LordaDor exchange jobs end to end through the host and checks the files, database rows
 * and mail they leave. The Bases fixture writes EEDC's orders to an XML file and starts Eedc.exe
 * on a free local port to serve them. It then creates three bases whose settings rows point at
 * that port and at the SMTP port, and only after that starts the host with the LordaDor module.
 * The full-export test waits for the scheduled run, while the rests and import tests force their
 * jobs through a LordaDorService connection. Each test then reads its own base's sync folder and
 * polls the Maildir for the message sent to that base's address.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using GaldaTix.Remoting.LordaDor.Client;
using GaldaTix.Utils.Cryptography;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The LordaDor service (013 with 016) as the host loads it: one base per job with its settings row, sync folder and
    /// mail address; the full export runs on its schedule, the rests export and the preorder import are forced over the
    /// service's IPC endpoint, as the manager's LordaDor form does. Orders come from the EEDC stand-in (stubs/Eedc), mail
    /// goes to the SMTP server hosts.sh starts (SMTP_PORT, GALDATIX_MAILDIR).
    /// </summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    [Trait("Category", "Hosts")]
    public class LordaDorTests : IClassFixture<LordaDorTests.Bases>
    {
        /// <summary>
        /// Shared by all three tests through IClassFixture: xUnit builds it once before the first
        /// test of the class and disposes it after the last, so the Eedc process, the bases and the
        /// host live across all the tests.
        /// </summary>
        public sealed class Bases : ExchangeHost
        {
            /// <summary>
            /// Names of the three bases, as NewLordaDorBase returns them, and the path of the
            /// orders file Eedc.exe reads; the import test also reads the statuses file written
            /// beside it.
            /// </summary>
            public readonly string Export, Rests, Import, OrdersFile;
            private readonly Process eedc;

            public Bases()
            {
                // The orders go to disk with their schema inline (XmlWriteMode.WriteSchema), so a
                // reader of the file gets the column types set in Orders and not only strings.
                OrdersFile = Path.Combine(Folder, "orders.xml");
                Orders().WriteXml(OrdersFile, XmlWriteMode.WriteSchema);
                // Binding to port 0 lets the OS pick a free loopback port; the listener is stopped
                // at once so Eedc.exe can take that port, and the same number goes into the URL
                // that every settings row stores.
                var listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                listener.Stop();
                // Eedc.exe is started from the test assembly's own folder (CodeBase turned into a
                // local path) with the port, the orders file and the login the settings rows also
                // carry; UseShellExecute false runs mono directly as a child process.
                eedc = Process.Start(new ProcessStartInfo("mono", string.Format("Eedc.exe --port {0} --orders \"{1}\" --login eedc --password пароль", port, OrdersFile))
                {
                    WorkingDirectory = Path.GetDirectoryName(new Uri(typeof(Bases).Assembly.CodeBase).LocalPath),
                    UseShellExecute = false
                });
                string url = string.Format("http://127.0.0.1:{0}/SMS_Server.asmx", port);

                // Only the export base gets ExchangeHost.EveryMinute; the rests and import bases
                // get ExchangeHost.NotToday, and their tests force them over IPC instead.
                Export = NewLordaDorBase("LordaDorExport", ExchangeHost.EveryMinute, url);
                Rests = NewLordaDorBase("LordaDorRests", ExchangeHost.NotToday, url);
                Import = NewLordaDorBase("LordaDorImport", ExchangeHost.NotToday, url);
                // Called last, once all three bases and their settings rows exist.
                Start("GaldaTix.LordaDor.dll");
            }

            public static string Address(string baseName)
            {
                // Each base gets its own address from its lower-cased name, which is how Mail
                // tells the three messages apart.
                return baseName.ToLowerInvariant() + "@galdatix.test";
            }

            /// <summary>
            /// Creates a base through NewBase, fills in the rows the job reads and returns the base
            /// name.
            /// </summary>
            private string NewLordaDorBase(string prefix, int[] exportSchedule, string url)
            {
                string name = NewBase(prefix);
                // Kept as a list because Schedules receives it; C# evaluates arguments left to
                // right, so parameters.ToArray() runs after Schedules and includes whatever it has
                // added.
                var parameters = new List<SqlParameter>
                {
                    new SqlParameter("@path", SyncFolder(name)), new SqlParameter("@to", Address(name)),
                    new SqlParameter("@port", int.Parse(HostProcess.Env("SMTP_PORT", "25"))),
                    new SqlParameter("@password", CryptUtils.EncryptString("пароль").ToByteArray()), new SqlParameter("@url", url)
                };
                // The exchange's contract: our firm's with LordaDor, who knows the firm as S-1.
                Execute(name, "INSERT INTO [Партнеры] ([Наименование партнера], [ИНН]) VALUES (N'ЛордаДор', '7703000003'); " +
                    "INSERT INTO [Договора] ([Код партнера], [Код фирмы], [Партнерский код нашей фирмы]) VALUES (3, 1, 'S-1'); " +
                    "INSERT INTO [vedkНастройки] ([Активный], [Путь к папке синхронизации], [Код пользователя], [Код договора], " +
                    "[Email адрес для отправки отчетов], [Email адрес отправителя], [Smtp сервер], [Smtp порт], [Импорт логин], [Импорт пароль], [Адрес сервиса]) " +
                    "VALUES (1, @path, 1, 3, @to, 'market@galdatix.test', '127.0.0.1', @port, 'eedc', @password, @url); " +
                    "UPDATE [vedkНастройки] SET " + Schedules(exportSchedule, parameters), parameters.ToArray());
                return name;
            }

            // EEDC's new orders: 101 for a known article, 102 (no shipment date, no comment) for an article the base lacks.
            private static DataSet Orders()
            {
                // Two tables linked by SMS_CODE: Orders holds the headers and Items their lines,
                // one line per order here.
                var data = new DataSet("Eedc");
                DataTable orders = Table(data, "Orders", "SMS_CODE:l DOCUMENT_TYPE_NAME DOCUMENT_STATUS:l CODE_SALE_POINT DOCUMENT_CODE DATE_CREATE:d " +
                    "SHIPMENT_DATE:d GPS_POSITION EMPLOYEE_ID:l EMPL_SURNAME EMPL_NAME EMPL_MIDDLE_NAME ORDER_DESCRIPTION");
                // Values follow the column order of the spec string; 101's ORDER_DESCRIPTION is
                // the note the import test later finds on the loaded document.
                orders.Rows.Add(101L, "Заказ", 0L, "2", "З-101", new DateTime(2024, 3, 1), new DateTime(2024, 3, 4), null, 1L, "Иванов", "Иван", "Иванович", "утром");
                orders.Rows.Add(102L, "Заказ", 0L, "2", "З-102", new DateTime(2024, 3, 2), null, null, 1L, "Иванов", "Иван", "Иванович", null);
                DataTable items = Table(data, "Items", "SMS_CODE:l ARTICLE IU_NAME PRICE:m QUANTITY:i PRICE_LIST_CODE");
                // A-7 is an article the base has (the export tests find it in prices and stock);
                // ZZ-1 is the one the import test expects rejected as unknown.
                items.Rows.Add(101L, "A-7", "Чай", 12.5m, 3, "1");
                items.Rows.Add(102L, "ZZ-1", "?", 1m, 1, "1");
                return data;
            }

            // Columns "name:type" (l long, i int, m decimal, d DateTime, none string).
            private static DataTable Table(DataSet data, string name, string columns)
            {
                // Maps a type letter to a CLR type; any other letter throws KeyNotFoundException
                // when its column is added.
                var types = new Dictionary<string, Type> { { "l", typeof(long) }, { "i", typeof(int) }, { "m", typeof(decimal) }, { "d", typeof(DateTime) } };
                DataTable table = data.Tables.Add(name);
                // Appending ':' guarantees at least two parts: "SMS_CODE:l" becomes [SMS_CODE, l,
                // ""] and so a long column, while "GPS_POSITION" becomes [GPS_POSITION, ""] and
                // the empty type part falls back to string.
                foreach (string[] column in columns.Split(' ').Select(c => (c + ":").Split(':')))
                    table.Columns.Add(column[0], column[1].Length > 0 ? types[column[1]] : typeof(string));
                return table;
            }

            public override void Dispose()
            {
                // Eedc.exe is killed only if it is still running, then the base class disposes the
                // rest.
                if (!eedc.HasExited)
                    eedc.Kill();
                base.Dispose();
            }
        }

        private readonly Bases bases;

        public LordaDorTests(Bases bases)
        {
            this.bases = bases;
        }

        // The message the SMTP server delivered to the base's address (a file in the Maildir), once it is there.
        private static string Mail(string baseName)
        {
            // Delivered messages are files in the new subfolder of the Maildir that
            // GALDATIX_MAILDIR names.
            string maildir = Path.Combine(HostProcess.Env("GALDATIX_MAILDIR", ""), "new");
            // Polls every half second for up to 30 seconds; each pass rereads every file and
            // returns the first that contains the base's address, and after the deadline it
            // returns null, which the tests' Assert.NotNull turns into a failure.
            for (DateTime until = DateTime.Now.AddSeconds(30); ; Thread.Sleep(500))
            {
                string mail = Directory.GetFiles(maildir).Select(File.ReadAllText).FirstOrDefault(m => m.Contains(Bases.Address(baseName)));
                if (mail != null || DateTime.Now > until)
                    return mail;
            }
        }

        /// <summary>
        /// Waits up to four minutes for the export base's settings row to get a DateTime in [Время
        /// последнего экспорта], then checks the sync folder file by file and finally the mail.
        /// </summary>
        [Fact]
        public void ScheduledFullExportWritesReferencesPricesDocumentsDebtsStockPaymentsAndMailsThem()
        {
            // The first scheduled run comes one to two minutes after the host has loaded the job.
            Assert.IsType<DateTime>(ExchangeHost.WaitFor(bases.Export, "SELECT [Время последнего экспорта] FROM [vedkНастройки]", TimeSpan.FromMinutes(4)));
            string folder = bases.SyncFolder(bases.Export);

            // Payers carry the firm's INN and S-1, the firm's code in the contract, as SenderID;
            // both partners of the base are listed, the one NewLordaDorBase added coming last.
            XElement payers = XElement.Load(Path.Combine(folder, "referenceПлательщики.xml"));
            Assert.Equal("7701000001", (string)payers.Descendants("INN").Single());
            Assert.Equal("S-1", (string)payers.Descendants("SenderID").Single());
            Assert.Equal(new[] { "ООО Лютик", "ЛордаДор" }, payers.Descendants("JurPerson").Select(p => (string)p.Element("JurPersonName")));
            Assert.Equal(3, XElement.Load(Path.Combine(folder, "referenceТорговыеТочки.xml")).Descendants("SalesPoint").Count());
            Assert.Equal(2, XElement.Load(Path.Combine(folder, "referenceСклады.xml")).Descendants("Stock").Count());
            XElement price = XElement.Load(Path.Combine(folder, "price_Опт.xml"));
            Assert.Equal("Опт", (string)price.Descendants("PriceList").Single().Element("PriceListName"));
            Assert.Equal(new[] { "A-7", "B-8" }, price.Descendants("PriceListRow").Select(r => (string)r.Element("Article")));
            // The price list's end date must lie after today.
            Assert.True(DateTime.Parse((string)price.Descendants("EndDate").Single()) > DateTime.Today);

            // Exactly one shipping file may match the pattern; its single document and single line
            // are checked.
            XElement shipping = XElement.Load(Assert.Single(Directory.GetFiles(folder, "documents_Отгрузка_*.xml"))).Descendants("Shipping").Single();
            Assert.Equal("Р-1", (string)shipping.Element("ShippingHeader").Element("ShippingNumber"));
            Assert.Equal("A-7", (string)shipping.Descendants("ShippingItem").Single().Element("Article"));
            Assert.Equal("100.00", (string)XElement.Load(Path.Combine(folder, "debts.xml")).Descendants("tmDebtIn").Single().Element("DebtSum"));
            Assert.Equal(3, XElement.Load(Path.Combine(folder, "stock.xml")).Descendants("tmStockIn").Count());
            XElement payments = XElement.Load(Path.Combine(folder, "payments.xml"));
            Assert.Equal("ПП-1", (string)payments.Descendants("tmPayIn").Single().Element("PayNumber"));
            // Payments cover 30 days back from today, written as yyyy-MM-dd.
            Assert.Equal(DateTime.Today.AddDays(-30).ToString("yyyy-MM-dd"), (string)payments.Descendants("StartDate").Single());

            string mail = Mail(bases.Export);
            Assert.NotNull(mail);
            // Counts attachment headers at line starts, case-insensitively: eight, one per file
            // checked above (payers, sales points, stocks, price, shipping documents, debts,
            // stock, payments).
            Assert.Equal(8, Regex.Matches(mail, "^content-disposition: attachment", RegexOptions.IgnoreCase | RegexOptions.Multiline).Count);
        }

        /// <summary>
        /// The rests export must write stock and debts but no payments file, and mail both.
        /// </summary>
        [Fact]
        public void RestsExportForcedOverIpcWritesStockAndDebtsAndMailsThem()
        {
            using (var service = bases.Connect(() => new LordaDorService()))
            {
                // ForceExport must return true; the using block closes the connection before the
                // folder is read.
                Assert.True(service.GetDatabaseJob(bases.Rests).ForceExport(true));
            }
            string folder = bases.SyncFolder(bases.Rests);
            // Keys join stock code and article, e.g. stock 1 with article A-7 gives "1/A-7",
            // mapped to the quantity as written, with six decimals.
            var stock = XElement.Load(Path.Combine(folder, "stock.xml")).Descendants("tmStockIn")
                .ToDictionary(s => (string)s.Element("StockCode") + "/" + (string)s.Element("Article"), s => (string)s.Element("Quantity"));
            Assert.Equal(new Dictionary<string, string> { { "1/A-7", "90.000000" }, { "1/B-8", "45.000000" }, { "2/B-8", "5.000000" } }, stock);
            Assert.True(File.Exists(Path.Combine(folder, "debts.xml")));
            Assert.False(File.Exists(Path.Combine(folder, "payments.xml")));

            string mail = Mail(bases.Rests);
            Assert.NotNull(mail);
            Assert.Contains("stock.xml", mail);
            Assert.Contains("debts.xml", mail);
        }

        [Fact]
        public void PreorderImportForcedOverIpcLoadsEedcOrdersSendsStatusesBackAndMailsTheConfirmation()
        {
            using (var service = bases.Connect(() => new LordaDorService()))
            {
                // Nothing waits after ForceImport, so the checks below expect the import to have
                // finished when the call returns true.
                Assert.True(service.GetDatabaseJob(bases.Import).ForceImport());
            }

            // Order 101's single line (quantity 3) must sit in an unposted document whose import
            // code is 101 and whose note is the order's description.
            Assert.Equal(3m, ExchangeHost.Scalar(bases.Import, "SELECT t.[Количество] FROM [Товарооборот] t JOIN [Документы] d ON d.[Код документа] = t.[Код документа] " +
                "WHERE d.[Код импортного документа] = '101' AND d.[Проведен] = 0 AND d.[Примечание к документу] = N'утром'"));
            // Order 102 must leave no document at all.
            Assert.Null(ExchangeHost.Scalar(bases.Import, "SELECT [Код документа] FROM [Документы] WHERE [Код импортного документа] = '102'"));
            // Loaded: status 1; rejected by the base: status 3 with the reason.
            Assert.Equal(new[] { "101\t1\t", "102\t3\tНеизвестный товар ZZ-1" }, File.ReadAllLines(bases.OrdersFile + ".statuses"));

            // One orders_*.xml confirmation in the sync folder, with header statuses 1 then 3 and
            // order 101's DOCUMENT_CODE as the first number.
            XElement confirmation = XElement.Load(Assert.Single(Directory.GetFiles(bases.SyncFolder(bases.Import), "orders_*.xml")));
            Assert.Equal(new[] { "1", "3" }, confirmation.Descendants("OrderHeaderStatus").Select(s => (string)s));
            Assert.Equal("З-101", (string)confirmation.Descendants("OrderHeaderNumber").First());
            string mail = Mail(bases.Import);
            Assert.NotNull(mail);
            Assert.Contains("orders_", mail);
        }
    }
}
