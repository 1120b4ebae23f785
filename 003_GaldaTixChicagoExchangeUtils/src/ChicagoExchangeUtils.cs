/*
 * Moves data between a SQL Server database and XML files in an exchange folder, in both
 * directions. ExportFull opens one connection and has a stored procedure pick the documents to
 * export. It then writes references.xml and a timestamped documents file registered in
 * filelog.xml, and, unless only documents are asked for, debts.xml, rests.xml and two Excel
 * reconciliation reports; a step label tracks progress so a failure can be reported with the step
 * it happened in. ImportPreorders reads documents*.xml files from the chicago subfolder and
 * inserts each order through a temporary item table and a stored procedure. It then writes a
 * confirmation file listing the GUIDs it got back, registers that file in confirmationslog.xml and
 * archives the source file. Errors go to the debug log and, for most failures, are also appended
 * to a daily text file under the exchange folder.
 */
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml.Serialization;
using GaldaTix.ChicagoExchangeUtils.Import;
using GaldaTix.ChicagoExchangeUtils.Export;
using GaldaTix.Utils;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Excel;
using GaldaTix.Utils.Logging;
using System.Data.SqlClient;
using System.Data;

namespace GaldaTix.ChicagoExchangeUtils
{
    /// <summary>
    /// Holds no state beyond the debug log, so one instance can run export and import calls in
    /// sequence; each of ExportFull, ExportCurentRests and ImportPreorders opens its own connection
    /// from the base name it is given.
    /// </summary>
    public class ChicagoExchangeUtils
    {
        /// <summary>
        /// Chooses the stored procedure and parameter set in LoadFromSQLToFile: Rests and Debts
        /// each have a dedicated procedure, and Reference, handled by the default branch, calls the
        /// reference procedure with the table tag.
        /// </summary>
        public enum ExportItemType
        {
            Reference,
            Rests,
            Debts
        }

        /// <summary>
        /// Document kinds exported by ExportDocuments; LoadDocumentsToStreamWriter maps each one to
        /// an ExportTableType and returns 0 for any value it does not map.
        /// </summary>
        internal enum OperationType
        {
            Приход,
            Расход,
            Перемещение,
            Возврат
        }

        /// <summary>
        /// Receives every progress and error message; it is set once in a constructor and never
        /// replaced.
        /// </summary>
        private readonly DebugLog _debugLog;

        /// <summary>
        /// Used when no job is attached: messages are tagged ChicagoExchangeJob[noJob] and Log.Null
        /// is passed as the underlying log.
        /// </summary>
        public ChicagoExchangeUtils()
        {
            _debugLog = new DebugLog("ChicagoExchangeJob[noJob]", Log.Null);
        }

        /// <summary>
        /// Stores the caller's log as given, without a null check.
        /// </summary>
        public ChicagoExchangeUtils(DebugLog debugLog)
        {
            _debugLog = debugLog;
        }

        /// <summary>
        /// Выполняется выгрузка
        /// </summary>
        /// <param name="baseName">Name of the base.</param>
        /// <param name="exchangeInfo">The exchange info.</param>
        /// <param name="date"></param>
        /// <param name="exportOnlyDocuments">Флаг экспорта только документов (без экспорта остатков, долгов, отчетов)</param>
        /// <returns></returns>
        public void ExportFull(string baseName, ChicagoExchangeInfo exchangeInfo, DateTime date, bool exportOnlyDocuments = false)
        {
            // Creates the sync folder first so every later file write in this run has a target;
            // the version printed is that of the executing assembly.
            _debugLog.Print("Execute, Export - Начало (версия модуля экспорта - {0})", Assembly.GetExecutingAssembly().GetName().Version);
            if (!Directory.Exists(exchangeInfo.SyncFolderPath))
            {
                Directory.CreateDirectory(exchangeInfo.SyncFolderPath);
            }

            // Both catch blocks report state, so it has to be updated before each step starts for
            // a failure to name the right step.
            string state = "Подключение";

            try
            {
                _debugLog.Print("Execute, Export - Подключение");
                // Everything up to the end of the outer try shares this one connection; if
                // creating or opening it throws, only the outer catch runs and no error file is
                // written.
                SqlConnection cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_ChicagoExchange");
                cnn.Open();
                try
                {
                    string docsForExportTable;

                    state = "1 Получение spid";

                    int spid;
                    using (SqlCommand command = cnn.CreateCommand())
                    {
                        // @@SPID is the server session id of this connection; it is read once and
                        // passed to both PrepareDocumentsForExport calls.
                        command.CommandText = "SELECT cast(@@SPID as integer)";
                        command.CommandTimeout = 3000; // 3000 sec
                        spid = (int)command.ExecuteScalar();
                    }

                    state = "2 Подготовка документов для выгрузки";

                    // Returns the name of the table the procedure filled with the selected
                    // documents; that name is passed to the reference and document exports so they
                    // work from the same selection.
                    docsForExportTable = PrepareDocumentsForExport(cnn, exchangeInfo, spid, date, exchangeInfo.DepthOfFullExport);

                    state = "3 Выгрузка Справочников";

                    #region справочники

                    ExportReferences(cnn, exchangeInfo, docsForExportTable);

                    #endregion

                    // When the configured depth exceeds MaxExportDepthInDays, references have
                    // already been exported for the full depth, and documents are re-selected for
                    // the capped window only, replacing the table name used below. Otherwise the
                    // first selection serves both.
                    if (exchangeInfo.DepthOfFullExport > ChicagoExchangeInfo.MaxExportDepthInDays)
                    {
                        state = "3.1 Подготовка документов для выгрузки за " + ChicagoExchangeInfo.MaxExportDepthInDays + " дн.";
                        docsForExportTable = PrepareDocumentsForExport(cnn, exchangeInfo, spid, date, ChicagoExchangeInfo.MaxExportDepthInDays);
                    }

                    state = "4 Документы";

                    #region документы

                    ExportDocuments(cnn, exchangeInfo, docsForExportTable);

                    #endregion

                    #region Долги и остатки

                    // With exportOnlyDocuments set, steps 5 to 7 are skipped, and rests.xml,
                    // debts.xml and the Excel reports keep whatever they held before.
                    if (!exportOnlyDocuments)
                    {
                        state = "5 Долги";

                        ExportDebts(exchangeInfo, cnn);

                        state = "6 Остатки";

                        // The rests window uses the same cap as documents: a depth below the
                        // maximum is used as is, otherwise MaxExportDepthInDays is passed.
                        ExportRests(exchangeInfo, cnn, Min(exchangeInfo.DepthOfFullExport, ChicagoExchangeInfo.MaxExportDepthInDays));

                        #region Отчеты для проверки

                        state = "7 Отчеты для проверки";

                        // The Excel helpers rethrow their errors, so a failure while building a
                        // report lands in the catch below with state 7.
                        CreateReportFiles(exchangeInfo, cnn);

                        #endregion
                    }

                    #endregion


                    _debugLog.Print("Execute, Export - Завершение");
                }
                catch (Exception e)
                {
                    // Any failure after the connection is open is logged with the step label and
                    // appended to the daily error file. The run then ends after closing the
                    // connection, and the remaining steps do not run.
                    _debugLog.Print("Execute, Export - Exception [state - {0}] \n{1}", state, e);
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка во время операции '{0}': {1}", state, e.Message));
                    cnn.Close();
                    return;
                }

                state = "8 Отключение";
                cnn.Close();
            }
            catch (Exception e)
            {
                // Reached for connection errors and for anything thrown inside the inner catch
                // itself, such as a failure writing the error file; only the debug log is written
                // here.
                _debugLog.Print("Execute, Export - Exception [state - {0}] \n{1}", state, e);
            }
        }

        private static int Min(int value1, int value2)
        {
            if (value1 <= value2)
                return value1;
            else
                return value2;
        }

        public void ExportFull(string baseName, ChicagoExchangeInfo exchangeInfo)
        {
            // Exports for the current moment with all steps, since exportOnlyDocuments keeps its
            // default of false.
            ExportFull(baseName, exchangeInfo, DateTime.Now);
        }

        /// <summary>
        /// Выполняется выгрузка остатков
        /// </summary>
        /// <param name="baseName"></param>
        /// <param name="exchangeInfo"></param>
        public void ExportCurentRests(string baseName, ChicagoExchangeInfo exchangeInfo)
        {
            // Writes only rests.xml, with a one-day window and on its own connection.
            _debugLog.Print("Execute, ExportRests - Начало");
            try
            {
                // Выгружаем остатки только если 10 минут назад они не выгружались. Иначе пропускаем.
                string f = string.Format("{0}/rests.xml", exchangeInfo.SyncFolderPath);

                // rests.xml is also written by ExportFull, so a recent full export suppresses this
                // run as well. Example: a file last written 7 minutes ago gives TotalMinutes 7 and
                // the export is skipped; at 12 minutes it proceeds.
                if (File.Exists(f))
                {
                    DateTime fileDT = File.GetLastWriteTime(f);
                    if ((DateTime.Now - fileDT).TotalMinutes < 10)
                    {
                        _debugLog.Print("Execute, ExportRests - Файл реестров был сформирован недавно. Экспорт остатков отменен");
                        return;
                    }
                }

                _debugLog.Print("Execute, ExportRests - Подключение");
                // If anything below throws, control goes straight to the catch, which logs only
                // the exception type and message.
                SqlConnection cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_ChicagoExchange");
                cnn.Open();
                // Period 1 asks the rests procedure for a one-day window, instead of the
                // depth-based window that ExportFull uses.
                ExportRests(exchangeInfo, cnn, 1);
                _debugLog.Print("Execute, ExportRests - Отключение");
                cnn.Close();
                _debugLog.Print("Execute, ExportRests - Завершение");
            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, ExportRests - Exception {0} : {1}", e.GetType(), e.Message);
            }
        }

        /// <summary>
        /// Выполняется импорт заказов
        /// </summary>
        /// <param name="baseName">Name of the base.</param>
        /// <param name="exchangeInfo">The exchange info.</param>
        /// <returns></returns>
        public void ImportPreorders(string baseName, ChicagoExchangeInfo exchangeInfo)
        {
            _debugLog.Print("Execute, Import - Начало");

            #region Импорт заказов

            // One serializer serves all files; each file must deserialize to ImportFile with a
            // Preorders list.
            XmlSerializer xs = new XmlSerializer(typeof(ImportFile));
            // Orders are read from the chicago subfolder, and processed files move to its Archive
            // subfolder, which is created here so the move below has a target.
            string syncDir = string.Format(@"{0}\chicago", exchangeInfo.SyncFolderPath);
            string archiveDir = string.Format(@"{0}\Archive", syncDir);
            if (!Directory.Exists(archiveDir))
            {
                Directory.CreateDirectory(archiveDir);
            }
            // Only the top folder is searched, so files already moved to Archive are not picked up
            // again.
            string[] files = Directory.GetFiles(syncDir, "documents*.xml");
            if(files.Length == 0) 
                _debugLog.Print("Execute, Import - Нет файлов для импорта");
            else
                _debugLog.Print("Execute, Import - файлов для импорта: {0}", files.Length);
            // Each file is handled in its own try: a failure is logged and the loop moves on, and
            // the file stays where it was unless it had already been moved.
            for (int i = 0; i < files.Length; i++)
            {
                try
                {
                    string filepath = files[i];
                    string filename = Path.GetFileName(filepath);

                    _debugLog.Print("Execute, Import - Попытка импорта файла: {0}", filename);
                    ImportFile docs;
                    using (FileStream fs = File.OpenRead(filepath))
                    {
                        // A malformed file throws here; the catch logs it and the file stays in
                        // the folder, so the next run tries it again.
                        docs = (ImportFile) xs.Deserialize(fs);
                    }
                    // CanImport checks only the first order and its first item; a file that fails
                    // the check is logged and left in place without touching the database.
                    if (!CanImport(docs))
                    {
                        _debugLog.Print("Execute, Import - Exception Ошибка при импорте файла {0}", filename);
                        continue;
                    }


                    // A fresh connection is opened per file, so the spid read below belongs to
                    // this file's session and is shared by every order imported from it.
                    SqlConnection cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_ChicagoExchange");
                    cnn.Open();
                    int spid;
                    using (SqlCommand command = cnn.CreateCommand())
                    {
                        command.CommandText = "SELECT cast(@@SPID as integer)";
                        command.CommandTimeout = 3000; // 3000 sec
                        spid = (int)command.ExecuteScalar();
                    }

                    _debugLog.Print("Execute, Import - Загружено документов из файла - {0}", docs.Preorders.Count);

                    // ImportNewDocument reports its own failures instead of throwing them, so one
                    // bad order does not stop the rest. It sets outercode on orders it saved or
                    // skipped as deleted.
                    foreach (ImportDocument doc in docs.Preorders)
                    {
                        ImportNewDocument(exchangeInfo, cnn, doc, spid, filename);
                    }

                    // Runs after all orders so it can see every outercode set above; it writes
                    // nothing if none was set.
                    AddImportConfirmationRecords(exchangeInfo, docs);
                    cnn.Close();

                    #region перемещение импортированного файла в архив

                    // Archive names never overwrite: while a name exists, (1) is prefixed to it.
                    // Example: if documentsA.xml is already archived the file becomes
                    // (1)documentsA.xml, and if that exists too, (1)(1)documentsA.xml.
                    if (filename != string.Empty && File.Exists(filepath))
                    {
                        string newFilename = string.Format("{0}", filename);
                        while (File.Exists(string.Format(@"{0}\{1}", archiveDir, newFilename)))
                        {
                            newFilename = string.Format("(1){0}", newFilename);
                        }
                        File.Move(filepath, string.Format(@"{0}\{1}", archiveDir, newFilename));
                    }

                    #endregion
                }
                catch (Exception e)
                {
                    _debugLog.Print("Execute, Import - Exception {0}", e);
                }
            }

            #region Удаление старых файлов
            // Runs even when no file was imported. Archived documents files older than
            // DepthDeleteOldDocs whole days are deleted, counted as RemoveOldFiles does.
            int deletedOldDocCount = RemoveOldFiles(archiveDir, exchangeInfo.DepthDeleteOldDocs, "documents*.xml");
            if (deletedOldDocCount > 0)
            {
                _debugLog.Print("Execute, Import - Удалено старых документов: {0}", deletedOldDocCount);
            }
            #endregion

            #endregion

            _debugLog.Print("Execute, Import - Завершен");
        }

        #region Support functions

        /// <summary>
        /// Выполняет подготовку документов для выгрузки
        /// </summary>
        /// <param name="cnn"></param>
        /// <param name="exchangeInfo"></param>
        /// <param name="spid"></param>
        /// <param name="date"> </param>
        /// <param name="period"> </param>
        /// <returns></returns>        
        private string PrepareDocumentsForExport(SqlConnection cnn, ChicagoExchangeInfo exchangeInfo, int spid, DateTime date, int period = 31)
        {
            // Calls the selection procedure and returns the table name it reports; the period is
            // 31 days when the caller gives none.
            _debugLog.Print("Execute, Export - Подготовка документов для экспорта. Фильтр: {0}, Период: {1} дней.", exchangeInfo.FormFilter, period);

            string docsForExportTable;
            using (SqlCommand command = cnn.CreateCommand())
            {
                command.CommandText = "Chicago_Документы_Для_Выгрузки";
                command.CommandType = CommandType.StoredProcedure;
                command.CommandTimeout = 3000; // 3000 sec
                command.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                command.Parameters.Add("@Код_фильтра", SqlDbType.Int).Value = exchangeInfo.FormFilter;
                command.Parameters.Add("@Дата", SqlDbType.DateTime).Value = date;
                command.Parameters.Add("@Период_дней", SqlDbType.Int).Value = period;
                // The table name parameter is InputOutput: the value sent here is only a seed, and
                // the procedure returns the actual name, which is read back after execution.
                command.Parameters.Add("@ТаблицаДокументы", SqlDbType.VarChar, 50).Value = "ТаблицаДокументы";
                command.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
                command.Parameters.Add("return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                command.Parameters["@ТаблицаДокументы"].Direction = ParameterDirection.InputOutput;
                command.Parameters["@Сообщение"].Direction = ParameterDirection.Output;
                command.ExecuteNonQuery();
                // A return value of 0 means success. Any other value becomes an exception carrying
                // the procedure's message, which ExportFull catches and reports with the current
                // step.
                if ((int)command.Parameters["return"].Value == 0)
                    docsForExportTable =
                        command.Parameters["@ТаблицаДокументы"].Value.ToString();
                else
                    throw new Exception(command.Parameters["@Сообщение"].Value.ToString());

                _debugLog.Print("Execute, Export - Подготовка документов для экспорта завершена. [{0}]", docsForExportTable);
                return docsForExportTable;
            }
        }

        /// <summary>
        /// Выполняет выгрузку в файл всех справочников
        /// </summary>  
        /// <param name="cnn"></param>
        /// <param name="exchangeInfo"></param>
        /// <param name="docsForExportTable"></param>
        private void ExportReferences(SqlConnection cnn, ChicagoExchangeInfo exchangeInfo, string docsForExportTable)
        {
            // Writes references.xml in one pass inside a single <references> root: twelve tables
            // go through LoadFromSQLToFile, then routes and SKUs through ExportTable.
            _debugLog.Print("Execute, Export - Экспорт справочников");

            // Выгружаем справочники
            string file = string.Format("{0}\\references.xml", exchangeInfo.SyncFolderPath);
            int filter = exchangeInfo.FormFilter;

            // The old file is removed first because the writer below opens in append mode; without
            // the delete, a second root element would follow the previous one.
            DeleteSharedFile(file);
            using (StreamWriter sw = new StreamWriter(file, true))
            {
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<references>");

                // The order of these calls sets the order of sections in the file. A table that
                // fails is logged and skipped by LoadFromSQLToFile, so the file still gets its
                // closing root tag.
                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Firms, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Ownjuridicalpersons, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Buyers, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Counteragents, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Buypoints, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Units, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Currencies, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.VATRates, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.PriceTypes, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Stores, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.Employees, "    ", docsForExportTable);

                LoadFromSQLToFile(ExportItemType.Reference, cnn, exchangeInfo, sw, ExportTableType.SKUGroups, "    ", docsForExportTable);

                _debugLog.Print("Execute, Export - Экспорт справочника 'routes'");
                // Routes and SKUs go through ExportTable with the filter and document table passed
                // directly; an exception here is not caught locally and ends ExportFull at step 3.
                ExportTable routes = new ExportTable(ExportTableType.Routes, cnn, filter, docsForExportTable);
                routes.PrintToStreamWriter(sw, "    ");
                _debugLog.Print("   выгружено записей {0}", routes.Items.Count);

                _debugLog.Print("Execute, Export - Экспорт справочника 'SKUs'");
                ExportTable SKUs = new ExportTable(ExportTableType.SKUs, cnn, filter, docsForExportTable);
                SKUs.PrintToStreamWriter(sw, "    ");
                _debugLog.Print("   выгружено записей {0}", SKUs.Items.Count);

                sw.WriteLine("</references>");
            }
        }

        /// <summary>
        /// Выгружает все записи указанного справочника/таблицы в файл
        /// </summary>
        /// <param name="tableType"></param>
        /// <param name="cnn"></param>
        /// <param name="sw"></param>
        /// <param name="exchangeInfo"></param>
        /// <param name="space"></param>
        private void LoadFromSQLToFile(ExportItemType itemType, SqlConnection cnn, ChicagoExchangeInfo exchangeInfo, StreamWriter sw, ExportTableType tableType, string space = "", string documentsTable = "", int period = 30)
        {
            // Streams a procedure's result set into the open writer as XML: one section element
            // named by the table tag, one item element per row, and one child element per column
            // named after the column.
            ExportTableTypeInfo tableInfo = new ExportTableTypeInfo(tableType);
            int filter = exchangeInfo.FormFilter;
            // Only reference exports log the table name here; rests log their period below.
            if (itemType == ExportItemType.Reference)
                _debugLog.Print("Execute, Export - Экспорт справочника '{0}'", tableInfo.Tag);

            string procedure;
            SqlParameter[] sqlParameters;
            switch (itemType)
            {
                case ExportItemType.Rests:
                    procedure = "RS_Chicago_Выгрузка_Остатков";
                    sqlParameters =
                        new[]
                            {
                                new SqlParameter("@Код_фильтра", filter),
                                new SqlParameter("@Дата", DateTime.Now),
                                new SqlParameter("@Период_дней", period)
                            };
                    _debugLog.Print("     Период экспорта остатков: {0}дней", period);
                    break;
                case ExportItemType.Debts:
                    procedure = "RS_Chicago_Выгрузка_Задолженностей";
                    sqlParameters =
                        new[]
                            {
                                new SqlParameter("@Код_фильтра", filter),
                                new SqlParameter("@Дата", DateTime.Now),
                            };
                    break;
                default:
                    // The default branch serves Reference; its fifth parameter carries the
                    // procedure's message and is read at index 4 once the reader is closed.
                    procedure = "RS_Chicago_Выгрузка_Справочника";
                    sqlParameters =
                        new[]
                            {
                                new SqlParameter("@Справочник", tableInfo.Tag),
                                new SqlParameter("@Код_фильтра", filter),
                                new SqlParameter("@Таблица_документы", documentsTable),
                                new SqlParameter("@Код_предка", SqlDbType.BigInt),
                                new SqlParameter("@Сообщение", SqlDbType.VarChar, 300)
                                    {
                                        Direction =
                                            ParameterDirection.InputOutput
                                    }
                            };
                    break;
            }

            try
            {
                using (SqlDataReader rs = cnn.ExecuteReader(CommandType.StoredProcedure, procedure, sqlParameters))
                {
                    // With no rows nothing at all is written, not even an empty section element.
                    if (rs.HasRows)
                    {
                        int count = 0;
                        sw.WriteLine("{0}<{1}>", space, tableInfo.Tag);
                        while (rs.Read())
                        {
                            sw.WriteLine("{0}    <{1}>", space, tableInfo.ItemTag);

                            for (int i = 0; i < rs.FieldCount; i++)
                            {
                                try
                                {
                                    // A NULL column becomes a self-closing element, so every row
                                    // lists every column.
                                    if (rs.IsDBNull(i))
                                        sw.Write("{0}        <{1}/>", space, rs.GetName(i));
                                    else
                                        sw.Write("{0}        <{1}>{2}</{1}>", space, rs.GetName(i),
                                                 ExportUtils.ExtractString(rs, i));
                                }
                                catch (Exception e)
                                {
                                    // A column whose value cannot be read or converted is logged
                                    // with its SQL type and written as an empty element, so one
                                    // bad value does not drop the row.
                                    _debugLog.Print("Execute, Export - Exception: в поле {0}({1}) справочника <{2}> : {3} - {4}", rs.GetName(i), rs.GetDataTypeName(i), tableInfo.Tag, e.GetType(), e.Message);
                                    sw.Write("{0}        <{1}/>", space, rs.GetName(i));
                                }
                                sw.Write("\n");
                            }
                            sw.WriteLine("{0}    </{1}>", space, tableInfo.ItemTag);
                            count++;
                        }
                        sw.WriteLine("{0}</{1}>", space, tableInfo.Tag);

                        _debugLog.Print("   выгружено записей {0}", count);
                    }
                    rs.Close();
                }
                // выходной параметр заполняется после закрытия читателя
                if ((itemType == ExportItemType.Reference) && !string.IsNullOrEmpty(sqlParameters[4].Value as string))
                {
                    _debugLog.Print("Execute, Export - Экспорт справочника '{0}' Сообщение: {1}", tableInfo.Tag, sqlParameters[4].Value);
                }
            }
            catch (Exception e)
            {
                // Errors are logged and recorded but not rethrown, so the caller goes on with the
                // next table; whatever was already written for this section stays in the file.
                _debugLog.Print("Execute, Export - Exception: {0} {1} - {2}", tableInfo.Tag, e.GetType(), e.Message);
                WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка при экспорте элемента {0}", itemType == ExportItemType.Reference? string.Format("справочник {0}", tableInfo.Tag) : itemType.ToString()));
            }
        }

        /// <summary>
        /// Выполняет выгрузку в файл всех документов
        /// </summary>
        /// <param name="cnn"></param>
        /// <param name="exchangeInfo"></param>
        /// <param name="docsForExportTable"></param>
        private void ExportDocuments(SqlConnection cnn, ChicagoExchangeInfo exchangeInfo, string docsForExportTable)
        {
            // Builds the documents file under the fixed name temp.xml and gives it its final
            // documents name only when at least one document was written.
            _debugLog.Print("Execute, Export - Экспорт документов");

            int filter = exchangeInfo.FormFilter;
            string syncDir = string.Format(@"{0}\client", exchangeInfo.SyncFolderPath);
            string filepath = string.Format(@"{0}\temp.xml", syncDir);

            if (!Directory.Exists(syncDir))
            {
                Directory.CreateDirectory(syncDir);
            }

            int docsCount;
            // Passing false overwrites any temp.xml left from an earlier run.
            using (StreamWriter sw = new StreamWriter(filepath, false))
            {
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<documents>");

                // Sections follow this order: invoices, receipts, movements, returns. Each call
                // returns 0 when its table fails to load or print, so the total counts only
                // printed tables.
                int expenditureLoaded = LoadDocumentsToStreamWriter(OperationType.Расход, docsForExportTable, cnn, filter, sw, "    ", exchangeInfo.PriceList);

                int incomeLoaded = LoadDocumentsToStreamWriter(OperationType.Приход, docsForExportTable, cnn, filter, sw, "    ", exchangeInfo.PriceList);

                int movementsLoaded = LoadDocumentsToStreamWriter(OperationType.Перемещение, docsForExportTable, cnn, filter, sw, "    ", exchangeInfo.PriceList);

                int returnsLoaded = LoadDocumentsToStreamWriter(OperationType.Возврат, docsForExportTable, cnn, filter, sw, "    ", exchangeInfo.PriceList);

                docsCount = expenditureLoaded + incomeLoaded + movementsLoaded + returnsLoaded;
                sw.WriteLine("</documents>");

                _debugLog.Print("   выгружено документов {0}", docsCount);
            }

            // With nothing exported, the temp file is deleted and no filelog record is made.
            if (docsCount == 0)
            {
                File.Delete(filepath);
                return;
            }

            // The name is documents plus a 14-digit local timestamp down to the second. A second
            // export within the same second finds the file present and replaces it, keeping the
            // previous copy as .bak.
            string fileName = string.Format("documents{0}", DateTime.Now.ToString("yyyyMMddHHmmss"));
            string realFilepath = string.Format(@"{0}\{1}.xml", syncDir, fileName);
            try
            {
                if (!File.Exists(realFilepath))
                {
                    File.Move(filepath, realFilepath);
                }
                else
                {
                    File.Replace(filepath, realFilepath, string.Format("{0}.bak", realFilepath));
                }
            }
            catch (Exception e)
            {
                // A failed rename is only logged; the filelog record below is still added for the
                // new name.
                _debugLog.Print("Execute, Export - Экспорт документов. Ошибка при сохранеии файла {0} - {1}.\n{2}", e.GetType(), e.Message, e.StackTrace);
            }

            AddFilelogRecord(exchangeInfo, fileName);
        }

        /// <summary>
        /// Загружает документы из SQL и записывает в StreamWriter
        /// </summary>
        /// <param name="operationType"></param>
        /// <param name="cnn"></param>
        /// <param name="filterID"></param>
        /// <param name="sw"></param>
        /// <param name="space"></param>
        /// <returns></returns>
        private int LoadDocumentsToStreamWriter(OperationType operationType, string docsForExportTable, SqlConnection cnn, int filterID, StreamWriter sw, string space, int priceListId = 0)
        {
            // Maps the operation to its table type: Приход to SkusrReceipts, Перемещение to
            // Movements, Возврат to SkusReturns and Расход to Invoices.
            ExportTableType tableType;
            switch (operationType)
            {
                case OperationType.Приход:
                    tableType = ExportTableType.SkusrReceipts;
                    break;
                case OperationType.Перемещение:
                    tableType = ExportTableType.Movements;
                    break;
                case OperationType.Возврат:
                    tableType = ExportTableType.SkusReturns;
                    break;
                case OperationType.Расход:
                    tableType = ExportTableType.Invoices;
                    break;
                default:
                    return 0;
            }
            ExportTable exportTable;
            try
            {
                // A load failure is logged and then treated like an empty table.
                exportTable = new ExportTable(tableType, cnn, filterID, docsForExportTable, priceListId);
            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, Export - Экспорт документов. Загрузка из базы документов с операцией '{0}':\n\t{1} - {2}.\n{3}", operationType, e.GetType(), e.Message, e.StackTrace);
                exportTable = null;
            }

            // The count is returned only after a successful print; a print failure yields 0 even
            // if part of the table reached the writer.
            if (exportTable != null && exportTable.Items.Count > 0)
            {
                try
                {
                    exportTable.PrintToStreamWriter(sw, space);
                    return exportTable.Items.Count;
                }
                catch (Exception e)
                {
                    _debugLog.Print("Execute, Export - Экспорт документов. Выгрузка в файл документов с операцией '{0}':\n\t{1} - {2}.\n{3}", exportTable.Tag, e.GetType(), e.Message, e.StackTrace);
                }
            }
            return 0;
        }

        private void AddFilelogRecord(ChicagoExchangeInfo exchangeInfo, string recordFileName)
        {
            // Adds a record with Status false for the new documents file, naming it without the
            // .xml extension.
            _debugLog.Print("Execute, Export - Экспорт документов. Запись в filelog.xml");
            string filelogfile = string.Format(@"{0}\filelog.xml", exchangeInfo.SyncFolderPath);
            string filelogfileNew = string.Format(@"{0}.new", filelogfile);
            LogDocument newlogdoc = new LogDocument { ElementName = recordFileName, Status = false };
            // The first record creates filelog.xml directly.
            if (!File.Exists(filelogfile))
            {
                FileslogXml filelogxml = new FileslogXml();
                filelogxml.ClientAddNew(newlogdoc);
                filelogxml.WriteToXML(filelogfile);
            }
            else
            {
                // The existing log is read with FileShare.None so no other process can open it
                // meanwhile. The updated log is written to filelog.xml.new, and File.Replace then
                // swaps it in, keeping the previous version as filelog.xml.bak.
                using (FileStream fs = new FileStream(filelogfile, FileMode.Open, FileAccess.Read, FileShare.None))
                {
                    using (StreamReader sr = new StreamReader(fs))
                    {
                        FileslogXml filelogxml = FileslogXml.ReadFromXML(sr);
                        filelogxml.ClientAddNew(newlogdoc);
                        filelogxml.WriteToXML(filelogfileNew);
                    }
                }
                // Runs only after the using blocks have closed filelog.xml, since it replaces that
                // same file.
                File.Replace(filelogfileNew, filelogfile, string.Format("{0}.bak", filelogfile));
            }
            _debugLog.Print("Execute, Export - Экспорт документов. Запись в filelog.xml завершена");
        }

        /// <summary>
        /// Выполняет выгрузку Долгов в файл
        /// </summary>
        /// <param name="exchangeInfo"></param>
        /// <param name="cnn"></param>
        private void ExportDebts(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn)
        {
            // Writes debts.xml under a <registers> root; no indent is passed, so the section
            // starts at column zero.
            _debugLog.Print("Execute, Export - Экспорт Долгов");

            string file = string.Format("{0}\\debts.xml", exchangeInfo.SyncFolderPath);

            // Deleted first because the writer below appends.
            DeleteSharedFile(file);
            using (StreamWriter sw = new StreamWriter(file, true))
            {
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<registers>");

                LoadFromSQLToFile(ExportItemType.Debts, cnn, exchangeInfo, sw, ExportTableType.Debts);
                
                sw.WriteLine("</registers>");
            }
        }

        /// <summary>
        /// Выполняет выгрузку Остатков в файл
        /// </summary>
        /// <param name="exchangeInfo"></param>
        /// <param name="cnn"></param>
        /// <param name="period"> </param>
        private void ExportRests(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn, int period = 30)
        {
            _debugLog.Print("Execute, Export - Экспорт Остатков");

            string file = string.Format("{0}\\rests.xml", exchangeInfo.SyncFolderPath);

            // Deleted first because the writer below appends; without this, each run would add
            // another root to the file.
            DeleteSharedFile(file);
            using (StreamWriter sw = new StreamWriter(file, true))
            {
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<registers>");

                // An empty document table name is passed because the rests procedure receives only
                // filter, date and period; the period comes from the caller.
                LoadFromSQLToFile(ExportItemType.Rests, cnn, exchangeInfo, sw, ExportTableType.Rests, "    ", "", period);

                sw.WriteLine("</registers>");
            }
        }

        #region Import task

        /// <summary>
        /// Проверяет - можно ли начинать импортировать файл
        /// </summary>
        /// <param name="docs"></param>
        /// <returns></returns>
        private static bool CanImport(ImportFile docs)
        {
            // True only when the first order has a docno other than the empty string and at least
            // one item whose first SKUcode is above zero; later orders and items are not checked
            // here.
            bool ret = false;
            if (docs.Preorders.Count > 0 && docs.Preorders[0].docno != string.Empty && docs.Preorders[0].Items.Count > 0 && docs.Preorders[0].Items[0].SKUcode > 0)
            {
                ret = true;
            }
            return ret;
        }

        /// <summary>
        /// Импортирует заказ
        /// </summary>
        /// <param name="exchangeInfo"></param>
        /// <param name="cnn"></param>
        /// <param name="doc"></param>
        /// <param name="spid"></param>
        private void ImportNewDocument(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn, ImportDocument doc, int spid, string filename = "")
        {

            // Items go into a temporary table, a stored procedure builds the document from it, and
            // on success the new document's GUID is stored in doc.outercode for the confirmation
            // file.
            _debugLog.Print("Execute, Import - Импорт документа. Попытка импорта документа.   Заказ №{0} от {1}   товар в количестве {2}:", doc.docno, doc.date, doc.Items.Count);
            // Deleted orders get outercode 'deleted' and no database work;
            // AddImportConfirmationRecords then lists them like saved orders, with that marker as
            // their code.
            if (doc.deleted.ToBool())
            {
                _debugLog.Print("Execute, Import - Импорт документа.   Документ удаленный - пропускаем.");
                doc.outercode = "deleted";
                return;
            }

            string itemsTable = "";
            try
            {
                // Получаем название глобальной таблицы для временной таблицы товаров чека
                using (SqlCommand command = cnn.CreateCommand())
                {
                    // The procedure returns in @Таблица a table name for this spid; the value sent
                    // in is a seed that is replaced on output.
                    command.CommandText = "Глобальная_временная_таблица";
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                    command.Parameters.Add("@Таблица", SqlDbType.VarChar, 50).Value = "Товарооборот";
                    command.Parameters["@Таблица"].Direction = ParameterDirection.InputOutput;
                    command.ExecuteNonQuery();

                    itemsTable = command.Parameters["@Таблица"].Value.ToString();
                }

                if (exchangeInfo.IsAdvancedLogging)
                {
                    _debugLog.Print("Execute, Import - Импорт документа. Cоздаем временную таблицу для товарооборота {0}", itemsTable);
                }

                // Создаем временную таблицу товаров заказа    
                string cmdCreateTempItemTable = string.Format(@"CREATE TABLE {0} (
                                                        [Код товара] int, 
                                                        [Цена шт] dec(19,9),
                                                        [Количество] dec(18,6),
                                                        [Код прайса] int,
                                                        [НДС] dec(19,9)
                                                        )", itemsTable);
                // The table name comes from the procedure and is formatted into the SQL text,
                // while item values go in as parameters.
                cnn.ExecuteNonQuery(cmdCreateTempItemTable);

                foreach (ImportDocItem item in doc.Items)
                {
                    _debugLog.Print("Execute, Import - Импорт документа.   Товар ID {0}  по цене {1} в количестве {2}", item.SKUcode, item.price, item.quantity);
                    string cmdItemInsert = string.Format(@"INSERT INTO {0} (  
                                                        [Код товара],
                                                        [Цена шт],
                                                        [Количество],
                                                        [Код прайса],
                                                        [НДС]
                                                        )
                                                    VALUES (@skuCode,@price,@quantity,@pricetypecode,@VATRate)", itemsTable);

                    SqlParameter[] cmdParameters = new[] { 
                                                    new SqlParameter("@skuCode", item.SKUcode),
                                                    new SqlParameter("@price", item.price.ToDouble()),
                                                    new SqlParameter("@quantity", item.quantity.ToDouble()),
                                                    new SqlParameter("@pricetypecode", item.pricetypecode),
                                                    new SqlParameter("@VATRate", item.VATRate.ToDouble())
                                                };
                    cnn.ExecuteNonQuery(cmdItemInsert, cmdParameters);

                }
                if (exchangeInfo.IsAdvancedLogging)
                {
                    _debugLog.Print("Execute, Import - Импорт документа. Товар записан во временную таблицу");
                }


            }
            catch (Exception e)
            {
                // Any failure while preparing the items ends this order with no document created;
                // outercode stays unset, so no confirmation is written for it.
                WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка импорта заказа №{1} от {2} (ID {3})  : [{4}] {5}", filename, doc.docno, doc.date, doc.innercode, e.GetType(), e.Message));
                _debugLog.Print("Execute, Import - Импорт документа. Ошибка записи временной таблицы товаров заказа. Exception {0}.", e);
                return;
            }

            // Guards the procedure call against an empty table name.
            if(String.IsNullOrEmpty(itemsTable))
            {
                _debugLog.Print("Execute, Import - Импорт документа. Временная таблица товаров заказа не создана.");
                return;
            }

            int docid = 0;
            using (SqlCommand command = cnn.CreateCommand())
            {
                try
                {
                   if (exchangeInfo.IsAdvancedLogging)
                   {
                      _debugLog.Print("Execute, Import - Импорт документа. Запуск процедуры импорта документа");
                   }
                   // Return codes: a positive value is the new document id. -1, -3 and any other
                   // negative value are logged and written to the error file, -2 is only logged as
                   // a warning, and 0 produces no message.
                   command.CommandText = "Chicago_Импорт_документа";
                   command.CommandType = CommandType.StoredProcedure;
                   command.CommandTimeout = 3000; // 3000 sec

                   command.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                   command.Parameters.Add("@Код_импортного_документа", SqlDbType.VarChar, 32).Value = doc.innercode;
                   command.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
                   
                   command.Parameters.Add("@Номер_документа", SqlDbType.VarChar, 50).Value = doc.docno;
                   command.Parameters.Add("@Дата", SqlDbType.DateTime).Value = doc.date.ToDateTime();
                   command.Parameters.Add("@Код_фирмы", SqlDbType.Int).Value = doc.firmcode;
                   command.Parameters.Add("@Код_партнера", SqlDbType.Int).Value = doc.buypointcode;
                   command.Parameters.Add("@Код_склада", SqlDbType.Int).Value = doc.storecode;
                   command.Parameters.Add("@Строковый_Код_торгового_агента", SqlDbType.VarChar, 32).Value = doc.employeecode;
                   command.Parameters.Add("@Примечание_к_документу", SqlDbType.VarChar, 512).Value = doc.comment;
                   command.Parameters.Add("@Код_партнера_по_оплате", SqlDbType.Int).Value = doc.buyercode;
                   command.Parameters.Add("@Дата_доставки", SqlDbType.DateTime).Value = doc.deliverydate.ToDateTime();
                   command.Parameters.Add("@Код_валюты", SqlDbType.Int).Value = doc.currencycode;
                   command.Parameters.Add("@НДС_включен", SqlDbType.Bit).Value = doc.includevat.ToBool();
                   command.Parameters.Add("@Дата_и_время_создания", SqlDbType.DateTime).Value = doc.crdate.ToDateTime();
                   command.Parameters.Add("@latitude", SqlDbType.Decimal).Value = doc.latitude.ToDouble();
                   command.Parameters.Add("@longitude", SqlDbType.Decimal).Value = doc.longitude.ToDouble();
                   command.Parameters.Add("@ТаблицаТоварооборот", SqlDbType.VarChar, 300).Value = itemsTable;
                   command.Parameters.Add("@Фамилия_торгового_агента", SqlDbType.VarChar, 32).Value = doc.employeelastname;
                   command.Parameters.Add("@Имя_торгового_агента", SqlDbType.VarChar, 32).Value = doc.employeefirstname;
                   command.Parameters.Add("@Отчество_торгового_агента", SqlDbType.VarChar, 32).Value = doc.employeemiddlename;
                   command.Parameters.Add("return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

                   command.ExecuteNonQuery();

                   // docid stays 0 if the call throws, so the GUID lookup below is skipped.
                   docid = (int)command.Parameters["return"].Value;
                   if (docid == -1)
                   {
                      _debugLog.Print("Execute, Import - Импорт документа. Exception {0}. Ошибка импорта",command.Parameters["@Сообщение"].Value);
                      WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка импорта заказа №{1} от {2} (ID {3})  : {4}", filename, doc.docno, doc.date, doc.innercode, command.Parameters["@Сообщение"].Value));                    
                   }
                   else if (docid == -2)
                   {
                      _debugLog.Print("Execute, Import - Импорт документа.   Warning {0}", command.Parameters["@Сообщение"].Value);
                   }
                   else if (docid == -3)
                   {
                      _debugLog.Print("Execute, Import - Импорт документа.   Warning {0}", command.Parameters["@Сообщение"].Value);
                      WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка импорта заказа №{1} от {2} (ID {3})  : {4}", filename, doc.docno, doc.date, doc.innercode, command.Parameters["@Сообщение"].Value));
                   }
                   else if (docid < 0)
                   {
                      _debugLog.Print("Execute, Import - Импорт документа. Exception {0}. Ошибка импорта [{1}]", command.Parameters["@Сообщение"].Value, docid);
                      WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка импорта заказа №{1} от {2} (ID {3})  : {4}", filename, doc.docno, doc.date, doc.innercode, command.Parameters["@Сообщение"].Value));
                   }
                }
                catch (Exception e)
                {
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка импорта заказа №{1} от {2} (ID {3})  : [{4}] {5}", filename, doc.docno, doc.date, doc.innercode, e.GetType(), e.Message));
                    _debugLog.Print("Execute, Import - Импорт документа. Exception {0}.", e);
                }
            }
            _debugLog.Print("Execute, Import - Импорт документа. Документ {0} {1}; id={2}.", doc.docno, (docid > 0) ? "записан" : "не записан", docid);

            #region присвоение кода документа

            // Only a positive id leads to the GUID lookup; the text read into outercode is what
            // marks the order as confirmed.
            if (docid >= 1)
            {
                try
                {
                    if (exchangeInfo.IsAdvancedLogging)
                    {
                        _debugLog.Print("Execute, Import - Импорт документа. Получение GUID для созданного документа");
                    }

                    using (SqlCommand command = cnn.CreateCommand())
                    {
                        // The output parameter receives the GUID as up to 36 characters. If no row
                        // matches, its value is DBNull, ToString gives an empty string, and no
                        // confirmation is written for the order.
                        command.CommandText = "SELECT @param2=[GUID] FROM Документы (NOLOCK) WHERE [Код документа]=@param1";
                        command.CommandType = CommandType.Text;

                        command.Parameters.Add("@param1", SqlDbType.Int).Value = docid;
                        command.Parameters.Add("@param2", SqlDbType.VarChar, 36).Direction = ParameterDirection.Output;
                        command.ExecuteNonQuery();
                        doc.outercode = command.Parameters["@param2"].Value.ToString();
                    }
                }
                catch (Exception e)
                {
                    // A failure here leaves outercode empty, so the order exists in the database
                    // but gets no confirmation entry.
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Файл {0}. Ошибка присвоения кода заказу №{1} от {2} (ID {3})  : [{4}] {5}", filename, doc.docno, doc.date, doc.innercode, e.GetType(), e.Message));
                    _debugLog.Print("Execute, Import - Импорт документа. Присвоение кода. Exception {0}.", e);
                }

                if (exchangeInfo.IsAdvancedLogging)
                {
                    _debugLog.Print("Execute, Import - Импорт документа. GUID созданного документа ={0}", doc.outercode);
                }
            }

            #endregion
        }

        private void AddImportConfirmationRecords(ChicagoExchangeInfo exchangeInfo, ImportFile docs)
        {
            // Writes a file pairing innercode with outercode for each order that received an
            // outercode, then registers that file in confirmationslog.xml.
            _debugLog.Print("Execute, Import - Импорт заказов. Запись подтверждений.");

            int count = 0;
            foreach (ImportDocument doc in docs.Preorders)
            {
                if (!string.IsNullOrEmpty(doc.outercode))
                    count++;
            }

            if (count == 0)
            {
                _debugLog.Print("Execute, Import - Импорт заказов. в confirmationslog ничего не записано");
                return;
            }

            string dirPath = string.Format("{0}\\confirmation", exchangeInfo.SyncFolderPath);
            string filename = string.Format("confirmation{0}", DateTime.Now.ToString("yyyyMMddHHmmss"));
            string path = string.Format(@"{0}\{1}.xml", dirPath, filename);

            if (!Directory.Exists(dirPath))
            {
                Directory.CreateDirectory(dirPath);
            }

            // The name has one-second resolution; if it is taken, waiting half a second and
            // rebuilding the name repeats until the clock reaches a second whose name is free.
            while (File.Exists(path))
            {
                Thread.Sleep(500);
                filename = string.Format("confirmation{0}", DateTime.Now.ToString("yyyyMMddHHmmss"));
                path = string.Format(@"{0}\{1}.xml", dirPath, filename);
            }

            _debugLog.Print("Execute, Import - Импорт заказов. Запись в {0}.xml", filename);

            #region Создаем файл подтерждений документов

            // The root <confirmations> element wraps a second <confirmations> element, which holds
            // one <doc> per confirmed order.
            using (StreamWriter sw = new StreamWriter(path, true))
            {
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<confirmations>");
                sw.WriteLine("    <confirmations>");
                foreach (ImportDocument doc in docs.Preorders)
                {
                    if (string.IsNullOrEmpty(doc.outercode))
                        continue;

                    sw.WriteLine("        <doc>");
                    sw.WriteLine("            <chicagocode>{0}</chicagocode>", doc.innercode);
                    sw.WriteLine("            <outercode>{0}</outercode>", doc.outercode);
                    sw.WriteLine("        </doc>");
                }
                sw.WriteLine("    </confirmations>");
                sw.WriteLine("</confirmations>");
            }

            #endregion

            #region Добавление записи о создании import файла

            // The log entry uses the name without .xml and Status false, like the filelog entries
            // for documents files.
            LogPreorder newlogdoc = new LogPreorder { ElementName = filename, Status = false };
            _debugLog.Print("Execute, Import - Импорт заказов. Запись в confirmationslog.xml");
            string filelogfile = string.Format("{0}\\confirmationslog.xml", exchangeInfo.SyncFolderPath);
            string filelogfileNew = string.Format("{0}.new", filelogfile);
            if (!File.Exists(filelogfile))
            {
                _debugLog.Print("Execute, Import - Импорт заказов. Создаем новый файл confirmationslog.xml");
                ConfirmationslogXml filelogxml = new ConfirmationslogXml();

                filelogxml.ClientAddNew(newlogdoc);
                filelogxml.WriteToXML(filelogfile);
            }
            else
            {
                // Same read, write-to-.new and File.Replace sequence as in AddFilelogRecord,
                // keeping a .bak copy of the previous log.
                using (FileStream fs = new FileStream(filelogfile, FileMode.Open, FileAccess.Read, FileShare.None))
                {
                    using (StreamReader sr = new StreamReader(fs))
                    {
                        ConfirmationslogXml filelogxml = ConfirmationslogXml.ReadFromXML(sr);
                        filelogxml.ClientAddNew(newlogdoc);
                        filelogxml.WriteToXML(filelogfileNew);
                    }
                }
                File.Replace(filelogfileNew, filelogfile, string.Format("{0}.bak", filelogfile));
            }
            _debugLog.Print("Execute, Import - Импорт заказов. Запись в confirmationslog.xml завершена");

            #endregion
        }

        #endregion

        private void WriteToBaseErrorLog(ChicagoExchangeInfo exchangeInfo, string message)
        {
            // Appends one line to a file per local day, named Ошибки plus yyyyMMdd, in the !Ошибки
            // subfolder, which is created on first use. Exceptions here are not caught and pass to
            // the caller.
            string logDir = string.Format(@"{0}/{1}", exchangeInfo.SyncFolderPath, "!Ошибки");
            string filepath = string.Format(@"{0}/Ошибки{1}.txt", logDir, DateTime.Now.ToString("yyyyMMdd"));
            if (!Directory.Exists(logDir))
            {
                Directory.CreateDirectory(logDir);
            }
            using (StreamWriter sw = new StreamWriter(filepath, true))
            {
                sw.WriteLine(message);
            }
        }

        /// <summary>
        /// создает Excel-файлы для сверки
        /// </summary>
        /// <param name="exchangeInfo"></param>
        /// <param name="cnn"></param>
        private void CreateReportFiles(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn)
        {
            _debugLog.Print("Execute, Export - Создание Excel-файлов отчетов для сверки");
            // Both reports are named with the day as dd-MM-yyyy, so a second run on the same day
            // deletes and rebuilds them.
            string syncDir = Path.Combine(exchangeInfo.SyncFolderPath, @"Отчеты_для_сверки");
            if (!Directory.Exists(syncDir))
            {
                Directory.CreateDirectory(syncDir);
            }

            string filePath = string.Format(@"{0}\Состояние_складов_на_{1}.xls", syncDir, DateTime.Now.ToString("dd-MM-yyyy"));
            // If the rests report throws, the debts report is not attempted, since the exception
            // propagates to ExportFull.
            ExportRestsToExcel(exchangeInfo, cnn, filePath);

            filePath = string.Format(@"{0}\Долги_партнеров_по_документам_на_{1}.xls", syncDir, DateTime.Now.ToString("dd-MM-yyyy"));
            ExportDebtsToExcel(exchangeInfo, cnn, filePath);
        }

        private void ExportRestsToExcel(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn, string filePath)
        {
            _debugLog.Print("Execute, Export - Файл '{0}'", filePath);
            // The old file is deleted before the data is checked, so an empty report leaves no
            // file for the day.
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
            ExportTable restsReport = new ExportTable(ExportTableType.RestsReport, cnn, exchangeInfo.FormFilter);
            if (restsReport.Items.Count < 1)
            {
                return;
            }

            // Disposed by the using block, and also in the catch before the exception is rethrown
            // to the caller.
            using (ExcelApplication exelApp = new ExcelApplication(true))
            {
                try
                {
                    Workbook xlsWorkBook = exelApp.Workbooks.Add();
                    Worksheet xlsWorkSheet = xlsWorkBook.Worksheets.GetWorksheet(1);
                    using (Range titleRange = xlsWorkSheet.GetRange("A1"))
                    {
                        titleRange.Value = string.Format("Состояние складов на {0}", DateTime.Now.ToString("dd.MM.yyyy"));
                    }
                    xlsWorkSheet.GetRange("A1").ColumnWidth = 17.0D;
                    xlsWorkSheet.GetRange("B1").ColumnWidth = 62.0D;
                    xlsWorkSheet.GetRange("C1").ColumnWidth = 12.0D;

                    int firstRow = 3; //строка в которой начинается список товаров                
                    // Title in A1, header in row 3, data from row 4. With 5 items lastRow is 8,
                    // the data fills rows 4 to 8, and the total goes in row 9.
                    int lastRow = firstRow + restsReport.Items.Count; //строка в которой заканчивается список товаров
                    // Borders cover the header and the data, from A3 to C at lastRow.
                    using (Range bordersRange = xlsWorkSheet.GetRange(string.Format("A{0}:C{1}", firstRow,  lastRow)))
                    {
                        bordersRange.SetBorders();
                    }
                    xlsWorkSheet.GetRange(string.Format("A{0}", firstRow)).Value = "Склад";
                    xlsWorkSheet.GetRange(string.Format("B{0}", firstRow)).Value = "Товар";
                    xlsWorkSheet.GetRange(string.Format("C{0}", firstRow)).Value = "Количество";
                    using (Range headerRange = xlsWorkSheet.GetRange(string.Format("A{0}:C{0}", firstRow)))
                    {
                        headerRange.Font.Bold = true;
                        headerRange.HorizontalAlignment = XlHorisontalAlignment.xlCenter;
                    }

                    firstRow++;
                    // Consecutive rows with the same store code form a group; the store name is
                    // written once, in the group's first row, and the group's column A cells are
                    // merged.
                    string lastStore = "";
                    int groupFirstRow = firstRow;
                    for (int i = 0; i < restsReport.Items.Count; i++)
                    {
                        ExportItem item = restsReport.Items[i];
                        int currentRow = firstRow + i;
                        string newCode = item.GetColumn("Код склада").Value;
                        // When the code changes, the previous group, rows groupFirstRow to
                        // currentRow-1, is merged if it spans at least two rows. Example: with
                        // groups starting at rows 4 and 7, A4:A6 is merged when row 7 arrives.
                        if (newCode != lastStore)
                        {
                            lastStore = newCode;
                            xlsWorkSheet.GetRange(string.Format("A{0}", currentRow)).Value = 
                                item.GetColumn("Наименование склада").Value;

                            // On the first data row currentRow equals groupFirstRow, so nothing is
                            // merged.
                            if (lastStore != "" && currentRow - groupFirstRow > 1)
                            {
                                xlsWorkSheet.GetRange(string.Format("A{0}:A{1}",
                                    groupFirstRow, (currentRow - 1))).SetMerge(XlHorisontalAlignment.xlGeneral, XlVerticalAlignment.xlCenter);
                            }

                            groupFirstRow = currentRow;
                        }

                        xlsWorkSheet.GetRange(string.Format("B{0}", currentRow)).Value = item.GetColumn("Наименование товара").Value;
                        xlsWorkSheet.GetRange(string.Format("C{0}", currentRow)).Value = item.GetColumn("Количество").Value;
                    }

                    // The last group runs to lastRow and is merged when lastRow exceeds
                    // groupFirstRow by more than one. Example: a group starting at row 6 with
                    // lastRow 8 merges A6:A8.
                    if (lastRow - groupFirstRow > 1)
                    {
                        xlsWorkSheet.GetRange(string.Format("A{0}:A{1}",
                            groupFirstRow, lastRow)).SetMerge(XlHorisontalAlignment.xlGeneral, XlVerticalAlignment.xlCenter);
                    }

                    using (Range totalRange = xlsWorkSheet.GetRange(string.Format("C{0}", lastRow + 1)))
                    {
                        totalRange.FormulaCulture = new CultureInfo("en-Us");
                        // Sums column C over the data rows, e.g. =SUM(C4:C8) for five items; the
                        // culture is set before the formula text is assigned.
                        totalRange.Formula = string.Format("=SUM(C{0}:C{1})", firstRow, lastRow);
                        totalRange.Font.Bold = true;
                    }

                    try
                    {
                        // A COMException from this property is ignored so that saving still goes
                        // ahead.
                        xlsWorkBook.CheckCompatibility = false;
                    }
                    catch (COMException)
                    {
                    }

                    // SaveCopyAs writes the workbook to filePath; Saved is then set to true so the
                    // open workbook is flagged as having no unsaved changes.
                    xlsWorkBook.SaveCopyAs(filePath);
                    xlsWorkBook.Saved = true;
                }
                catch (Exception)
                {
                    exelApp.Dispose();
                    throw;
                }                
            }

        }

        private void ExportDebtsToExcel(ChicagoExchangeInfo exchangeInfo, SqlConnection cnn, string filePath)
        {
            // Same scheme as the rests report, loading the DebtsReport table into seven columns
            // with no grouping.
            _debugLog.Print("Execute, Export - Файл '{0}'", filePath);
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }

            ExportTable restsReport = new ExportTable(ExportTableType.DebtsReport, cnn, exchangeInfo.FormFilter);
            if (restsReport.Items.Count < 1)
            {
                return;
            }
            using (ExcelApplication exelApp = new ExcelApplication(true))            
            {
                try
                {
                    Workbook xlsWorkBook = exelApp.Workbooks.Add();
                    Worksheet xlsWorkSheet = xlsWorkBook.Worksheets.GetWorksheet(1);

                    using (Range titleRange = xlsWorkSheet.GetRange("A1"))
                    {
                        titleRange.Value = string.Format("Долги партнеров по документам на {0}", DateTime.Now.ToString("dd.MM.yyyy"));
                    }

                    int firstRow = 3; //строка в которой начинается список товаров                
                    // With 3 items lastRow is 6, the data fills rows 4 to 6, and the debt total is
                    // written to D7.
                    int lastRow = firstRow + restsReport.Items.Count; //строка в которой заканчивается список товаров
                    using (Range bordersRange = xlsWorkSheet.GetRange(string.Format("A{0}:G{1}", firstRow, lastRow)))
                    {
                        bordersRange.SetBorders();
                    }
                    xlsWorkSheet.GetRange(string.Format("A{0}", firstRow)).Value = "Плательщик";
                    xlsWorkSheet.GetRange(string.Format("B{0}", firstRow)).Value = "Партнер";
                    xlsWorkSheet.GetRange(string.Format("C{0}", firstRow)).Value = "Фирма";
                    xlsWorkSheet.GetRange(string.Format("D{0}", firstRow)).Value = "Долг";
                    xlsWorkSheet.GetRange(string.Format("E{0}", firstRow)).Value = "Валюта";
                    xlsWorkSheet.GetRange(string.Format("F{0}", firstRow)).Value = "Номер документа";
                    xlsWorkSheet.GetRange(string.Format("G{0}", firstRow)).Value = "GUID";

                    xlsWorkSheet.GetRange("A1").ColumnWidth = 35.0D;
                    xlsWorkSheet.GetRange("B1").ColumnWidth = 40.0D;
                    xlsWorkSheet.GetRange("C1").ColumnWidth = 20.0D;
                    xlsWorkSheet.GetRange("D1").ColumnWidth = 12.0D;
                    xlsWorkSheet.GetRange("E1").ColumnWidth = 7.0D;
                    xlsWorkSheet.GetRange("F1").ColumnWidth = 11.0D;
                    xlsWorkSheet.GetRange("G1").ColumnWidth = 39.0D;
                    // Only the header cell of column F wraps its text.
                    xlsWorkSheet.GetRange(string.Format("F{0}", firstRow)).WrapText = true;

                    using (Range headerRange = xlsWorkSheet.GetRange(string.Format("A{0}:G{0}", firstRow)))
                    {
                        headerRange.Font.Bold = true;
                        headerRange.HorizontalAlignment = XlHorisontalAlignment.xlCenter;
                    }

                    firstRow++;
                    for (int i = 0; i < restsReport.Items.Count; i++)
                    {
                        ExportItem item = restsReport.Items[i];
                        int currentRow = firstRow + i;

                        xlsWorkSheet.GetRange(string.Format("A{0}", currentRow)).Value = item.GetColumn("Плательщик").Value;
                        xlsWorkSheet.GetRange(string.Format("B{0}", currentRow)).Value = item.GetColumn("Партнер").Value;
                        xlsWorkSheet.GetRange(string.Format("C{0}", currentRow)).Value = item.GetColumn("Фирма").Value;
                        xlsWorkSheet.GetRange(string.Format("D{0}", currentRow)).Value = item.GetColumn("Долг").Value;
                        xlsWorkSheet.GetRange(string.Format("E{0}", currentRow)).Value = item.GetColumn("Валюта").Value;
                        xlsWorkSheet.GetRange(string.Format("F{0}", currentRow)).Value = item.GetColumn("Номер документа").Value;
                        xlsWorkSheet.GetRange(string.Format("G{0}", currentRow)).Value = item.GetColumn("GUID").Value;
                    }

                    using (Range totalRange = xlsWorkSheet.GetRange(string.Format("D{0}", lastRow + 1)))
                    {
                        totalRange.FormulaCulture = new CultureInfo("en-Us");
                        // Sums the debt column over the data rows only; the header in row 3 is
                        // outside the range.
                        totalRange.Formula = string.Format("=SUM(D{0}:D{1})", firstRow, lastRow);
                        totalRange.Font.Bold = true;
                    }

                    try
                    {
                        xlsWorkBook.CheckCompatibility = false;
                    }
                    catch (COMException)
                    {
                    }
                    xlsWorkBook.SaveCopyAs(filePath);
                    xlsWorkBook.Saved = true;
                }
                catch (Exception)
                {
                    exelApp.Dispose();
                    throw;
                }
            }
        }

        public int RemoveOldFiles(string directory, int daysBeforeExpiration = 7, string pattern = "*")
        {
            // A missing folder counts as zero files deleted.
            if (!Directory.Exists(directory))
            {
                return 0;
            }
            int result = 0;
            foreach (string file in Directory.GetFiles(directory, pattern))
            {
                DateTime fileDT = File.GetLastWriteTime(file);
                // TimeSpan.Days counts whole days and drops the rest, so with 7 a file 7 days 23
                // hours old is kept and one 8 days old is deleted. A File.Delete error is not
                // caught and leaves the method.
                if ((DateTime.Now - fileDT).Days > daysBeforeExpiration)
                {
                    File.Delete(file);
                    result += 1;
                }
            }
            return result;
        }

        public static void DeleteSharedFile(string filePath, int tryCounter = 5)
        {
            if (!File.Exists(filePath)) return;

            // Retries File.Delete at once, with no pause, until it succeeds. The counter is tested
            // before it is decremented, so with the default 5 the checks see 5 down to 0 and then
            // -1: six failures are absorbed and the seventh is rethrown.
            bool success = false;
            while (!success)
            {
                try
                {
                    File.Delete(filePath);
                    success = true;
                }
                catch (Exception)
                {
                    if (tryCounter-- < 0) throw;
                }
            }
        }

        #endregion        
    }
}
