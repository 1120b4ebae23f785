/*
 * Exports accounting data from a SQL Server database into XML files in a sync folder and mails
 * them. It also imports preorders from a remote SMS_Server client into the same database and
 * reports their statuses back. Each entry point opens its own connection and calls
 * GetContractProperties before writing anything, because that call fills _inn and _senderId, which
 * every XML header, the confirmation file and the mail subject read later. Export writers share
 * one pattern: delete the old file, write a fixed header, stream stored procedure rows through
 * LoadFromSQLToFile or an ExportTable, close the tags, and return the path for SmtpSendReports.
 * Import stages each order's items in a working table for a stored procedure and sends back a
 * status and a confirmation only for orders whose status call succeeded. Most errors are caught
 * and logged per step, with short messages also appended to a daily file by WriteToBaseErrorLog.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.LordaDor;
using GaldaTix.Utils.Logging;
using GaldaTix.NorsaLio.Export;
using GaldaTix.NorsaLio.Import;
using GaldaTix.NorsaLio.EedcSms;

namespace GaldaTix.NorsaLio
{
    /// <summary>
    /// Instances keep state between calls: _inn and _senderId persist, so one object reused for
    /// several runs carries the last contract's values until GetContractProperties overwrites them.
    /// </summary>
    public class NorsaLio
    {
        #region Поля и свойства
        /// <summary>
        /// Receives every progress and exception message written by the methods below.
        /// </summary>
        private readonly DebugLog _debugLog;
        /// <summary>
        /// Company tax number read from the contract row. It stays null until GetContractProperties
        /// finds a row; until then headers get empty INN elements, because string formatting prints
        /// null as nothing.
        /// </summary>
        private string _inn;
        /// <summary>
        /// All XML export files are written with this code page, and its WebName goes into each XML
        /// declaration so the declared encoding matches the bytes. The confirmation file and the
        /// error log do not use it.
        /// </summary>
        readonly Encoding _encoding = Encoding.GetEncoding("windows-1251");
        /// <summary>
        /// Partner code of the sending firm, taken from the same contract row as _inn. It appears
        /// in every export header and in the mail subject.
        /// </summary>
        private string _senderId;
        #endregion
        #region Конструкторы

        /// <summary>
        /// Without a log supplied, builds a DebugLog over Log.Null under the name shown, so calls
        /// to _debugLog need no null check.
        /// </summary>
        public NorsaLio()
        {
            _debugLog = new DebugLog("LordaDorJob[noJob]", Log.Null);
        }
        /// <summary>
        /// The log must not be null, since every method calls Print on it without a check.
        /// </summary>
        public NorsaLio(DebugLog debugLog)
        {
            _debugLog = debugLog;
        }
        #endregion





        #region Экспорт
        /// <summary>
        /// Runs the complete export in a fixed order on one connection. The order is: server
        /// session id, contract details, working document list, then reference, price, document,
        /// debt, stock and payment files, and finally one mail with every file produced. The state
        /// string names the step in progress, so the failure log and the error file say where the
        /// run stopped. A failure at any step skips all later steps, including the mail.
        /// </summary>
        public void ExportFull(string baseName, LordaDorInfo exchangeInfo)
        {
            _debugLog.Print("Execute, Export - Начало (версия модуля экспорта - {0})", Assembly.GetExecutingAssembly().GetName().Version);

            // The folder must exist before any StreamWriter below creates files in it;
            // CreateDirectory also creates missing parent folders.
            if (!Directory.Exists(exchangeInfo.SyncFolderPath))
            {
                Directory.CreateDirectory(exchangeInfo.SyncFolderPath);
            }

            var state = "Подключение";
            try
            {
                _debugLog.Print("Execute, Export - Подключение");
                var cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_LordaDor", false);
                cnn.Open();

                try
                {
                    var attachmentFiles = new List<string>();

                    // @@SPID is the server session id of this connection. It is passed to the
                    // preparation procedure, which is why the same open connection object is used
                    // for every later step.
                    state = "1 Получение spid и реквизитов";
                    int spid;
                    using (var cmd = cnn.CreateCommand())
                    {
                        cmd.CommandText = @"SELECT cast(@@SPID as integer)";
                        cmd.CommandTimeout = 3000;
                        spid = (int)cmd.ExecuteScalar();


                    }
                    // Must run before any writer, since it fills _inn and _senderId used in the
                    // headers. It logs its own failures instead of throwing, so the export goes on
                    // even without them.
                    GetContractProperties(cnn, exchangeInfo);

                    state = "2 Подготовка документов для выгрузки";
                    // Returns the name of the working table the procedure filled with documents of
                    // the last DepthOfFullExport days. The reference and price list steps below
                    // receive this table name.
                    var docsForExportTable = PrepareDocumentsForExport(cnn, exchangeInfo, spid, exchangeInfo.DepthOfFullExport);

                    state = "3 Выгрузка Справочников";
                    attachmentFiles.AddRange(ExportReferences(cnn, exchangeInfo, docsForExportTable));

                    state = "4 Выгрузка Прайсов";
                    attachmentFiles.AddRange(ExportPriceLists(exchangeInfo, cnn, docsForExportTable));
                    // Documents are limited to 92 days even when the full depth is longer. With a
                    // depth of 365, references and prices use the 365-day list, but the list is
                    // rebuilt for 92 days before the documents step; with a depth of 60, the first
                    // list serves every step.
                    if (exchangeInfo.DepthOfFullExport > 92)
                    {
                        state = "4.1 Подготавливаем документы для выгрузки за 3 месяца";
                        docsForExportTable = PrepareDocumentsForExport(cnn, exchangeInfo, spid, 92);
                    }

                    state = "5 Выгрузка Документов";
                    attachmentFiles.AddRange(ExportDocuments(cnn, exchangeInfo, docsForExportTable));

                    state = "6 Выгрузка Долгов";
                    // Debts and stock ignore the depth: ExportDebts always asks for a 30-day
                    // period, and stock uses its default of one day.
                    attachmentFiles.Add(ExportDebts(exchangeInfo, cnn));

                    state = "7 Выгрузка Остатков";
                    attachmentFiles.Add(ExportStock(exchangeInfo, cnn));

                    state = "8 Выгрузка Платежей";
                    // Payments, unlike documents, use the whole DepthOfFullExport.
                    attachmentFiles.Add(ExportPayments(exchangeInfo, cnn, exchangeInfo.DepthOfFullExport));

                    state = "9 Выгрузка полученных отчетов на почту";
                    // A file whose query failed inside LoadFromSQLToFile still exists with its
                    // header and closing tags, so it is attached as well.
                    SmtpSendReports(exchangeInfo, attachmentFiles);

                    _debugLog.Print("Execute, Export - Завершение");
                }
                catch (Exception ex) { _debugLog.Print("Execute, Export - Exception [state - {0}] \n{1}", state, ex); WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка во время операции '{0}'", state)); cnn.Close(); return; }
                // Reached only when every step succeeded, since the inner handler closes the
                // connection and returns.
                state = "8 Отключение";
                cnn.Close();


            }
            catch (Exception e)
            {
                // Only failures outside the inner handler arrive here, mainly a connection that
                // cannot be created or opened; any inner exception is logged as well.
                _debugLog.Print("Execute, Export - Exception [state - {0}] \n{1} : {2} \n  {3}",
                    state, e.GetType(), e.Message, e.StackTrace);

                if (e.InnerException != null)
                {
                    _debugLog.Print("Inner Exception: {0} - {1}", e.InnerException.GetType(), e.InnerException.Message);
                }
            }
        }
        /// <summary>
        /// Lighter export of stock and debts only, mailed together. It writes the same fixed
        /// stock.xml path as ExportFull, so a run shortly after another export is skipped.
        /// </summary>
        public void ExportCurentRests(string baseName, LordaDorInfo exchangeInfo)
        {
            _debugLog.Print("Execute, ExportRests - Начало");

            try
            {
                var file = string.Format("{0}/stock.xml", exchangeInfo.SyncFolderPath);
                if (File.Exists(file))
                {
                    var lastWriteTime = File.GetLastWriteTime(file);
                    // For example, if stock.xml was last written at 10:55 and this runs at 11:03,
                    // the 8-minute gap is under 10, so nothing is exported or mailed.
                    if ((DateTime.Now - lastWriteTime).TotalMinutes < 10)
                    {
                        _debugLog.Print("Execute, ExportRests - Файл реестров был сформирован недавно. Экспорт остатков отменен");
                        return;
                    }
                }
                var attachmentFiles = new List<string>();

                _debugLog.Print("Execute, ExportRests - Подключение");
                var cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_LordaDor", false);
                cnn.Open();

                // Contract details must be loaded before the writers put them into the headers.
                GetContractProperties(cnn, exchangeInfo);
                // Stock uses its default period of one day here.
                attachmentFiles.Add(ExportStock(exchangeInfo, cnn));
                attachmentFiles.Add(ExportDebts(exchangeInfo, cnn));
                SmtpSendReports(exchangeInfo, attachmentFiles);

                _debugLog.Print("Execute, ExportRests - Отключение");
                cnn.Close();
                _debugLog.Print("Execute, ExportRests - Завершение");
            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, ExportRests - Exception {0} : {1}",
                    e.GetType(), e.Message);
            }
        }

        /// <summary>
        /// Writes one timestamped document file per type in docTypes, each wrapped in the same
        /// MsgIn envelope as the reference and price files, and returns the paths. documentsCounter
        /// sums the rows of all types for the log.
        /// </summary>
        private IEnumerable<string> ExportDocuments(SqlConnection cnn, LordaDorInfo exchangeInfo, string docsForExportTable)
        {
            _debugLog.Print("Execute, Export - Экспорт документов");
            var attachedFiles = new List<string>();
            // Only shipments are exported; adding a type to this array adds one more file per run.
            var docTypes = new[]{ExportTableType.Отгрузка};

            int documentsCounter = 0;
            foreach (var idocumentType in docTypes)
            {
                // The timestamp to the second gives each run a new file name. Earlier document
                // files stay in the folder until ImportPreorders removes documents*.xml files
                // older than DepthDeleteOldDocs days.
                var exportFilename = string.Format("documents_{0}_{1}", idocumentType, DateTime.Now.ToString("yyyyMMdd_HHmmss"));
                var documentsFilePath = string.Format("{0}\\{1}.xml", exchangeInfo.SyncFolderPath, exportFilename);
                // The writers below open in append mode, so deleting any file already at the path
                // is what makes each one start empty.
                DeleteSharedFile(documentsFilePath);

                using (var documentsFile = new StreamWriter(documentsFilePath, true, _encoding))
                {
                    documentsFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                    documentsFile.WriteLine(@"<MsgIn xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">");
                    documentsFile.WriteLine("  <msgHeader>");
                    documentsFile.WriteLine("    <msgcount>1</msgcount>");
                    documentsFile.WriteLine("    <version>5.0</version>");
                    documentsFile.WriteLine("  </msgHeader>");
                    documentsFile.WriteLine("  <msg>");
                    documentsFile.WriteLine("    <type>new</type>");
                    documentsFile.WriteLine("    <text>");
                    documentsFile.WriteLine("      <header>");
                    documentsFile.WriteLine("        <INN>{0}</INN>", _inn);
                    documentsFile.WriteLine("        <SenderID>{0}</SenderID>", _senderId);
                    documentsFile.WriteLine("      </header>");

                    // LoadDocumentsToStreamWriter returns 0 when loading or printing fails, and
                    // the closing tags below are still written in that case.
                    documentsCounter += LoadDocumentsToStreamWriter(idocumentType, docsForExportTable, cnn, exchangeInfo, documentsFile, "      ");

                    documentsFile.WriteLine("    </text>");
                    documentsFile.WriteLine("  </msg>");
                    documentsFile.WriteLine("</MsgIn>");
                    attachedFiles.Add(documentsFilePath);
                }
            }
            _debugLog.Print("   выгружено записей {0}", documentsCounter);
            return attachedFiles;
        }
        /// <summary>
        /// Writes one reference file each for payers, sale points and warehouses, each with the
        /// MsgIn envelope, and returns their paths. These names carry no timestamp, so each run
        /// replaces the previous run's files.
        /// </summary>
        private IEnumerable<string> ExportReferences(SqlConnection cnn, LordaDorInfo exchangeInfo, string docsForExportTable)
        {
            _debugLog.Print("Execute, Export - Экспорт справочников");
            var attachmentFiles = new List<string>();

            var exportTables = new[] { ExportTableType.Плательщики, ExportTableType.ТорговыеТочки, ExportTableType.Склады };
            foreach (var exportTable in exportTables)
            {
                // The enum name becomes part of the file name, for example referenceСклады.xml for
                // warehouses.
                var refPath = string.Format("{0}\\reference{1}.xml", exchangeInfo.SyncFolderPath, exportTable);
                DeleteSharedFile(refPath);
                using (var refFile = new StreamWriter(refPath, true, _encoding))
                {
                    refFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                    refFile.WriteLine(@"<MsgIn xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">");
                    refFile.WriteLine("  <msgHeader>");
                    refFile.WriteLine("    <msgcount>1</msgcount>");
                    refFile.WriteLine("    <version>5.0</version>");
                    refFile.WriteLine("  </msgHeader>");
                    refFile.WriteLine("  <msg>");
                    refFile.WriteLine("    <type>new</type>");
                    refFile.WriteLine("    <text>");
                    refFile.WriteLine("      <header>");
                    refFile.WriteLine("        <INN>{0}</INN>", _inn);
                    refFile.WriteLine("        <SenderID>{0}</SenderID>", _senderId);
                    refFile.WriteLine("      </header>");

                    // The document list table name goes on to the procedure parameters; the period
                    // keeps the default of 30 days.
                    LoadFromSQLToFile(exportTable, cnn, exchangeInfo, refFile, "    ", docsForExportTable);

                    refFile.WriteLine("    </text>");
                    refFile.WriteLine("  </msg>");
                    refFile.WriteLine("</MsgIn>");
                    attachmentFiles.Add(refPath);
                }
            }
            return attachmentFiles;
        }
        /// <summary>
        /// Writes stock.xml with a dataroot root instead of the MsgIn envelope. period sets how far
        /// back StartDate goes and is also passed to the procedure.
        /// </summary>
        private string ExportStock(LordaDorInfo exchangeInfo, SqlConnection cnn, int period = 1)
        {
            _debugLog.Print("Execute, Export - Экспорт Остатков");
            var refPath = string.Format("{0}\\stock.xml", exchangeInfo.SyncFolderPath);
            DeleteSharedFile(refPath);
            using (var refFile = new StreamWriter(refPath, true, _encoding))
            {
                refFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                refFile.WriteLine("<dataroot>");
                refFile.WriteLine("  <header>");
                refFile.WriteLine("    <InnDistr>{0}</InnDistr>", _inn);
                refFile.WriteLine("    <SenderID>{0}</SenderID>", _senderId);
                // With the default period of 1, a run on the 15th gives StartDate the 14th and
                // EndDate the 15th; both are formatted by ExportUtils.ExtractString.
                refFile.WriteLine("    <StartDate>{0}</StartDate>", ExportUtils.ExtractString(DateTime.Today.AddDays(-period)));
                refFile.WriteLine("    <EndDate>{0}</EndDate>", ExportUtils.ExtractString(DateTime.Today));
                refFile.WriteLine("  </header>");
                // No document list applies to stock, so an empty table name is passed.
                LoadFromSQLToFile(ExportTableType.Остатки, cnn, exchangeInfo, refFile, "  ", "", period);
                refFile.WriteLine("</dataroot>");
            }
            return refPath;
        }
        /// <summary>
        /// Writes debts.xml dated today; its header has a single DebtDate rather than a date range.
        /// </summary>
        private string ExportDebts(LordaDorInfo exchangeInfo, SqlConnection cnn)
        {
            _debugLog.Print("Execute, Export - Экспорт Долгов");
            var debtPath = string.Format("{0}\\debts.xml", exchangeInfo.SyncFolderPath);
            DeleteSharedFile(debtPath);
            using (var debtFile = new StreamWriter(debtPath, true, _encoding))
            {
                debtFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                debtFile.WriteLine("<dataroot>");
                debtFile.WriteLine("  <header>");
                debtFile.WriteLine("    <InnDistr>{0}</InnDistr>", _inn);
                debtFile.WriteLine("    <SenderID>{0}</SenderID>", _senderId);
                debtFile.WriteLine("    <DebtDate>{0}</DebtDate>", ExportUtils.ExtractString(DateTime.Today));
                debtFile.WriteLine("  </header>");
                // The procedure receives a period of 30 days whatever depth the caller uses.
                LoadFromSQLToFile(ExportTableType.Долги, cnn, exchangeInfo, debtFile, "  ", "", 30);
                debtFile.WriteLine("</dataroot>");
            }
            return debtPath;
        }
        /// <summary>
        /// Same layout as stock, with the StartDate to EndDate range driven by period. ExportFull
        /// passes DepthOfFullExport, so with 180 the range starts 180 days before today.
        /// </summary>
        private string ExportPayments(LordaDorInfo exchangeInfo, SqlConnection cnn, int period = 1)
        {
            _debugLog.Print("Execute, Export - Экспорт Платежей");

            var paymentPath = string.Format("{0}\\payments.xml", exchangeInfo.SyncFolderPath);
            DeleteSharedFile(paymentPath);
            using (var paymentFile = new StreamWriter(paymentPath, true, _encoding))
            {
                paymentFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                paymentFile.WriteLine("<dataroot>");
                paymentFile.WriteLine("  <header>");
                paymentFile.WriteLine("    <InnDistr>{0}</InnDistr>", _inn);
                paymentFile.WriteLine("    <SenderID>{0}</SenderID>", _senderId);
                paymentFile.WriteLine("    <StartDate>{0}</StartDate>", ExportUtils.ExtractString(DateTime.Today.AddDays(-period)));
                paymentFile.WriteLine("    <EndDate>{0}</EndDate>", ExportUtils.ExtractString(DateTime.Today));
                paymentFile.WriteLine("  </header>");
                LoadFromSQLToFile(ExportTableType.Платежи, cnn, exchangeInfo, paymentFile, "  ", "", period);
                paymentFile.WriteLine("</dataroot>");
            }
            return paymentPath;
        }
        /// <summary>
        /// Loads all price lists at once through ExportTable, writes one file per list holding that
        /// single item, and returns all the paths.
        /// </summary>
        private IEnumerable<string> ExportPriceLists(LordaDorInfo exchangeInfo, SqlConnection cnn, string docsForExportTable)
        {
            _debugLog.Print("Execute, Export - Экспорт Прайсов");
            var attachmentFiles = new List<string>();
            // Price files declare a fixed range that does not depend on the run date.
            var startdate = new DateTime(2000, 1, 1);
            var enddate = new DateTime(2100, 1, 1);

            // If this constructor throws, the exception leaves the method and ExportFull stops at
            // the price step.
            var priceList = new ExportTable(ExportTableType.Прайсы, cnn, exchangeInfo.FormFilter, exchangeInfo.Contract, docsForExportTable);
            for (var l = 0; l < priceList.Items.Count; l++)
            {
                // The file name comes from the PriceListName column, so each list keeps the same
                // file name across runs and is overwritten on the next run.
                var priceListFileName = string.Format("{0}\\price_{1}.xml", exchangeInfo.SyncFolderPath, priceList.Items[l].GetColumn("PriceListName").Value);
                DeleteSharedFile(priceListFileName);
                using (var priceListFile = new StreamWriter(priceListFileName, true, _encoding))
                {
                    priceListFile.WriteLine(@"<?xml version=""1.0"" encoding=""{0}"" standalone=""no""?>", _encoding.WebName);
                    priceListFile.WriteLine(@"<MsgIn xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">");
                    priceListFile.WriteLine("  <msgHeader>");
                    priceListFile.WriteLine("    <msgcount>1</msgcount>");
                    priceListFile.WriteLine("    <version>5.0</version>");
                    priceListFile.WriteLine("  </msgHeader>");
                    priceListFile.WriteLine("  <msg>");
                    priceListFile.WriteLine("    <type>new</type>");
                    priceListFile.WriteLine("    <text>");
                    priceListFile.WriteLine("      <header>");
                    priceListFile.WriteLine("        <INN>{0}</INN>", _inn);
                    priceListFile.WriteLine("        <SenderID>{0}</SenderID>", _senderId);
                    priceListFile.WriteLine("        <StartDate>{0}</StartDate>", ExportUtils.ExtractString(startdate));
                    priceListFile.WriteLine("        <EndDate>{0}</EndDate>", ExportUtils.ExtractString(enddate));
                    priceListFile.WriteLine("      </header>");


                    // Only item l is written, which is why the header is repeated in every file.
                    priceList.PrintItemToStreamWriter(l, priceListFile, "      ");

                    priceListFile.WriteLine("    </text>");
                    priceListFile.WriteLine("  </msg>");
                    priceListFile.WriteLine("</MsgIn>");
                    attachmentFiles.Add(priceListFileName);
                }
            }

            // The count logged equals the number of price files written.
            _debugLog.Print("   выгружено записей {0}", priceList.Items.Count);
            return attachmentFiles;
        }

        /// <summary>
        /// Generic row writer: builds the procedure name and parameters for the table type, runs
        /// the procedure, and writes each row as an element with one child per column, named after
        /// the column. ItemTag and HeaderTag, when not null, wrap each row in one or two extra
        /// levels. Failures after the type info is built are logged and noted in the error file
        /// rather than thrown, so the caller goes on to close its XML tags.
        /// </summary>
        private void LoadFromSQLToFile(ExportTableType tableType, SqlConnection cnn, LordaDorInfo exchangeInfo, StreamWriter sw, string space = "", string documentsTable = "", int period = 30)
        {
            var tableTypeInfo = new ExportTableTypeInfo(tableType);
            // Only references and stock get an extra log line here; other item types go straight
            // to the query.
            switch (tableTypeInfo.ItemType)
            {
                case ExportItemType.Справочник : _debugLog.Print("Execute, Export - Экспорт справочника '{0}'", tableTypeInfo.ItemTag); break;
                case ExportItemType.Остатки : _debugLog.Print("   Период экспорта остатков: {0}дней", period); break;
            }
            try
            {
                // The period, INN and document table name are all handed over; the table type
                // decides how they become procedure parameters.
                tableTypeInfo.InitProcNameAndParameters(exchangeInfo.FormFilter, exchangeInfo.Contract, period, _inn, documentsTable);
                var cmdText = tableTypeInfo.ProcedureName;
                var parameters = tableTypeInfo.ProcedureParameters;

                using (var rd = MsSqlExtension.ExecuteReader(cnn, CommandType.StoredProcedure, cmdText, parameters))
                {
                    if (rd.HasRows)
                    {
                        var counter = 0;
                        while (rd.Read())
                        {
                            // For example, with ItemTag set and HeaderTag null, each row becomes
                            // an ItemTag element with the columns directly inside; with both null,
                            // the column elements follow one another without any wrapper.
                            if (tableTypeInfo.ItemTag != null)
                            {
                                sw.WriteLine(@"{0}  <{1}>", space, tableTypeInfo.ItemTag);
                            }
                            if (tableTypeInfo.HeaderTag != null)
                            {
                                sw.WriteLine(@"{0}    <{1}>", space, tableTypeInfo.HeaderTag);
                            }

                            for (int i = 0; i < rd.FieldCount; i++)
                            {
                                try
                                {
                                    // A database NULL becomes an empty element such as <Name/>
                                    // rather than being left out, so every row has the same set of
                                    // elements.
                                    if (rd.IsDBNull(i))
                                    {
                                        sw.Write("{0}      <{1}/>", space, rd.GetName(i));
                                    }
                                    else
                                    {
                                        // Values are turned into text by ExportUtils.ExtractString
                                        // and placed inside elements named by the result set's
                                        // column names.
                                        sw.Write("{0}      <{1}>{2}</{1}>", space, rd.GetName(i), ExportUtils.ExtractString(rd, i));
                                    }
                                }
                                    //Обработка случая, когда ом в первых 100-ка строк не находит ни одного строкового значения и устанавливает тип поля в int.
                                catch(Exception e)
                                {
                                    // A failed column is logged with its database type name and
                                    // written as an empty element, so the row stays complete and
                                    // later columns still go out.
                                    _debugLog.Print("Execute, Export - Exception: в поле {0}({1}) справочника <{2}> : {3} - {4}", rd.GetName(i), rd.GetDataTypeName(i), tableTypeInfo.ItemTag, e.GetType(), e.Message);
                                    sw.Write("{0}      <{1}/>", space, rd.GetName(i));
                                }
                                // Each column ends with a bare newline, since Write is used above
                                // instead of WriteLine.
                                sw.Write("\n");
                            }

                            if (tableTypeInfo.HeaderTag != null)
                            {
                                sw.WriteLine(@"{0}    </{1}>", space, tableTypeInfo.HeaderTag);
                            }
                            if (tableTypeInfo.ItemTag != null)
                            {
                                sw.WriteLine(@"{0}  </{1}>", space, tableTypeInfo.ItemTag);
                            }
                            counter++;
                        }
                        // The count is logged only when the result has rows; an empty result logs
                        // nothing.
                        _debugLog.Print("   выгружено записей {0}", counter);
                    }
                    rd.Close();
                }
                // выходные параметры заполняются после закрытия читателя
                if (tableTypeInfo.ItemType == ExportItemType.Справочник && !string.IsNullOrEmpty(tableTypeInfo.ProcedureMessageParameter.Value as string))
                {
                    // A reference type logs any message the procedure returned, whatever the
                    // return value.
                    _debugLog.Print("Execute, Export - Экспорт справочника '{0}' Сообщение: {1}", tableTypeInfo.ItemTag, tableTypeInfo.ProcedureMessageParameter.Value);
                }
                else if ((int)(tableTypeInfo.ProcedureReturnParameter.Value ?? 0) < 0 
                    && !string.IsNullOrEmpty(tableTypeInfo.ProcedureMessageParameter.Value as string))
                {
                    // For other types, the message is logged only with a negative return value; a
                    // null return value counts as 0 and logs nothing.
                    _debugLog.Print("Execute, Export - Экспорт элемента '{0}' Сообщение: {1}", tableTypeInfo.ItemType, tableTypeInfo.ProcedureMessageParameter.Value);
                }
            }
            catch (Exception e)
            {
                // Lines already written stay in the file, so the caller still closes its tags
                // around a partial list.
                _debugLog.Print("Execute, Export - LoadFromSQLToFile - Exception: {0} (Кодфильтра {1}) {2} - {3}\n{4}",
                    tableTypeInfo.ItemTag, exchangeInfo.FormFilter, e.GetType(), e.Message, e.StackTrace);
                if (e.InnerException != null)
                {
                    _debugLog.Print("Inner Exception: {0} - {1}", e.InnerException.GetType(), e.InnerException.Message);
                }
                // The error-file message names a reference by its tag and any other type by its
                // item type.
                WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка при экспорте элемента {0}",
                    tableTypeInfo.ItemType != ExportItemType.Справочник ? tableTypeInfo.ItemType.ToString() : string.Format("справочник {0}", tableTypeInfo.ItemTag)));
            }
        }

        /// <summary>
        /// Loads rows of one document type through ExportTable and prints them at the given indent,
        /// returning how many were printed. Loading and printing failures are logged separately and
        /// both give 0, so ExportDocuments gets a number either way and writes its closing tags.
        /// </summary>
        private int LoadDocumentsToStreamWriter(ExportTableType tableType, string docsForExportTable, SqlConnection cnn, LordaDorInfo exchangeInfo, StreamWriter sw, string space)
        {
            ExportTable documents;
            try
            {
                documents = new ExportTable(tableType, cnn, exchangeInfo.FormFilter, exchangeInfo.Contract, docsForExportTable);
            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, Export - Экспорт документов. Загрузка из базы документов с операцией '{0}':\n\t{1} - {2}.\n{3}", tableType, e.GetType(), e.Message, e.StackTrace);
                documents = null;
            }
              
            if (documents == null)
            {
                return 0;
            }
            #region Печать в файл
            // An empty result writes nothing between the header and the closing tags.
            if (documents.Items.Count > 0)
            {
                try
                {
                    documents.PrintToStreamWriter(sw, space);
                    return documents.Items.Count;
                }
                catch (Exception e)
                {
                    _debugLog.Print("Execute, Export - Экспорт документов. Выгрузка в файл документов с операцией '{0}':\n\t{1} - {2}.\n{3}", documents.TableType, e.GetType(), e.Message, e.StackTrace);
                }
            }
            #endregion
            return 0;
        }
        /// <summary>
        /// Asks the stored procedure to fill a working table with documents of the last period days
        /// for the form filter, and returns the table's name. The session id and a base name go in,
        /// and the procedure replaces the name through the input/output parameter. A non-zero
        /// return value turns the procedure's message into an exception, which ExportFull catches
        /// as a failed step.
        /// </summary>
        private string PrepareDocumentsForExport(SqlConnection cnn, LordaDorInfo exchangeInfo, int spid, int period = 31)
        {
            _debugLog.Print("Execute, Export - Подготовка документов для экспорта. Фильтр: {0}, Период: {1} дней.", exchangeInfo.FormFilter, period);

            string tempTableName;
            using (var cmd = cnn.CreateCommand())
            {
                cmd.CommandText = "ELNOVIK_Документы_Для_Выгрузки";
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandTimeout = 3000;
                cmd.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                cmd.Parameters.Add("@Код_фильтра", SqlDbType.Int).Value = exchangeInfo.FormFilter;
                cmd.Parameters.Add("@Период_дней", SqlDbType.Int).Value = period;
                // Goes in as a base name and comes back as the actual table name, through the
                // direction set below.
                cmd.Parameters.Add("@ТаблицаДокументы", SqlDbType.VarChar, 50).Value = "ТаблицаДокументы";

                cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
                cmd.Parameters.Add("return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

                cmd.Parameters["@ТаблицаДокументы"].Direction = ParameterDirection.InputOutput;
                cmd.Parameters["@Сообщение"].Direction = ParameterDirection.Output;

                cmd.ExecuteNonQuery();

                // A return value of zero is the only success case; any other value, positive or
                // negative, throws.
                if((int)cmd.Parameters["return"].Value == 0)
                {
                    tempTableName = cmd.Parameters["@ТаблицаДокументы"].Value.ToString();
                }
                else
                {
                    throw new Exception(cmd.Parameters["@Сообщение"].Value.ToString());
                }
            }

            _debugLog.Print("Execute, Export - Подготовка документов для экспорта завершена.");
            return tempTableName;
        }
        /// <summary>
        /// Reads the sender's partner code and INN for exchangeInfo.Contract into _senderId and
        /// _inn. Only the first row is used; with no rows, the fields keep whatever they held
        /// before. Failures are logged and noted in the error file but not thrown, so callers
        /// continue with the old values.
        /// </summary>
        private void GetContractProperties(SqlConnection cnn, LordaDorInfo exchangeInfo)
        {
            var pars = new[]
                           {
                               new SqlParameter("@Код_договора", exchangeInfo.Contract),
                               new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) { Direction = ParameterDirection.InputOutput }
                           };
            try
            {
                using (var rd = MsSqlExtension.ExecuteReader(cnn, CommandType.StoredProcedure, "RS_Elnovik_Реквизиты_из_договора", pars))
                {
                    if (rd.HasRows && rd.Read())
                    {
                        _senderId = rd["Партнерский код нашей фирмы"].ToString();
                        _inn = rd["ИНН фирмы"].ToString();

                    }
                    rd.Close();
                }

            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, Export - GetContractProperties - Exception: {0} {1}", e.GetType(), e.Message);
                WriteToBaseErrorLog(exchangeInfo, "Ошибка при получении реквизитов из договора");
            }
        }
        #endregion

        # region Импорт предзаказов

        /// <summary>
        /// Производит импорт всех необработанных заказов,
        /// регистрирует в ЕЭДЦ и фиксирует статус заказа после регистрации в базе данных ЕЭДЦ.
        /// </summary>
        /// <param name="baseName"></param>
        /// <param name="exchangeInfo"></param>
        public void ImportPreorders(string baseName, LordaDorInfo exchangeInfo)
        {
            // Order of work: set up the proxy, service URL and certificate check, verify the
            // login, then fetch the order list and each order's items. Only if there are orders
            // does it open the database, import each order, send each status back, and export a
            // confirmation file for orders whose status was accepted. Old document files are
            // cleaned up at the end.
            _debugLog.Print("Import");
            using (var eedcClient = new SMS_Server())
            {
                if (!string.IsNullOrEmpty(exchangeInfo.ProxyHost))
                {
                    // The proxy password is stored encrypted; a value that fails to decrypt
                    // becomes an empty password rather than an error.
                    eedcClient.Proxy = new WebProxy(exchangeInfo.ProxyHost, exchangeInfo.ProxyPort)
                                           {
                                               Credentials =
                                                   new NetworkCredential(exchangeInfo.ProxyLogin,
                                               SafeDecryptString(exchangeInfo.ProxyPassword))
                                           };
                }

                // The callback is process-wide, so the previous one is kept and put back after the
                // try/catch. While this one is in place, only certificates with no policy errors
                // are accepted.
                var validationRule = ServicePointManager.ServerCertificateValidationCallback;
                ServicePointManager.ServerCertificateValidationCallback =
                    (sender, certificate, chain, errors) => errors == SslPolicyErrors.None;

                string state = "";
                try
                {
                    // An empty URL leaves the address already set in the client.
                    if (!string.IsNullOrEmpty(exchangeInfo.WebServiceUrl))
                    {
                        eedcClient.Url = exchangeInfo.WebServiceUrl;
                    }

                    var login = exchangeInfo.ImportLogin;
                    var password = SafeDecryptString(exchangeInfo.ImportPassword);

                    state = "generating connection string";
                    // Built by the client from the fixed names shown and the decrypted login, then
                    // passed on every later call to the service.
                    string connectionString = eedcClient.ConnectionStringBuilder(
                                    "Lightning2",
                                    "sms_dev",
                                    login,
                                    password);

                    state = "checking login";
                    // A failed check ends the import before any order is requested.
                    if (!ImportConnectionStringCheck(eedcClient, connectionString)) { return; }

                    state = "Getting orders";
                    // One row per order header; with zero rows, neither the database nor the
                    // confirmation step is touched.
                    DataTable ordersTable = eedcClient.QueryOpen_1S(connectionString, "_1S_GET_ORDER_DOCUMENTS_V2");
                    _debugLog.Print("Execute, Import - Найдено документов для импорта : {0}", ordersTable.Rows.Count);
                    if (ordersTable.Rows.Count > 0)
                    {
                        var elnovikOrders = new List<ElnovikPreorder>();

                        //загружаем таблицу товарооборота для каждого заказа
                        state = "Loading orders";
                        // A row that cannot be parsed is logged and left out, so it gets no status
                        // update and no confirmation.
                        foreach (DataRow row in ordersTable.Rows)
                        {
                            try
                            {
                                elnovikOrders.Add(new ElnovikPreorder(row));
                            }
                            catch (Exception e)
                            {
                                _debugLog.PrintException(e, "Ошибка при загрузке заказа из строки {0}.", row);
                            }
                        }

                        foreach (var elnovikOrder in elnovikOrders)
                        {
                            state = string.Format("Getting items for order {0}", elnovikOrder.DocCode);
                            try
                            {
                                // The query name and its parameter are packed into one
                                // pipe-separated string, with the order's ElnovikId as the code. A
                                // failure here marks only this order Ошибка.
                                DataTable orderItemsTable = eedcClient.QueryOpen_1S(connectionString, string.Format("_1S_GET_ORDER_DOCUMENT_ITEMS_VIEW2|@SMS_CODE={0}", elnovikOrder.ElnovikId));
                                elnovikOrder.LoadItemsFromDataTable(orderItemsTable);
                            }
                            catch (Exception e)
                            {
                                _debugLog.PrintException(e, "Ошибка при загрузке товарооборота заказа {0}.", elnovikOrder);
                                elnovikOrder.Status = ElnovikPreorderStatus.Ошибка;
                            }
                        }

                        state = "Creating Database Connection";
                        // The database is opened only when there is at least one order.
                        var cnn = DbUtils.CreateServiceConnection(baseName, "MarketManager_LordaDor", false);
                        cnn.Open();

                        state = "Generating SPID";
                        int spid;
                        using (var cmd = cnn.CreateCommand())
                        {
                            cmd.CommandText = @"SELECT cast(@@SPID as integer)";
                            cmd.CommandTimeout = 3000;
                            // The session id is passed to every ImportNewDocument call, both for
                            // its working table and for the import procedure.
                            spid = (int)cmd.ExecuteScalar();
                        }

                        state = "Получение реквизитов из договора";
                        // Fills _inn and _senderId for the confirmation file written later.
                        GetContractProperties(cnn, exchangeInfo);

                        state = "Importing orders";
                        // Every parsed order goes through ImportNewDocument, including one already
                        // marked Ошибка by an item-loading failure; that method sets the final
                        // status.
                        foreach (var elnovikOrder in elnovikOrders)
                        {
                            ImportNewDocument(exchangeInfo, cnn, elnovikOrder, spid);
                        }

                        var successfulOrders = new List<ElnovikPreorder>();

                        state = "Exporting preorders statuses";
                        foreach (var elnovikOrder in elnovikOrders)
                        {
                            // Ошибка orders and orders still Новый, such as one with no items, get
                            // no status call and no confirmation. A НекорректныйДокумент order, by
                            // contrast, is reported with its DownloadError as the description.
                            if ((elnovikOrder.Status == ElnovikPreorderStatus.Ошибка)
                                || (elnovikOrder.Status == ElnovikPreorderStatus.Новый))
                            {
                                continue;
                            }

                            // The status is sent as its integer enum value, together with the
                            // order code and the description, in one pipe-separated command.
                            var spCommand = string.Format(
                                    "_1S_SET_DOCUMENT_STATUS|3|@SMS_CODE={0}|@NEW_STATUS={1}|@DESCRIPTION={2}",
                                    elnovikOrder.ElnovikId,
                                    (int)elnovikOrder.Status,
                                    elnovikOrder.DownloadError);

                            int resultCode = eedcClient.QueryExec_1S(
                                    connectionString,
                                    spCommand);

                            // Zero means the service accepted the status. -2 is logged as an
                            // internal service error and any other non-zero value without detail;
                            // in both cases the order is left out of the confirmation.
                            if (resultCode == 0)
                            {
                                _debugLog.Print(
                                        "Статус успешно присвоен документу {0} от {1}.",
                                        elnovikOrder.DocCode, elnovikOrder.CreateDate);
                            }
                            else
                            {
                                _debugLog.Print(
                                        "Не удалось проставить статус для документа {0} от {1}:  {2}.",
                                        elnovikOrder.DocCode,
                                        elnovikOrder.CreateDate,
                                        resultCode == -2 ? " : Внутренняя ошибка EEDC" : "");
                                continue;
                            }

                            successfulOrders.Add(elnovikOrder);
                        }
                        state = "Exporting preorders confirmations";
                        // Orders whose status was accepted, including НекорректныйДокумент ones,
                        // go into the confirmation file; an empty list writes nothing.
                        ExportPreordersConfirmations(exchangeInfo, successfulOrders);

                        cnn.Close();
                    }
                }
                catch (Exception e)
                {
                    _debugLog.PrintException(e, "Ошибка на стадии '{0}' импорта", state);
                }

                // Puts back the callback saved before the import.
                ServicePointManager.ServerCertificateValidationCallback = validationRule;
            }

            // Runs after the client is disposed, even when a step above failed and was logged; age
            // is counted in whole days as in RemoveOldFiles.
            var filesDeleted = RemoveOldFiles(exchangeInfo.SyncFolderPath, exchangeInfo.DepthDeleteOldDocs, "documents*.xml");
            if (filesDeleted > 0)
            { _debugLog.Print("Execute, Import - Удалено старых документов: {0}", filesDeleted); }
            _debugLog.Print("Execute, Import - Завершен");
        }

        /// <summary>
        /// Serializes the accepted orders, with the contract's INN and sender code, into one
        /// timestamped orders file and mails it on its own.
        /// </summary>
        private void ExportPreordersConfirmations(LordaDorInfo exchangeInfo, List<ElnovikPreorder> preorders)
        {
            _debugLog.Print("Execute, Import - Экспорт подтверждений заказов");
            if (preorders.Count == 0)
            {
                return;
            }

            var exportFilename = string.Format("orders_{0}", DateTime.Now.ToString("yyyyMMdd_HHmmss"));
            var documentsFilePath = string.Format("{0}\\{1}.xml", exchangeInfo.SyncFolderPath, exportFilename);
            DeleteSharedFile(documentsFilePath);

            // XmlSerializer writes this file as UTF-8 by default, not in the windows-1251 code
            // page of the export files.
            var serializer = new XmlSerializer(typeof(ElnovikPreordersConfirmation));

            using (FileStream fs = File.Create(documentsFilePath))
            {
                serializer.Serialize(fs, new ElnovikPreordersConfirmation(preorders, _inn, _senderId));
            }

            // The mail goes out only if a recipient address is configured.
            SmtpSendReports(exchangeInfo, new[] { documentsFilePath });
            _debugLog.Print("   выгружено записей {0}", preorders.Count);
        }
        
        /// <summary>
        /// Imports one preorder: gets a working table name for this session, creates the table,
        /// inserts every item, and runs the import procedure with the order header and that table
        /// name. The procedure's return value decides the outcome. A positive value is the new
        /// document's id and leads to reading its GUID, number and comment back into doc with
        /// status ПереданоВКис. -1 gives Ошибка, -3 gives НекорректныйДокумент with the message
        /// kept in DownloadError, and zero or other negatives leave the status as it was.
        /// </summary>
        private void ImportNewDocument(LordaDorInfo exchangeInfo, SqlConnection cnn, ElnovikPreorder doc, int spid)
        {
            _debugLog.Print("Импорт документа.");

            _debugLog.Print("Импорт документа. Попытка импорта документа.   Заказ №{0} на {1} (создан{2})    товар в количестве {3}:",
                doc.DocCode, doc.ShipmentDate, doc.CreateDate, doc.Items.Count);

            // An order with no items is skipped without a status change, so if it is still Новый
            // the caller sends no status for it.
            if (doc.Items.Count < 1)
            {
                _debugLog.Print("Импорт документа. Импорт документа завершился неудачно: В документе отсутствует товар.");
                return;
            }



            #region Создание временной таблицы
            string tempTableName;
            using (var cmd = cnn.CreateCommand())
            {
                // The procedure returns the real table name through the InputOutput parameter,
                // starting from the base name Товарооборот.
                cmd.CommandText = @"Глобальная_временная_таблица";
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                cmd.Parameters.Add("@Таблица", SqlDbType.VarChar, 50).Value = "Товарооборот";
                cmd.Parameters["@Таблица"].Direction = ParameterDirection.InputOutput;
                cmd.ExecuteNonQuery();
                tempTableName = cmd.Parameters["@Таблица"].Value.ToString();
            }
            #endregion

            #region Создание табличного параметра
            // The table name is placed in the statement text because a name cannot be a SQL
            // parameter; the four columns match the values inserted below.
            var createCommand =
                String.Format(
                    "CREATE TABLE {0} (" +
                    "  [Артикул] varchar(32)," +
                    "  [Цена шт] dec(19,9)," +
                    "  [Количество] int," +
                    "  [Код прайса] int)", tempTableName);
            MsSqlExtension.ExecuteNonQuery(cnn, createCommand);
            #endregion

            #region Заполнение временной таблицы
            foreach (var item in doc.Items)
            {
                _debugLog.Print("Импорт документа.     Товар ID={0} [{1}]{2} по цене {3} в количестве {4}",
                    item.ElnovikId, item.Article, item.Name, item.Price, item.Quantity);

                // A non-numeric price list code marks the whole order Ошибка and skips only this
                // item; the remaining items still go in.
                int priceListId;
                if (!Int32.TryParse(item.PriceListID, out priceListId))
                {
                    doc.Status = ElnovikPreorderStatus.Ошибка;
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка импорта товарооборота для заказа №{0} от {1} (ID {2}) : Неверный код прайс-листа : '{3}'", 
                        doc.DocCode, doc.CreateDate, doc.ElnovikId, item.PriceListID));
                    _debugLog.Print("Импорт документа. Пропускаем документ. Неверный код прайса : {0}", item.PriceListID);
                    continue;
                }

                var insertCommand =
                    String.Format(
                        "INSERT INTO {0} (" +
                        "   [Артикул]," +
                        "  [Цена шт]," +
                        "  [Количество]," +
                        "  [Код прайса])" +
                        "  VALUES (@article,@price,@quantity,@priceListId)",
                        tempTableName);
                // Item values are sent as parameters; only the table name is part of the statement
                // text.
                var insertParameters = new[]
                    {
                        new SqlParameter("@article", item.Article),
                        new SqlParameter("@price", item.Price),
                        new SqlParameter("@quantity", item.Quantity),
                        new SqlParameter("@priceListId", priceListId)
                    };

                // An insert failure also marks the order Ошибка, but the loop continues and the
                // import procedure below still runs.
                try
                {
                    MsSqlExtension.ExecuteNonQuery(cnn, insertCommand, insertParameters);
                }
                catch (Exception e)
                {
                    doc.Status = ElnovikPreorderStatus.Ошибка;
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка импорта товарооборота для заказа №{0} от {1} (ID {2}) : {3} {4}",
                        doc.DocCode, doc.CreateDate, doc.ElnovikId, e.GetType(), e.Message));
                    _debugLog.PrintException(e, "Импорт документа.");
                }
            }
            #endregion

            // Stays 0 if the import procedure throws, which stops the method before the read-back
            // step.
            int resultCode = 0;

            #region Собственно опеределение импорта
            using (var cmd = cnn.CreateCommand())
            {
                try
                {
                    cmd.CommandText = @"Elnovik_Импорт_документа";
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.CommandTimeout = 3000;
                    cmd.Parameters.Add("@spid", SqlDbType.Int).Value = spid;
                    cmd.Parameters.Add("@Код_импортного_документа", SqlDbType.VarChar, 32).Value = doc.ElnovikId;
                    // Filled by the procedure and read below for the -1 and -3 results.
                    cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
                    cmd.Parameters.Add("@Номер_документа", SqlDbType.VarChar, 50).Value = doc.DocCode;
                    cmd.Parameters.Add("@Дата", SqlDbType.DateTime).Value = doc.CreateDate;
                    cmd.Parameters.Add("@Код_партнера", SqlDbType.Int).Value = doc.SalePointId;
                    // Optional order fields that are null are sent as DBNull.Value, so the
                    // procedure receives SQL NULL.
                    cmd.Parameters.Add("@Примечание_к_документу", SqlDbType.VarChar, 512).Value = (object)doc.Comment ?? DBNull.Value;
                    cmd.Parameters.Add("@Дата_доставки", SqlDbType.DateTime).Value = (object)doc.ShipmentDate ?? DBNull.Value;
                    cmd.Parameters.Add("@ТаблицаТоварооборот", SqlDbType.VarChar, 300).Value = tempTableName;
                    cmd.Parameters.Add("@Фамилия_торгового_агента", SqlDbType.VarChar, 32).Value = (object)doc.EmployeeLastName ?? DBNull.Value;
                    cmd.Parameters.Add("@Имя_торгового_агента", SqlDbType.VarChar, 32).Value = (object)doc.EmployeeFirstName ?? DBNull.Value;
                    cmd.Parameters.Add("@Отчество_торгового_агента", SqlDbType.VarChar, 32).Value = (object)doc.EmployeeMiddleName ?? DBNull.Value;
                    cmd.Parameters.Add("@Код_договора_ELNOVIK", SqlDbType.Int).Value = exchangeInfo.Contract;

                    cmd.Parameters.Add("return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue; // return value код документа
                    cmd.ExecuteNonQuery();

                    resultCode = (int)cmd.Parameters["return"].Value;
                    // -1 keeps no error text on the order, so the caller sends no status for it
                    // and the message exists only in the logs.
                    if (resultCode == -1)
                    {
                        doc.Status = ElnovikPreorderStatus.Ошибка;
                        _debugLog.Print("Импорт документа. Exception {0}.", cmd.Parameters["@Сообщение"].Value);
                        WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка импорта заказа №{0} от {1} (ID {2})  : {3}",
                            doc.DocCode, doc.CreateDate, doc.ElnovikId, cmd.Parameters["@Сообщение"].Value));
                    }
                    // -3 is the one failure reported back to the service: the message goes into
                    // DownloadError, which ImportPreorders sends as the status description.
                    if (resultCode == -3)
                    {
                        doc.Status = ElnovikPreorderStatus.НекорректныйДокумент;
                        doc.DownloadError = cmd.Parameters["@Сообщение"].Value.ToString();
                        _debugLog.Print("Импорт документа. Exception {0}.", cmd.Parameters["@Сообщение"].Value);
                        WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка импорта заказа №{0} от {1} (ID {2})  : {3}",
                            doc.DocCode, doc.CreateDate, doc.ElnovikId, cmd.Parameters["@Сообщение"].Value));
                    }
                }
                catch (Exception e)
                {
                    // Any exception from the call gives Ошибка while resultCode stays 0.
                    doc.Status = ElnovikPreorderStatus.Ошибка;
                    WriteToBaseErrorLog(exchangeInfo, string.Format("Ошибка импорта заказа №{0} от {1} (ID {2}) : {3} {4}",
                        doc.DocCode, doc.CreateDate, doc.ElnovikId, e.GetType(), e.Message));
                    _debugLog.PrintException(e, "Импорт документа.");
                }
            }
            #endregion

            // Only a positive result, the new document's id, goes on. For example, 1520 reads that
            // document back, while 0, -1 or -3 end here.
            if (resultCode <= 0) { return; }

            #region Заполняем информацию о заказа после успешного импорта
            using (var cmd = cnn.CreateCommand())
            {
                // Reads the stored document's GUID, number and comment into output parameters in
                // one statement; NOLOCK reads without waiting on locks.
                cmd.CommandText = @"SELECT @guid=[GUID], @number = [Номер документа], @comment=[Примечание к документу] FROM Документы (NOLOCK) WHERE [Код документа]=@docId";
                cmd.CommandType = CommandType.Text;
                cmd.Parameters.Add("@docId", SqlDbType.Int).Value = resultCode;
                cmd.Parameters.Add("@guid",SqlDbType.VarChar, 36).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@number", SqlDbType.VarChar, 36).Direction = ParameterDirection.Output;
                cmd.Parameters.Add("@comment", SqlDbType.VarChar, 512).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();
                doc.MarketID = resultCode;
                doc.MarketGuid = cmd.Parameters["@guid"].Value.ToString();
                doc.MarketNumber = cmd.Parameters["@number"].Value.ToString();
                doc.Comment = cmd.Parameters["@comment"].Value.ToString();
                // This status is set after any positive result, even if an item step set Ошибка
                // earlier.
                doc.Status = ElnovikPreorderStatus.ПереданоВКис;
            }
            #endregion
        }

        /// <summary>
        /// Sends the connection string to CheckLoginPassword and scans the XML answer. Each Status
        /// element must hold OK, or false is returned. After reading a Status element the reader
        /// sits on the next node, and when that node is a Message element its content must be an
        /// integer of at least 1. An answer with no Status element returns true, and a non-integer
        /// Message throws to the caller's handler.
        /// </summary>
        private bool ImportConnectionStringCheck(SMS_Server eedcClient, string connectionString)
        {
            // Adding the two names to the reader's name table lets the loop compare against the
            // same strings the reader reports as local names.
            var nt = new NameTable();

            var dictionaryKey1 = nt.Add("Status");
            var dictionaryKey2 = nt.Add("Message");

            using (var reader = new XmlTextReader(new StringReader(eedcClient.CheckLoginPassword(connectionString)), nt))
            {
                while (reader.Read())
                {
                    if (reader.LocalName == dictionaryKey1)
                    {
                        var result = reader.ReadElementContentAsString();
                        if (result != "OK")
                        {
                            _debugLog.Print("Провал проверки логина/пароля. (Сообщение : {0})", result);
                            return false;
                        }
                        if (reader.LocalName == dictionaryKey2)
                        {
                            var messageResult = reader.ReadElementContentAsInt();
                            if (messageResult < 1)
                            {
                                _debugLog.Print("Провал проверки логина/пароля. Результат='{0}'", messageResult);
                                return false;
                            }
                        }
                    }
                }
            }

            return true;
        }
        #endregion
        /// <summary>
        /// Mails the given files as attachments of one message to exchangeInfo.EmailAddress. An
        /// empty SMTP login, or a password that is empty after decryption, uses the Windows default
        /// credentials, and only on Windows. Otherwise the login and password are used and SSL is
        /// switched on regardless of SmtpIsSslEnabled. Send failures are not caught here and reach
        /// the caller's handler.
        /// </summary>
        private void SmtpSendReports(LordaDorInfo exchangeInfo, IEnumerable<string> exportFiles)
        {
            // No recipient means no mail at all; the export files stay in the folder.
            if (string.IsNullOrEmpty(exchangeInfo.EmailAddress)) { return; }

            _debugLog.Print("Execute - SmtpSendReports - smtp client  '{0}' at port {1}  from {2}  to {3}",
                exchangeInfo.SmtpServer, exchangeInfo.SmtpPort, exchangeInfo.EmailSenderAddress, exchangeInfo.EmailAddress);

            var smtpClient = new System.Net.Mail.SmtpClient(exchangeInfo.SmtpServer, exchangeInfo.SmtpPort) { EnableSsl = exchangeInfo.SmtpIsSslEnabled };

            if (exchangeInfo.SmtpLogin.Length < 1)
            {
                // учетные данные Windows; Mono их не поддерживает - там письмо уходит без проверки подлинности
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    smtpClient.UseDefaultCredentials = true;
            }
            else
            {
                var password = SafeDecryptString(exchangeInfo.SmtpPassword);
                // An empty result also covers a stored password that failed to decrypt, since
                // SafeDecryptString returns an empty string in that case.
                if (string.IsNullOrEmpty(password))
                {
                    if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                        smtpClient.UseDefaultCredentials = true;
                }
                else
                {
                    smtpClient.Credentials = new NetworkCredential(exchangeInfo.SmtpLogin, password);
                    smtpClient.EnableSsl = true;
                }
            }
            var emailSender = new System.Net.Mail.MailAddress(exchangeInfo.EmailSenderAddress);
            var emailRecepient = new System.Net.Mail.MailAddress(exchangeInfo.EmailAddress);
            using (var mes = new System.Net.Mail.MailMessage(emailSender, emailRecepient))
            {
                // The subject carries _senderId, so it is filled only after GetContractProperties
                // has run.
                mes.Subject = string.Format("Export.  SenderId={0}", _senderId);
                mes.SubjectEncoding = Encoding.UTF8;
                mes.Body = "Файлы выгрузки в письме.";
                mes.BodyEncoding = Encoding.UTF8;
                foreach (string exportFile in exportFiles)
                {
                    // Null or empty paths are skipped rather than attached.
                    if (!string.IsNullOrEmpty(exportFile))
                    {
                        mes.Attachments.Add(new System.Net.Mail.Attachment(exportFile));
                    }
                }

                smtpClient.Send(mes);
                _debugLog.Print("Execute, Export - SmtpSendReports - Message sent.");
            }
        }


        /// <summary>
        /// Deletes a file if it exists, retrying at once on any exception, and rethrows once the
        /// retries are used up.
        /// </summary>
        public static void DeleteSharedFile(string filePath, int tryCounter = 5)
        {
            if (!File.Exists(filePath))
            {
                return;
            }

            var deleted = false;
            while (deleted == false)
            {
                try
                {
                    File.Delete(filePath);
                    deleted = true;
                }
                catch (Exception)
                {
                    // The counter is tested before it is decremented. With the default of 5,
                    // failed attempts at 5, 4, 3, 2, 1 and 0 retry, and the seventh failure, at
                    // -1, rethrows the last exception.
                    if (tryCounter-- < 0)
                    {
                        throw;
                    }
                }
            }
        }
        /// <summary>
        /// Deletes files in directory that match pattern and were last written more than
        /// daysBeforeExpiration whole days ago, and returns how many it deleted; a missing
        /// directory gives 0.
        /// </summary>
        public int RemoveOldFiles(string directory, int daysBeforeExpiration = 7, string pattern = "*")
        {
            if (!Directory.Exists(directory)) {return 0; }

            int result = 0;
            foreach (var file in Directory.GetFiles(directory, pattern))
            {
                var lastWriteTime = File.GetLastWriteTime(file);
                // TimeSpan.Days counts whole days only, so with the default of 7 a file 7 days and
                // 23 hours old is kept and one 8 days old is removed.
                if ((DateTime.Now - lastWriteTime).Days > daysBeforeExpiration)
                { 
                    File.Delete(file);
                    result++;
                }
            }
            return result;
        }


        /// <summary>
        /// Turns an encrypted setting into plain text; a null value or any decryption error gives
        /// an empty string, which callers treat as no password.
        /// </summary>
        private static string SafeDecryptString(CryptData value)
        {
            if (value == null)
            {
                return string.Empty;
            }
            try
            {
                return CryptUtils.DecryptString(value);
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Appends one line to a per-day text file in an !Ошибки subfolder of the sync folder,
        /// creating the folder on first use. The file name is Ошибки followed by the date in
        /// yyyyMMdd form, so each day starts a new file.
        /// </summary>
        private static void WriteToBaseErrorLog(LordaDorInfo exchangeInfo, string message)
        {
            var baseErrorsDirectory = string.Format("{0}/{1}",
                exchangeInfo.SyncFolderPath,"!Ошибки");

            var  baseErrorsFile = string.Format("{0}/Ошибки{1}.txt",
                baseErrorsDirectory,
                DateTime.Now.ToString("yyyyMMdd"));

            if (!Directory.Exists(baseErrorsDirectory))
            {
                Directory.CreateDirectory(baseErrorsDirectory);
            }
            // Opened in append mode, so messages from all runs on one day collect in the same
            // file. No encoding is given, so the StreamWriter default of UTF-8 applies.
            using (var sw = new StreamWriter(baseErrorsFile, true))
            {
                sw.WriteLine(message);
            }
        }
    }
}
