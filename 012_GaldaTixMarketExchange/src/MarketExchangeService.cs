/*
 * Hosts the exchange service on a background thread started by the constructor. The thread finds
 * databases that support exchange schemas and builds a job set for each active schema. It puts the
 * sets' jobs on one shared scheduler, opens an IPC remoting server, and waits for the stop event
 * before tearing everything down. _activeDbJobSets maps lowercased database names to their job
 * sets. Remote calls take _syncDatabases, lowercase the base name to match those keys, and read,
 * reload or drop sets. On a reload, schemas and databases that are no longer active are pruned.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Reflection;
using System.Security.Permissions;
using System.Text;
using System.Threading;
using GaldaTix.Remoting;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.MarketExchange;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketExchange {
	public class MarketExchangeService : MarshalByRefObject, Remoting.MarketExchange.IService {
		private const string ServiceName = "MarketExchangeService";

		private bool _disposed;
		private bool _isLoadDatabasesCalled;
		private readonly object _syncDatabases = new object();

		/// <summary>
		/// Every job set's jobs run on this one scheduler, and EndWork disposes it after all jobs
		/// are removed.
		/// </summary>
		private readonly JobScheduler _scheduler = new JobScheduler(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null);
		private readonly ManualResetEvent _stopThreadEvent = new ManualResetEvent(false);
		private readonly Thread _serviceThread;
		private IpcRemotingServer _remotingServer;

		/// <summary>
		/// The keys are the lowercased names from LoadDatabases, which is why each remote call
		/// lowercases baseName before looking it up.
		/// </summary>
		private readonly Dictionary<string, List<MarketExchangeJobSet>> _activeDbJobSets = new Dictionary<string, List<MarketExchangeJobSet>>();

		public MarketExchangeService() {
			_serviceThread = new Thread(ServiceThreadBody);
			_serviceThread.Start();
		}

		~MarketExchangeService() {
			DisposeCore();
		}

		[SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService() {
			return null;
		}

		private void DisposeCore() {
			if (_disposed) {
				return;
			}
			_disposed = true;

			_stopThreadEvent.Set();
			// The event is closed only if the thread ended within 15 seconds, so a thread still
			// running never touches a closed handle.
			if (_serviceThread.Join(15000)) {
				_stopThreadEvent.Close();
			}
		}

		#region IService Members

		private void ServiceThreadBody() {
			// Если процесс сервиса находится под дебаггером.
			Service.ServiceUtils.DebugBreak();

			try {
				Service.Log.WriteLine("Запуск MarketExchangeService");

				AssemblyName currentAssemblyName = Assembly.GetExecutingAssembly().GetName();
				Service.Log.WriteLine("Версия службы {0}: {1}", currentAssemblyName.FullName, currentAssemblyName.Version.ToString());

				StartWork();
			} catch (Exception ex) {
				Service.Log.WriteException(ex, "Ошибка запуска MarketExchangeService");
			}

			// Программа доработает до конца когда сервис остановится.
			_stopThreadEvent.WaitOne();

			// This runs only after DisposeCore sets the event, and start errors above are logged
			// without skipping this teardown.
			try {
				Service.Log.WriteLine("Остановка MarketExchangeService");
				EndWork();
			} catch (Exception ex) {
				Service.Log.WriteException(ex, "Ошибка остановки MarketExchangeService");
			}
		}

		private void StartWork() {
			try {
				using (Service.ServiceUtils.BeginUseMemory()) {
					LoadSyncJobs();
				}
			} catch (Exception ex) {
				ServiceEventLog.Error("Не могу загрузить информацию о Схемах обмена", ex);
				Service.Log.WriteException(ex, "Не могу загрузить информацию о Схемах обмена");
			}

			// The remoting server opens after the load, even a failed one. Before this point no
			// remote call can reach LoadSyncJobs, which is why the call above runs without
			// _syncDatabases.
			_remotingServer = new IpcRemotingServer("GaldaTix.MarketExchange", ServiceName, this);
		}

		/// <summary>
		/// For each supporting database, this builds a job set for every active schema not yet
		/// loaded and schedules its jobs. It writes the same progress text to the service log and
		/// to one event-log entry.
		/// </summary>
		private void LoadSyncJobs() {
			var databasesCol = LoadDatabases();

			string text = "Загружаю список схем обмена";

			StringBuilder logBuilder = new StringBuilder();
			using (ILog logContext = Service.Log.BeginContext()) {
				logContext.WriteLine(text);
				logBuilder.AppendLine(text);

				int countAllJobs = 0;
				foreach (string dbName in databasesCol) {
					text = "  База: {0}";
					logBuilder.AppendFormat(text, dbName).AppendLine();
					logContext.WriteLine(text, dbName);

					var jobSetList = new List<MarketExchangeJobSet>();
					foreach (MarketExchangeSchema schema in GetActiveSchemasForDb(dbName)) {
						text = "    Схема обмена: {0}";
						logBuilder.AppendFormat(text, schema.Name).AppendLine();
						logContext.WriteLine(text, schema.Name);

						// Если объект уже был загружен.
						if (ExsistsSchemaInJobs(dbName, schema)) {
							text = "      Уже загружена";
							logBuilder.AppendLine(text);
							logContext.WriteLine(text);
							continue;
						}

						// A set whose user check failed is dropped without scheduling anything,
						// and countAllJobs counts loaded schemas rather than jobs.
						var jobSet = new MarketExchangeJobSet(_scheduler, dbName, schema);
						if (!jobSet.IsMarketUserValid) {
							text = "      Неправильный пользователь";
							logBuilder.AppendLine(text);
							logContext.WriteLine(text);
							continue;
						}
						jobSetList.Add(jobSet);

						foreach (var j in jobSet.AllJobs) {
							_scheduler.Add(j);
						}
						countAllJobs++;
					}

					// New sets are appended to the database's existing list when there is one. For
					// example, schema 1 loaded earlier plus new schema 2 gives a list of 1 and 2.
					if (jobSetList.Count != 0) {
						List<MarketExchangeJobSet> dbJobs;
						if (_activeDbJobSets.TryGetValue(dbName, out dbJobs)) {
							dbJobs.AddRange(jobSetList);
						} else {
							_activeDbJobSets[dbName] = jobSetList;
						}
					}
				}

				text = "  Обнаружено {0} активных Схем обмена";
				logBuilder.AppendFormat(text, countAllJobs);
				logContext.WriteLine(text, countAllJobs);
			}
			ServiceEventLog.Information(logBuilder.ToString());
		}

		private bool ExsistsSchemaInJobs(string dbName, MarketExchangeSchema schema) {
			List<MarketExchangeJobSet> dbJobs;
			// Schemas match by Id, so a freshly queried schema object counts as loaded when an
			// earlier object has the same Id.
			return _activeDbJobSets.TryGetValue(dbName, out dbJobs) && dbJobs.Exists(dbJob => dbJob.ExchangeSchema.Id == schema.Id);
		}

		/// <summary>
		/// This returns the lowercased names of databases that support exchange schemas. A database
		/// whose check throws is logged and left out, so on later calls its job sets are pruned.
		/// </summary>
		private IEnumerable<string> LoadDatabases() {
			var result = new List<string>();

			// Отбрасываем не поддерживающие Схемы обмена.
			foreach (var dbName in DbUtils.GetSqlDatabases()) {
				try {
					using (SqlConnection conn = DbUtils.CreateServiceConnection(dbName)) {
						conn.Open();

						if (MarketExchangeSchema.IsSupported(conn)) {
							result.Add(dbName.ToLower());
						} else {
							Service.Log.WriteLine("База '{0}' не имеет поддержки Схем обмена", dbName);
						}

						conn.Close();
					}
				} catch (Exception ex) {
					string errorMessage = string.Format("Произошло исключение при проверки имеет ли база '{0}' поддержку Схем обмена.", dbName);

					ServiceEventLog.Warrning(errorMessage, ex);
					Service.Log.WriteException(ex, errorMessage);
				}
			}

			// При запуске сервиса.
			if (!_isLoadDatabasesCalled) {
				// On the first call nothing has been loaded yet, so there is nothing to prune.
				_isLoadDatabasesCalled = true;
				return result;
			}

			// В процессе выполнения сервиса.
			RemoveJobs(result);

			return result;
		}

		private void EndWork() {
			// Each set's jobs leave the scheduler before the set is disposed, and the remoting
			// server and scheduler go last.
			using (var logContext = Service.Log.BeginContext()) {
				logContext.WriteLine("MarketExchangeService.DisposeCore:");

				logContext.WriteLine("Завершаю задания.");
				try {
					foreach (var jobSets in _activeDbJobSets.Values) {
						foreach (var jobSet in jobSets) {
							foreach (var job in jobSet.AllJobs) {
								_scheduler.Remove(job);
							}

							jobSet.Dispose();
						}
					}

					logContext.WriteLine("Задания завершены.");
				} catch (Exception e) {
					logContext.WriteException(e, "Ошибка завершения заданий.");
				}

				// This is a separate try, so the server and scheduler are still disposed when
				// removing jobs failed.
				try {
					if (_remotingServer != null) {
						logContext.WriteLine("Завершаю remoting server.");
						_remotingServer.Dispose();
					}

					_scheduler.Dispose();
				} catch (Exception exception) {
					logContext.WriteException(exception);
				}
			}
		}

		/// <summary>
		/// This drops every set whose database is missing from result, and every set whose schema
		/// is no longer active in a remaining database. Only after both passes does it unschedule
		/// and dispose the collected sets.
		/// </summary>
		private void RemoveJobs(List<string> result) {
			var forRemove = new List<string>();
			var jobSets = new List<MarketExchangeJobSet>();

			// Список отключенных Схем обмена для всех баз.
			foreach (string item in _activeDbJobSets.Keys) {
				if (result.Exists(v => v == item)) continue;

				forRemove.Add(item);
				List<MarketExchangeJobSet> dbSchemasForRemove;
				if (!_activeDbJobSets.TryGetValue(item, out dbSchemasForRemove)) {
					Service.Log.WriteLine("Ошибка получения списка активнх баз");
					continue;
				}

				jobSets.AddRange(dbSchemasForRemove);
			}

			// Удаление баз для которых нет активных Схем обмена.
			foreach (string dbName in forRemove) {
				_activeDbJobSets.Remove(dbName);
			}

			// Удаление отключенных Схем обмена для оставшихся баз.
			foreach (var dbName in result) {
				List<MarketExchangeJobSet> dbJobs;
				if (_activeDbJobSets.TryGetValue(dbName, out dbJobs)) {
					// A failed query yields an empty list here, which removes every set of that
					// database.
					var activeSchemas = new List<MarketExchangeSchema>(GetActiveSchemasForDb(dbName));
					// The loop walks a copy so that removing from dbJobs does not disturb the
					// enumeration.
					var tmpLst = new List<MarketExchangeJobSet>(dbJobs);

					foreach (var dbJobSet in tmpLst) {
						var exists = activeSchemas.Exists(m => dbJobSet.ExchangeSchema.Id == m.Id);
						if (!exists) {
							dbJobs.Remove(dbJobSet);
							jobSets.Add(dbJobSet);
						}
					}
				}
			}

			foreach (var jobSet in jobSets) {
				foreach (var job in jobSet.AllJobs) {
					_scheduler.Remove(job);
				}
				jobSet.Dispose();
			}
		}

		/// <summary>
		/// Query errors are reported and turned into an empty list, so callers never see an
		/// exception from here.
		/// </summary>
		private static IEnumerable<MarketExchangeSchema> GetActiveSchemasForDb(string dbName) {
			try {
				using (SqlConnection conn = DbUtils.CreateServiceConnection(dbName)) {
					conn.Open();
					IList<MarketExchangeSchema> result = MarketExchangeSchema.SelectAllActive(conn);
					conn.Close();
					return result;
				}
			} catch (Exception e) {
				MarketExchangeUtils.ReportException(Service.Log, string.Format("GetActiveTaskFromDb ({0})", dbName), e);
				return new List<MarketExchangeSchema>();
			}
		}

		private MarketExchangeJobSet GetJobsForExchangeSchema(string baseName, int exchangeSchemaId) {
			// The lock is reentrant, so callers that already hold _syncDatabases can call this; it
			// returns null when the database or schema Id is absent.
			lock (_syncDatabases) {
				List<MarketExchangeJobSet> dbJobs;
				return _activeDbJobSets.TryGetValue(baseName, out dbJobs) ? dbJobs.Find(dbJobs1 => dbJobs1.ExchangeSchema.Id == exchangeSchemaId) : null;
			}
		}

		/// <summary>
		/// The caller must hold _syncDatabases. Every job is marked Frozen before any job leaves
		/// the scheduler, and the database key is dropped once its list is empty.
		/// </summary>
		private bool DeleteCoreNoLock(string baseName, int exchangeSchemaId) {
			Service.Log.WriteLine("DeleteCoreNoLock");

			MarketExchangeJobSet dbJobs = GetJobsForExchangeSchema(baseName, exchangeSchemaId);
			if (dbJobs == null) {
				return false;
			}

			// The indexer cannot fail here, because the lookup above found a set under this key.
			List<MarketExchangeJobSet> list = _activeDbJobSets[baseName];

			foreach (MarketExchangeJob job in dbJobs.AllJobs) {
				job.Frozen = true;
			}

			foreach (MarketExchangeJob job in dbJobs.AllJobs) {
				_scheduler.Remove(job);
			}

			list.Remove(dbJobs);
			dbJobs.Dispose();

			if (list.Count == 0) {
				_activeDbJobSets.Remove(baseName);
			}

			return true;
		}

		#endregion

		#region IMarketExchange Members

		/// <summary>
		/// This always returns true, so a call that completes shows the remote service answers.
		/// </summary>
		public bool Exists() {
			return true;
		}

		public Remoting.MarketExchange.IMarketExchange GetExchangeSchema(string baseName, int exchangeSchemaId) {
			Remoting.MarketExchange.IMarketExchange result = null;
			lock (_syncDatabases) {
				baseName = baseName.ToLower();

				Service.Log.WriteLine("Удаленый вызов GetExchangeSchema('{0}', {1})", baseName, exchangeSchemaId);
				try {
					// The job set derives from MarshalByRefObject, so the caller gets a remote
					// reference to the live set, or null.
					result = GetJobsForExchangeSchema(baseName, exchangeSchemaId);
				} catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка вызова GetExchangeSchema('{0}', {1})", baseName, exchangeSchemaId);
				}
			}
			return result;
		}

		public void SettingsChange(string baseName, int exchangeSchemaId) {
			lock (_syncDatabases) {
				baseName = baseName.ToLower();

				Service.Log.WriteLine("Удаленый вызов SettingsChange('{0}', {1})", baseName, exchangeSchemaId);
				try {
					// After the drop, LoadSyncJobs re-queries every database and rebuilds this
					// schema if it is still active. Because LoadDatabases is past its first call,
					// the reload also prunes stale sets. It runs even when nothing was deleted.
					DeleteCoreNoLock(baseName, exchangeSchemaId);
					LoadSyncJobs();
				} catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка вызова SettingsChange('{0}', {1})", baseName, exchangeSchemaId);
				}
			}
		}

		public void Delete(string baseName, int exchangeSchemaId) {
			lock (_syncDatabases) {
				baseName = baseName.ToLower();

				Service.Log.WriteLine("Удаленый вызов Delete('{0}', {1})", baseName, exchangeSchemaId);
				try {
					if (!DeleteCoreNoLock(baseName, exchangeSchemaId)) {
						Service.Log.WriteLine("MarketExchangeService.Delete: Схема обмена {0} (Код) база Маркета '{1}' не обнаружен в службе!", exchangeSchemaId, baseName);
					}
				} catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка вызова Delete('{0}', {1})", baseName, exchangeSchemaId);
				}
			}
		}

		#endregion

		#region IDisposable Members

		public void Dispose() {
			DisposeCore();
			GC.SuppressFinalize(this);
		}

		#endregion
	}
}
