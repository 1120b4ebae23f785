/*
 * Copies partner registrations and partner edits from the web shop's MySQL tables into the SQL
 * Server market database, then writes each outcome back to MySQL. DoWork takes a process-wide
 * mutex and runs ImportNew, then ImportChanged, on one ClientActions built around the caller's
 * WorkerContext, which supplies both connections, the log and the shop settings. For each pending
 * web row the code first inserts a staging record into wm_Новый_партнер (and, for new partners, a
 * wm_Новый_расчетный_счет record). It then calls the stored procedure wm_Создание_партнера on that
 * record, deletes the staging rows, and updates the MySQL row with either the returned partner
 * code or the error text. Each partner is handled inside its own TransactionScope, and the row's
 * Изменен flag is reset in both the success and the failure branch, so the row is not picked up
 * again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Threading;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Only code inside this class can create instances, because the constructor is private, and
	/// only DoWork does so; every pass therefore goes through the mutex, and all per-pass state
	/// lives in the WorkerContext it receives.
	/// </summary>
	public sealed class ClientActions
	{
		#region Потоко безопасность

		/// <summary>
		/// The mutex is static and unnamed, so it is shared by every DoWork call in this process
		/// but not across processes; it lets only one pass run at a time, whatever WorkerContext
		/// each caller brings.
		/// </summary>
		private static readonly Mutex SyncRoot = new Mutex(false);

		#endregion

		#region Поля

		/// <summary>
		/// Supplies the log, both database connections, the base name and the shop settings exposed
		/// by the properties below. It is also handed on to DocumentActions.DoWork after a partner
		/// has been created.
		/// </summary>
		private readonly WorkerContext context;

		#endregion

		private ClientActions(WorkerContext context)
		{
			this.context = context;
		}

		public ILog Log
		{
			get { return context.LogCtx; }
		}

		public string MarketBaseName
		{
			get { return context.MarketBaseName; }
		}

		public SqlConnection MarketConnection
		{
			get { return context.MarketConnection; }
		}

		public MySqlConnection MySqlConnection
		{
			get { return context.MySqlConnection; }
		}

		public WebMagazin WebMagazin
		{
			get { return context.WebMagazin; }
		}

        /// <summary>
        /// Entry point for one sync pass. It returns at once if another pass holds the mutex, and
        /// it logs any exception instead of rethrowing, so the caller never sees a failure from
        /// here.
        /// </summary>
        public static void DoWork(WorkerContext context)
        {
            // A zero timeout makes WaitOne a non-blocking try: a pass that finds the mutex taken
            // is skipped, not queued behind the running one.
            if (!SyncRoot.WaitOne(0, false))
                return;
            try
            {
                var ca = new ClientActions(context);
                // New partners are processed before changed ones. CreateNewClient sets
                // код_партнера and clears Изменен together, so a partner created here does not
                // reappear in LoadChangedClients during the same pass.
                ca.ImportNew();
                ca.ImportChanged();
            }
            catch (Exception e)
            {
                context.LogCtx.WriteException(e, "ClientAction.DoWork");
            }
            finally
            {
                // This is reached only after WaitOne succeeded, because the early return sits
                // before the try. It also runs on the acquiring thread, which ReleaseMutex
                // requires.
                SyncRoot.ReleaseMutex();
            }
        }

	    /// <summary>
	    /// Reads web partners that have no market code yet (код_партнера = 0), have a login, are
	    /// flagged Изменен = 1 and carry no registration error. Rows that failed earlier stay
	    /// excluded until Ошибка_регистрации is NULL again.
	    /// </summary>
	    private IEnumerable<WebClient> LoadNewClients()
        {
            var result = new List<WebClient>();
            using (
                MySqlDataReader rdr = MySqlConnection.ExecuteReader(@"
                SELECT  *
                FROM    `партнеры`
                WHERE   (`код_партнера` =   0)          AND
                        (ISNULL(`Ошибка_регистрации`))  AND
                        (NOT ISNULL(`логин`))           AND
                        (`Изменен`      =   1)"))
            {
                while (rdr.Read())
                {
                    // Внутренний_код and bp are cast directly, so they must hold an int and a byte
                    // array; a DBNull there throws and ends the whole load, which ImportNew
                    // catches and logs. The text columns go through SafeConvertToString instead.
                    result.Add(new WebClient(
                                   (int) rdr["Внутренний_код"],
                                   Utils.SafeConvertToString(rdr["Наименование_партнера"]),
                                   Utils.SafeConvertToString(rdr["Пункт_разгрузки"]),
                                   Utils.SafeConvertToString(rdr["логин"]),
                                   Utils.SafeConvertToString(rdr["пароль"]),
                                   Utils.SafeConvertToString(rdr["Адрес"]),
                                   Utils.SafeConvertToString(rdr["Доверенное_лицо"]),
                                   Utils.SafeConvertToString(rdr["ОКПО"]),
                                   Utils.SafeConvertToString(rdr["Контактные_телефоны"]),
                                   Utils.SafeConvertToString(rdr["ИНН"]),
                                   Utils.SafeConvertToString(rdr["Электронная_почта"]),
                                   (byte[]) rdr["bp"],
                                   Utils.SafeConvertToString(rdr["Город"])));
                }
                rdr.Close();
            }

            return result;
        }

	    /// <summary>
	    /// Loads every row of `расчетные счета` with no filter; ImportNew then matches rows to
	    /// partners in memory by Внутренний_код_партнера.
	    /// </summary>
	    private List<NewRs> LoadNewRs()
        {
            var result = new List<NewRs>();
            using (MySqlDataReader rdr = MySqlConnection.ExecuteReader(@"
                SELECT  *
                FROM    `расчетные счета`"))
            {
                while (rdr.Read())
                {
                    result.Add(new NewRs(
                                   (int) rdr["Код_расчетного_счета"],
                                   Utils.SafeConvertToString(rdr["РС"]),
                                   (int) rdr["Внутренний_код_партнера"],
                                   Utils.SafeConvertToString(rdr["Наименование_банка"]),
                                   Utils.SafeConvertToString(rdr["БИК"]),
                                   Utils.SafeConvertToString(rdr["КС"]),
                                   Utils.SafeConvertToString(rdr["Филиал"])));
                }
                rdr.Close();
            }

            return result;
        }

	    private Int32 InsertNewClient(WebClient client)
        {
            // SCOPE_IDENTITY() yields a numeric value that arrives boxed as decimal, so it is
            // unboxed to decimal before being narrowed to int; a direct (int) cast of the boxed
            // object would throw InvalidCastException.
            return (int) (decimal) MarketConnection.ExecuteScalar(@"
                INSERT INTO wm_Новый_партнер
                            (Наименование_партнера,
                             Пункт_разгрузки,
                             логин,
                             пароль,
                             Адрес,
                             ОКПО,
                             Контактные_телефоны,
                             ИНН,
                             Доверенное_лицо,
                             Электронная_почта,
                             Город)
                VALUES      (@Наименование_партнера,
                             @Пункт_разгрузки,
                             @логин,
                             @пароль,
                             @Адрес,
                             @ОКПО,
                             @Контактные_телефоны,
                             @ИНН,
                             @Доверенное_лицо,
                             @Электронная_почта,
                             @Город);
                SELECT      SCOPE_IDENTITY();",
                                                   new SqlParameter("@Наименование_партнера",
                                                                    client.НаименованиеПартнера.EnsureMaxLength(100)),
                                                   new SqlParameter("@Пункт_разгрузки",
                                                                    client.ПунктРазгрузки.EnsureMaxLength(100)),
                                                   new SqlParameter("@логин",
                                                                    client.Логин.EnsureMaxLength(70)),
                                                   new SqlParameter("@пароль",
                                                                    client.Пароль.EnsureMaxLength(70)),
                                                   new SqlParameter("@Адрес",
                                                                    client.Адрес.EnsureMaxLength(150)),
                                                   new SqlParameter("@ОКПО", client.Окпо.EnsureMaxLength(20)),
                                                   new SqlParameter("@Контактные_телефоны",
                                                                    client.КонтактныеТелефоны.EnsureMaxLength(20)),
                                                   new SqlParameter("@ИНН", client.Инн.EnsureMaxLength(50)),
                                                   new SqlParameter("@Доверенное_лицо",
                                                                    client.ДоверенноеЛицо.EnsureMaxLength(50)),
                                                   new SqlParameter("@Электронная_почта",
                                                                    client.ЭлектроннаяПочта.EnsureMaxLength(50)),
                                                   new SqlParameter("@Город", client.Город.EnsureMaxLength(40)));
        }

	    /// <summary>
	    /// Stages the bank account linked to the staging partner through newClientId and returns
	    /// the account's identity. Unlike the partner fields, these values are passed without
	    /// EnsureMaxLength.
	    /// </summary>
	    private Int32 InsertNewRs(NewRs newRs, Int32 newClientId)
        {
            return (int) (decimal) MarketConnection.ExecuteScalar(@"
                INSERT INTO wm_Новый_расчетный_счет
                            (РС,
                             Наименование_банка,
                             БИК,
                             КС,
                             Филиал,
                             [Код нового партнера])
                VALUES      (@РС,
                             @Наименование_банка,
                             @БИК,
                             @КС,
                             @Филиал,
                             @Код_нового_партнера);
                SELECT      SCOPE_IDENTITY();",
                                                   new SqlParameter("@РС", newRs.Рс),
                                                   new SqlParameter("@Наименование_банка", newRs.НаименованиеБанка),
                                                   new SqlParameter("@БИК", newRs.Бик),
                                                   new SqlParameter("@КС", newRs.Кс),
                                                   new SqlParameter("@Филиал", newRs.Филиал),
                                                   new SqlParameter("@Код_нового_партнера", newClientId));
        }

        /// <summary>
        /// Deletes both staging rows once the stored procedure has run, whatever it returned.
        /// ChangeClient, which stages no account, passes 0 as newRsId, and so does CreateNewClient
        /// for a partner without an account row.
        /// </summary>
        private void CleanNewClientAndNewRs(Int32 newClientId, Int32 newRsId)
        {
            MarketConnection.ExecuteNonQuery(@"
                DELETE FROM wm_Новый_партнер 
                WHERE       [Код нового партнера]           =   @Код_нового_партнера;

                DELETE FROM wm_Новый_расчетный_счет 
                WHERE       [Код нового расчетного счета]   =   @Код_нового_расчетного_счета",
                new SqlParameter("@Код_нового_партнера", newClientId),
                new SqlParameter("@Код_нового_расчетного_счета", newRsId));
        }

	    /// <summary>
	    /// Differs from InsertNewClient only by also writing Код_партнера, the market code the web
	    /// row already holds. The same stored procedure is then called on this staging row.
	    /// </summary>
	    private Int32 InsertChangedClient(WebClient client)
        {
            return (int) (decimal) MarketConnection.ExecuteScalar(@"
                INSERT INTO wm_Новый_партнер
                            (Наименование_партнера,
                             Пункт_разгрузки,
                             логин,
                             пароль,
                             Адрес,
                             ОКПО,
                             Контактные_телефоны,
                             ИНН,
                             Доверенное_лицо,
                             Код_партнера,
                             Электронная_почта,
                             Город)
                VALUES      (@Наименование_партнера,
                             @Пункт_разгрузки,
                             @логин,
                             @пароль,
                             @Адрес,
                             @ОКПО,
                             @Контактные_телефоны,
                             @ИНН,
                             @Доверенное_лицо,
                             @Код_партнера,
                             @Электронная_почта,
                             @Город);
                SELECT      SCOPE_IDENTITY();",
                                                   new SqlParameter("@Наименование_партнера",
                                                                    client.НаименованиеПартнера.EnsureMaxLength(100)),
                                                   new SqlParameter("@Пункт_разгрузки",
                                                                    client.ПунктРазгрузки.EnsureMaxLength(100)),
                                                   new SqlParameter("@логин",
                                                                    client.Логин.EnsureMaxLength(70)),
                                                   new SqlParameter("@пароль",
                                                                    client.Пароль.EnsureMaxLength(70)),
                                                   new SqlParameter("@Адрес",
                                                                    client.Адрес.EnsureMaxLength(150)),
                                                   new SqlParameter("@ОКПО", client.Окпо.EnsureMaxLength(20)),
                                                   new SqlParameter("@Контактные_телефоны",
                                                                    client.КонтактныеТелефоны.EnsureMaxLength(20)),
                                                   new SqlParameter("@ИНН", client.Инн.EnsureMaxLength(50)),
                                                   new SqlParameter("@Доверенное_лицо",
                                                                    client.ДоверенноеЛицо.EnsureMaxLength(50)),
                                                   new SqlParameter("@Код_партнера", client.КодПартнера),
                                                   new SqlParameter("@Электронная_почта",
                                                                    client.ЭлектроннаяПочта.EnsureMaxLength(50)),
                                                   new SqlParameter("@Город", client.Город.EnsureMaxLength(40)));
        }

	    /// <summary>
	    /// Reads flagged rows that already have a market code and no registration error. On
	    /// код_партнера this is the complement of LoadNewClients, but it does not require a login.
	    /// </summary>
	    private IEnumerable<WebClient> LoadChangedClients()
        {
            var result = new List<WebClient>();
            using (
                MySqlDataReader rdr = MySqlConnection.ExecuteReader(@"
                SELECT  *
                FROM    `партнеры`
                WHERE   (`Изменен`      =   1)          AND
                        (ISNULL(`Ошибка_регистрации`))  AND
                        (`Код_партнера` <>  0)"))
            {
                while (rdr.Read())
                {
                    // This WebClient constructor takes Код_партнера between the e-mail and bp;
                    // ChangeClient later uses that code as the key for all its MySQL updates.
                    result.Add(new WebClient(
                                   (int) rdr["Внутренний_код"],
                                   Utils.SafeConvertToString(rdr["Наименование_партнера"]),
                                   Utils.SafeConvertToString(rdr["Пункт_разгрузки"]),
                                   Utils.SafeConvertToString(rdr["логин"]),
                                   Utils.SafeConvertToString(rdr["пароль"]),
                                   Utils.SafeConvertToString(rdr["Адрес"]),
                                   Utils.SafeConvertToString(rdr["Доверенное_лицо"]),
                                   Utils.SafeConvertToString(rdr["ОКПО"]),
                                   Utils.SafeConvertToString(rdr["Контактные_телефоны"]),
                                   Utils.SafeConvertToString(rdr["ИНН"]),
                                   Utils.SafeConvertToString(rdr["Электронная_почта"]),
                                   (int) rdr["Код_партнера"],
                                   (byte[]) rdr["bp"],
                                   Utils.SafeConvertToString(rdr["Город"])));
                }
                rdr.Close();
            }

            return result;
        }

        /// <summary>
        /// Mails the configured manager address about a newly created partner, quoting the market
        /// code idMarketClient. It does nothing when NotifyManagerNewClient is off.
        /// </summary>
        private void SendEmailNotifyNewClient(WebClient client, Int32 idMarketClient)
        {
            if (!WebMagazin.NotifyManagerNewClient)
                return;

            string sendTo = WebMagazin.EmailManagerNewClient.Trim();

            // An empty address is written to the service log and the event log as a warning, and
            // no mail is sent.
            if (String.IsNullOrEmpty(sendTo))
            {
                String msg = "Отсутствуют адрес электронной почты для уведомления о новом партнере.";
                Log.WriteLine(msg);
                ServiceEventLog.Warrning(msg);
                return;
            }

            var subject = String.Format("Зарегистрирован новый партнер {0}", client.НаименованиеПартнера);

            var body = new StringBuilder();
            body.AppendLine("Здраствуйте!")
                .AppendLine()
                .AppendLine(subject)
                .AppendLine()
                .AppendFormat("Веб магазин: {0}", WebMagazin.SiteUrl)
                .AppendLine()
                .AppendFormat("Дата регистрации: {0}",
                              DateTime.Now.ToString("dd.MM.yy HH:mm:ss"))
                .AppendLine()
                .AppendFormat("Код партнера: {0}", idMarketClient)
                .AppendLine()
                .AppendFormat("Контактные телефоны: {0}", client.КонтактныеТелефоны)
                .AppendLine()
                .AppendFormat("Адрес электронной почты: {0}", client.ЭлектроннаяПочта)
                .AppendLine()
                .AppendLine()
                .AppendLine("Система веб-заказов \"Маркет Online\"");

            // Send failures are logged and swallowed here, so a mail error does not escape into
            // CreateNewClient and stop its transaction from completing.
            try
            {
                WebMagazinService.SmtpExchange.SendEmail(MarketBaseName, WebMagazin, sendTo, subject, body.ToString());
            }
            catch (Exception e)
            {
                var msg = String.Format("Ошибка отправки уведомления о регистрации нового партнера {0}.",
                                        client.НаименованиеПартнера);
                Log.WriteException(e, msg);
                ServiceEventLog.Error(msg, e);
            }
        }

	    /// <summary>
	    /// Sends the partner its login and password at the address it registered with. Only the
	    /// SmtpServer setting is checked, so this mail is skipped when no server is set, regardless
	    /// of the manager-notification flag.
	    /// </summary>
	    private void SendEmailToNewClient(WebClient client)
        {
            if (String.IsNullOrEmpty(WebMagazin.SmtpServer))
                return;

            // The try also covers building the message, so any failure in this method is logged
            // rather than propagated into CreateNewClient's transaction.
            try
            {
                String subject = String.Format("Успешная регистрация на сайте {0}", WebMagazin.SiteUrl);

                var body = new StringBuilder();
                body.AppendFormat("Здраствуйте {0}!", client.НаименованиеПартнера)
                    .AppendLine()
                    .AppendLine()
                    .AppendFormat("Вы зарегистрированы в Веб магазине {0}", WebMagazin.SiteUrl)
                    .AppendLine()
                    .AppendFormat("Логин: {0}", client.Логин)
                    .AppendLine()
                    .AppendFormat("Пароль: {0}", client.Пароль)
                    .AppendLine()
                    .AppendLine()
                    .AppendLine("Система веб-заказов \"Маркет Online\"");

                WebMagazinService.SmtpExchange.SendEmail(MarketBaseName, WebMagazin, client.ЭлектроннаяПочта, subject, body.ToString());
            }
            catch (Exception e)
            {
                String msg = String.Format("Ошибка отправки уведомления регистрации партнера {0}.",
                                           client.НаименованиеПартнера);

                Log.WriteException(e, msg);

                ServiceEventLog.Error(msg, e);
            }
        }

	    /// <summary>
	    /// Registers one web partner in the market database and records the result on the web side,
	    /// all inside one TransactionScope. If any step throws before ts.Complete(), the scope is
	    /// disposed uncompleted and its enlisted work is rolled back. The exception then reaches
	    /// ImportNew, which stops processing the remaining partners.
	    /// </summary>
	    private void CreateNewClient(WebClient client, NewRs newRsRec)
        {
            // Required makes this scope join the caller's ambient transaction if there is one, in
            // which case the outer scope decides whether the work commits.
            using (var ts = new System.Transactions.TransactionScope(System.Transactions.TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                Int32 newClientId = InsertNewClient(client);
                // A partner without a matching account row gets newRsId = 0, which is then passed
                // on to CleanNewClientAndNewRs.
                Int32 newRsId = newRsRec == null ? 0 : InsertNewRs(newRsRec, newClientId);
                // The procedure reports a text result through this output parameter (up to 300
                // characters) and a numeric result through the return value. A positive value is
                // used as the new market partner code; zero or less is treated as a failure.
                var oParam = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) {Direction = ParameterDirection.Output};
                var retVal = new SqlParameter("Return", SqlDbType.Int) {Direction = ParameterDirection.ReturnValue};
                MarketConnection.ExecuteNonQuery(CommandType.StoredProcedure, "wm_Создание_партнера",
                                                 new List<SqlParameter>
                                                     {
                                                         new SqlParameter("@Код_записи_партнера", newClientId),
                                                         new SqlParameter("@Код_магазина", WebMagazin.Cod),
                                                         oParam,
                                                         retVal
                                                     });
                // Staging rows are removed before the result is examined, so they are gone in both
                // branches below.
                CleanNewClientAndNewRs(newClientId, newRsId);
                var return_value = (int) retVal.Value;
                if (return_value <= 0)
                {
                    String msg = String.Format("Ошибка регистрации нового партнера: {0}", oParam.Value);
                    ServiceEventLog.Warrning(msg);
                    Log.WriteLine(msg);
                    // The procedure's message is stored on the web row. From then on, a non-NULL
                    // Ошибка_регистрации keeps the row out of both LoadNewClients and
                    // LoadChangedClients.
                    MySqlConnection.ExecuteNonQuery(@"
                        UPDATE  `партнеры`
                        SET     `Ошибка_регистрации`    =   {0}
                        WHERE   `Внутренний_код`        =   {1}", Utils.ConvertToString(oParam.Value),
                                                    client.ВнутреннийКод);
                    // Only the return value -2 is stored in Код_ошибки; any other failure code
                    // leaves that column unchanged.
                    if (return_value == -2)
                        MySqlConnection.ExecuteNonQuery(@"
                            UPDATE  `партнеры`
                            SET     `Код_ошибки`        =   {0}
                            WHERE   `Внутренний_код`    =   {1}", return_value, client.ВнутреннийКод);
                }
                else
                {
                    // Writing the positive return value into код_партнера moves the row out of the
                    // new-partner query. The next update gives the partner's web documents the
                    // same code, matched by the internal web id.
                    MySqlConnection.ExecuteNonQuery(@"
                        UPDATE  `партнеры`
                        SET     `код_партнера`      =   {0}
                        WHERE   `Внутренний_код`    =   {1}", return_value, client.ВнутреннийКод);
                    MySqlConnection.ExecuteNonQuery(@"
                        UPDATE  `документы`
                        SET     `Код_партнера`              =   {0}
                        WHERE   `Внутренний_код_партнера`   =   {1}", return_value, client.ВнутреннийКод);

                    var msg = String.Format("Создан новый партнер: Код партнера: {0}, Наименование партнера: {1}",
                                            return_value,
                                            client.НаименованиеПартнера);
                    // Both mails are sent after the MySQL updates; send errors inside each mail
                    // method are caught and logged there.
                    SendEmailNotifyNewClient(client, return_value);
                    SendEmailToNewClient(client);
                    ServiceEventLog.Information(msg);
                    Log.WriteLine(msg);
                    // Passes the partner's web documents to DocumentActions with the new market
                    // code and the internal web id, tagged DocumentSource.NewClients. This still
                    // runs inside the scope, so an exception there undoes the registration work
                    // above.
                    var ii = new ImportDocumentInfo(return_value, client.ВнутреннийКод);
                    DocumentActions.DoWork(context, ii, DocumentSource.NewClients);
                }
                // This update is reached in both branches, so a failed registration is unflagged
                // too. Together with the stored error text, that keeps the row from being retried
                // on every pass.
                MySqlConnection.ExecuteNonQuery(@"
                    UPDATE  `партнеры`
                    SET     `Изменен`           =   0
                    WHERE   `Внутренний_код`    =   {0}", client.ВнутреннийКод);
                // Marks the scope to commit on disposal; this line is skipped if anything above
                // threw.
                ts.Complete();
            }
        }

	    /// <summary>
        /// Экспорт новых партнеров из веб-магазинов
        /// </summary>
        public void ImportNew()
        {
            // The try surrounds the whole loop: an exception for one partner ends this run for
            // every partner after it. Partners already processed keep their committed
            // transactions.
            try
            {
                IEnumerable<WebClient> newClients = LoadNewClients();
                // Loaded once per run and searched for each partner, instead of being queried once
                // per partner.
                List<NewRs> newRs = LoadNewRs();
                foreach (WebClient client in newClients)
                {
                    Int32 internalClientId = client.ВнутреннийКод;
                    // Find returns the first account with this internal id, or null if there is
                    // none; if a partner has two account rows, only the first is staged.
                    NewRs newRsRec = newRs.Find(rs => rs.ВнутреннийКодПартнера == internalClientId);
                    CreateNewClient(client, newRsRec);
                }
            }
            catch (Exception e)
            {
                Log.WriteException(e, "Ошибка импорта новых клиентов");
            }
        }

        /// <summary>
        /// Pushes edits to an existing partner through the same staging table and stored procedure
        /// as CreateNewClient, but with no bank account, no mails and no document import. Web rows
        /// are matched by код_партнера rather than by internal id, so every web row sharing that
        /// code receives the error text, the error code and the cleared flag.
        /// </summary>
        private void ChangeClient(WebClient client)
        {
            using (var ts = new System.Transactions.TransactionScope(System.Transactions.TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                Int32 newClientId = InsertChangedClient(client);
                var oParam = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) {Direction = ParameterDirection.Output};
                var retVal = new SqlParameter("Return", SqlDbType.Int) {Direction = ParameterDirection.ReturnValue};
                MarketConnection.ExecuteNonQuery(CommandType.StoredProcedure, "wm_Создание_партнера",
                                                 new List<SqlParameter>
                                                     {
                                                         new SqlParameter("@Код_записи_партнера", newClientId),
                                                         new SqlParameter("@Код_магазина", WebMagazin.Cod),
                                                         oParam,
                                                         retVal
                                                     });
                // Passes 0 as the account id, because this path stages no account.
                CleanNewClientAndNewRs(newClientId, 0);
                var return_value = (int) retVal.Value;
                if (return_value <= 0)
                {
                    String msg = String.Format("Ошибка изменения реквизитов партнера: {0}", oParam.Value);
                    ServiceEventLog.Warrning(msg);
                    Log.WriteLine(msg);
                    MySqlConnection.ExecuteNonQuery(@"
                        UPDATE  `партнеры`
                        SET     `Ошибка_регистрации`    =   {0}
                        WHERE   `код_партнера`          =   {1}", Utils.ConvertToString(oParam.Value),
                                                    client.КодПартнера);
                    if (return_value == -2)
                        MySqlConnection.ExecuteNonQuery(@"
                            UPDATE  `партнеры`
                            SET     `Код_ошибки`    =   {0}
                            WHERE   `код_партнера`  =   {1}", return_value, client.КодПартнера);
                }
                else
                {
                    var msg = String.Format("Изменены реквизиты партнера: Код партнера: {0}, Наименование партнера: {1}",
                                            return_value,
                                            client.НаименованиеПартнера);
                    ServiceEventLog.Information(msg);
                    Log.WriteLine(msg);
                }
                MySqlConnection.ExecuteNonQuery(@"
                    UPDATE  `партнеры`
                    SET     `Изменен`       =   0
                    WHERE   `код_партнера`  =   {0}", client.КодПартнера);
                ts.Complete();
            }
        }

        /// <summary>
        /// Экспорт реквизитов партнеров, которые были изменены через веб-магазины
        /// </summary>
        public void ImportChanged()
        {
            try
            {
                // Each partner runs in its own transaction, so an exception stops the loop while
                // edits already committed stay in place.
                foreach (WebClient client in LoadChangedClients())
                    ChangeClient(client);
            }
            catch (Exception e)
            {
                Log.WriteException(e, "Ошибка изменения реквизитов клиентов");
            }
        }
	}
}
