/*
 * Moves web-shop orders from a MySql database into a SQL Server market database, then pushes
 * status changes for those orders back to MySql. DoWork is the only public entry point; it builds
 * an instance per call and runs ImportDocuments before RefreshDocumentsStatus, with a process-wide
 * mutex so only one thread does the work at a time. Import reads status-3 documents and their
 * goods from MySql, writes them to shop-scoped wm_ staging tables, calls a stored procedure to
 * create the document, and then records success (status 4) or failure (status 6) in MySql. Status
 * refresh reads the latest change per GUID from wm_Измененные_документы, maps the market status to
 * a web status, updates MySql, clears the change rows, and may email the partner. Failures are
 * mostly logged and swallowed, so one bad document or email rarely stops the whole pass.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Threading;
using System.Transactions;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.WebMagazinSync.Import;

namespace GaldaTix.WebMagazinSync
{
    /// <summary>
    /// Instances carry only the per-call context, import counters and source; the connections, log
    /// and shop settings are all read through the context.
    /// </summary>
    public class DocumentActions
    {
        /// <summary>
        /// Passed to Utils.RetryExecute as the attempt limit when the creation procedure reports
        /// the -2 result.
        /// </summary>
        private const Int32 RetryCreationDocumentCount = 5;
        /// <summary>
        /// Web status written to MySql when a changed document arrives with market status -1.
        /// </summary>
        private const Int32 IdWebStatusDeleted = 10;

        /// <summary>
        /// Static, so it is shared by every caller in the process; an unnamed Mutex does not guard
        /// across processes.
        /// </summary>
        private static readonly Mutex SyncRoot = new Mutex(false);

        private readonly WorkerContext context;
        private readonly ImportDocumentInfo documentInfo;
        private readonly DocumentSource documentSource;

        public static void DoWork(WorkerContext context, ImportDocumentInfo documentInfo, DocumentSource documentSource)
        {
            // A zero timeout makes this a non-blocking try: if another thread holds the mutex the
            // call returns at once and this run is skipped rather than queued.
            if (!SyncRoot.WaitOne(0, false))
                return;

            // Import runs first so documents created in this pass can have their status changes
            // picked up by the refresh in the same call.
            try
            {
                var actions = new DocumentActions(context, documentInfo, documentSource);
                actions.ImportDocuments();
                actions.RefreshDocumentsStatus();
            }
            catch (Exception ex)
            {
                // Both stages catch their own exceptions, so this mostly sees failures from
                // construction or from exceptions rethrown out of those handlers.
                context.LogCtx.WriteException(ex, "DocumentActions.DoWork");
                return;
            }
            finally
            {
                SyncRoot.ReleaseMutex();
            }
        }

        private DocumentActions(WorkerContext context, ImportDocumentInfo documentInfo, DocumentSource documentSource)
        {
            this.context = context;
            this.documentInfo = documentInfo;
            this.documentSource = documentSource;
        }

        public ILog Log
        {
            get
            {
                return context.LogCtx;
            }
        }

        public String MarketBaseName
        {
            get
            {
                return context.MarketBaseName;
            }
        }

        public SqlConnection MarketConnection
        {
            get
            {
                return context.MarketConnection;
            }
        }

        public MySqlConnection MySqlConnection
        {
            get
            {
                return context.MySqlConnection;
            }
        }

        public WebMagazin WebMagazin
        {
            get
            {
                return context.WebMagazin;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes so the value can sit inside a single-quoted
        /// literal in the MySql query text; for example O'Neil\x becomes O''Neil\\x. Null passes
        /// through unchanged.
        /// </summary>
        private static String EscapeMySqlString(String value)
        {
            if (value == null)
                return null;
            return value.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Any exception ends the loop for the remaining documents; rows not yet handled stay in
        /// wm_Измененные_документы and are picked up on the next call.
        /// </summary>
        private void RefreshDocumentsStatus()
        {
            Log.WriteLine("Обновление статусов документов");

            try
            {
                var webStatuses = LoadWebStatuses();
                // Without the status table no market status can be mapped, so nothing is changed
                // and the change rows are left in place.
                if (webStatuses.Count == 0)
                {
                    Log.WriteLine("Не обнаружены статусы в MySql");
                    return;
                }

                // Each entry is the newest change record for one GUID of this shop, as selected by
                // LoadChangedDocuments.
                foreach (var document in LoadChangedDocuments())
                {
                    Log.WriteLine("Документ, GUID '{0}' Статус '{1}'", document.Guid, document.Status);
                    Int32 idWebStatus;

                    // Market status -1 is mapped straight to the deleted web status without
                    // consulting the status table.
                    if (document.IdStatus == -1)
                        idWebStatus = IdWebStatusDeleted;
                    else
                    {
                        var idMarketStatus = document.IdStatus;
                        // Find returns the first matching row, so if several web statuses share
                        // one market code the one listed first by MySql wins. Rows with a zero
                        // market code, ids up to 4, and id 6 can never be chosen here.
                        var webStatus = webStatuses.Find(s => s.IdStatusMarket == idMarketStatus &&
                                                              s.Id > 4 && // Id > 4 так как 1 получен, 2 не обработан, 3 отправляется
                                                              s.Id != 6 && // id == 6 ошибка, id == 10 удален
                                                              s.IdStatusMarket != 0
                                                    );
                        // With no mapping the change rows are still deleted, so an unmappable
                        // status is dropped instead of being retried on every pass.
                        if (webStatus == null)
                        {
                            Log.WriteLine("Не найден статус в MySql");
                            DeleteChangedStatus(document);
                            continue;
                        }

                        idWebStatus = webStatus.Id;
                    }

                    UpdateDocumentStatus(document, idWebStatus);
                }
            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка обновления статусов документов");
            }

        }

        /// <summary>
        /// NewClients runs without an ambient transaction; other sources wrap the MySql update and
        /// the change-row delete in one TransactionScope with no timeout.
        /// </summary>
        private void UpdateDocumentStatus(ChangedDocument document, Int32 idWebStatus)
        {
            Boolean success;
            if (documentSource == DocumentSource.NewClients)
                success = UpdateDocumentStatusCore(idWebStatus, document);
            else
            {
                using (var ts = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                {
                    success = UpdateDocumentStatusCore(idWebStatus, document);
                    ts.Complete();
                }
            }

            // A partner email is sent only when the MySql update touched at least one row and the
            // shop has status notifications turned on.
            if (!success || !WebMagazin.NotifyStatusChangedByEmail)
                return;

            // The document is reloaded from MySql because the change record carries only GUID,
            // status and record id, while the email needs number, date, firm and partner.
            var doc = LoadLightWebDoc(document);
            if (doc == null)
            {
                Log.WriteLine("Не найден документ для уведомления, GUID '{0}'", document.Guid);
                return;
            }
            SendEmail(doc);
        }

        /// <summary>
        /// Success means the UPDATE affected a non-zero number of rows. The change rows are deleted
        /// whether or not a document with that GUID exists in MySql.
        /// </summary>
        private Boolean UpdateDocumentStatusCore(Int32 idWebStatus, ChangedDocument document)
        {
            var success = MySqlConnection.ExecuteNonQuery(@"
                UPDATE  `документы`
                SET     `Код_статуса`   =   {0}
                WHERE   `guid`          =   '{1}'",
                idWebStatus, EscapeMySqlString(document.Guid)) != 0;
            DeleteChangedStatus(document);
            return success;
        }

        /// <summary>
        /// Uses &lt;= on the record id so older change rows for the same GUID go too. Example: rows
        /// 5 and 8 exist, 8 was loaded, so both are removed; a row 11 written after loading
        /// survives for the next pass.
        /// </summary>
        private void DeleteChangedStatus(ChangedDocument document)
        {
            this.MarketConnection.ExecuteNonQuery(@"
                DELETE FROM wm_Измененные_документы
                WHERE       [код записи]        <=  @idRecord       AND
                            GUID                =   @guid           AND
                            [Код веб магазина]  =   @idWebMagazin",
                new SqlParameter("@idRecord", document.IdRecord),
                new SqlParameter("@guid", document.Guid),
                new SqlParameter("@idWebMagazin", WebMagazin.Cod)
            );
        }

        /// <summary>
        /// Inner joins to contract and firm mean a document lacking either returns no row, and the
        /// method then yields null.
        /// </summary>
        private Document LoadLightWebDoc(ChangedDocument document)
        {
            Document result = null;
            using (var reader = MySqlConnection.ExecuteReader(@"
                SELECT      документы.Номер_документа       AS  номер,
                            документы.Дата                  AS  дата,
                            документы.Код_партнера          AS  партнер,
                            статусы.Наименование_статуса    AS  статус,
                            фирмы.Наименование_фирмы        AS  фирма
                FROM        статусы
                INNER JOIN  документы
                        ON  (статусы.Код_статуса    =   документы.Код_статуса)
                INNER JOIN  договора
                        ON  (документы.Код_договора =   договора.Код_договора)
                INNER JOIN  фирмы
                        ON  (договора.Код_фирмы     =   фирмы.Код_фирмы)
                WHERE       (документы.guid         =   '{0}')",
                EscapeMySqlString(document.Guid)))
            {
                if (reader.Read())
                {
                    // Only number, date, GUID, status name, firm and partner are filled; the zeros
                    // and empty note are placeholders because SendEmail reads nothing else.
                    result = new Document(0, //КодДокумента
                                         (String)reader["номер"],
                                         (DateTime)reader["дата"],
                                         String.Empty, //ПримечаниеКДокументу,
                                         0, //КодДоговора
                                         0, //КодТипаОперации
                                         0, //Сумма
                                         document.Guid,
                                         Utils.SafeConvertToString(reader["статус"]),
                                         (String)reader["фирма"],
                                         (Int32)reader["партнер"],
                                         0, //КодФизлица
                                         0  //КодРазделаПрограммы
                                 );
                }
                reader.Close();
            }
            return result;
        }

        /// <summary>
        /// Loads the whole status table; RefreshDocumentsStatus treats an empty result as a reason
        /// to skip all updates.
        /// </summary>
        private List<WebDocStatus> LoadWebStatuses()
        {
            List<WebDocStatus> result = new List<WebDocStatus>();
            using (MySqlDataReader reader = MySqlConnection.ExecuteReader(@"
                SELECT  `Код_статуса`,
                        `Наименование_статуса`,
                        `Код_статуса_маркета`
                FROM    `статусы`"))
            {
                while (reader.Read())
                {
                    result.Add(new WebDocStatus((Int32)reader["Код_статуса"],
                                                (String)reader["Наименование_статуса"],
                                                (Int32)reader["Код_статуса_маркета"]
                                                ));
                }
                reader.Close();
            }
            return result;
        }

        /// <summary>
        /// The subquery groups by GUID and shop and keeps the largest record id, filtered by HAVING
        /// to this shop. Example: GUID A has records 3 and 7, GUID B has 5, so rows 7 and 5 are
        /// returned, one per GUID.
        /// </summary>
        private IEnumerable<ChangedDocument> LoadChangedDocuments()
        {
            var changedDocuments = new List<Import.ChangedDocument>();
            using (var reader = MarketConnection.ExecuteReader(@"
                SELECT  [код записи], 
                        GUID,
                        статус,
                        [Код статуса]
                FROM    wm_Измененные_документы WITH(NOLOCK)
                WHERE   ([код записи] IN
                            (SELECT     MAX([код записи])       AS  Kod
                             FROM       wm_Измененные_документы AS  wm_Измененные_документы_1 WITH(NOLOCK)
                             GROUP BY   GUID,
                                        [Код веб магазина]
                             HAVING     ([Код веб магазина] =   @idWebMagazin)))",
                new SqlParameter("@idWebMagazin", WebMagazin.Cod)))
            {
                while (reader.Read())
                    changedDocuments.Add(new ChangedDocument((Int32)reader["код записи"],
                                                             (String)reader["GUID"],
                                                             (String)reader["статус"],
                                                             (Int32)reader["Код статуса"]
                                       ));
                reader.Close();
            }
            return changedDocuments;
        }

        /// <summary>
        /// The log context wraps the whole method so every message about this notification is
        /// grouped.
        /// </summary>
        private void SendEmail(Import.Document document)
        {
            using (var log = Log.BeginContext())
            {
                log.WriteLine("Отправление уведомления партнеру: {0}", document.КодПартнера);
                Boolean needIgnoreForClient = false;
                // The status checks come first and short-circuit, so the partner flag is queried
                // only for other statuses; the assignment inside the condition records which
                // reason caused the skip.
                if (document.Статус == "Получен" || document.Статус == "Не обработан" ||
                    (needIgnoreForClient = GetClientNoSendCondition(document.КодПартнера)))
                {
                    if (needIgnoreForClient)
                    {
                        log.WriteLine("Не будет отправлено так как у партнера [Не уведомлять об изменении статуса веб-заказа]=true");
                    }
                    else
                    {
                        log.WriteLine("Не будет отправлено так как статутс '{0}' игнорируется", document.Статус);
                    }
                    return;
                }

                try
                {
                    var clientEmail = GetClientEmail(document.КодПартнера);
                    // Null and empty mean different things: null means no partner row was read,
                    // empty means the partner exists but has no address.
                    if (clientEmail == null)
                    {
                        log.WriteLine("Партнер не найден!");
                        return;
                    }
                    if (String.IsNullOrEmpty(clientEmail))
                    {
                        ServiceEventLog.Warrning(String.Format("У партнера '{0}' нет электронного адреса.", document.КодПартнера));
                        log.WriteLine("У партнера '{0}' нет электронного адреса.", document.КодПартнера);
                        return;
                    }

                    var subject = String.Format("{0} : Изменение статуса веб-заказа № {1}", document.Фирма, document.НомерДокумента);

                    var orderNumber = String.Format("№ {0} от {1}", document.НомерДокумента, Formater.ToString(document.Дата));
                    var messageBuilder = new StringBuilder();
                    messageBuilder.AppendLine("Здравствуйте!").AppendLine();
                    // "Есть вопросы" gets its own sentence; any other status is lowercased and
                    // appended after the order number.
                    if (document.Статус == "Есть вопросы")
                        messageBuilder.AppendFormat("По Вашему заказу {0} есть вопросы.", orderNumber);
                    else
                        messageBuilder.AppendFormat("Ваш заказ {0} {1}.", orderNumber, document.Статус.ToLower());
                    messageBuilder.AppendLine().AppendLine().AppendLine("Система веб-заказов \"Маркет Online\"");

                    WebMagazinService.SmtpExchange.SendEmail(MarketBaseName, WebMagazin, clientEmail,
                                                             subject, messageBuilder.ToString());
                }
                catch (Exception ex)
                {
                    // Send failures are logged to both the service event log and the context log
                    // and not rethrown, so status updates continue.
                    ServiceEventLog.Error(String.Format("Ошибка отправки уведомления для партнера {0}.", document.КодПартнера), ex);
                    log.WriteException(ex);
                }
            }

        }

        /// <summary>
        /// Any read error yields false, so the partner is notified rather than silently skipped. A
        /// missing partner row also gives false.
        /// </summary>
        private Boolean GetClientNoSendCondition(Int32 idClient)
        {
            Boolean result = false;
            try
            {
                using (var reader = MarketConnection.ExecuteReader(CommandBehavior.SingleRow,
                    @"SELECT    [Не уведомлять об изменении статуса веб-заказа]
                  FROM      Партнеры WITH(NOLOCK)
                  WHERE     ([Код партнера] = @idClient)",
                       new SqlParameter("@idClient", idClient)))
                {
                    if (reader.Read())
                        result = (Boolean)reader["Не уведомлять об изменении статуса веб-заказа"];
                    reader.Close();
                }
            }
            catch (Exception ex)
            {
                Log.WriteException(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Returns null only when no row for the partner is read; SendEmail relies on that to tell
        /// a missing partner from a blank address.
        /// </summary>
        private String GetClientEmail(Int32 idClient)
        {
            String result = null;
            using (var reader = MarketConnection.ExecuteReader(CommandBehavior.SingleRow,
                @"
                SELECT  Адрес_электронной_почты_партнера
                FROM    Партнеры    WITH(NOLOCK)
                WHERE   ([Код партнера] =   @idClient)",
                new SqlParameter("@idClient", idClient)))
            {
                if (reader.Read())
                    result = Utils.SafeConvertToString(reader["Адрес_электронной_почты_партнера"]);
                reader.Close();
            }
            return result;
        }

        /// <summary>
        /// Per document: load goods and their files, create the market document, and on success
        /// flag the run, email the manager, download files and count it; the MySql state is updated
        /// for both outcomes.
        /// </summary>
        private void ImportDocuments()
        {
            try
            {
                var marketDocuments = GetMagazinDocuments();

                // StatDocAll counts every ready document, while StatDocImported below counts only
                // those created without an error message.
                documentInfo.StatDocAll = marketDocuments.Count;
                Log.WriteLine("Обнаружено {0} документов готовых к отправке", marketDocuments.Count);
                foreach (var document in marketDocuments)
                {
                    var tovars = GetTovarForDocument(document.КодДокумента);
                    var tovarsFiles = GetFilesForTovars(tovars);

                    Log.WriteLine("Попытка создания документа, Код_документа = {0}, Товаров = {1}", document.КодДокумента, tovars.Count);

                    int idDoc;
                    String errorMessage;
                    CreateMarketDocument(document, tovars, out errorMessage, out idDoc);

                    // An empty message is the success signal, since CallWmCreateDocument starts
                    // with String.Empty and only sets text on failure or the -3 result.
                    if (String.IsNullOrEmpty(errorMessage))
                    {
                        documentInfo.DocumentCreated = true;
                        Log.WriteLine("Документ создан");
                        SendEmailNewOrder(idDoc);
                        // Files are downloaded only after a document is created, so goods of a
                        // failed document get no files fetched.
                        LoadTovarFiles(tovarsFiles);
                        documentInfo.StatDocImported++;
                    }
                    else
                    {
                        Log.WriteLine("Ошибка создания документа: {0}", errorMessage);
                    }
                    // UpdateMagazinDocumentState rethrows its errors, so a failure here ends the
                    // loop through the catch below and later documents wait for the next pass.
                    UpdateMagazinDocumentState(document.КодДокумента, errorMessage);

                }

            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка импорта документов");
            }
        }

        /// <summary>
        /// Does nothing when the shop has new-order notifications off; errors are logged and
        /// swallowed so the import continues.
        /// </summary>
        private void SendEmailNewOrder(Int32 idDoc)
        {
            if (!WebMagazin.NotifyManagerNewOrder)
                return;
            try
            {
                string clientName;
                string documentNumber;
                string note;
                int idContract;
                using (var reader = MarketConnection.ExecuteReader(CommandBehavior.SingleRow,
                    @"
                SELECT      Партнеры.[Наименование партнера]   as Партнер,
                            Документы.[Номер документа]        as Номер, 
                            Документы.[Примечание к документу] as Примечание,
                            Документы.[Код договора]           as Договор
                FROM        Документы WITH (nolock) 
                INNER JOIN  Партнеры  WITH (nolock) ON Документы.[Код партнера] = Партнеры.[Код партнера]
                WHERE       Документы.[Код документа] = @кодДокумента",
                       new SqlParameter("@кодДокумента", idDoc)))
                {
                    // Returning inside the using still disposes the reader; no email is sent for a
                    // document the market cannot find.
                    if (!reader.Read())
                    {
                        Log.WriteLine("Не обнаружен документ с кодом {0}", idDoc);
                        return;
                    }
                    clientName = (String)reader["Партнер"];
                    documentNumber = Utils.SafeConvertToString(reader["Номер"]);
                    note = Utils.SafeConvertToString(reader["Примечание"]);
                    idContract = (Int32)reader["Договор"];
                }

                var subject = String.Format("Получен заказ от партнера \"{0}\".", clientName);
                var message = new StringBuilder();
                message.AppendLine("Здраствуйте!")
                    .AppendLine()
                    .AppendLine(subject)
                    .AppendLine()
                    .AppendFormat("Веб магазин: {0}", WebMagazin.SiteUrl).AppendLine()
                    .AppendFormat("Дата обработки: {0}", DateTime.Now.ToString("dd.MM.yy HH:mm:ss")).AppendLine()
                    .AppendFormat("Код документа: {0}", idDoc).AppendLine()
                    .AppendFormat("Номер документа: {0}", documentNumber).AppendLine()
                    .AppendFormat("Примечание: {0}", note).AppendLine()
                    .AppendLine()
                    .AppendLine("Система веб-заказов \"Маркет Online\"");

                // The recipient is either a fixed shop address or the contract's sales agent,
                // chosen in GetManagerNewOrderEmail; an empty result means no email.
                var emailManagerNewOrder = GetManagerNewOrderEmail(idContract);
                if (!String.IsNullOrEmpty(emailManagerNewOrder))
                    WebMagazinService.SmtpExchange.SendEmail(MarketBaseName, WebMagazin, emailManagerNewOrder,
                                                             subject, message.ToString());
            }
            catch (Exception ex)
            {
                var strFail = String.Format("Ошибка отправки уведомления о создании нового заказа, код документа {0}", idDoc);
                ServiceEventLog.Error(strFail, ex);
                Log.WriteException(ex, strFail);
            }
        }

        /// <summary>
        /// With UseEmailManagerClientContractNewOrder off the shop's configured address is returned
        /// as is. Otherwise the contract's agent email is looked up and null is returned on error.
        /// </summary>
        private String GetManagerNewOrderEmail(Int32 idContract)
        {
            if (!WebMagazin.UseEmailManagerClientContractNewOrder)
                return WebMagazin.EmailManagerNewOrder;

            String result = null;
            try
            {
                // Left joins keep the contract row even without an agent or person, so a missing
                // agent shows up as an empty email rather than no row.
                using (var reader = MarketConnection.ExecuteReader(CommandBehavior.SingleRow,
                    @"
                SELECT          Физические_лица.[Адрес электронной почты] as Email,
                                [Торговые агенты].[ФИО агента]            as Агент
                FROM            Договора          WITH (nolock)
                LEFT OUTER JOIN [Торговые агенты] WITH (nolock)
                                    ON Договора.[Торговый агент в договоре]     = [Торговые агенты].[Код торгового агента]
                LEFT OUTER JOIN Физические_лица   WITH (nolock)
                                    ON [Торговые агенты].[Код физического лица] = Физические_лица.[Код физического лица]
                WHERE           Договора.[Код договора]                         = @кодДоговора",
                       new SqlParameter("кодДоговора", idContract)))
                {
                    String outMessage = null;
                    // No row here means the contract code itself was not found.
                    if (!reader.Read())
                    {
                        outMessage = String.Format("Для договора: {0} не найден торговый агент",
                                                  idContract);
                    }
                    else
                    {
                        result = Utils.SafeConvertToString(reader["Email"]);
                        String agent = Utils.SafeConvertToString(reader["Агент"]);
                        if (String.IsNullOrEmpty(result))
                            outMessage = String.Format("У торгового агента '{0}' (Код договора {1}) нет адреса электронной почты.",
                                                       agent ?? "NULL", idContract);
                    }
                    // Both missing-contract and missing-address cases are reported as warnings,
                    // not errors, and the method still returns whatever it read.
                    if (outMessage != null)
                    {
                        var warningMessage = String.Format("Уведомление для торгового агента о новом заказе не будет отправлено, причина:\n{0}", outMessage);
                        Log.WriteLine(warningMessage);
                        ServiceEventLog.Warrning(warningMessage);
                    }
                }
            }
            catch (Exception ex)
            {
                var warning = String.Format("Ошибка получения адреса электронной почты для торгового агента из договора {0}", idContract);
                Log.WriteException(ex, warning);
                ServiceEventLog.Error(warning, ex);
            }
            return result;
        }

        /// <summary>
        /// Each file is fetched through the FTP exchange using its FTP name, real name and owner
        /// GUID.
        /// </summary>
        private void LoadTovarFiles(IEnumerable<TovarFile> tovarsFiles)
        {
            Log.WriteLine("Файлы для товаров:");
            foreach (var file in tovarsFiles)
            {
                Log.WriteLine("'{0}' >>>> '{1}'", file.ИмяНаФтп, file.РеальноеИмя);
                WebMagazinService.FtpExchange.DownloadFile(MarketBaseName, WebMagazin,
                                                           file.ИмяНаФтп, file.РеальноеИмя, file.GuidВТаблице);
            }
        }

        /// <summary>
        /// Mirrors UpdateDocumentStatus: NewClients updates without a TransactionScope, other
        /// sources inside one. The log line is written in two parts so the outcome follows the
        /// prefix.
        /// </summary>
        private void UpdateMagazinDocumentState(int docId, String errorMessage)
        {
            try
            {
                Log.Write("Обновляю статус документа в MySql, Результат = ");
                if (documentSource == DocumentSource.NewClients)
                    UpdateMagazinDocumentStateCore(errorMessage, docId);
                else
                {
                    using (var ts = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                    {
                        UpdateMagazinDocumentStateCore(errorMessage, docId);
                        ts.Complete();
                    }
                }

                Log.WriteLine("Успешно");
            }
            catch
            {
                Log.WriteLine("Ошибка");
                // Rethrown so ImportDocuments stops rather than moving on with MySql out of step.
                throw;
            }
        }

        /// <summary>
        /// Success sets status 4 and clears Дата_отправки that GetMagazinDocuments stamped; failure
        /// sets status 6 with the message, so the document leaves status 3 either way and is not
        /// re-read next pass.
        /// </summary>
        private void UpdateMagazinDocumentStateCore(string errorMessage, int docId)
        {
            if (String.IsNullOrEmpty(errorMessage))
            {
                MySqlConnection.ExecuteNonQuery(@"
                    UPDATE  `документы`
                    SET     `Код_статуса`               =   4,
                            `Дата_отправки`             =   NULL
                    WHERE   `документы`.`Код_документа` =   {0}",
                        docId);
            }
            else
            {
                MySqlConnection.ExecuteNonQuery(@"
                    UPDATE  `документы`
                    SET     `Код_статуса`               =   6,
                            `ошибка`                    =   '{1}'
                    WHERE   `документы`.`Код_документа` =   {0}",
                        docId, EscapeMySqlString(errorMessage));
            }
        }

        /// <summary>
        /// Order matters: both staging tables are cleared for this shop, then the header and goods
        /// are inserted, and only then is the procedure called with the document and shop codes
        /// that match those staged rows.
        /// </summary>
        private void CreateMarketDocument(Import.Document document, IEnumerable<Import.Tovar> tovarInDoc,
                                          out String errorMessage, out Int32 idDoc)
        {
            PrepareWmTable("wm_Документы");
            PrepareWmTable("wm_Товарооборот");

            InsertDoc(document);
            InsertTovars(tovarInDoc);
            errorMessage = CallWmCreateDocument(document, out idDoc);
        }

        /// <summary>
        /// The lambda returns true to stop and false only for the -2 result, after a wait of 5000
        /// to 5499 ms. The last values of documentId and documentCreationError set by any attempt
        /// are what the caller receives.
        /// </summary>
        private String CallWmCreateDocument(Import.Document document, out Int32 idDoc)
        {
            String documentCreationError = String.Empty;
            Int32 documentId = 0;
            Utils.RetryExecute(RetryCreationDocumentCount, (iteration, state) =>
            {
                using (var command = MarketConnection.CreateMsSqlCommand("wm_Создание_документов"))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    var idDocParam = command.Parameters.Add("Код_записи_документа", SqlDbType.Int);
                    idDocParam.Direction = ParameterDirection.Input;
                    idDocParam.Value = document.КодДокумента;

                    var idWebMagazinParam = command.Parameters.Add("@Код_магазина", SqlDbType.Int);
                    idWebMagazinParam.Direction = ParameterDirection.Input;
                    idWebMagazinParam.Value = WebMagazin.Cod;

                    // The procedure's return value carries the outcome: a positive number is the
                    // new document id, negatives are result codes.
                    command.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                    var docCreationErrorParam = command.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
                    docCreationErrorParam.Value = String.Empty;
                    docCreationErrorParam.Direction = ParameterDirection.Output;

                    command.ExecuteNonQuery();
                    var outDocId = (Int32)command.Parameters["Return"].Value;

                    if (outDocId > 0)
                    {
                        documentId = outDocId;
                        return true;
                    }

                    // -3 is reported as "Документ уже отправлен"; it stops without a retry, and
                    // the non-empty message makes the caller mark the MySql document as failed.
                    if (outDocId == -3)
                    {
                        documentCreationError = "Документ уже отправлен";
                        return true;
                    }

                    // For -2 and any other non-positive code the procedure's output message
                    // becomes the error text.
                    documentCreationError = (String)command.Parameters["@Сообщение"].Value;
                    if (outDocId == -2)
                    {
                        ServiceEventLog.Warrning(String.Format("Импорт, Создание документа:\n{0}", documentCreationError));

                        // A fresh Random per wait adds up to 499 ms of spread to the 5 second
                        // pause before the next attempt.
                        var rndWait = new Random();
                        Thread.Sleep(5000 + rndWait.Next(500));
                        return false;
                    }

                    return true;
                }
            }, (Object)null);

            idDoc = documentId;

            return documentCreationError;
        }

        /// <summary>
        /// The partner code comes from documentInfo.IdClient, not from the document, because
        /// GetMagazinDocuments fills КодПартнера with 0. Text fields go through EnsureMaxLength
        /// with 50, 255 and 36.
        /// </summary>
        private void InsertDoc(Import.Document doc)
        {
            MarketConnection.ExecuteNonQuery(@"
                INSERT INTO wm_Документы
                            (Код_документа,
                             Номер_документа,
                             Дата,
                             Примечание_к_документу,
                             Код_договора,
                             Код_типа_операции,
                             Сумма,
                             GUID,
                             [Код веб магазина],
                             Код_партнера,
                             Код_физлица,
                             Код_раздела_программы)
                VALUES      (@Код_документа,
                             @Номер_документа,
                             @Дата,
                             @Примечание_к_документу,
                             @Код_договора,
                             @Код_типа_операции,
                             @Сумма,
                             @GUID,
                             @Код_веб_магазина,
                             @Код_партнера,
                             @Код_физлица,
                             @Код_раздела_программы)",
                new SqlParameter("@Код_документа", doc.КодДокумента),
                new SqlParameter("@Номер_документа", doc.НомерДокумента.EnsureMaxLength(50)),
                new SqlParameter("@Дата", doc.Дата),
                new SqlParameter("@Примечание_к_документу", doc.ПримечаниеКДокументу.EnsureMaxLength(255)),
                new SqlParameter("@Код_договора", doc.КодДоговора),
                new SqlParameter("@Код_типа_операции", doc.КодТипаОперации),
                new SqlParameter("@Сумма", doc.Сумма),
                new SqlParameter("@GUID", doc.Guid.EnsureMaxLength(36)),
                new SqlParameter("@Код_веб_магазина", WebMagazin.Cod),
                new SqlParameter("@Код_партнера", documentInfo.IdClient),
                new SqlParameter("@Код_физлица", doc.КодФизлица),
                new SqlParameter("@Код_раздела_программы", doc.КодРазделаПрограммы)
            );
        }

        /// <summary>
        /// One INSERT per goods row; an empty list leaves only the header in wm_Товарооборот's
        /// sibling table.
        /// </summary>
        private void InsertTovars(IEnumerable<Import.Tovar> tovarInDoc)
        {
            foreach (var tovar in tovarInDoc)
            {
                MarketConnection.ExecuteNonQuery(@"
                INSERT INTO wm_Товарооборот
                            (Код_записи,
                             Код_документа,
                             Код_товара,
                             Количество,
                             [Код веб магазина],
                             Примечание,
                             guid)
                VALUES      (@Код_записи,
                             @Код_документа,
                             @Код_товара,
                             @Количество,
                             @Код_веб_магазина,
                             @Примечание,
                             @guid)",
                    new SqlParameter("@Код_записи", tovar.КодЗаписи),
                    new SqlParameter("@Код_документа", tovar.КодДокумента),
                    new SqlParameter("@Код_товара", tovar.КодТовара),
                    new SqlParameter("@Количество", tovar.Количество == Decimal.Zero ? Decimal.One : tovar.Количество),
                    new SqlParameter("@Код_веб_магазина", WebMagazin.Cod),
                    new SqlParameter("@Примечание", tovar.Примечание.EnsureMaxLength(1000)),
                    new SqlParameter("@guid", tovar.Guid.EnsureMaxLength(36))
                    );
            }
        }

        /// <summary>
        /// Deletes only this shop's rows, so other shops' staged data in the same table is
        /// untouched. The table name is placed inside brackets in the query text.
        /// </summary>
        private void PrepareWmTable(String tableName)
        {
            MarketConnection.ExecuteNonQueryFmt(
                    @"
                DELETE FROM [{0}]
                WHERE       [Код веб магазина]  =   {1}",
                tableName, WebMagazin.Cod);
        }

        /// <summary>
        /// Two steps: first stamp Дата_отправки on the matching status-3 documents in a committed
        /// MySql transaction, then read those same documents ordered by document code.
        /// </summary>
        private IList<Import.Document> GetMagazinDocuments()
        {
            using (var mt = MySqlConnection.BeginTransaction())
            {
                try
                {
                    string sql;
                    // ActiveClient takes every status-3 document with a non-zero contract; other
                    // sources take status-3 documents with no contract that belong to
                    // documentInfo.IDInternalClient.
                    if (documentSource == DocumentSource.ActiveClient)
                        sql = @"
                UPDATE  `документы`
                SET     `Дата_отправки` =   NOW()
                WHERE   `документы`.`Код_статуса`   =   3   AND
                        `документы`.`Код_договора`  <>  0";
                    else
                        sql = String.Format(@"
                UPDATE  `документы`
                SET     `Дата_отправки`             =   NOW()
                WHERE   `документы`.`Код_статуса`   =   3       AND
                        `документы`.`Код_договора`  =   0       AND
            `документы`.`Внутренний_код_партнера` = {0}",
                        documentInfo.IDInternalClient);

                    MySqlConnection.ExecuteNonQuery(sql);

                    mt.Commit();
                }
                catch
                {
                    // A failed rollback is swallowed so the original exception, not the rollback
                    // error, is rethrown.
                    try
                    {
                        mt.Rollback();
                    }
                    catch { }
                    throw;
                }
            }

            var marketDocuments = new List<Import.Document>();
            string sql2;
            if (documentSource == DocumentSource.ActiveClient)
                sql2 = @"
                SELECT      `Код_документа`,
                            `Номер_документа`, 
                            `Дата`,
                            `Примечание_к_документу`,
                            `Код_договора`,
                            `Код_типа_операции`,
                            `Сумма`,
                            `guid`,
                            `Код_физлица`,
                            `Код_раздела_программы`
                FROM        `документы`
                WHERE       `документы`.`Код_статуса`   =   3 AND
                            `документы`.`Код_договора`  <>  0
                ORDER BY    `документы`.`Код_документа`     ASC";
            else
                sql2 = String.Format(@"
                SELECT      `Код_документа`,
                            `Номер_документа`, 
                            `Дата`,
                            `Примечание_к_документу`,
                            `Код_договора`,
                            `Код_типа_операции`,
                            `Сумма`,
                            `guid`,
                            `Код_физлица`,
                            `Код_раздела_программы`
                FROM        `документы`
                WHERE       `документы`.`Код_статуса`               =   3 AND
                            `документы`.`Код_договора`              =   0 AND
                            `документы`.`Внутренний_код_партнера`   =   {0} 
                ORDER BY    `документы`.`Код_документа`                 ASC",
                    documentInfo.IDInternalClient);

            using (MySqlDataReader reader = MySqlConnection.ExecuteReader(sql2))
            {
                while (reader.Read())
                {
                    // Status, firm and partner are left empty or zero; the partner is supplied
                    // later from documentInfo when the header is staged.
                    marketDocuments.Add(new Import.Document((Int32)reader["Код_документа"],
                                                        Utils.SafeConvertToString(reader["Номер_документа"]),
                                                        (DateTime)reader["Дата"],
                                                        Utils.SafeConvertToString(reader["Примечание_к_документу"]),
                                                        (Int32)reader["Код_договора"],
                                                        (Int32)reader["Код_типа_операции"],
                                                        (Decimal)reader["Сумма"],
                                                        Utils.SafeConvertToString(reader["GUID"]),
                                                        String.Empty, //Статус
                                                        String.Empty, //Фирма
                                                        0,            //КодПартнера
                                                        (Int32)reader["Код_физлица"],
                                                        (Int32)reader["Код_раздела_программы"]
                                                    )
                    );
                }
                reader.Close();
            }
            // Returned read-only so callers iterate it without changing the list.
            return marketDocuments.AsReadOnly();
        }

        /// <summary>
        /// Loads all goods lines of one MySql document; a NULL guid becomes null so
        /// GetFilesForTovars can skip that line.
        /// </summary>
        private IList<Import.Tovar> GetTovarForDocument(Int32 docId)
        {
            var tovarInDoc = new List<Import.Tovar>();
            using (MySqlDataReader tovarRdr = MySqlConnection.ExecuteReader(@"
                SELECT  `Код_записи`,
                        `Код_документа`,
                        `Код_товара`,
                        `Количество`,
                        `Примечание`,
                        `guid`
                FROM    `товарооборот`
                WHERE   `Код_документа` =   {0}", docId))
            {
                while (tovarRdr.Read())
                {
                    Object guidValue = tovarRdr["guid"];
                    tovarInDoc.Add(new Import.Tovar((Int32)tovarRdr["Код_записи"],
                                                (Int32)tovarRdr["Код_документа"],
                                                (Int32)tovarRdr["Код_товара"],
                                                (Decimal)tovarRdr["Количество"],
                                                (String)tovarRdr["Примечание"],
                                                Convert.IsDBNull(guidValue) ? null : (String)guidValue
                                    )
                    );
                }
                tovarRdr.Close();
            }
            return tovarInDoc.AsReadOnly();
        }

        /// <summary>
        /// Goods with no GUID are skipped because files are matched by guid_в_таблице. Only files
        /// of type 8 are read, with a NULL note turned into null. One query is run per goods line
        /// with a GUID.
        /// </summary>
        private IEnumerable<TovarFile> GetFilesForTovars(IEnumerable<Import.Tovar> tovars)
        {
            var result = new List<TovarFile>();
            foreach (var tovar in tovars)
            {
                if (String.IsNullOrEmpty(tovar.Guid))
                    continue;

                using (MySqlDataReader tovarFilesRdr = MySqlConnection.ExecuteReader(@"
                SELECT  `реальное_имя`,
                        `guid_в_таблице`,
                        `имя_на_фтп`,
                        `примечание`
                FROM    `файлы`
                WHERE   `тип_файла`         =   8       AND
                        `guid_в_таблице`    =   '{0}'",
                    EscapeMySqlString(tovar.Guid)))
                {
                    while (tovarFilesRdr.Read())
                    {
                        Object oNote = tovarFilesRdr["примечание"];
                        result.Add(new TovarFile((String)tovarFilesRdr["реальное_имя"],
                                                 (String)tovarFilesRdr["guid_в_таблице"],
                                                 (String)tovarFilesRdr["имя_на_фтп"],
                                                 Convert.IsDBNull(oNote) ? null : (String)oNote
                                   )
                        );
                    }
                    tovarFilesRdr.Close();
                }
            }
            return result.AsReadOnly();
        }
    }
}
