using System;
using System.Data.SqlClient;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Data;

namespace GaldaTix.Utils.EgaisExchange
{
	/// <summary>
	/// Настройки обмена с ЕГАИС, хранящиеся в таблице egaisExchange.
	/// </summary>
	[SqlTable("egaisExchange")]
	public class EgaisExchangeInfo
	{
		#region Constants, Private Fields

		private const int CountOfSupportedTables = 1;

		private const string CmdSelectOne = "SELECT TOP 1 * FROM [egaisExchange]";

		private const string CmdCreateNew = "INSERT INTO [egaisExchange] ([Активный]) VALUES (0)";

		private const string CmdTableExists = @"SELECT COUNT(*) AS [Количество таблиц]
                FROM (SELECT TABLE_NAME
                    FROM INFORMATION_SCHEMA.TABLES WITH (NOLOCK)
                    WHERE TABLE_NAME IN ('egaisExchange')) T";

		private const string CmdUpdateUserKey = "UPDATE [egaisExchange] SET [Ключ_пользователя]=@userKey WHERE [Код_записи]=@id";

		private const string CmdUpdateLastImportTime = "UPDATE [egaisExchange] SET [Время_последнего_импорта]={0} WHERE [Код_записи]={1}";

		private static readonly SqlGenerator TheSqlGenerator = new SqlGenerator(typeof(EgaisExchangeInfo));

		#endregion

		#region Constructors

		public EgaisExchangeInfo(bool active, Schedule importSchedule, DateTime lastImportTime, int idMarketUser, CryptData userKey, string stores)
			: this(0, active, importSchedule, lastImportTime, idMarketUser, userKey, stores)
		{
		}

		private EgaisExchangeInfo(int id, bool active, Schedule importSchedule, DateTime lastImportTime, int idMarketUser, CryptData userKey, string stores)
		{
			ID = id;
			Active = active;
			ImportSchedule = importSchedule;
			IdMarketUser = idMarketUser;
			UserKey = userKey;
			LastImportTime = lastImportTime;
			Stores = stores;
		}

		public EgaisExchangeInfo()
		{
		}

		#endregion

		#region Public Properties

		[SqlColumn("Код_записи", AutoIncrement = true)]
		public int ID { get; private set; }

		[SqlColumn("Активный")]
		public bool Active { get; private set; }

		[SqlMultiColumns("Begin", "Начало_импорта", "TotalMinutes")]
		[SqlMultiColumns("End", "Конец_импорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfWeek", "Дни_недели_импорта")]
		[SqlMultiColumns("Period", "Период_импорта", "TotalMinutes")]
		[SqlMultiColumns("DayOfMonth", "День_месяца_импорта")]
		public Schedule ImportSchedule { get; private set; }

		[SqlColumn("Код_пользователя")]
		public int IdMarketUser { get; private set; }

		public CryptData UserKey { get; private set; }

		public DateTime LastImportTime { get; private set; }

		[SqlColumn("Склады")]
		public string Stores { get; private set; }

		#endregion

		#region Public Methods

		public bool HaveChanges(EgaisExchangeInfo newExchangeInfo)
		{
			return !String.IsNullOrEmpty(TheSqlGenerator.BuildUpdate(this, newExchangeInfo));
		}

		/// <summary>
		/// Вернет true если основная таблица и числовые проверяемые таблицы внутри данной таблицы считаются поддерживаемыми.
		/// </summary>
		/// <param name="connectionString">Строка соединения с MS SQL сервером, содержащая в себе имя БД.</param>
		public static bool IsSupported(string connectionString)
		{
			if (string.IsNullOrEmpty(connectionString))
			{
				throw new ArgumentNullException("connectionString");
			}

			using (var cnn = new SqlConnection(connectionString))
			{
				cnn.Open();
				try
				{
					return IsSupported(cnn);
				}
				finally
				{
					cnn.Close();
				}
			}
		}

		/// <summary>
		/// Вернет true если основная таблица и числовые проверяемые таблицы внутри данной таблицы считаются поддерживаемыми.
		/// </summary>
		/// <param name="connection">Открытое соединение с MS SQL сервером.</param>
		public static bool IsSupported(SqlConnection connection)
		{
			if (connection == null)
			{
				throw new ArgumentNullException("connection");
			}

			var isSupported = false;
			using (var cmd = connection.CreateCommand())
			{
				cmd.CommandText = CmdTableExists;
				cmd.CommandType = System.Data.CommandType.Text;
				cmd.CommandTimeout = 360;
				using (var reader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow))
				{
					if (reader.Read())
					{
						isSupported = reader.GetInt32(0) == CountOfSupportedTables;
					}

					reader.Close();
				}
			}

			return isSupported;
		}

		/// <summary>
		/// Обновление информации об обмене с телепортом в БД.
		/// Недопустимо изменять:
		/// 1. Время последнего импорта - используйте для этого перегрузку метода<see cref="UpdateLastImportTime(string,System.DateTime)"/>
		/// и перегрузка с<see cref="System.Data.SqlClient.SqlConnection"/>.
		/// </summary>
		/// <param name="connectionString">Строка соединения с MS SQL сервером, содержащая в себе имя БД.</param>
		/// <param name="newExchangeInfo">Новое значение информации о обмене с телепортом.</param>
		public void Update(string connectionString, EgaisExchangeInfo newExchangeInfo)
		{
			if (string.IsNullOrEmpty(connectionString))
			{
				throw new ArgumentNullException("connectionString");
			}

			using (var cnn = new SqlConnection(connectionString))
			{
				cnn.Open();
				try
				{
					Update(cnn, newExchangeInfo);
				}
				finally
				{
					cnn.Close();
				}
			}
		}

		/// <summary>
		/// Обновление информации об обмене с телепортом в БД.
		/// Недопустимо изменять:
		/// 1. Время последнего импорта - используйте для этого перегрузку метода <see cref="UpdateLastImportTime(System.Data.SqlClient.SqlConnection, System.DateTime)"/>
		/// и перегрузка с<see cref="System.Data.SqlClient.SqlConnection"/>.
		/// </summary>
		/// <param name="connection">Открытое соединение с MS SQL сервером.</param>
		/// <param name="newExchangeInfo">Новое значение информации о обмене с телепортом.</param>
		public void Update(SqlConnection connection, EgaisExchangeInfo newExchangeInfo)
		{
			if (connection == null)
			{
				throw new ArgumentNullException("connection");
			}

			if (newExchangeInfo == null)
			{
				throw new ArgumentNullException("newExchangeInfo");
			}

			if (ID == 0)
			{
				throw new EgaisExchangeInfoException("Попытка обновления не созданого EgaisExchangeInfo");
			}

			var updateCmd = TheSqlGenerator.BuildUpdate(this, newExchangeInfo);
			if (string.IsNullOrEmpty(updateCmd) && UserKey == newExchangeInfo.UserKey)
			{
				return;
			}

			using (var tran = connection.BeginTransaction())
			{
				try
				{
					using (var cmd = connection.CreateCommand())
					{
						cmd.Transaction = tran;
						cmd.CommandTimeout = 360;

						if (!string.IsNullOrEmpty(updateCmd))
						{
							cmd.CommandText = updateCmd;
							cmd.CommandType = System.Data.CommandType.Text;
							cmd.ExecuteNonQuery();
						}

						if (UserKey != newExchangeInfo.UserKey)
						{
							cmd.CommandText = CmdUpdateUserKey;
							cmd.Parameters.AddWithValue("@userKey", newExchangeInfo.UserKey.ToByteArray());
							cmd.Parameters.AddWithValue("@id", ID);
							cmd.ExecuteNonQuery();
						}
					}

					tran.Commit();
				}
				catch
				{
					tran.Rollback();
					throw;
				}
			}

			// Если все нормально, то отослать значения вперед.
			Active = newExchangeInfo.Active;
			ImportSchedule = newExchangeInfo.ImportSchedule;
			IdMarketUser = newExchangeInfo.IdMarketUser;
			Stores = newExchangeInfo.Stores;
			UserKey = newExchangeInfo.UserKey;
		}

		public void UpdateLastImportTime(string connectionString, DateTime lastImportTime)
		{
			if (string.IsNullOrEmpty(connectionString))
			{
				throw new ArgumentNullException("connectionString");
			}

			using (var cnn = new SqlConnection(connectionString))
			{
				cnn.Open();
				try
				{
					UpdateLastImportTime(cnn, lastImportTime);
				}
				finally
				{
					cnn.Close();
				}
			}
		}

		public void UpdateLastImportTime(SqlConnection connection, DateTime lastImportTime)
		{
			if (connection == null)
			{
				throw new ArgumentNullException("connection");
			}

			if (ID == 0)
			{
				throw new EgaisExchangeInfoException("Попытка обновления 'Время последнего импорта' не созданого LordaDorInfo");
			}

			UpdateLastTimeCore(connection, ID, lastImportTime, CmdUpdateLastImportTime);
			LastImportTime = lastImportTime;
		}

		/// <summary>
		/// Получить информацию об обмене с телепортом из базы данных.
		/// В случае, если в таблице телепорта нет ни одной записи – запись создается автоматически.
		/// </summary>
		/// <param name="connectionString">Строка соединения с MS SQL сервером, содержащая в себе имя БД.</param>
		public static EgaisExchangeInfo FromDb(string connectionString)
		{
			if (string.IsNullOrEmpty(connectionString))
			{
				throw new ArgumentNullException("connectionString");
			}

			using (var sqlCnn = new SqlConnection(connectionString))
			{
				sqlCnn.Open();
				try
				{
					return FromDb(sqlCnn);
				}
				finally
				{
					sqlCnn.Close();
				}
			}
		}

		/// <summary>
		/// Получить информацию об обмене с телепортом из базы данных.
		/// В случае, если в таблице телепорта нет ни одной записи – запись создается автоматически.
		/// </summary>
		/// <param name="connection">Открытое соединение с MS SQL сервером.</param>
		public static EgaisExchangeInfo FromDb(SqlConnection connection)
		{
			if (connection == null)
			{
				throw new ArgumentNullException("connection");
			}

			EgaisExchangeInfo exchangeInfo = null;
			do
			{
				using (var cmd = connection.CreateCommand())
				{
					cmd.CommandText = CmdSelectOne;
					cmd.CommandType = System.Data.CommandType.Text;
					cmd.CommandTimeout = 360;
					using (var reader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow))
					{
						if (reader.Read())
						{
							exchangeInfo = DataUtils.CreateObjectFromDataRecord<EgaisExchangeInfo>(reader);
							exchangeInfo.UserKey = ConvertUtils.SafeCastBlobToCryptData(reader["Ключ_пользователя"]);
							exchangeInfo.ImportSchedule = new Schedule(new ScheduleTime((int)reader["Период_импорта"]),
								new ScheduleTime((int)reader["Начало_импорта"]), new ScheduleTime((int)reader["Конец_импорта"]),
								(ScheduleDayOfWeek)reader["Дни_недели_импорта"], (int)reader["день_месяца_импорта"]);
						}

						reader.Close();
					}
				}

				if (exchangeInfo == null)
				{
					using (var cmd = connection.CreateCommand())
					{
						cmd.CommandText = CmdCreateNew;
						cmd.CommandType = System.Data.CommandType.Text;
						cmd.CommandTimeout = 360;
						cmd.ExecuteNonQuery();
					}
				}
			} while (exchangeInfo == null);

			return exchangeInfo;
		}

		#endregion

		#region Private Methods

		private static void UpdateLastTimeCore(SqlConnection connection, int cod, DateTime time, string updateCommandText)
		{
			using (var cmd = connection.CreateCommand())
			{
				cmd.CommandText = string.Format(updateCommandText, ConvertUtils.DateTimeToSqlString(time), cod);
				cmd.ExecuteNonQuery();
			}
		}

		#endregion
	}

	[Serializable]
	class EgaisExchangeInfoException : Exception
	{
		public EgaisExchangeInfoException()
		{
		}

		public EgaisExchangeInfoException(string message) : base(message)
		{
		}

		public EgaisExchangeInfoException(string message, Exception inner) : base(message, inner)
		{
		}

		protected EgaisExchangeInfoException(
			System.Runtime.Serialization.SerializationInfo info,
			System.Runtime.Serialization.StreamingContext context)
			: base(info, context)
		{
		}
	}
}
