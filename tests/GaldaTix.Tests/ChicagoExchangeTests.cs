/*
 * Tests the ChicagoExchange service end to end against real SQL Server bases and a host child
 * process. The Bases fixture makes three bases, each with its own settings row, and puts the
 * preorder file into the import base's folder. Only then does it start the host, so all settings
 * and the file exist when the host loads its jobs. The full-export test polls the export base
 * until the scheduled run stamps its time. The other two tests connect over IPC, force one job
 * each, and then read the files and rows the job left. Each test reads only its own base, so the
 * shared fixture does not let one test see another's output.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using GaldaTix.Remoting.ChicagoExchange.Client;
using NPOI.HSSF.UserModel;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The ChicagoExchange service (011 with 003) as the host loads it: one base per job, each with its settings row and
    /// sync folder; the full export runs on its schedule, the rests export and the preorder import are forced over the
    /// service's IPC endpoint, as the manager would.
    /// </summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    public class ChicagoExchangeTests : IClassFixture<ChicagoExchangeTests.Bases>
    {
        /// <summary>
        /// Shared by all three tests through IClassFixture: xUnit builds it once before them and
        /// disposes it after them, and ExchangeHost.Dispose then drops the bases and deletes the
        /// temp folder.
        /// </summary>
        public sealed class Bases : ExchangeHost
        {
            public readonly string Export, Rests, Import;

            public Bases()
            {
                // Only this base runs its full export every minute. The other two get NotToday for
                // all three schedules, so nothing but the forced call writes into their folders.
                Export = NewChicagoBase("ChicagoExport", ExchangeHost.EveryMinute);
                Rests = NewChicagoBase("ChicagoRests", ExchangeHost.NotToday);
                Import = NewChicagoBase("ChicagoImport", ExchangeHost.NotToday);
                // The import test later expects this file to be gone from the chicago subfolder
                // and found again under chicago/Archive.
                string orders = Path.Combine(SyncFolder(Import), "chicago");
                Directory.CreateDirectory(orders);
                File.WriteAllText(Path.Combine(orders, "documents_1.xml"), Orders);
                // Called after every base and the order file exist. The host copy gets only this
                // service DLL out of the service DLLs, so no other service runs against these
                // bases.
                Start("GaldaTix.ChicagoExchange.dll");
            }

            /// <summary>
            /// Creates a base with the trade data, then in one batch inserts one active settings
            /// row and sets its schedules. The row points at the base's sync folder and uses user
            /// code 1 and price code 1. The UPDATE has no WHERE, so it sets every row of the table,
            /// and here that is just the one inserted.
            /// </summary>
            private string NewChicagoBase(string prefix, int[] exportSchedule)
            {
                string name = NewBase(prefix);
                // The path parameter goes in first. Schedules then appends 15 more (3 jobs times 5
                // columns), named from the current count, so they are @s1 to @s15.
                var parameters = new List<SqlParameter> { new SqlParameter("@path", SyncFolder(name)) };
                // Arguments run left to right, so Schedules fills the list while the SET text is
                // built, before ToArray copies it.
                Execute(name, "INSERT INTO [chicagoНастройки] ([Активный], [Путь к папке синхронизации], [Код пользователя], [Код прайса]) VALUES (1, @path, 1, 1); " +
                    "UPDATE [chicagoНастройки] SET " + Schedules(exportSchedule, parameters), parameters.ToArray());
                return name;
            }
        }

        // Two preorders from the device: the first is for known goods, the second names a good the base does not have.
        private const string Orders = @"<?xml version=""1.0"" encoding=""utf-8""?>
<documents>
  <preorders>
    <preorder>
      <innercode>CH-1</innercode><date>2024-03-01 10:00:00</date><docno>З-1</docno><deleted>0</deleted><firmcode>1</firmcode>
      <employeecode>AG2</employeecode><employeelastname>Петров</employeelastname><employeefirstname>Пётр</employeefirstname><employeemiddlename>Петрович</employeemiddlename>
      <buypointcode>2</buypointcode><comment>утром</comment><buyercode>1</buyercode><deliverydate>2024-03-04 00:00:00</deliverydate><currencycode>1</currencycode>
      <paytypecode>0</paytypecode><includevat>1</includevat><crdate>2024-03-01 10:00:00</crdate><storecode>1</storecode><latitude>56,1</latitude><longitude>37,5</longitude>
      <body><item><SKUcode>1</SKUcode><SKUname>Чай</SKUname><barcode/><unitcode>1</unitcode><quantity>3</quantity><price>12,5</price><pricetypecode>1</pricetypecode><VATRate>20</VATRate></item></body>
    </preorder>
    <preorder>
      <innercode>CH-2</innercode><date>2024-03-01 11:00:00</date><docno>З-2</docno><deleted>0</deleted><firmcode>1</firmcode>
      <employeecode>AG1</employeecode><employeelastname/><employeefirstname/><employeemiddlename/>
      <buypointcode>2</buypointcode><comment/><buyercode>1</buyercode><deliverydate>2024-03-04 00:00:00</deliverydate><currencycode>1</currencycode>
      <paytypecode>0</paytypecode><includevat>1</includevat><crdate>2024-03-01 11:00:00</crdate><storecode>1</storecode><latitude>0</latitude><longitude>0</longitude>
      <body><item><SKUcode>99</SKUcode><SKUname>?</SKUname><barcode/><unitcode>1</unitcode><quantity>1</quantity><price>1</price><pricetypecode>1</pricetypecode><VATRate>20</VATRate></item></body>
    </preorder>
  </preorders>
</documents>";

        private readonly Bases bases;

        public ChicagoExchangeTests(Bases bases)
        {
            this.bases = bases;
        }

        // Numbers in the exchange files have a decimal comma.
        private static decimal Number(XElement value)
        {
            // Swaps the comma for a point and parses invariantly, so "12,5" becomes 12.5. An empty
            // value throws FormatException, and a missing element gives a null string, which
            // throws on Replace.
            return decimal.Parse(((string)value).Replace(',', '.'), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// WaitFor gives up after four minutes and returns the NULL it last read, so a run that
        /// never stamps its time fails on IsType instead of hanging the suite.
        /// </summary>
        [Fact]
        public void ScheduledFullExportWritesReferencesDocumentsDebtsRestsAndReportsThenItsTime()
        {
            // The first scheduled run comes one to two minutes after the host has loaded the job.
            Assert.IsType<DateTime>(ExchangeHost.WaitFor(bases.Export, "SELECT [Время последнего экспорта] FROM [chicagoНастройки]", TimeSpan.FromMinutes(4)));
            string folder = bases.SyncFolder(bases.Export);

            XElement references = XElement.Load(Path.Combine(folder, "references.xml"));
            Assert.Equal("Ромашка", (string)references.Element("firms").Element("firm").Element("name"));
            // TradeData gives the second partner payer code 1, and the last buypoint's
            // counteragent is expected to carry that code.
            Assert.Equal("1", (string)references.Element("buypoints").Elements("buypoint").Last().Element("counteragents").Element("counteragent").Element("code"));
            // The route Север has one point, partner 2.
            Assert.Equal("2", (string)references.Element("routes").Element("route").Element("routebuypoints").Element("buypoint").Element("buypointcode"));
            XElement coffee = references.Element("SKUs").Elements("SKU").Single(s => (string)s.Element("name") == "Кофе");
            // 30 is coffee's price in price list 1.
            Assert.Equal(30m, Number(coffee.Element("prices").Element("price").Element("price")));

            // Assert.Single also fails if a run wrote more than one documents file into client.
            string documentsFile = Assert.Single(Directory.GetFiles(Path.Combine(folder, "client"), "documents*.xml"));
            XElement documents = XElement.Load(documentsFile);
            XElement invoice = documents.Element("invoices").Element("invoice");
            Assert.Equal("Р-1", (string)invoice.Element("docno"));
            // 10 is the tea quantity on today's invoice Р-1.
            Assert.Equal(10m, Number(invoice.Element("body").Element("item").Element("quantity")));
            Assert.Equal("П-1", (string)documents.Element("skusreceipts").Element("skusreceipt").Element("docno"));
            // The movement М-1 goes from store 1 to store 2.
            Assert.Equal("2", (string)documents.Element("movements").Element("movement").Element("storetocode"));
            // The file log must name the documents file that this run wrote.
            Assert.Contains(Path.GetFileNameWithoutExtension(documentsFile), File.ReadAllText(Path.Combine(folder, "filelog.xml")));

            XElement debt = XElement.Load(Path.Combine(folder, "debts.xml")).Element("debts").Element("debt");
            Assert.Equal("Р-1", (string)debt.Element("docno"));
            // Invoice Р-1 totals 125 and payment ПП-1 of 25 is against it, so 125 − 25 = 100
            // remains.
            Assert.Equal(100m, Number(debt.Element("debt")));
            // Three rows: tea in store 1, coffee in store 1, and coffee in store 2.
            Assert.Equal(3, XElement.Load(Path.Combine(folder, "rests.xml")).Element("rests").Elements("SKU").Count());

            // The reports' numbers come as text with a decimal comma, which Excel reads under the shops' Russian settings.
            string report = Assert.Single(Directory.GetFiles(Path.Combine(folder, "Отчеты_для_сверки"), "Состояние_складов_на_*.xls"));
            using (var stream = File.OpenRead(report))
            {
                // NPOI rows and cells are zero-based, so row 3 is the fourth sheet row, just under
                // the header in row 2.
                var sheet = new HSSFWorkbook(stream).GetSheetAt(0);
                Assert.Equal("Склад", sheet.GetRow(2).GetCell(0).StringCellValue);
                Assert.Equal("Кофе", sheet.GetRow(3).GetCell(1).StringCellValue);
                // 5 is the coffee moved into store 2.
                Assert.Equal(5, sheet.GetRow(3).GetCell(2).NumericCellValue);
            }
            // The debts report must show the same 100 as debts.xml.
            report = Assert.Single(Directory.GetFiles(Path.Combine(folder, "Отчеты_для_сверки"), "Долги_партнеров_по_документам_на_*.xls"));
            using (var stream = File.OpenRead(report))
                Assert.Equal(100, new HSSFWorkbook(stream).GetSheetAt(0).GetRow(3).GetCell(3).NumericCellValue);
        }

        [Fact]
        public void RestsExportForcedOverIpcWritesTheStoresRestsOnly()
        {
            // Connect retries until the host's IPC endpoint answers, and the using disposes the
            // client before the files are read.
            using (var service = bases.Connect(() => new ChicagoExchangeService()))
            {
                // The files are read straight after this call, so the test expects the forced
                // export to be done by the time the call returns true.
                Assert.True(service.GetDatabaseJob(bases.Rests).ForceExport(true));
            }
            string folder = bases.SyncFolder(bases.Rests);
            // Keys join store and SKU codes, for example "1/2" for coffee in store 1.
            var rests = XElement.Load(Path.Combine(folder, "rests.xml")).Element("rests").Elements("SKU")
                .ToDictionary(s => (string)s.Element("storecode") + "/" + (string)s.Element("SKUcode"),
                    s => Number(s.Element("quantity")));
            // Tea in store 1 is 100 received minus 10 invoiced, giving 90. Coffee in store 1 is 50
            // minus 5 moved out, giving 45. Store 2 holds the 5 moved in.
            Assert.Equal(new Dictionary<string, decimal> { { "1/1", 90m }, { "1/2", 45m }, { "2/2", 5m } }, rests);
            // No references.xml shows that the full export did not run along with the rests
            // export.
            Assert.False(File.Exists(Path.Combine(folder, "references.xml")));
        }

        [Fact]
        public void PreorderImportForcedOverIpcLoadsOrdersArchivesTheFileAndConfirmsLoadedOnes()
        {
            using (var service = bases.Connect(() => new ChicagoExchangeService()))
            {
                Assert.True(service.GetDatabaseJob(bases.Import).ForceImport());
            }
            string folder = bases.SyncFolder(bases.Import);

            // The loaded order must become an unposted document keyed by its innercode. Its GUID
            // links the database row to the confirmation.
            string guid = (string)ExchangeHost.Scalar(bases.Import, "SELECT [GUID] FROM [Документы] WHERE [Код импортного документа] = 'CH-1' AND [Проведен] = 0");
            Assert.NotNull(guid);
            // 3 is the quantity in CH-1's only item.
            Assert.Equal(3m, ExchangeHost.Scalar(bases.Import, "SELECT t.[Количество] FROM [Товарооборот] t JOIN [Документы] d ON d.[Код документа] = t.[Код документа] WHERE d.[GUID] = @guid", new SqlParameter("@guid", guid)));
            // CH-2 names SKU 99, which the base lacks, so no document is created for it.
            Assert.Null(ExchangeHost.Scalar(bases.Import, "SELECT [Код документа] FROM [Документы] WHERE [Код импортного документа] = 'CH-2'"));

            Assert.False(File.Exists(Path.Combine(folder, "chicago", "documents_1.xml")));
            Assert.True(File.Exists(Path.Combine(folder, "chicago", "Archive", "documents_1.xml")));
            // Only the loaded order is confirmed; the rejected one goes to the base's error log.
            XElement confirmation = XElement.Load(Assert.Single(Directory.GetFiles(Path.Combine(folder, "confirmation"), "confirmation*.xml")));
            XElement doc = Assert.Single(confirmation.Element("confirmations").Elements("doc"));
            Assert.Equal("CH-1", (string)doc.Element("chicagocode"));
            // The confirmation maps the device's code to the GUID the base gave the document.
            Assert.Equal(guid, (string)doc.Element("outercode"));
            Assert.True(File.Exists(Path.Combine(folder, "confirmationslog.xml")));
            // Assert.Single requires exactly one file in the error folder, and that file must
            // mention the rejected order's number.
            Assert.Contains("З-2", File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(folder, "!Ошибки")))));
        }
    }
}
