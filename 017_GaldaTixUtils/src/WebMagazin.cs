/*
 * Persists web shop settings in the "Веб магазины" SQL Server table and reads them back. Each
 * public operation has a connection-string overload that opens its own connection and a
 * SqlConnection overload that does the work. Inserts and updates are built by a static
 * SqlGenerator from the SqlColumn and SqlMultiColumns attributes on the properties. The user key,
 * SMTP password and last import/export times are written by separate parameterized or formatted
 * commands instead. Every read first converts rows whose stored "Версия расписания" is not 2 to
 * the current Schedule layout, and only then builds objects from the rows.
 */
namespace GaldaTix.Utils
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Data.SqlClient;
	using System.Transactions;
	using GaldaTix.Utils.Cryptography;
	using GaldaTix.Utils.Data;
	using GaldaTix.Utils.Db;

	[SqlTable("Веб магазины")]
	public class WebMagazin
	{
		/// <summary>
		/// Built once from this type's attributes and shared by Insert, Update and HaveChanges, so
		/// a property's attribute changes both the generated INSERT and the UPDATE diff.
		/// </summary>
		private static readonly SqlGenerator MySqlGenerator = new SqlGenerator(typeof(WebMagazin));

		/// <summary>
		/// Creates an unsaved shop: Cod is 0, both last times are DateTime.MinValue and both keys
		/// are CryptData.Empty. Cod of 0 is what Insert requires of this instance and what Update
		/// requires of the new-values instance.
		/// </summary>
		public WebMagazin(string name, string url, bool active, int codMarketUser, bool agentOrDogovorUser, string mySqlUrl, int mySqlPort, string mySqlDbName, string mySqlLogin, string mySqlPassword, int codFilterTovar, int codFilterClient, Schedule importSchedule, Schedule exportSchedule, bool workWithAgents, string ftpUrl, string ftpLogin, string ftpPassword, int ftpPort, string ftpDirectory, string localDirectory, int codFilterStore, bool withoutOrderLimitation, string siteUrl, int defaultPrice, bool notifyStatusChangedByEmail, string smtpServer, int smtpPort, string smtpFrom, bool splitByStores, bool noExportStore, int forTovarTreeUse, bool notifyManagerNewClient, string emailManagerNewClient, bool notifyManagerNewOrder, string emailManagerNewOrder, bool useEmailManagerClientContractNewOrder, bool getOrderNewClient, bool isSslEnabled)
			: this(0, name, url, active, codMarketUser, agentOrDogovorUser, mySqlUrl, mySqlPort, mySqlDbName, mySqlLogin, mySqlPassword, codFilterTovar, codFilterClient, importSchedule, exportSchedule, workWithAgents, ftpUrl, ftpLogin, ftpPassword, ftpPort, ftpDirectory, localDirectory, DateTime.MinValue, DateTime.MinValue, CryptData.Empty, codFilterStore, withoutOrderLimitation, siteUrl, defaultPrice, notifyStatusChangedByEmail, smtpServer, smtpPort, smtpFrom, CryptData.Empty, splitByStores, noExportStore, forTovarTreeUse, notifyManagerNewClient, emailManagerNewClient, notifyManagerNewOrder, emailManagerNewOrder, useEmailManagerClientContractNewOrder, getOrderNewClient, isSslEnabled)
		{
		}

		/// <summary>
		/// Used by the public constructor and by CreateWebMagazin when materializing a row. It
		/// takes the stored code, times and keys that the public constructor fills with defaults.
		/// The defaultPrice argument ends up in GuestPrice.
		/// </summary>
		private WebMagazin(int cod, string name, string url, bool active, int codMarketUser, bool agentOrDogovorUser, string mySqlUrl, int mySqlPort, string mySqlDbName, string mySqlLogin, string mySqlPassword, int codFilterTovar, int codFilterClient, Schedule importSchedule, Schedule exportSchedule, bool workWithAgents, string ftpUrl, string ftpLogin, string ftpPassword, int ftpPort, string ftpDirectory, string localDirectory, DateTime lastImportTime, DateTime lastExportTime, CryptData userKey, int codFilterStore, bool withoutOrderLimitation, string siteUrl, int defaultPrice, bool notifyStatusChangedByEmail, string smtpServer, int smtpPort, string smtpFrom, CryptData smtpKey, bool splitByStores, bool noExportStore, int forTovarTreeUse, bool notifyManagerNewClient, string emailManagerNewClient, bool notifyManagerNewOrder, string emailManagerNewOrder, bool useEmailManagerClientContractNewOrder, bool getOrderNewClient, bool isSslEnabled)
		{
			IsSslEnabled = isSslEnabled;
			this.Cod = cod;
			this.Name = name;
			this.Url = url;
			this.Active = active;
			this.CodMarketUser = codMarketUser;
			this.AgenOrDogovorUser = agentOrDogovorUser;
			this.MySqlUrl = mySqlUrl;
			this.MySqlPort = mySqlPort;
			this.MySqlDbName = mySqlDbName;
			this.MySqlLogin = mySqlLogin;
			this.MySqlPassword = mySqlPassword;
			this.CodFilterTovar = codFilterTovar;
			this.CodFilterClient = codFilterClient;
			this.ImportSchedule = importSchedule;
			this.ExportSchedule = exportSchedule;
			this.WorkWithAgents = workWithAgents;
			this.FtpUrl = ftpUrl;
			this.FtpLogin = ftpLogin;
			this.FtpPassword = ftpPassword;
			this.FtpPort = ftpPort;
			this.FtpDirectory = ftpDirectory;
			this.LocalDirectory = localDirectory;
			this.LastImportTime = lastImportTime;
			this.LastExportTime = lastExportTime;
			this.UserKey = userKey;
			this.CodFilterStore = codFilterStore;
			this.WithoutOrderLimitation = withoutOrderLimitation;
			this.SiteUrl = siteUrl;
			this.GuestPrice = defaultPrice;
			this.NotifyStatusChangedByEmail = notifyStatusChangedByEmail;
			this.SmtpServer = smtpServer;
			this.SmtpPort = smtpPort;
			this.SmtpFrom = smtpFrom;
			this.SmtpKey = smtpKey;
			this.SplitByStores = splitByStores;
			this.NoExportStore = noExportStore;
			this.ForTovarTreeUse = forTovarTreeUse;
			this.NotifyManagerNewClient = notifyManagerNewClient;
			this.EmailManagerNewClient = emailManagerNewClient;
			this.NotifyManagerNewOrder = notifyManagerNewOrder;
			this.EmailManagerNewOrder = emailManagerNewOrder;
			this.UseEmailManagerClientContractNewOrder = useEmailManagerClientContractNewOrder;
			this.GetOrderNewClient = getOrderNewClient;
		}

		/// <summary>
		/// Marked AutoIncrement and assigned only by Insert (from the value the insert command
		/// returns) or by Update (copied from the old instance).
		/// </summary>
		[SqlColumn("Код веб магазина", AutoIncrement = true)]
		public int Cod { get; private set; }

		[SqlColumn("Наименование веб магазина")]
		public string Name { get; private set; }

		/// <summary>
		/// Has no SqlColumn attribute, yet CreateWebMagazin fills it from the "URL" column.
		/// </summary>
		public string Url { get; private set; }

		[SqlColumn("Активный")]
		public bool Active { get; private set; }

		[SqlColumn("Код пользователя")]
		public int CodMarketUser { get; private set; }

		[SqlColumn("Торговый агент и пользователь из договора")]
		public bool AgenOrDogovorUser { get; private set; }
		
		[SqlColumn(IgnoreCase=true)]
		public string MySqlUrl { get; private set; }

		[SqlColumn]
		public int MySqlPort { get; private set; }

		[SqlColumn]
		public string MySqlDbName { get; private set; }

		[SqlColumn("Login")]
		public string MySqlLogin { get; private set; }

		[SqlColumn("PW")]
		public string MySqlPassword { get; private set; }

		[SqlColumn("Код фильтра по товару")]
		public int CodFilterTovar { get; private set; }

		[SqlColumn("Код фильтра по партнерам")]
		public int CodFilterClient { get; private set; }

		[SqlColumn("Код фильтра по складам")]
		public int CodFilterStore { get; private set; }

		/// <summary>
		/// Each attribute maps one Schedule member to its own column. The third argument names the
		/// member that is stored (TotalMinutes), and CreateWebMagazin rebuilds the values with
		/// ScheduleTime from those integers.
		/// </summary>
		[SqlMultiColumns("Begin", "Начало импорта", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец импорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни недели импорта")]
		[SqlMultiColumns("Period", "Период импорта с сервера", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День месяца импорта")]
		public Schedule ImportSchedule { get; private set; }

		[SqlMultiColumns("Begin", "Начало экспорта", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец экспорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни недели экспорта")]
		[SqlMultiColumns("Period", "Период экспорта на сервер", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День месяца экспорта")]
		public Schedule ExportSchedule { get; private set; }

		[SqlColumn("Работа с торговыми агентами")]
		public bool WorkWithAgents { get; private set; }

		[SqlColumn(IgnoreCase=true)]
		public string FtpUrl { get; private set; }

		[SqlColumn]
		public string FtpLogin { get; private set; }

		[SqlColumn]
		public string FtpPassword { get; private set; }

		[SqlColumn]
		public int FtpPort { get; private set; }

		[SqlColumn]
		public string FtpDirectory { get; private set; }

		[SqlColumn("Локальная директория обмена", IgnoreCase=true)]
		public string LocalDirectory { get; private set; }

		[SqlColumn("Принимать заказы без ограничений")]
		public bool WithoutOrderLimitation { get; private set; }

		[SqlColumn("Адрес сайта")]
		public string SiteUrl { get; private set; }

		/// <summary>
		/// LastImportTime, LastExportTime and UserKey carry no column attribute. They are loaded in
		/// CreateWebMagazin and written only through UpdateImportLastTime, UpdateExportLastTime and
		/// UpdateUserKey.
		/// </summary>
		public DateTime LastImportTime { get; private set; }

		public DateTime LastExportTime { get; private set; }

		public CryptData UserKey { get; private set; }

		/// <summary>
		/// Constant 2, written with every insert. UpgradeScheduleVersion skips rows that already
		/// hold 2 and converts every other row.
		/// </summary>
		[SqlColumn("Версия расписания")]
		public int ScheduleVersion
		{
			get { return 2; }
		}

		[SqlColumn("Прайс по умолчанию")]
		public int GuestPrice { get; private set; }
		
		[SqlColumn("Отправлять письма при изменении статуса документа")]
		public bool NotifyStatusChangedByEmail { get; private set; }

		[SqlColumn("Smtp сервер")]
		public string SmtpServer { get; private set; }

		[SqlColumn("Smtp порт")]
		public int SmtpPort { get; private set; }

		[SqlColumn("Smtp отправитель")]
		public string SmtpFrom { get; private set; }

		/// <summary>
		/// Read from "Smtp пароль" and written only through UpdateSmtpPassword, never through the
		/// generator.
		/// </summary>
		public CryptData SmtpKey { get; private set; }

		[SqlColumn("Разделение по складам")]
		public bool SplitByStores { get; private set; }

		[SqlColumn("Не экспортировать состояние складов")]
		public bool NoExportStore { get; private set; }

		[SqlColumn("Для дерева товаров использовать")]
		public int ForTovarTreeUse { get; private set; }

		[SqlColumn("Отправлять менеджеру уведомление о регистрации нового партнера")]
		public bool NotifyManagerNewClient { get; private set; }

		[SqlColumn("Email менеджера для уведомления о регистрации нового партнера")]
		public string EmailManagerNewClient { get; private set; }

		[SqlColumn("Отправлять менеджеру уведомление о новом заказе партнера")]
		public bool NotifyManagerNewOrder { get; private set; }

		[SqlColumn("Email менеджера для уведомления о новом заказе партнера")]
		public string EmailManagerNewOrder { get; private set; }

		[SqlColumn("Использовать Email менеджера из договора партнера для уведомления о новом заказе партнера")]
		public bool UseEmailManagerClientContractNewOrder { get; private set; }

		[SqlColumn("Принимать заказы вместе с регистрацией партнеров")]
		public bool GetOrderNewClient { get; private set; }

		[SqlColumn("Smtp SSL Включен")]
		public bool IsSslEnabled { get; private set; }

		/// <summary>
		/// Copies only the five MySQL connection properties into a new MySqlInfo.
		/// </summary>
		public MySqlInfo ToMySqlInfo()
		{
			return new MySqlInfo(MySqlUrl, MySqlPort, MySqlDbName, MySqlLogin, MySqlPassword);
		}

		/// <summary>
		/// Null or empty strings are rejected with ArgumentNullException. The connection is opened
		/// here, passed to the overload, and closed in finally even if the query throws. Every
		/// other connection-string overload below follows this pattern.
		/// </summary>
		public static bool IsWebMagazinSupported(string connectionString)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					return IsWebMagazinSupported(connection);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static bool IsWebMagazinSupported(SqlConnection connection)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			bool result;
			// First query: any row returned means the table exists. With no row, the method
			// returns false without running the second query.
			using (SqlDataReader reader = connection.ExecuteReader(CommandBehavior.SingleRow, String.Format(WMR.TableExists, "Веб магазины")))
			{
				result = reader.Read();
				reader.Close();
			}
			if (result)
			{
				// Second query: the result is true only when its first row's first column is the
				// integer 3. No row, or any other number, gives false.
				using (SqlDataReader reader = connection.ExecuteReader(CommandBehavior.SingleResult, WMR.ScheduleVersionColumnExists))
				{
					result = false;
					if (reader.Read())
						result = reader.GetInt32(0) == 3;
					reader.Close();
				}
			}
			return result;
		}

		/// <summary>
		/// Returns every stored shop, after converting outdated schedule rows, as a read-only list.
		/// </summary>
		public static IList<WebMagazin> SelectAll(string connectionString)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					return SelectAll(connection);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Goes through SelectCore, so schedule conversion happens before any object is built.
		/// </summary>
		public static IList<WebMagazin> SelectAll(SqlConnection connection)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			return SelectCore(connection, WMR.SelectAll);
		}

		/// <summary>
		/// Same flow as SelectAll, but uses the query that returns only the active shops.
		/// </summary>
		public static IList<WebMagazin> SelectAllActive(string connectionString)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					return SelectAllActive(connection);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static IList<WebMagazin> SelectAllActive(SqlConnection connection)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			return SelectCore(connection, WMR.SelectAllActive);
		}

		/// <summary>
		/// Returns null when no shop has the given code.
		/// </summary>
		public static WebMagazin SelectByCode(string connectionString, int cod)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					return SelectByCode(connection, cod);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static WebMagazin SelectByCode(SqlConnection connection, int cod)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			// Runs the same SELECT twice: first to convert any outdated schedule in the matching
			// row, then to read it. Swapping the order would build the object from the old
			// schedule columns.
			UpgradeScheduleVersion(connection, String.Format(WMR.SelectByCode, cod));
			WebMagazin result = null;
			using (SqlDataReader reader = connection.ExecuteReader(CommandBehavior.SingleRow, String.Format(WMR.SelectByCode, cod)))
			{
				if (reader.Read())
					result = CreateWebMagazin(reader);
				reader.Close();
			}
			return result;
		}

		/// <summary>
		/// Checks whether the name is already used. Pass excludeCod 0 when checking a new shop, or
		/// the shop's own code when renaming it so its current row is ignored.
		/// </summary>
		public static bool Exists(string connectionString, string name, int excludeCod)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					return Exists(connection, name, excludeCod);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static bool Exists(SqlConnection connection, string name, int excludeCod)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			if (String.IsNullOrEmpty(name))
				throw new ArgumentNullException("name");
			// Zero is allowed because it selects the no-exclusion query below.
			if (excludeCod < 0)
				throw new ArgumentException("Значение excludeCod должно быть больше или равно нулю");
			// The name is formatted straight into SQL text, so single quotes are doubled first.
			// For example, Shop's becomes Shop''s, which SQL reads back as one quote.
			string safeName = name.Replace("'", "''");
			bool result;
			// With excludeCod 0 it uses FindByName with only the name. Otherwise it uses Exists
			// with the name and the code to skip. Either way, the result is whether at least one
			// row came back.
			using (SqlDataReader reader = (excludeCod == 0
				? connection.ExecuteReader(String.Format(WMR.FindByName, safeName))
				: connection.ExecuteReader(String.Format(WMR.Exists, safeName, excludeCod))))
			{
				result = reader.Read();
				reader.Close();
			}
			return result;
		}

		/// <summary>
		/// Connection-string form of Delete. The code check happens in the inner overload, after
		/// the connection is already open.
		/// </summary>
		public static void Delete(string connectionString, int cod)
		{
			if ((String.IsNullOrEmpty(connectionString)))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					Delete(connection, cod);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Codes of 0 or less are rejected before any SQL runs. The code is formatted into the
		/// delete command text.
		/// </summary>
		public static void Delete(SqlConnection connection, int cod)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			if (cod <= 0)
				throw new ArgumentException("cod должно быть больше нуля");
			connection.ExecuteNonQuery(String.Format(WMR.Delete, cod));
		}

		/// <summary>
		/// Uses the generator's UPDATE diff: any non-empty SET text counts as a change. Both
		/// instances are compared through their attributed properties only, so differences in
		/// UserKey, SmtpKey or the last times are not detected.
		/// </summary>
		public static bool HaveChanges(WebMagazin referenceWebMagazin, WebMagazin changedWebMagazin)
		{
			return !String.IsNullOrEmpty(MySqlGenerator.BuildUpdate(referenceWebMagazin, changedWebMagazin));
		}

		public void Insert(string connectionString)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					Insert(connection);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Only an instance with Cod 0, as produced by the public constructor, can be inserted. On
		/// success Cod becomes the new identity, so a second Insert on the same object throws.
		/// </summary>
		public void Insert(SqlConnection connection)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			if (Cod != 0)
				throw new InvalidOperationException("При добавлении нового Веб магазина значение [Код веб магазина] должно быть равно 0 (ноль)");
			string changes = MySqlGenerator.BuildInsert(this);
			if (String.IsNullOrEmpty(changes))
				throw new InvalidOperationException("Генератор SQL вернул пустую строку для вставки");
			using (SqlDataReader reader = connection.ExecuteReader(String.Format(WMR.Insert, changes)))
			{
				if (reader.Read())
					Cod = (int)(decimal)reader[0];
				else
					throw new InvalidOperationException("Ошибка получения [Код веб магазина]");
				reader.Close();
			}
		}

		/// <summary>
		/// Connection-string form of Update. Both instance checks run in the inner overload after
		/// the connection opens.
		/// </summary>
		public void Update(string connectionString, WebMagazin oldWebMagazin)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					Update(connection, oldWebMagazin);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// This instance carries the new values and must still have Cod 0. The old instance
		/// supplies the row code and the baseline for the diff.
		/// </summary>
		public void Update(SqlConnection connection, WebMagazin oldWebMagazin)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			if (oldWebMagazin == null)
				throw new ArgumentNullException("oldWebMagazin");
			if (oldWebMagazin.Cod <= 0)
				throw new ArgumentException("При обновлении значение [Код веб магазина] старого Веб магазина должно быть больше нуля");
			if (Cod != 0)
				throw new InvalidOperationException("При обновлении Веб магазина значение [Код веб магазина] должно быть равно 0 (ноль)");
			// Only columns whose values differ between the two instances go into the SET text.
			// When nothing differs, no command is sent.
			string changes = MySqlGenerator.BuildUpdate(oldWebMagazin, this);
			if (!String.IsNullOrEmpty(changes))
				connection.ExecuteNonQuery(String.Format(WMR.Update, changes, oldWebMagazin.Cod));
			// Runs whether or not an UPDATE was executed, so afterwards this instance identifies
			// the same row. Calling Update on it again fails the Cod == 0 check.
			Cod = oldWebMagazin.Cod;
		}

		public static void UpdateUserKey(string connectionString, int cod, CryptData userKey)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					UpdateUserKey(connection, cod, userKey);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Parameterized, unlike most commands here, because the key is binary. A null key stores
		/// DB NULL; otherwise ToByteArray supplies the bytes. The code is not validated, so a
		/// nonexistent code simply updates nothing.
		/// </summary>
		public static void UpdateUserKey(SqlConnection connection, int cod, CryptData userKey)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			using (var command = connection.CreateMsSqlCommand(WMR.UpdateUserKey))
			{
				command.Parameters.AddWithValue("@Cod", cod);
				command.Parameters.Add("@userKey", SqlDbType.Binary).Value = userKey == null ? (object) DBNull.Value : userKey.ToByteArray();
				command.ExecuteNonQuery();
			}
		}

		public static void UpdateSmtpPassword(string connectionString, int cod, CryptData smtpPassword)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					UpdateSmtpPassword(connection, cod, smtpPassword);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		/// <summary>
		/// Private, so callers outside the class reach it only through the connection-string
		/// overload. Null is handled as in UpdateUserKey.
		/// </summary>
		private static void UpdateSmtpPassword(SqlConnection connection, int cod, CryptData smtpPassword)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			using (var command = connection.CreateMsSqlCommand(WMR.UpdateSmtpPassword))
			{
				command.Parameters.AddWithValue("@Cod", cod);
				command.Parameters.Add("@smtpPassword", SqlDbType.Binary).Value = smtpPassword == null ? (object) DBNull.Value : smtpPassword.ToByteArray();
				command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Records when the last export ran. The SqlConnection overload runs the formatted command
		/// through UpdateLastTimeCore.
		/// </summary>
		public static void UpdateExportLastTime(string connectionString, int cod, DateTime time)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					UpdateExportLastTime(connection, cod, time);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static void UpdateExportLastTime(SqlConnection connection, int cod, DateTime time)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			UpdateLastTimeCore(connection, cod, time, WMR.UpdateExportLastTime);
		}

		/// <summary>
		/// Import counterpart of UpdateExportLastTime, with the same flow but a different command
		/// text.
		/// </summary>
		public static void UpdateImportLastTime(string connectionString, int cod, DateTime time)
		{
			if (String.IsNullOrEmpty(connectionString))
				throw new ArgumentNullException("connectionString");
			using (SqlConnection connection = new SqlConnection(connectionString))
			{
				connection.Open();
				try
				{
					UpdateImportLastTime(connection, cod, time);
				}
				finally
				{
					connection.Close();
				}
			}
		}

		public static void UpdateImportLastTime(SqlConnection connection, int cod, DateTime time)
		{
			if (connection == null)
				throw new ArgumentNullException("connection");
			UpdateLastTimeCore(connection, cod, time, WMR.UpdateImportLastTime);
		}

		/// <summary>
		/// The command text is expected to take the time as placeholder {0} and the code as {1}.
		/// The time is turned into SQL literal text by ConvertUtils.DateTimeToSqlString before
		/// formatting.
		/// </summary>
		private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
		{
			connection.ExecuteNonQuery(String.Format(updateCommandText, ConvertUtils.DateTimeToSqlString(time), cod));
		}

		/// <summary>
		/// Converts outdated schedules, then maps each row to a WebMagazin. No rows gives an empty
		/// read-only list, not null.
		/// </summary>
		private static IList<WebMagazin> SelectCore(SqlConnection connection, string commandText)
		{
			UpgradeScheduleVersion(connection, commandText);
			List<WebMagazin> magazines = new List<WebMagazin>();
			using (SqlDataReader reader = connection.ExecuteReader(commandText))
			{
				while (reader.Read())
					magazines.Add(CreateWebMagazin(reader));
				reader.Close();
			}
			return magazines.AsReadOnly();
		}

		/// <summary>
		/// Runs in two phases because the same connection carries both the SELECT and the UPDATEs.
		/// All outdated rows are collected and the reader is closed before any update is issued,
		/// since a SqlConnection normally allows only one open reader and no other command while it
		/// is open.
		/// </summary>
		private static void UpgradeScheduleVersion(SqlConnection connection, string selectCommandText)
		{
			List<UpgradeInfo> upgradeInfoCollection = new List<UpgradeInfo>();
			using (SqlDataReader reader = connection.ExecuteReader(selectCommandText))
			{
				while (reader.Read())
				{
					// Rows already at version 2 need nothing. Only the four old-format fields per
					// direction are read; the day-of-month columns are not used in this
					// conversion.
					if ((int)reader["Версия расписания"] == 2)
						continue;
					upgradeInfoCollection.Add(
						new UpgradeInfo(
							(int)reader["Код веб магазина"],
							(int)reader["Период импорта с сервера"],
							(int)reader["Начало импорта"],
							(int)reader["Конец импорта"],
							(ScheduleDayOfWeek)(int)reader["Дни недели импорта"],
							(int)reader["Период экспорта на сервер"],
							(int)reader["Начало экспорта"],
							(int)reader["Конец экспорта"],
							((ScheduleDayOfWeek)(int)reader["Дни недели экспорта"])
					));
				}
				reader.Close();
			}
			// Without this early return, even a read that finds nothing to convert would create a
			// transaction scope.
			if (upgradeInfoCollection.Count == 0)
				return;
			// try to upgrade schedule version of web magazin in transaction
			using (TransactionScope scope = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
			{
				foreach (UpgradeInfo upgradeInfo in upgradeInfoCollection)
				{
					ScheduleOld oldImport = upgradeInfo.Import;
					ScheduleOld oldExport = upgradeInfo.Export;
					// Each old schedule is converted by Schedule.FromOldVersion. Its period, begin
					// and end are then stored as TotalMinutes and its day-of-week flags as int,
					// matching how CreateWebMagazin reads them.
					Schedule newImport = Schedule.FromOldVersion(oldImport);
					Schedule newExport = Schedule.FromOldVersion(oldExport);
					connection.ExecuteNonQuery(
						WMR.UpdateSchedule,
						new SqlParameter("@periodImport", newImport.Period.TotalMinutes),
						new SqlParameter("@beginImport", newImport.Begin.TotalMinutes),
						new SqlParameter("@endImport", newImport.End.TotalMinutes),
						new SqlParameter("@daysOfWeekImport", (int)newImport.DayOfWeek),
						new SqlParameter("@periodExport", newExport.Period.TotalMinutes),
						new SqlParameter("@beginExport", newExport.Begin.TotalMinutes),
						new SqlParameter("@endExport", newExport.End.TotalMinutes),
						new SqlParameter("@daysOfWeekExport", (int)newExport.DayOfWeek),
						new SqlParameter("@id", upgradeInfo.Id));
				}
				scope.Complete();
			}
		}

		/// <summary>
		/// Maps a row to the private constructor by column name. Most columns use direct casts, so
		/// a DB NULL or a different SQL type in any of them throws InvalidCastException. Only the
		/// two time columns and the two blob columns go through ConvertUtils.SafeCast helpers.
		/// </summary>
		private static WebMagazin CreateWebMagazin(IDataRecord reader)
		{
			return new WebMagazin(
				(int)reader["Код веб магазина"],
				(string)reader["Наименование веб магазина"],
				(string)reader["URL"],
				(bool)reader["Активный"],
				(int)reader["Код пользователя"],
				(bool)reader["Торговый агент и пользователь из договора"],
				(string)reader["MySqlUrl"],
				(int)reader["MySqlPort"],
				(string)reader["MySqlDbName"],
				(string)reader["Login"],
				(string)reader["PW"],
				(int)reader["Код фильтра по товару"],
				(int)reader["Код фильтра по партнерам"],
				new Schedule(
					new ScheduleTime((int)reader["Период импорта с сервера"]),
					new ScheduleTime((int)reader["Начало импорта"]),
					new ScheduleTime((int)reader["Конец импорта"]),
					(ScheduleDayOfWeek)(int)reader["Дни недели импорта"],
					(int)reader["День месяца импорта"]),
				new Schedule(
					new ScheduleTime((int)reader["Период экспорта на сервер"]),
					new ScheduleTime((int)reader["Начало экспорта"]),
					new ScheduleTime((int)reader["Конец экспорта"]),
					(ScheduleDayOfWeek)(int)reader["Дни недели экспорта"],
					(int)reader["День месяца экспорта"]),
				(bool)reader["Работа с торговыми агентами"],
				(string)reader["FtpUrl"],
				(string)reader["FtpLogin"],
				(string)reader["FtpPassword"],
				(int)reader["FtpPort"],
				(string)reader["FtpDirectory"],
				(string)reader["Локальная директория обмена"],
				ConvertUtils.SafeCastDateTime(reader["Время последнего импорта"]),
				ConvertUtils.SafeCastDateTime(reader["Время последнего экспорта"]),
				ConvertUtils.SafeCastBlobToCryptData(reader["Ключ пользователя"]),
				(int)reader["Код фильтра по складам"],
				(bool)reader["Принимать заказы без ограничений"],
				(string)reader["Адрес сайта"],
				(int)reader["Прайс по умолчанию"],
				(bool)reader["Отправлять письма при изменении статуса документа"],
				(string)reader["Smtp сервер"],
				(int)reader["Smtp порт"],
				(string)reader["Smtp отправитель"],
				ConvertUtils.SafeCastBlobToCryptData(reader["Smtp пароль"]),
				(bool)reader["Разделение по складам"], 
				(bool)reader["Не экспортировать состояние складов"],
				(int)reader["Для дерева товаров использовать"],
				(bool)reader["Отправлять менеджеру уведомление о регистрации нового партнера"],
				(string)reader["Email менеджера для уведомления о регистрации нового партнера"],
                (bool)reader["Отправлять менеджеру уведомление о новом заказе партнера"],
				(string)reader["Email менеджера для уведомления о новом заказе партнера"],
				(bool)reader["Использовать Email менеджера из договора партнера для уведомления о новом заказе партнера"],
				(bool)reader["Принимать заказы вместе с регистрацией партнеров"],
				(bool)reader["Smtp SSL Включен"]
			);
		}

		/// <summary>
		/// Holds one row's code and its import and export schedules in the old layout between the
		/// read phase and the update phase of UpgradeScheduleVersion.
		/// </summary>
		private sealed class UpgradeInfo
		{
			private readonly int _id;
			private readonly ScheduleOld _oldImport;
			private readonly ScheduleOld _oldExport;

			/// <summary>
			/// Builds both ScheduleOld values from the raw integers read from the row. The argument
			/// order is period, begin, end, then day-of-week flags.
			/// </summary>
			public UpgradeInfo(int id, int periodImport, int beginImport, int endImport, ScheduleDayOfWeek dayOfWeekImport, int periodExport, int beginExport, int endExport, ScheduleDayOfWeek dayOfWeekExport)
			{
				_id = id;
				_oldImport = new ScheduleOld(periodImport, beginImport, endImport, dayOfWeekImport);
				_oldExport = new ScheduleOld(periodExport, beginExport, endExport, dayOfWeekExport);
			}

			public int Id
			{
				get { return _id; }
			}

			public ScheduleOld Import
			{
				get { return _oldImport; }
			}

			public ScheduleOld Export
			{
				get { return _oldExport; }
			}
		}
	}
}
