/*
 * Seeds a fresh SQL Server database and a local system account, and starts three local HTTP
 * processes (Veeroute.exe and two Abcp.exe) that answer from data files. It then starts a
 * MarketExchange host in a folder of its own and runs every exchange once before any test. The
 * Exchange fixture does all of this in its constructor. Seed writes exchange schemas whose
 * schedules are keyed by name; the host is then connected, every schedule but xml is forced in
 * parallel, the xml schedule is waited for, and the host is stopped. The tests only read what the
 * runs left: rows through Scalar and Rows, files in the sync and export folders, and the request
 * logs of the HTTP processes.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using GaldaTix.Remoting.MarketExchange;
using GaldaTix.Remoting.MarketExchange.Client;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Excel;
using GaldaTix.Utils.MarketExchange;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The MarketExchange service as the host loads it (a child process in a folder of its own) on a database of its own:
    /// exchange schemas with export and import schedules for files, the Veeroute and the ABCP stand-ins (stubs/), run by
    /// the market user (a local account checked by PAM). The fixture forces every schedule but one over the service's IPC
    /// endpoint at once; that one runs on its own schedule. Each test checks what one job left.
    /// </summary>
    [Collection("IPC")]
    [Trait("Category", "SqlServer")]
    public class MarketExchangeTests : IClassFixture<MarketExchangeTests.Exchange>
    {
        /// <summary>
        /// Owns everything the tests share, the temp folder, the database, the local account and
        /// the child processes, and removes them all in Dispose.
        /// </summary>
        public sealed class Exchange : IDisposable
        {
            /// <summary>
            /// Folder and database name carry GUID parts so repeated runs never meet; the database
            /// name takes only the first eight hex digits.
            /// </summary>
            public readonly string Folder = Path.Combine(Path.GetTempPath(), "MarketExchange_" + Guid.NewGuid().ToString("N"));
            public readonly string Base = "MarketExchange_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            /// <summary>
            /// Sync holds the schemas' templates, the files they write and the error folder;
            /// ExportPath receives only the renamed CSV.
            /// </summary>
            public string Sync { get { return Path.Combine(Folder, "sync"); } }
            public string ExportPath { get { return Path.Combine(Folder, "export"); } }
            /// <summary>
            /// The tests search these logs line by line for requests, by method and path at the
            /// line start.
            /// </summary>
            public string VeerouteLog { get { return Path.Combine(Folder, "veeroute.log"); } }
            public string AbcpLog { get { return Path.Combine(Folder, "abcp.log"); } }
            /// <summary>
            /// Schedule name, such as "import abcp", mapped to the exchange schema id shifted left
            /// 16 bits OR the schedule id: schema 3 with schedule 7 gives 3 &lt;&lt; 16 | 7 =
            /// 196615, split back with &gt;&gt; 16 (3) and &amp; 0xFFFF (7); the schedule id must
            /// stay below 65536 for this to hold.
            /// </summary>
            public readonly Dictionary<string, int> Schedules = new Dictionary<string, int>();
            /// <summary>
            /// Export schema ids by name, for the tests that read [Протокол экспорта].
            /// </summary>
            public readonly Dictionary<string, int> ExportSchemas = new Dictionary<string, int>();
            /// <summary>
            /// Set in Prepare while the host runs; the logon test only reads it.
            /// </summary>
            public bool WrongPasswordSchemaLoaded;
            private int wrongPasswordSchema;
            /// <summary>
            /// A random local account name; the schemas run under it with the random password
            /// Prepare gives it.
            /// </summary>
            private readonly string user = "gtmex" + Guid.NewGuid().ToString("N").Substring(0, 8);
            /// <summary>
            /// Every started process in start order, the host last; Prepare relies on that order
            /// when it stops the host.
            /// </summary>
            private readonly List<Process> processes = new List<Process>();

            public Exchange()
            {
                // If Prepare throws, xUnit never receives this instance and cannot dispose it, so
                // Dispose runs here on the partial setup before the exception goes on.
                try
                {
                    Prepare();
                }
                catch
                {
                    Dispose();
                    throw;
                }
            }

            private void Prepare()
            {
                // CreateDirectory also creates Folder, the parent of Sync.
                Directory.CreateDirectory(Sync);
                string password = Guid.NewGuid().ToString("N");
                // -M creates no home folder and nologin refuses interactive logins; the account
                // exists only for the logon check.
                Run("useradd", "-M -s /usr/sbin/nologin " + user, null);
                // chpasswd reads user:password lines from standard input; Run feeds this one line
                // and closes the stream.
                Run("chpasswd", "", user + ":" + password + "\n");
                // The database is created through master with the same connection string builder
                // that ConnectionString uses for Base.
                using (var master = new SqlConnection(DbUtils.CreateServiceConnectionString("master")))
                {
                    master.Open();
                    master.ExecuteNonQuery("CREATE DATABASE [" + Base + "]");
                }

                // The Veeroute data gets today's date as dd.MM.yyyy and a status time one hour ago
                // in UTC, so the status lies within the last hours, as the statuses test expects.
                string veeroute = Start("Veeroute.exe", "veeroute.xml", VeerouteLog, string.Format(VeerouteData,
                    DateTime.Today.ToString("dd.MM.yyyy"), DateTime.UtcNow.AddHours(-1).ToString("yyyy-MM-ddTHH:mm:ssZ")));
                // TODAY becomes today's yyyy-MM-dd, so orders 1001 and 1002 are dated today while
                // order 1000 keeps its old date and is expected left out.
                string abcp = Start("Abcp.exe", "abcp.json", AbcpLog, AbcpData.Replace("TODAY", DateTime.Today.ToString("yyyy-MM-dd")));
                string abcpWithoutLines = Start("Abcp.exe", "abcp-without-lines.json", Path.Combine(Folder, "abcp-without-lines.log"),
                    AbcpWithoutLinesData.Replace("TODAY", DateTime.Today.ToString("yyyy-MM-dd")));
                Seed(password, veeroute, abcp, abcpWithoutLines);
                // The host is started only after Seed has written the schemas it is to load.
                StartHost();

                using (var service = Connect())
                {
                    // The schema with the wrong password is looked up once here, while the host
                    // still runs.
                    WrongPasswordSchemaLoaded = service.GetExchangeSchema(Base, wrongPasswordSchema) != null;
                    // One thread per schedule except xml, which runs on its own schedule; each
                    // thread splits the packed value into schema id and schedule id and calls
                    // ForceImport for names starting with import and ForceExport for the rest, all
                    // over one service connection at once.
                    var threads = Schedules.Where(s => s.Key != "xml").Select(s => new Thread(() =>
                    {
                        IMarketExchange exchange = service.GetExchangeSchema(Base, s.Value >> 16);
                        if (s.Key.StartsWith("import"))
                            exchange.ForceImport(s.Value & 0xFFFF);
                        else
                            exchange.ForceExport(s.Value & 0xFFFF);
                    })).ToList();
                    threads.ForEach(t => t.Start());
                    // Each thread gets five minutes; a Join that returns false fails the fixture.
                    foreach (var t in threads)
                        Assert.True(t.Join(TimeSpan.FromMinutes(5)));
                    // The scheduled export: its first run comes one to two minutes after the service loaded it.
                    for (DateTime until = DateTime.Now.AddMinutes(3); Scalar("SELECT [Время последнего обмена] FROM [Схемы Обмена Расписания] WHERE [Код записи] = @p0",
                        Schedules["xml"] & 0xFFFF) is DBNull && DateTime.Now < until; )
                        Thread.Sleep(1000);
                }
                // The host stops here, so that the scheduled export does not rewrite its file while the tests read it.
                processes.Last().Kill();
                // Waiting for the exit makes sure the host is gone before the first test reads a
                // file.
                processes.Last().WaitForExit();
            }

            private void Seed(string password, string veeroute, string abcp, string abcpWithoutLines)
            {
                // Insert returns the new row's identity; the user row carries the local account
                // name, tying the schemas' market user to that account.
                int userId = Insert("Пользователи", "Имя пользователя", user);
                int romashka = Insert("Партнеры", "Наименование партнера, ИНН, Адрес", "ООО Ромашка", "7701000001", "Москва");
                int lyutik = Insert("Партнеры", "Наименование партнера, ИНН, Адрес", "ИП Лютик", "7701000002", "Тула");
                // Documents use operation type 2; A-1's number/date reference also appears in the
                // Veeroute data and in the seeded TMS protocol.
                Insert("Документы", "Номер документа, Код типа операции, Код партнера, Дата, Сумма", "A-1", 2, romashka, new DateTime(2026, 12, 10), 1234.5m);
                Insert("Документы", "Номер документа, Код типа операции, Код партнера, Дата, Сумма", "A-2", 2, lyutik, new DateTime(2026, 12, 11), 99.9m);
                Insert("Маршрутные листы", "Номер маршрутного листа, Дата, Водитель, Транспорт", "M-1", new DateTime(2026, 12, 15), "Сидоров", "А001АА");
                int report = Insert("Настраиваемые отчеты", "Наименование отчета", "Продажи по партнерам");
                // Article 0451 equals the number of the single position in the ABCP data; the ABCP
                // test expects that line to name this product.
                Insert("Товары", "Наименование товара, Артикул", "Фильтр масляный", "0451");

                // Structures: 1 - documents file, 2 - TMS orders, 3 - TMS route sheets.
                Structure(1, "Документы", "{Query}", "Документ", Tuple.Create("Номер", "[Номер документа]", "", true),
                    Tuple.Create("Партнер", "[Наименование партнера]", "", false), Tuple.Create("Сумма", "[Сумма]", "0.00", false));
                // The TMS structures put [Номер/Дата_TMS] into orderReference and
                // scheduleReference, where the TMS tests look for A-2's and M-1's number/date
                // pairs.
                Structure(2, "apiRequest", "{Query}", "order", Tuple.Create("orderReference", "[Номер/Дата_TMS]", "", false),
                    Tuple.Create("date", "[Дата]", "dd.MM.yyyy", false), Tuple.Create("customer", "[Наименование партнера]", "", false));
                Structure(3, "apiRequest", "{Query}", "schedule", Tuple.Create("scheduleReference", "[Номер/Дата_TMS]", "", false),
                    Tuple.Create("driver", "[Водитель]", "", false));

                // The CSV template holds only the header line, written in code page 1251 like the
                // schema.
                File.WriteAllText(Path.Combine(Sync, "docs.csv"), "Номер;Дата;Партнер;Сумма\r\n", Encoding.GetEncoding(1251));
                // The Excel templates get their headers in row 1; the export tests expect data
                // from row 2 on.
                Template(Path.Combine(Sync, "docs.xlsx"), "Номер", "Партнер", "Сумма");
                Template(Path.Combine(Sync, "report.xls"), "Партнер", "Документов", "Сумма");
                // One INN new to the base, one known INN with a new address and code, and one
                // known INN under another name; the test expects the first added, the second
                // updated and the third only warned about, its name kept.
                File.WriteAllText(Path.Combine(Sync, "partners.txt"), "Наименование;ИНН;Адрес;Код\nИП Новый;7701000003;Казань;N-3\n" +
                    "ООО Ромашка;7701000001;Москва, Тверская 1;R-1\nЛютик и К;7701000002;Тула;L-2\n");
                // The second data line stops after two fields, so the import must stop; the test
                // finds neither 7702 partner, the complete first line included.
                File.WriteAllText(Path.Combine(Sync, "short.txt"), "Наименование;ИНН;Адрес;Код\nИП Полный;7702000004;Омск;F-4\nИП Обрезанный;7702000005\n");

                // Export takes name, kind, template file in Sync, XML structure id and code page;
                // 65001 is UTF-8, 1251 the Cyrillic Windows page, and the spreadsheet schemas get
                // structure 0.
                int xml = Export("XML", "Экспорт документов в XML", "docs.xml", 1, 65001);
                int tms = Export("TMS", "Экспорт документов в TMS", "tms.xml", 2, 65001);
                int routes = Export("Маршруты", "Экспорт маршрутных листов в TMS", "routes.xml", 3, 65001);
                int csv = Export("CSV", "Экспорт документов в Excel и DBF", "docs.csv", 0, 1251);
                // Settings the exported file shows: ';' between fields, ',' in fractions (1234.5
                // becomes 1234,5), dd.MM.yyyy dates, the protocol on, and a renaming pattern whose
                // ГГГГММДД part becomes today's yyyyMMdd in ExportPath.
                Sql("UPDATE [Схемы экспорта] SET [Разделитель] = ';', [Разделитель дроби] = ',', [Формат_даты] = 'dd.MM.yyyy', [Протокол] = 1, " +
                    "[Формат для переименования имени файла] = 'Документы_ГГГГММДД', [Путь] = @p0 WHERE [Код схемы экспорта] = @p1", ExportPath, csv);
                // Fields are numbered 1 to n in the order given, matching the template's columns.
                Fields("экспорта", csv, "Номер документа", "Дата", "Наименование партнера", "Сумма");
                int xlsx = Export("XLSX", "Экспорт документов в Excel и DBF", "docs.xlsx", 0, 1251);
                Fields("экспорта", xlsx, "Номер документа", "Наименование партнера", "Сумма");
                int reports = Export("Отчет", "Экспорт отчетов в Excel и DBF", "report.xls", 0, 1251);
                // The report schema is bound to the report row seeded above.
                Sql("UPDATE [Схемы экспорта] SET [Код отчета] = @p0 WHERE [Код схемы экспорта] = @p1", report, reports);
                Fields("экспорта", reports, "Партнер", "Документов", "Сумма");
                // Exported to TMS before: A-1, and a document deleted in the Market since.
                Insert("Протокол экспорта", "Код схемы экспорта, Вид экспорта, Код документа, Номер/Дата_TMS, Дата экспорта", tms, "TMS", 1, "A-1/10.12.2026", DateTime.Now);
                // Document 999 does not exist, so the TMS export has to send a delete for D-9 and
                // flag its protocol row.
                Insert("Протокол экспорта", "Код схемы экспорта, Вид экспорта, Код документа, Номер/Дата_TMS, Дата экспорта", tms, "TMS", 999, "D-9/01.12.2026", DateTime.Now);

                // Import takes name, operation, file, type code and schema group; the three
                // Veeroute imports take no file.
                int statuses = Import("Статусы", "Veeroute Статусы Документов", "", 0, 0);
                int parameters = Import("Параметры", "Veeroute Параметры документов по AOC", "", 0, 0);
                int zones = Import("Территории", "Veeroute Территории", "", 0, 0);
                // The two ABCP imports get type codes 7 and 8, which the ABCP tests use to tell
                // their documents apart.
                int web = Import("ABCP", "Веб-сервис", "", 7, (int)MarketSchemaGroup.ABCP);
                int webWithoutLines = Import("ABCP без товаров", "Веб-сервис", "", 8, (int)MarketSchemaGroup.ABCP);
                int partners = Import("Партнеры", "Партнеры", Path.Combine(Sync, "partners.txt"), 0, 0);
                Fields("импорта", partners, "Наименование партнера", "ИНН", "Адрес", "Внутренний код партнера");
                int shortLines = Import("Партнеры без полей", "Партнеры", Path.Combine(Sync, "short.txt"), 0, 0);
                Fields("импорта", shortLines, "Наименование партнера", "ИНН", "Адрес", "Внутренний код партнера");

                // Its last argument is 25 when today is the 1st to the 14th and 5 from the 15th
                // on, so it never equals today's day of the month (on the 3rd it is 25, on the
                // 20th it is 5); schedules given it are run here only by the forcing threads.
                var never = new Schedule(new ScheduleTime(60), new ScheduleTime(180), new ScheduleTime(180), ScheduleDayOfWeek.EveryDay,
                    DateTime.Today.Day <= 14 ? 25 : 5);
                var everyMinute = new Schedule(new ScheduleTime(1), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay);
                // Файлы holds the only everyMinute schedule, xml; the Veeroute schedules share one
                // schema with the Veeroute URL and account login, and each ABCP import gets a
                // schema of its own pointing at its own Abcp.exe.
                ExchangeSchema(userId, password, "Файлы", "", "", new[] { Tuple.Create("xml", xml, everyMinute), Tuple.Create("csv", csv, never),
                    Tuple.Create("xlsx", xlsx, never), Tuple.Create("report", reports, never), Tuple.Create("import partners", partners, never),
                    Tuple.Create("import short lines", shortLines, never) });
                ExchangeSchema(userId, password, "Veeroute", veeroute, "acc.login", new[] { Tuple.Create("tms", tms, never), Tuple.Create("routes", routes, never),
                    Tuple.Create("import statuses", statuses, never), Tuple.Create("import parameters", parameters, never), Tuple.Create("import zones", zones, never) });
                ExchangeSchema(userId, password, "ABCP", abcp, "abcp", new[] { Tuple.Create("import abcp", web, never) });
                ExchangeSchema(userId, password, "ABCP без товаров", abcpWithoutLines, "abcp", new[] { Tuple.Create("import abcp without lines", webWithoutLines, never) });
                // Same user, wrong password and no schedules: the schema the logon test expects
                // the host not to load.
                wrongPasswordSchema = ExchangeSchema(userId, password + "x", "Чужой пароль", "", "", new Tuple<string, int, Schedule>[0]);
                ExportSchemas["tms"] = tms;
                ExportSchemas["routes"] = routes;
                ExportSchemas["csv"] = csv;
            }

            private int ExchangeSchema(int userId, string password, string name, string url, string login, Tuple<string, int, Schedule>[] schedules)
            {
                // An active schema for the user, with the password encrypted, Sync as its folder,
                // and the login with the service secret that matches the data file of the process
                // behind the URL.
                var schema = new MarketExchangeSchema(true, name, 0, 0, userId, CryptUtils.EncryptString(password), Sync, 30, 30, false,
                    "", "", "", 25, "", CryptData.Empty, false, login, CryptUtils.EncryptString(login == "abcp" ? "secret" : "vr-secret"), url, "", 0, "", CryptData.Empty);
                foreach (var s in schedules)
                    schema.AddSchedule(new MarketExchangeSchedule(0, 0, s.Item2, s.Item1.StartsWith("import"), s.Item3));
                schema.Insert(ConnectionString, schema);
                // Export and import schema ids come from different tables and can be equal, so
                // each inserted schedule is matched back to its tuple by linked id and import flag
                // together; Single throws if two tuples still match.
                foreach (var s in schema.Schedules)
                    Schedules[schedules.Single(x => x.Item2 == s.LinkedSchemaId && x.Item1.StartsWith("import") == s.IsImportSchema).Item1] = schema.Id << 16 | s.Id;
                return schema.Id;
            }

            private int Export(string name, string type, string template, int structure, int encoding)
            {
                return Insert("Схемы экспорта", "Наименование схемы экспорта, Наименование файла, Вид схемы экспорта, Код cтруктуры XML, Кодировка",
                    name, Path.Combine(Sync, template), type, structure, encoding);
            }

            private int Import(string name, string operation, string template, int type, int group)
            {
                // Every import schema reads its file as UTF-8 (65001).
                return Insert("Схемы импорта", "Наименование схемы импорта, Наименование файла, Операция, Код типа, Код_группы_схем_импорта, Кодировка",
                    name, template, operation, type, group, 65001);
            }

            private void Fields(string kind, int schema, params string[] fields)
            {
                // One row per name in Поля в схемах экспорта or импорта, numbered from 1.
                for (int i = 0; i < fields.Length; i++)
                    Insert("Поля в схемах " + kind, "Код схемы " + kind + ", Номер поля в таблице, Поле в Маркете", schema, i + 1, fields[i]);
            }

            // root element / collection over the query / row element with its children (name, value, format, attribute?)
            private void Structure(int id, string root, string query, string row, params Tuple<string, string, string, bool>[] children)
            {
                // Column order shared by every insert below: structure, element type, name, value,
                // format, parent and position.
                const string columns = "Код структуры, Тип элемента, Имя элемента, Значение элемента, Формат, Родитель, Очередность";
                // Elements use type 2, the collection carrying the query type 4 and attributes
                // type 1, as chosen below; parent 0 marks the root.
                int rootId = Insert("XML_Состав_Структуры", columns, id, 2, root, "", "", 0, 1);
                // TMS requests get a sessionID element first and name their list after the row
                // element plus s (orders, schedules); the file structure names it Список.
                if (root == "apiRequest")
                    Insert("XML_Состав_Структуры", columns, id, 2, "sessionID", "", "", rootId, 1);
                int list = Insert("XML_Состав_Структуры", columns, id, 2, root == "apiRequest" ? row + "s" : "Список", "", "", rootId, 2);
                int collection = Insert("XML_Состав_Структуры", columns, id, 4, "", query, "", list, 1);
                int rowId = Insert("XML_Состав_Структуры", columns, id, 2, row, "", "", collection, 1);
                for (int i = 0; i < children.Length; i++)
                    Insert("XML_Состав_Структуры", columns, id, children[i].Item4 ? 1 : 2, children[i].Item1, children[i].Item2, children[i].Item3, rowId, i + 1);
            }

            private static void Template(string path, params string[] headers)
            {
                // Writes the headers into row 1 of a new workbook and saves it at path; the using
                // block disposes the application.
                using (var app = new ExcelApplication(true))
                {
                    var book = app.Workbooks.Add();
                    var sheet = book.Worksheets.GetWorksheet(1);
                    for (int i = 0; i < headers.Length; i++)
                        sheet.GetCell(1, i + 1).Value = headers[i];
                    book.SaveAs(path);
                }
            }

            private string Start(string exe, string dataName, string log, string data)
            {
                // Writes the data file, picks a free loopback port and starts the exe under mono
                // with the URL prefix, data path and log path. It then polls every 200 ms for up
                // to 30 seconds until the port accepts a TCP connection; past the deadline the
                // SocketException escapes. Returns the prefix, which Seed stores in the schemas.
                string dataPath = Path.Combine(Folder, dataName);
                File.WriteAllText(dataPath, data);
                var listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                string prefix = "http://127.0.0.1:" + port + "/";
                listener.Stop();
                var start = new ProcessStartInfo("mono", string.Format("\"{0}\" {1} \"{2}\" \"{3}\"", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), prefix, dataPath, log))
                    { UseShellExecute = false };
                processes.Add(Process.Start(start));
                for (DateTime until = DateTime.Now.AddSeconds(30); ; Thread.Sleep(200))
                {
                    try
                    {
                        using (var client = new TcpClient("127.0.0.1", port))
                            return prefix;
                    }
                    catch (SocketException) when (DateTime.Now < until)
                    {
                    }
                }
            }

            private void StartHost()
            {
                string host = Path.Combine(Folder, "host");
                Directory.CreateDirectory(host);
                // Copies the test output folder into host but leaves out the test framework files
                // and every GaldaTix file except the four listed, so of the GaldaTix modules only
                // MarketExchange reaches it.
                foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
                {
                    string name = Path.GetFileName(file);
                    if (name.StartsWith("GaldaTix.") && !new[] { "GaldaTix.MarketService.exe", "GaldaTix.Remoting.dll", "GaldaTix.Utils.dll", "GaldaTix.MarketExchange.dll" }.Contains(name)
                        || name.StartsWith("xunit") || name.StartsWith("Microsoft.TestPlatform") || name.StartsWith("Microsoft.VisualStudio") || name.StartsWith("testhost"))
                        continue;
                    File.Copy(file, Path.Combine(host, name));
                }
                var start = new ProcessStartInfo("mono", "GaldaTix.MarketService.exe") { WorkingDirectory = host, UseShellExecute = false };
                start.EnvironmentVariables["MONO_IOMAP"] = "all";
                processes.Add(Process.Start(start));
            }

            private MarketExchangeService Connect()
            {
                // Retries for up to 90 seconds and returns a service only once it reports the
                // Veeroute schema, the schema half of the tms key, as loaded; exceptions are
                // swallowed before the deadline, and a null answer after it fails the assertion.
                for (DateTime until = DateTime.Now.AddSeconds(90); ; Thread.Sleep(500))
                {
                    try
                    {
                        var service = new MarketExchangeService();
                        if (service.GetExchangeSchema(Base, Schedules["tms"] >> 16) != null)
                            return service;
                    }
                    catch (Exception) when (DateTime.Now < until)
                    {
                    }
                    Assert.True(DateTime.Now < until, "MarketExchange has not loaded the exchange schemas");
                }
            }

            public string ConnectionString
            {
                get { return DbUtils.CreateServiceConnectionString(Base); }
            }

            public object Scalar(string sql, params object[] args)
            {
                using (var connection = new SqlConnection(ConnectionString))
                {
                    connection.Open();
                    using (var command = new SqlCommand(sql, connection))
                    {
                        for (int i = 0; i < args.Length; i++)
                            command.Parameters.AddWithValue("@p" + i, args[i]);
                        return command.ExecuteScalar();
                    }
                }
            }

            /// <summary>
            /// Returns every row as an object array in column order, with NULLs as DBNull.
            /// </summary>
            public List<object[]> Rows(string sql, params object[] args)
            {
                var rows = new List<object[]>();
                using (var connection = new SqlConnection(ConnectionString))
                {
                    connection.Open();
                    using (var command = new SqlCommand(sql, connection))
                    {
                        for (int i = 0; i < args.Length; i++)
                            command.Parameters.AddWithValue("@p" + i, args[i]);
                        using (var reader = command.ExecuteReader())
                            while (reader.Read())
                            {
                                var row = new object[reader.FieldCount];
                                reader.GetValues(row);
                                rows.Add(row);
                            }
                    }
                }
                return rows;
            }

            private void Sql(string sql, params object[] args)
            {
                // Runs a statement through Scalar and drops its result.
                Scalar(sql, args);
            }

            private int Insert(string table, string columns, params object[] values)
            {
                // Insert("Товары", "Наименование товара, Артикул", …) becomes INSERT INTO [Товары]
                // ([Наименование товара], [Артикул]) VALUES (@p0, @p1); SELECT SCOPE_IDENTITY(),
                // and the identity comes back converted to int.
                var names = columns.Split(',').Select(c => "[" + c.Trim() + "]");
                return Convert.ToInt32(Scalar(string.Format("INSERT INTO [{0}] ({1}) VALUES ({2}); SELECT SCOPE_IDENTITY()", table, string.Join(", ", names),
                    string.Join(", ", values.Select((v, i) => "@p" + i))), values));
            }

            private static void Run(string file, string arguments, string input)
            {
                // Standard input is redirected even without text, and closing it gives the program
                // end of file; a nonzero exit code fails the fixture.
                var process = Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false, RedirectStandardInput = true });
                if (input != null)
                    process.StandardInput.Write(input);
                process.StandardInput.Close();
                process.WaitForExit();
                Assert.Equal(0, process.ExitCode);
            }

            public void Dispose()
            {
                // Works on a partial setup: exited processes are skipped, userdel's exit code is
                // not checked, the database is dropped only if it exists and the folder is deleted
                // only if present.
                foreach (var process in processes)
                    if (!process.HasExited)
                        process.Kill();
                Process.Start("userdel", user).WaitForExit();
                // ClearAllPools closes pooled connections to Base, which would otherwise keep the
                // database in use and make DROP DATABASE fail.
                SqlConnection.ClearAllPools();
                using (var master = new SqlConnection(DbUtils.CreateServiceConnectionString("master")))
                {
                    master.Open();
                    master.ExecuteNonQuery("IF DB_ID('" + Base + "') IS NOT NULL DROP DATABASE [" + Base + "]");
                }
                if (Directory.Exists(Folder))
                    Directory.Delete(Folder, true);
            }

            /// <summary>
            /// {0} is today as dd.MM.yyyy and {1} the UTC time an hour ago. A-1 and D-9 carry the
            /// references seeded in the TMS protocol; A-1 has the DELIVERED status and zone Центр,
            /// and aoc 1 holds zones 11 and 12.
            /// </summary>
            private const string VeerouteData = @"<veeroute>
  <account id=""acc"" user=""acc.login"" password=""vr-secret""/>
  <aoc id=""1"" name=""Север""><zone id=""11"" name=""Центр""/><zone id=""12"" name=""Заречье""/></aoc>
  <order reference=""A-1/10.12.2026"" date=""{0}"" aoc=""1"" zone=""Центр"">
    <status time=""{1}"">DELIVERED</status>
    <photo time=""{0}"">http://127.0.0.1:9/photos/a1.jpg</photo>
  </order>
  <order reference=""D-9/01.12.2026"" date=""01.12.2026"" aoc=""1"" zone=""Заречье""/>
</veeroute>";

            /// <summary>
            /// Order 1001, dated today, has one position for user 501 with number 0451, quantity 2
            /// and price 75.25, and order 1000 keeps an old date with no positions. The data also
            /// holds one manager (contractor 9), user 501 with an organisation, and one car of that
            /// user.
            /// </summary>
            private const string AbcpData = @"{ ""userlogin"": ""abcp"", ""userpsw"": ""secret"",
  ""orders"": [ { ""number"": 1001, ""userId"": 501, ""sum"": 150.5, ""date"": ""TODAY 09:00:00"", ""dateUpdated"": ""TODAY 09:30:00"",
    ""comment"": ""Доставка"", ""deliveryOfficeId"": 7, ""positions"": [ { ""id"": 1, ""brand"": ""Bosch"", ""number"": ""0451"", ""description"": ""Фильтр"",
    ""quantity"": 2, ""priceOut"": 75.25, ""priceIn"": 50, ""distributorId"": 3, ""distributorName"": ""parts.example"", ""statusCode"": 1 } ] },
    { ""number"": 1000, ""userId"": 501, ""sum"": 10, ""date"": ""2020-01-01 09:00:00"", ""dateUpdated"": ""2020-01-01 09:30:00"",
    ""comment"": """", ""deliveryOfficeId"": 7, ""positions"": [] } ],
  ""managers"": [ { ""contractorId"": 9, ""email"": ""petrov@example.org"", ""lastName"": ""Петров"", ""firstName"": ""Петр"", ""typeName"": ""Менеджер"",
    ""officeId"": 7, ""phone"": ""+70000000009"", ""comment"": """" } ],
  ""users"": [ { ""userId"": 501, ""userCode"": ""U501"", ""deliveryOfficeId"": 7, ""email"": ""avto@example.org"", ""surname"": ""Иванов"", ""name"": ""Иван"",
    ""secondName"": ""Иванович"", ""Offices"": [ 7 ], ""mobile"": ""+70000000501"", ""comment"": """", ""organizationName"": ""ООО Авто"",
    ""organizationOfficialAddress"": ""Тверь"", ""inn"": ""6901000001"", ""kpp"": ""690101001"", ""organizationForm"": ""ООО"", ""organizationAccount"": """",
    ""bankName"": """", ""correspondentAccount"": """", ""bik"": """" } ],
  ""garage"": [ { ""userId"": 501, ""garageCarId"": 77, ""manufacturer"": ""Лада"", ""model"": ""Веста"", ""modification"": ""1.6"", ""vin"": ""XTA000000000000077"",
    ""frame"": ""А077АА"", ""mileage"": ""12000"" } ] }";

            // Сегодняшний заказ без строк товара, единственный в ответе.
            private const string AbcpWithoutLinesData = @"{ ""userlogin"": ""abcp"", ""userpsw"": ""secret"",
  ""orders"": [ { ""number"": 1002, ""userId"": 501, ""sum"": 0, ""date"": ""TODAY 10:00:00"", ""dateUpdated"": ""TODAY 10:30:00"",
    ""comment"": """", ""deliveryOfficeId"": 7, ""positions"": [] } ],
  ""managers"": [], ""users"": [], ""garage"": [] }";
        }

        private readonly Exchange exchange;

        public MarketExchangeTests(Exchange exchange)
        {
            this.exchange = exchange;
        }

        [Fact]
        public void SchemaWhoseMarketUserFailsTheLogonIsNotLoaded()
        {
            // The flag was read while the host still ran.
            Assert.False(exchange.WrongPasswordSchemaLoaded);
        }

        [Fact]
        public void ScheduledXmlExportWritesTheDocumentsFileAndTheLastExchangeTime()
        {
            // The xml schedule, the only one not forced, must have recorded its last exchange time
            // and written docs.xml through structure 1.
            Assert.IsType<DateTime>(exchange.Scalar("SELECT [Время последнего обмена] FROM [Схемы Обмена Расписания] WHERE [Код записи] = @p0", exchange.Schedules["xml"] & 0xFFFF));
            string xml = File.ReadAllText(Path.Combine(exchange.Sync, "docs.xml"));
            Assert.Contains("<Документ Номер=\"A-1\"><Партнер>ООО Ромашка</Партнер><Сумма>1234.50</Сумма></Документ>", xml);
            Assert.Contains("<Документ Номер=\"A-2\"><Партнер>ИП Лютик</Партнер>", xml);
        }

        [Fact]
        public void ForcedTxtExportWritesTheRenamedFileToTheExportPathAndTheProtocol()
        {
            // ГГГГММДД in the renaming pattern became today's yyyyMMdd. The lines show the
            // template's header, dd.MM.yyyy dates and comma fractions in code page 1251, and the
            // protocol holds one Excel/DBF row per exported document, two here.
            string file = Path.Combine(exchange.ExportPath, "Документы_" + DateTime.Today.ToString("yyyyMMdd") + ".csv");
            string[] lines = File.ReadAllLines(file, Encoding.GetEncoding(1251));
            Assert.Equal(new[] { "Номер;Дата;Партнер;Сумма", "A-1;10.12.2026;ООО Ромашка;1234,5", "A-2;11.12.2026;ИП Лютик;99,9" }, lines);
            Assert.Equal(2, exchange.Scalar("SELECT COUNT(*) FROM [Протокол экспорта] WHERE [Код схемы экспорта] = @p0 AND [Вид экспорта] = 'Excel/DBF'", exchange.ExportSchemas["csv"]));
        }

        [Fact]
        public void ForcedExcelExportFillsTheTemplateRowsThroughTheExcelStandIn()
        {
            // Row 1 keeps the template header, and the document rows start at row 2 in the
            // schema's field order.
            using (var app = new ExcelApplication(true))
            {
                var sheet = app.Workbooks.Open(Path.Combine(exchange.Sync, "docs.xlsx")).Worksheets.GetWorksheet(1);
                Assert.Equal("Номер", sheet.GetCell(1, 1).Value);
                Assert.Equal("A-1", sheet.GetCell(2, 1).Value);
                Assert.Equal("ООО Ромашка", sheet.GetCell(2, 2).Value);
                Assert.Equal(1234.5, Convert.ToDouble(sheet.GetCell(2, 3).Value));
                Assert.Equal("ИП Лютик", sheet.GetCell(3, 2).Value);
            }
        }

        [Fact]
        public void ForcedReportExportWritesTheReportRows()
        {
            using (var app = new ExcelApplication(true))
            {
                // Row 2 holds the partner with a single document, row 3 the one whose sum is
                // 1234.5.
                var sheet = app.Workbooks.Open(Path.Combine(exchange.Sync, "report.xls")).Worksheets.GetWorksheet(1);
                Assert.Equal("ИП Лютик", sheet.GetCell(2, 1).Value);
                Assert.Equal(1.0, Convert.ToDouble(sheet.GetCell(2, 2).Value));
                Assert.Equal("ООО Ромашка", sheet.GetCell(3, 1).Value);
                Assert.Equal(1234.5, Convert.ToDouble(sheet.GetCell(3, 3).Value));
            }
        }

        [Fact]
        public void ForcedTmsExportSavesNewOrdersAndDeletesOrdersDeletedInTheMarket()
        {
            // Only A-2 is new to the protocol, so the save request carries it alone, while D-9,
            // whose document is gone, goes out in a delete request.
            string[] requests = File.ReadAllLines(exchange.VeerouteLog);
            string save = requests.Single(r => r.StartsWith("POST /rest/2/distribution-api/orders/save"));
            Assert.Contains("<order><orderReference>A-2/11.12.2026</orderReference><date>11.12.2026</date><customer>ИП Лютик</customer></order>", save);
            Assert.DoesNotContain("A-1/", save);
            Assert.Contains("<orderReference>D-9/01.12.2026</orderReference>", requests.Single(r => r.StartsWith("POST /rest/2/distribution-api/orders/delete")));
            var protocol = exchange.Rows("SELECT [Номер/Дата_TMS], [Удален] FROM [Протокол экспорта] WHERE [Код схемы экспорта] = @p0 ORDER BY [Код записи]", exchange.ExportSchemas["tms"]);
            // Protocol rows in record order: the two seeded ones, D-9 now flagged deleted, then
            // A-2 appended.
            Assert.Equal(new[] { "A-1/10.12.2026:False", "D-9/01.12.2026:True", "A-2/11.12.2026:False" }, protocol.Select(r => r[0] + ":" + r[1]));
        }

        [Fact]
        public void ForcedRoutesExportImportsTheRouteSheetSchedules()
        {
            // The route sheet goes to the schedules import endpoint with its number/date reference
            // and driver, and the protocol records it with the kind TMS Маршруты.
            string import = File.ReadAllLines(exchange.VeerouteLog).Single(r => r.StartsWith("POST /rest/2/distribution-api/schedules/import"));
            Assert.Contains("<schedule><scheduleReference>M-1/15.12.2026</scheduleReference><driver>Сидоров</driver></schedule>", import);
            Assert.Equal("TMS Маршруты", exchange.Scalar("SELECT [Вид экспорта] FROM [Протокол экспорта] WHERE [Код схемы экспорта] = @p0", exchange.ExportSchemas["routes"]));
        }

        [Fact]
        public void ForcedStatusesImportWritesTheOrderStatusesOfTheLastHours()
        {
            // Document 1 is A-1, whose reference carries DELIVERED in the Veeroute data; the log
            // shows the status came from a getOrdersLog call.
            Assert.Equal("DELIVERED", exchange.Scalar("SELECT [Статус TMS] FROM [Документы TMS] WHERE [Код документа] = 1"));
            Assert.Contains(File.ReadAllLines(exchange.VeerouteLog), r => r.StartsWith("POST /rest/2/distribution-api/orders/getOrdersLog"));
        }

        [Fact]
        public void ForcedOrderParametersImportWritesTheZonesOfTodaysOrdersPerAreaOfControl()
        {
            // The zone comes from a getOrdersWithZone call with today's date and aoc 1, the only
            // aoc in the data.
            Assert.Equal("Центр", exchange.Scalar("SELECT [Территория TMS] FROM [Документы TMS] WHERE [Код документа] = 1"));
            Assert.Contains(File.ReadAllLines(exchange.VeerouteLog), r => r.Contains("/orders/getOrdersWithZone?") && r.Contains("date=" + DateTime.Today.ToString("dd.MM.yyyy") + "&aocID=1"));
        }

        [Fact]
        public void ForcedTerritoriesImportWritesTheSchedulingZones()
        {
            // ORDER BY 1 sorts by zone code; each row is joined with spaces, giving zone code,
            // name and aoc.
            var zones = exchange.Rows("SELECT [Код территории TMS], [Наименование территории], [Код AOC] FROM [Территории TMS] ORDER BY 1");
            Assert.Equal(new[] { "11 Центр 1", "12 Заречье 1" }, zones.Select(z => string.Join(" ", z)));
        }

        [Fact]
        public void ForcedAbcpImportCreatesTodaysOrdersWithTheirLinesCustomersManagersAndCars()
        {
            // Type 7 belongs to the ABCP import with lines. A single document means order 1000,
            // not dated today, was left out, and the sum comes back with two decimals.
            var orders = exchange.Rows("SELECT д.[Номер документа], п.[Наименование партнера], д.[Сумма] FROM [Документы] д JOIN [Партнеры] п ON п.[Код партнера] = д.[Код партнера] WHERE д.[Код типа операции] = 7");
            Assert.Equal("1001 ООО Авто 150.50", string.Join(" ", orders.Single()));
            var lines = exchange.Rows("SELECT г.[Наименование товара], т.[Количество], т.[Цена] FROM [Товарооборот] т JOIN [Документы] д ON д.[Код документа] = т.[Код документа] " +
                "JOIN [Товары] г ON г.[Код товара] = т.[Код товара] WHERE д.[Код типа операции] = 7");
            Assert.Equal("Фильтр масляный 2.000 75.25", string.Join(" ", lines.Single()));
            // 501 sorts before 9, so [Внутренний код] orders as text; both the ABCP user and the
            // manager become persons.
            var persons = exchange.Rows("SELECT [Внутренний код], [ФИО] FROM [Физические_лица] ORDER BY [Внутренний код]");
            Assert.Equal(new[] { "501 Иванов Иван Иванович", "9 Петров Петр Менеджер" }, persons.Select(p => string.Join(" ", p)));
            Assert.Equal("Лада Веста XTA000000000000077", string.Join(" ", exchange.Rows("SELECT [Марка], [Модель], [VIN] FROM [Транспорт]").Single()));
        }

        [Fact]
        public void ForcedPartnersImportFromTextFileAddsNewAndUpdatesKnownPartners()
        {
            // Ordered by INN: the known 7701000001 keeps its name but takes the file's address and
            // code, 7701000002 keeps its name and code, and 7701000003 is new.
            var partners = exchange.Rows("SELECT [Наименование партнера], [Адрес], [Внутренний код партнера] FROM [Партнеры] WHERE [ИНН] LIKE '7701%' ORDER BY [ИНН]");
            Assert.Equal(new[] { "ООО Ромашка Москва, Тверская 1 R-1", "ИП Лютик Тула L-2", "ИП Новый Казань N-3" }, partners.Select(p => string.Join(" ", p)));
        }

        [Fact]
        public void ForcedAbcpImportCreatesAnOrderThatHasNoLines()
        {
            // Order 1002 has no positions yet must yield a type 8 document.
            Assert.Equal("1002", exchange.Rows("SELECT [Номер документа] FROM [Документы] WHERE [Код типа операции] = 8").Single().Single());
        }

        [Fact]
        public void PartnersImportStopsWhenALineLacksAMappedField()
        {
            // No 7702 partner at all, so the complete line before the short one was not kept
            // either.
            Assert.Empty(exchange.Rows("SELECT [Наименование партнера] FROM [Партнеры] WHERE [ИНН] LIKE '7702%'"));
        }

        [Fact]
        public void PartnersImportWritesItsWarningsToTheErrorFile()
        {
            // The error file sits in !Ошибки under Sync, named after today's date; its single line
            // is the warning about the name that differs from the file's.
            string file = Path.Combine(exchange.Sync, "!Ошибки", "Ошибки" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
            Assert.Equal("Импорт Партнер ИП Лютик. Предупреждение : Наименование в файле \"Лютик и К\" другое, наименование не изменено",
                File.ReadAllLines(file).Single());
        }
    }
}
