/*
 * Copies documents and their goods from MySQL into MS SQL and writes each outcome back to MySQL.
 * DoWork makes one pass over the primary server and one over the secondary. For each valid server
 * it opens both connections, keeps them in fields for the private helpers, and runs
 * ImportDocuments and then DeleteOldDocuments. ImportDocuments loads the documents and, for each
 * one, loads its goods, flags it in MySQL, builds it in MS SQL inside a TransactionScope and
 * records the result. Step failures are mostly logged and skipped; only an SqlException ends the
 * passes early.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Transactions;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.PdaExchange.Properties;

namespace GaldaTix.PdaExchange.Import
{
    public sealed class ImportWorker : IWorker, IDisposable
    {
        private readonly ILog log;
        private readonly DebugLog debugLog;
        private readonly string msSqlConnectionString;
        private readonly MySqlInfo primaryMySql;
        private readonly MySqlInfo secondaryMySql;
        /// <summary>
        /// Set by DoWork only while its using blocks run, and read by the helpers below, so the
        /// helpers work only inside DoWork, and two concurrent DoWork calls would share them.
        /// </summary>
        private SqlConnection msSqlCnn;
        private MySqlConnection mySqlCnn;
        /// <summary>
        /// Age in days of MySQL documents removed after each import; 0 turns deletion off.
        /// </summary>
        private readonly int depthDeleteOldDocs;

        public ImportWorker(string msSqlConnectionString, MySqlInfo primaryMySql, MySqlInfo secondaryMySql, ILog log,
                            int depthDeleteOldDocs)
        {
            if (string.IsNullOrEmpty(msSqlConnectionString))
                throw new ArgumentNullException("msSqlConnectionString");
            if (log == null)
                throw new ArgumentNullException("log");
            this.msSqlConnectionString = msSqlConnectionString;
            this.primaryMySql = primaryMySql;
            this.secondaryMySql = secondaryMySql;
            this.log = log;
            // Debug traces go to Service.Log only when advanced logging is on, otherwise to
            // Log.Null.
            debugLog = new DebugLog("ImportWorker", Service.ServiceUtils.IsAdvancedLogging ? Service.Log : GaldaTix.Utils.Logging.Log.Null);
            this.depthDeleteOldDocs = depthDeleteOldDocs;
        }

        public int StatDocumentAll { get; private set; }
        public int StatDocumentImported { get; private set; }
        public void DoWork()
        {
            debugLog.Print("DoWork, перед циклом импорта");
            int i = 0;
            var isSqlError = false;
            StatDocumentImported = 0;
            StatDocumentAll = 0;
            // Exactly two passes, i = 1 for the primary and i = 2 for the secondary; the second
            // pass runs even after a successful first one.
            while (i != 2)
            {
                i++;
                var mySqlInfo = i == 1 ? primaryMySql : secondaryMySql;
                if (!mySqlInfo.IsValid)
                {
                    log.WriteLine("Параметры соединения с {0} MySql сервером не правильные!",
                                  i == 1 ? "основным" : "резервным");
                    continue;
                }
                try
                {
                    try
                    {
                        debugLog.Print("DoWork, создаю и открываю подключение к MySQL");
                        using (mySqlCnn = DbUtils.OpenMySqlConnection(DbUtils.MySqlConnectionOpenTimeout, 5, log, mySqlInfo))
                        {
                            // A null connection skips to the next pass; leaving a using block with
                            // a null resource is allowed.
                            if (mySqlCnn == null)
                                continue;
                            debugLog.Print("DoWork, создаю подключение к MS SQL");
                            using (msSqlCnn = new SqlConnection(msSqlConnectionString))
                            {
                                debugLog.Print("DoWork, открываю соединение к MS SQL");
                                msSqlCnn.Open();
                                try
                                {
                                    debugLog.Print("DoWork, вызов ImportDocuments");
                                    ImportDocuments();
                                    DeleteOldDocuments();
                                }
                                finally
                                {
                                    // Both connections are closed right after the work, and are
                                    // disposed again as control leaves the using blocks.
                                    debugLog.Print("DoWork, закрываю соединение к MS SQL");
                                    DbUtils.SafeCloseConnection(msSqlCnn);
                                    debugLog.Print("DoWork, закрываю соединение к MySQL");
                                    DbUtils.SafeCloseConnection(mySqlCnn);
                                }
                            }
                        }
                    }
                    catch (SqlException e)
                    {
                        // SqlException is the System.Data.SqlClient error type; the flag is set
                        // before rethrowing, so the outer handler still logs the error and the
                        // loop then breaks, skipping the secondary server if this was the first
                        // pass.
                        debugLog.PrintException(e, "DoWork, isSqlError = true;");
                        isSqlError = true;
                        throw;
                    }
                }
                catch (Exception error)
                {
                    var sb = new StringBuilder();
                    sb.AppendLine("Ошибка импорта документов из MySql сервера");
                    // The note about trying the secondary server is added only for a non-SQL
                    // failure on the first pass, the one failure case followed by another pass.
                    if (!isSqlError && i == 1)
                        sb.AppendLine("Попытка импорта документов c резервного MySql сервера");
                    ServiceEventLog.Error(sb.ToString(), error);
                    log.WriteException(error, sb.ToString());
                }
                if (isSqlError)
                    break;
            }
        }

        public void Dispose()
        {
        }

        private void ImportDocuments()
        {
            // A failed list load means nothing is imported on this pass; a list from which single
            // bad rows were dropped is still processed.
            var loadDocumentResult = LoadDocuments();
            if (!loadDocumentResult.Success)
                return;
            StatDocumentAll += loadDocumentResult.Value.Count;
            foreach (var document in loadDocumentResult.Value)
            {
                var loadTovarsResult = LoadTovarsForDoc(document);
                // Short-circuiting sets the MySQL work flag only after the goods loaded; a
                // document whose goods or flag failed is left unchanged and gets no result written
                // back.
                if (!loadTovarsResult.Success || !SetDocWorkState(document.КодЗаписиДокумента))
                    continue;
                var docErr = CreateMarketDocument(document, loadTovarsResult.Value);
                if (docErr.Success)
                {
                    log.WriteLine("Документ создан");
                    StatDocumentImported++;
                }
                else
                    log.WriteLine("Ошибка создания документа: {0}", docErr.Value);
                // Called for both outcomes: on success docErr.Value is the empty procedure
                // message, and on failure it holds the error text.
                UpdateStateImportedDocument(document, docErr.Value);
            }
        }

        /// <summary>
        /// A failure is logged and returned as false, so the caller skips that document.
        /// </summary>
        private bool SetDocWorkState(int documentId)
        {
            try
            {
                MySqlExtension.ExecuteNonQuery(mySqlCnn, RS.SetDocWorkState, documentId);
            }
            catch (Exception e)
            {
                log.WriteException(e, "Ошибка установки флага `Обработка` для документа (`Код записи документа` = {0})",
                                   documentId);
                return false;
            }
            return true;
        }

        private void UpdateStateImportedDocument(Document document, string errorMessage)
        {
            // errorOccured is true when errorMessage is null or empty, which is the success case;
            // a single space is then written as the error, and otherwise the error text itself is
            // written.
            bool errorOccured = string.IsNullOrEmpty(errorMessage);
            // Если при импорте возникла ошибка - помечаем запись с ошибкой
            // иначе - удаляем ошибку у записи
            try
            {
                SetDocumentError(document, errorOccured ? " " : errorMessage);
            }
            catch (Exception e)
            {
                log.WriteException(e, "Ошибка {0}",
                                   errorOccured ? "\"удаления\" созданого документа" : "записи ошибки создания документа");
            }
        }

        private void SetDocumentError(Document document, string errorMessage)
        {
            MySqlExtension.ExecuteNonQuery(mySqlCnn, RS.SetDocError, document.КодЗаписиДокумента, errorMessage);
        }

        private CallResult<string> CreateMarketDocument(Document document, IEnumerable<Tovar> tovars)
        {
            log.WriteLine("Создание документа");
            string resultMessage;
            try
            {
                // Disposing the scope without reaching Complete aborts its transaction; Complete
                // runs only after every step below succeeded.
                using (var ts = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                {
                    // Order matters: both tables are prepared first, then the document row is
                    // inserted to get its new id, the goods rows are inserted under that id, and
                    // mb_Создание_документов_КПК is called with it.
                    PrepareMbTable("mbДокументы");
                    PrepareMbTable("mbТоварооборот");
                    var newDocId = InsertDoc(document);
                    InsertTovars(newDocId, tovars);
                    resultMessage = CallMbCreateDocument(newDocId);
                    ts.Complete();
                }
            }
            catch (Exception e)
            {
                // Any exception, from SQL or from a cast, becomes an error result carrying the
                // exception text, which ImportDocuments then writes to MySQL for that document.
                log.WriteException(e, "Ошибка создания документа в базе Маркета");
                return CallResult<string>.CreateError(string.Format("Ошибка создания документа в базе Маркета, {0}", e));
            }
            // An empty message means success and a non-empty one means an error carrying it; e.g.
            // a procedure return of -1 with message text gives an error result holding that text.
            return string.IsNullOrEmpty(resultMessage) ? CallResult<string>.CreateSuccess(resultMessage) : CallResult<string>.CreateError(resultMessage);
        }

        private string CallMbCreateDocument(int docRecId)
        {
            string resultMessage = string.Empty;
            using (var cmd = MsSqlExtension.CreateMsSqlCommand(msSqlCnn, "mb_Создание_документов_КПК"))
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@Код_записи_документа", docRecId);
                cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
                cmd.ExecuteNonQuery();
                // Any return value other than -1 leaves the message empty, which
                // CreateMarketDocument treats as success.
                if ((int)cmd.Parameters["Return"].Value == -1)
                    resultMessage = (string)cmd.Parameters["@Сообщение"].Value;
            }
            return resultMessage;
        }

        private void InsertTovars(int docRecId, IEnumerable<Tovar> tovars)
        {
            foreach (var tovar in tovars)
            {
                MsSqlExtension.ExecuteNonQueryFmt(
                    msSqlCnn, RS.InsertToMbTovars, docRecId, tovar.КодТовара, tovar.КодПартииТовара,
                    Formater.ToString(tovar.Количество, false), Formater.ToString(tovar.ЦенаШт, false),
                    Formater.ToString(tovar.Фейсы, false));
            }
        }

        private int InsertDoc(Document document)
        {
            // The scalar is unboxed as decimal first because unboxing needs the exact boxed type,
            // and is then narrowed to int; a boxed int or null here would throw.
            return (int)(decimal)MsSqlExtension.ExecuteScalarFmt(
                msSqlCnn, RS.InsertToMbDocs, document.НомерДокумента, ConvertUtils.DateTimeToSqlString(document.Дата),
                document.ПримечаниеКЗаказу, document.КодДоговора, document.КодДокумента, document.КодТипаОперации,
                Formater.ToString(document.СуммаОплаты, false), document.КодРасходногоДокумента, document.Guid);
        }

        private CallResult<IList<Tovar>> LoadTovarsForDoc(Document document)
        {
            log.WriteLine("Загрузка товарооборота для документа (КодЗаписиДокумента:{0}, КодАгента:{1})",
                          document.КодЗаписиДокумента, document.КодАгента);
            var result = new List<Tovar>();
            try
            {
                using (MySqlDataReader reader = MySqlExtension.ExecuteReader(
                    mySqlCnn, RS.SelectTovarForDoc, document.КодЗаписиДокумента))
                {
                    while (reader.Read())
                    {
                        // Each column is cast directly, so a NULL or a value of another type
                        // throws, and the whole goods list for the document is discarded.
                        result.Add(new Tovar((int)reader["Код записи"], (int)reader["Код записи документа"],
                                             (int)reader["Код товара"], (int)reader["Код партии товара"],
                                             (decimal)reader["Количество"], (decimal)reader["Цена шт"],
                                             (decimal)reader["Фейсы"]));
                    }
                    reader.Close();
                }
                log.WriteLine("Товаров: {0}", result.Count);
            }
            catch (Exception e)
            {
                log.WriteException(e, "Ошибка загрузки списка товаров");
                return CallResult<IList<Tovar>>.CreateError();
            }
            return CallResult<IList<Tovar>>.CreateSuccess(result.AsReadOnly());
        }

        private CallResult<IList<Document>> LoadDocuments()
        {
            log.WriteLine("Загрузка списка документов");
            var result = new List<Document>();
            try
            {
                using (MySqlDataReader reader = MySqlExtension.ExecuteReader(mySqlCnn, RS.SelectDocuments))
                {
                    var i = 0;
                    while (reader.Read())
                    {
                        // Errors are caught per row: a bad row is logged with its position and id
                        // and left out, and reading goes on.
                        try
                        {
                            // The (string) cast makes a NULL Дата_текст throw and drop the row,
                            // while empty text becomes DateTime.MinValue.
                            result.Add(
                                new Document(
                                    (int)reader["Код записи документа"],
                                    ConvertUtils.SafeCastToString(reader["Номер документа"]),
                                    ConvertStringToDateTime((string)reader["Дата_текст"]),
                                    ConvertUtils.SafeCastToString(reader["Примечание к заказу"]),
                                    (int)reader["Код договора"], (int)reader["Код документа"], (int)reader["Код типа операции"],
                                    (decimal)reader["Сумма оплаты"], (int)reader["Код расходного документа"], DateTime.MinValue,
                                    DateTime.MinValue, (int)reader["Код агента"],
                                    ConvertUtils.SafeCastToString(reader["GUID"])));
                        }
                        catch (Exception e)
                        {
                            object documentId = SafeGetDocumentId(reader);
                            log.WriteException(e, "Ошибка добавления документа (index = {0}, 'Код записи документа' = {1})",
                                               i, documentId);
                        }
                        i++;
                    }
                    reader.Close();
                }
                log.WriteLine("Документов: {0}", result.Count);
            }
            catch (Exception e)
            {
                // Only a failure outside the per-row handler, such as the query itself, lands here
                // and discards the rows read so far.
                log.WriteException(e, "Ошибка загрузки");
                return CallResult<IList<Document>>.CreateError();
            }
            return CallResult<IList<Document>>.CreateSuccess(result.AsReadOnly());
        }

        private void DeleteOldDocuments()
        {
            log.WriteLine("Удаляю старые документы и тооварооборот:");
            // Only exactly 0 disables deletion; any other value, negative included, runs it.
            if (depthDeleteOldDocs == 0)
            {
                log.WriteLine("Удаление выключено");
                return;
            }
            try
            {
                // The cutoff is the current local time minus the depth, e.g. a depth of 30 gives
                // the moment 30 days before now, formatted with DateTimeFormat.UsFmt and a -
                // separator.
                var deleteDocumentsDate = DateTime.Now - TimeSpan.FromDays(depthDeleteOldDocs);
                var docsCount = MySqlExtension.ExecuteNonQuery(mySqlCnn, RS.DeleteOldDocs,
                                                               Formater.ToString( deleteDocumentsDate, DateTimeFormat.UsFmt, "-"));
                var tovarCount = MySqlExtension.ExecuteNonQuery(mySqlCnn, RS.DeleteOldTovars);
                log.WriteLine("Удалено документов: {0}", docsCount);
                log.WriteLine("Удалено товарооборотных записей: {0}", tovarCount);
            }
            catch (Exception e)
            {
                log.WriteException(e, "Ошибка удаления старых документов");
            }
        }

        private static object SafeGetDocumentId(IDataRecord reader)
        {
            try
            {
                return reader["Код записи документа"];
            }
            catch
            {
                return null;
            }
        }

        private DateTime ConvertStringToDateTime(string strDateTime)
        {
            if (string.IsNullOrEmpty(strDateTime))
                return DateTime.MinValue;
            var result = DateTime.MinValue;
            try
            {
                // Expects two-digit fields at fixed positions, with one character between them:
                // day at 0-1, month at 3-4 and year at 6-7, taken as 2000 plus those digits. Text
                // that is too short or holds invalid values is logged and gives DateTime.MinValue.
                result = new DateTime(2000 + int.Parse(strDateTime.Substring(6, 2)), int.Parse(strDateTime.Substring(3, 2)),
                                      int.Parse(strDateTime.Substring(0, 2)));
            }
            catch (Exception e)
            {
                log.WriteException(e, "Ошибка конвертирования даты: {0}", strDateTime);
            }
            return result;
        }

        private void PrepareMbTable(string tableName)
        {
            MsSqlExtension.ExecuteNonQueryFmt(msSqlCnn, RS.PrepareMbTable, tableName);
        }

        /// <summary>
        /// Pairs a value with a success flag; the private constructor forces use of the factories,
        /// and CreateError() without an argument leaves Value at default(T), which is null for the
        /// lists used here.
        /// </summary>
        private sealed class CallResult<T>
        {
            private CallResult(T result, bool success)
            {
                Value = result;
                Success = success;
            }
            public T Value { get; private set; }
            public bool Success { get; private set; }
            public static CallResult<T> CreateError()
            {
                return new CallResult<T>(default(T), false);
            }
            public static CallResult<T> CreateError(T result)
            {
                return new CallResult<T>(result, false);
            }
            public static CallResult<T> CreateSuccess(T result)
            {
                return new CallResult<T>(result, true);
            }
        }
    }
}
