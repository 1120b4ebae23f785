using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Threading;
using GaldaTix.Utils.Db;

namespace GaldaTix.Tests
{
    /// <summary>
    /// Market databases on the SQL Server stand-in that hold one small trade data set, and the service host run by
    /// <see cref="HostProcess"/>; the exchange services' tests set up their bases and settings rows first, then start
    /// the host, which loads the service and its jobs.
    /// </summary>
    public class ExchangeHost : IDisposable
    {
        // Two shops' worth of data: a receipt two days ago, today's invoice (part paid) and a movement between stores.
        private const string TradeData = @"
INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'exchange')
INSERT INTO [Фирмы] ([Наименование фирмы], [ИНН фирмы], [Адрес]) VALUES (N'Ромашка', '7701000001', N'Москва')
INSERT INTO [Партнеры] ([Наименование партнера], [ИНН], [Адрес]) VALUES (N'ООО Лютик', '7702000002', N'Тверь')
INSERT INTO [Партнеры] ([Наименование партнера], [Адрес], [Код плательщика]) VALUES (N'Магазин у дома & Ко', N'Тверь, 1', 1)
INSERT INTO [Договора] ([Код партнера], [Код фирмы]) VALUES (1, 1)
INSERT INTO [Договора] ([Код партнера], [Код фирмы]) VALUES (2, 1)
INSERT INTO [Склады] ([Наименование склада]) VALUES (N'Основной')
INSERT INTO [Склады] ([Наименование склада]) VALUES (N'Дальний')
INSERT INTO [Валюты] ([Наименование валюты], [Код ISO]) VALUES (N'Рубль', 'RUB')
INSERT INTO [Единицы измерения] ([Наименование единицы]) VALUES (N'шт')
INSERT INTO [Товарные группы] ([Наименование группы]) VALUES (N'Напитки')
INSERT INTO [Товары] ([Наименование товара], [Артикул], [Штрихкод], [Код группы], [Код единицы], [Ставка НДС]) VALUES (N'Чай', 'A-7', '4600000000017', 1, 1, 20)
INSERT INTO [Товары] ([Наименование товара], [Артикул], [Штрихкод], [Код группы], [Код единицы], [Ставка НДС]) VALUES (N'Кофе', 'B-8', '4600000000024', 1, 1, 10)
INSERT INTO [Прайсы] ([Наименование прайса], [Код валюты]) VALUES (N'Опт', 1)
INSERT INTO [Цены] ([Код прайса], [Код товара], [Цена]) VALUES (1, 1, 12.5)
INSERT INTO [Цены] ([Код прайса], [Код товара], [Цена]) VALUES (1, 2, 30)
INSERT INTO [Торговые агенты] ([ФИО агента], [Строковый код]) VALUES (N'Иванов Иван Иванович', 'AG1')
INSERT INTO [Маршруты] ([Наименование маршрута], [Код торгового агента]) VALUES (N'Север', 1)
INSERT INTO [Точки маршрутов] ([Код маршрута], [Код партнера]) VALUES (1, 2)
INSERT INTO [Документы] ([GUID], [Код типа операции], [Номер документа], [Дата], [Код договора], [Код партнера], [Код склада], [Код валюты], [Сумма], [Проведен])
VALUES (NEWID(), 1, N'П-1', DATEADD(day, -2, GETDATE()), 1, 1, 1, 1, 2250, 1)
INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Ставка НДС]) VALUES (1, 1, 100, 10, 20)
INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Ставка НДС]) VALUES (1, 2, 50, 25, 10)
INSERT INTO [Документы] ([GUID], [Код типа операции], [Номер документа], [Дата], [Код договора], [Код партнера], [Код склада], [Код валюты], [Сумма], [Проведен])
VALUES (NEWID(), 2, N'Р-1', GETDATE(), 2, 2, 1, 1, 125, 1)
INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество], [Цена], [Код прайса], [Ставка НДС]) VALUES (2, 1, 10, 12.5, 1, 20)
INSERT INTO [Документы] ([GUID], [Код типа операции], [Номер документа], [Дата], [Код склада], [Код склада получателя], [Проведен])
VALUES (NEWID(), 3, N'М-1', GETDATE(), 1, 2, 1)
INSERT INTO [Товарооборот] ([Код документа], [Код товара], [Количество]) VALUES (3, 2, 5)
INSERT INTO [Платежи] ([Номер платежа], [Дата платежа], [Код партнера], [Код документа], [Сумма]) VALUES (N'ПП-1', GETDATE(), 1, 2, 25)";

        // Schedule columns: period, begin, end (minutes), days of week, day of month.
        public static readonly int[] EveryMinute = { 1, 0, 0, 127, 0 };
        // Once a day, half a day from now: never within a test.
        public static readonly int[] NotToday = { (int)DateTime.Now.AddHours(12).TimeOfDay.TotalMinutes, 0, 0, 255, 0 };

        private readonly List<string> bases = new List<string>();
        private HostProcess host;

        public ExchangeHost()
        {
            Folder = Path.Combine(Path.GetTempPath(), "ExchangeHost_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
        }

        /// <summary>Temp folder of the host copy and of the bases' sync folders.</summary>
        public string Folder { get; private set; }

        /// <summary>The base's sync folder (made with the base).</summary>
        public string SyncFolder(string baseName)
        {
            return Path.Combine(Folder, baseName);
        }

        /// <summary>A new Market database (a copy of the stand-in's seed) with the trade data and market user 1.</summary>
        public string NewBase(string prefix)
        {
            string name = prefix + "_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            using (var master = DbUtils.CreateServiceConnection("master"))
            {
                master.Open();
                master.ExecuteNonQueryFmt("CREATE DATABASE [{0}]", name);
            }
            bases.Add(name);
            Execute(name, TradeData);
            Directory.CreateDirectory(SyncFolder(name));
            return name;
        }

        public static void Execute(string baseName, string sql, params SqlParameter[] parameters)
        {
            using (var connection = DbUtils.CreateServiceConnection(baseName))
            {
                connection.Open();
                connection.ExecuteNonQuery(sql, parameters);
            }
        }

        public static object Scalar(string baseName, string sql, params SqlParameter[] parameters)
        {
            using (var connection = DbUtils.CreateServiceConnection(baseName))
            {
                connection.Open();
                return connection.ExecuteScalar(sql, parameters);
            }
        }

        /// <summary>
        /// The schedule columns of a settings table as SET text with its parameters: the full export's as given,
        /// the rests export's and the import's <see cref="NotToday"/>.
        /// </summary>
        public static string Schedules(int[] exportSchedule, List<SqlParameter> parameters)
        {
            string[] columns = { "Период", "Начало", "Конец", "Дни недели", "День месяца" };
            var set = new List<string>();
            foreach (var job in new[] { Tuple.Create("экспорта", exportSchedule), Tuple.Create("экспорта остатков", NotToday), Tuple.Create("импорта", NotToday) })
            {
                for (int i = 0; i < columns.Length; i++)
                {
                    string parameter = "@s" + parameters.Count;
                    set.Add(string.Format("[{0} {1}] = {2}", columns[i], job.Item1, parameter));
                    parameters.Add(new SqlParameter(parameter, job.Item2[i]));
                }
            }
            return string.Join(", ", set);
        }

        /// <summary>Starts the host (HostProcess) with the service DLL under test.</summary>
        public void Start(string serviceDll)
        {
            host = new HostProcess(serviceDll);
        }

        /// <summary>A client of the service's IPC endpoint, once the host has started the service.</summary>
        public T Connect<T>(Func<T> create) where T : class
        {
            return host.Connect(create);
        }

        /// <summary>Waits until the query gives a value other than NULL (a job has written its result).</summary>
        public static object WaitFor(string baseName, string sql, TimeSpan timeout)
        {
            for (DateTime until = DateTime.Now + timeout; ; Thread.Sleep(2000))
            {
                object value = Scalar(baseName, sql);
                if (value != null && value != DBNull.Value || DateTime.Now > until)
                    return value;
            }
        }

        public virtual void Dispose()
        {
            if (host != null)
                host.Dispose();
            SqlConnection.ClearAllPools();
            using (var master = DbUtils.CreateServiceConnection("master"))
            {
                master.Open();
                foreach (string name in bases)
                    master.ExecuteNonQueryFmt("ALTER DATABASE [{0}] SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE [{0}]", name);
            }
            Directory.Delete(Folder, true);
        }
    }
}
