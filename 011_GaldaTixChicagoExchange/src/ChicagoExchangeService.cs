/*
 * Hosts the exchange for every database on the SQL server that supports it and exposes control of
 * those jobs over IPC remoting. At construction it lists supporting databases, loads each one's
 * settings, builds a DatabaseJobs for each active database whose market user validates, adds its
 * three jobs to one shared JobScheduler and then starts the remoting server. activeJobs, keyed by
 * lower-cased database name and guarded by syncActiveJobs, is the registry the remote calls read
 * and change: SettingsChanged removes one database and reloads, Delete only removes. Disposal
 * stops the remoting server and the scheduler.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Security.Permissions;
using System.Text;
using GaldaTix.Remoting;
using GaldaTix.Remoting.ChicagoExchange;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Threading;
using GaldaTix.ChicagoExchangeUtils;

namespace GaldaTix.ChicagoExchange {
	// Сам сервис
	internal sealed class ChicagoExchangeService: MarshalByRefObject, IService {
		/// <summary>
		/// Makes DisposeCore run its cleanup once, whether reached from Dispose or the finalizer.
		/// </summary>
		private bool disposed;
		// Remoting сервер
		private readonly IpcRemotingServer remotingServer;
		// Собственно распреелитель заданий
		private readonly Dictionary<string, DatabaseJobs> activeJobs = new Dictionary<string, DatabaseJobs>();
		private readonly object syncActiveJobs = new object();
		// Планировщик заданий
		private readonly JobScheduler scheduler = new JobScheduler(
			Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null);

		#region Constructor/Destructor
		// Конструктор
		public ChicagoExchangeService() {
			Service.ServiceUtils.DebugBreak();
			try {
				#region Загрузка заданий
				using (Service.ServiceUtils.BeginUseMemory()) {
					try {
						// A loading failure is logged here and does not prevent the remoting
						// server from starting.
						LoadChicagoExchangeJobs();
					}
					catch (Exception e) {
						Service.Log.WriteException(e, "Ошибка загрузки заданий для 'Обмена с ST-Чикаго'");
					}
				}
				#endregion

				// Запускаем remoting службы
				remotingServer = new IpcRemotingServer("GaldaTix.ChicagoExchange", "ChicagoExchangeService", this);
			}
			catch (Exception e) {
				// If construction fails before the server is created, remotingServer stays null,
				// which DisposeCore checks.
				Service.Log.WriteException(e, "Ошибка запуска ChicagoExchangeService");
			}
		}
		
		~ChicagoExchangeService() {
			DisposeCore();
		}
		#endregion Constructor/Destructor

		#region Dispose()
		public void Dispose() {
			DisposeCore();
			GC.SuppressFinalize(this);
		}

		private void DisposeCore() {
			if (disposed) {
				return;
			}
			disposed = true;

			// Очищаем все занятые ресурсы
			lock (syncActiveJobs) {
				if (remotingServer != null)
					remotingServer.Dispose();
				scheduler.Dispose();
			}
		}
		#endregion Dispose()

		#region Методы Remoting - IService
		/// <summary>
		/// Returns null both when the database has no loaded jobs and when the lookup throws.
		/// </summary>
		public IChicagoExchangeJob GetDatabaseJob(string baseName) {
			Service.Log.WriteLine("Удаленный вызов GetDatabaseJob('{0}')", baseName);
			try {
				return GetJobs(baseName);
			}
			catch (Exception e) {
				Service.Log.WriteException(e, "Ошибка вызова GetDatabaseJob");
			}
			return null;
		}

		public void SettingsChanged(string baseName) {
			Service.Log.WriteLine("Удаленный вызов SettingsChanged('{0}')", baseName);
			lock (syncActiveJobs) {
				try {
					// Deleting first is required: LoadChicagoExchangeJobs skips any database
					// already in activeJobs, so without removal the changed settings would not be
					// reread. Other loaded databases are kept as they are.
					DeleteCoreNoLock(baseName);
					LoadChicagoExchangeJobs();
				} catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка вызова SettingsChanged");
				}
			}
		}

		public void Delete(string baseName) {
			Service.Log.WriteLine("Удаленный вызов Delete('{0}')", baseName);
			lock (syncActiveJobs) {
				try {
					if (!DeleteCoreNoLock(baseName)) {
						Service.Log.WriteLine("Задание 'Обмен с КПК' для базы '{0}' не найдено.", baseName);
					}
				} catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка вызова Delete");
				}
			}
		}

		public bool Exists() {
			return true;
		}
		#endregion Методы Remoting - IService

		#region LoadChicagoExchangeJobs
		/// <summary>
		/// Every step is written to the service log and collected in a StringBuilder that goes to
		/// the event log as one entry at the end. It takes no lock of its own: the constructor
		/// calls it before remoting starts, and SettingsChanged calls it while holding
		/// syncActiveJobs.
		/// </summary>
		private void LoadChicagoExchangeJobs() {
			IEnumerable<string> databases = LoadDatabases();
			string msg = "Загружаю задания";
			StringBuilder sb = new StringBuilder();
			using (ILog log = Service.Log.BeginContext()) {
				log.WriteLine(msg);
				sb.AppendLine(msg);
				int cnt = 0;
				foreach (string baseName in databases) {
					msg = "База '{0}'";
					sb.AppendFormat(msg, baseName).AppendLine();
					log.WriteLine(msg, baseName);
					// Проверяем, может задание уже загружено
					if (activeJobs.ContainsKey(baseName.ToLower())) {
						msg = "Уже загружено";
						sb.AppendLine(msg);
						log.WriteLine(msg);
						continue;
					}
					ChicagoExchangeInfo exchangeInfo;
					try {
						// Загружаем настройки обмена
						exchangeInfo = ChicagoExchangeInfo.FromDb(DbUtils.CreateServiceConnectionString(baseName));
						exchangeInfo.IsAdvancedLogging = Service.ServiceUtils.IsAdvancedLogging;
					}
					catch (Exception e) {
						msg = "Ошибка загрузки настроек";
						sb.AppendLine(msg);
						log.WriteException(e, msg);
						continue;
					}
					// Если обмен не активен, то переходим к следующей базе
					if (! exchangeInfo.Active)
						continue;
					// Открываем соединение для создания
					var doWork = new DatabaseJobs(scheduler, baseName, exchangeInfo);
					// A database whose user fails validation is dropped here, so its jobs never
					// reach the scheduler.
					if (! doWork.IsUserValid) {
						msg = "Не правильный пользователь";
						sb.AppendLine(msg);
						log.WriteLine(msg);
						continue;
					}
					activeJobs.Add(baseName.ToLower(), doWork);
					foreach (var job in doWork.AllJobs)
						scheduler.Add(job);
					// Counts only databases added in this pass, not those already loaded.
					cnt++;
					msg = "Обмен загружен";
					sb.AppendLine(msg);
					log.WriteLine(msg);
				}

				msg = string.Format("Загружено: {0}", cnt);
				sb.AppendLine(msg);
				log.WriteLine(msg);
			}
			ServiceEventLog.Information(sb.ToString());
		}

		private static IEnumerable<string> LoadDatabases() {
			var ret = new List<string>();
			IEnumerable<string> sqlDatabases;
			try {
				// On a machine named SQL, compared without regard to case, no databases are listed
				// and nothing is loaded.
				if (string.Compare(Environment.MachineName, "SQL", true) != 0) {
					sqlDatabases = DbUtils.GetSqlDatabases();
				}
				else {
					Service.Log.WriteLine("Это наш SQL! Ничего делать здесь не буду, честно...");
					sqlDatabases = new List<string>();
				}
			} catch (Exception e) {
				ServiceEventLog.Error("Ошибка получения списка баз на MS SQL сервере", e);
				Service.Log.WriteException(e, "Ошибка получения списка баз на MS SQL сервере");
				// If the server's database list cannot be read, the result is empty.
				return ret;
			}
			foreach (string baseName in sqlDatabases) {
				SqlConnection cnn = DbUtils.CreateServiceConnection(baseName);
				// A database that cannot be opened or checked is logged and left out; the loop
				// goes on with the next one.
				try {
					cnn.Open();
					try {
						if (ChicagoExchangeInfo.IsSupported(cnn))
							ret.Add(baseName);
					}
					finally {
						cnn.Close();
					}
				} catch (Exception e) {
					var msg = string.Format("Ошибка проверки базы '{0}' на поддержку 'Обмен с ST_Чикаго'", baseName);
					ServiceEventLog.Error(msg, e);
					Service.Log.WriteException(e, msg);
				} finally {
					cnn.Dispose();
				}
			}
			return ret;
		}
		#endregion LoadChicagoExchangeJobs

		#region InitializeLifetimeService
		[SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService() {
			// Делаем это для того, что бы .NET remoting уничтожил наш экземпляр сервиса, в случае его остановки.
			return null;
		}
		#endregion

		#region DeleteCoreNoLock/GetJob
		// Вызывающий код держит блокировку
		private bool DeleteCoreNoLock(string baseName) {
			// Проверяем, может объект уже был удален...
			var databaseChicago = GetJobs(baseName);
			if (databaseChicago == null)
				return false;

			foreach (var job in databaseChicago.AllJobs) {
				// Each job is frozen before it leaves the scheduler and is disposed only after
				// removal.
				job.Frozen = true;
				scheduler.Remove(job);
				job.Dispose();
			}
			activeJobs.Remove(baseName.ToLower());

			return true;
		}
		
		/// <summary>
		/// Lower-cases the name to match the registry keys; the lock is re-entrant, so
		/// DeleteCoreNoLock can call this while its caller already holds it.
		/// </summary>
		private DatabaseJobs GetJobs(string baseName) {
			lock (syncActiveJobs) {
				DatabaseJobs ret;
				return activeJobs.TryGetValue(baseName.ToLower(), out ret) ? ret : null;
			}
		}
		#endregion DeleteCoreNoLock/GetJob
	}
}
