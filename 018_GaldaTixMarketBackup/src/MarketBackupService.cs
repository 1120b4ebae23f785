/*
 * Hosts the backup jobs of the service and serves itself to remote callers over IPC remoting. The
 * constructor loads one BackupJob per plan name from BackupPlan.GetPlansFileName in the folder of
 * the service config, keyed by name ignoring case, and only then starts the remoting server. A
 * failure while loading is logged and startup goes on; a failure starting remoting leaves
 * remotingServer null. Every read or change of activeJobs takes syncActiveJobs, and AddCoreNoLock
 * expects its caller to hold it. All jobs share one scheduler, which DisposeCore stops together
 * with remoting.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Security.Permissions;
using GaldaTix.Configs.MarketBackup;
using GaldaTix.Remoting;
using GaldaTix.Remoting.MarketBackup;
using GaldaTix.Utils;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketBackup {
	// Сам сервис: одно задание на каждый файл плана *.mbk в папке настроек службы
	internal sealed class MarketBackupService: MarshalByRefObject, IService {
		/// <summary>
		/// Set by the first DisposeCore, so Dispose followed by the finalizer runs the shutdown
		/// only once.
		/// </summary>
		private bool disposed;
		// Remoting сервер
		private readonly IpcRemotingServer remotingServer;
		// Задания по имени плана (без учета регистра)
		private readonly Dictionary<string, BackupJob> activeJobs = new Dictionary<string, BackupJob>(StringComparer.OrdinalIgnoreCase);
		private readonly object syncActiveJobs = new object();
		// Папка планов
		private readonly string plansPath = Path.GetDirectoryName(ServiceConfig.ConfigPath);
		// Планировщик заданий
		private readonly JobScheduler scheduler = new JobScheduler(
			Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null);

		#region Constructor/Destructor
		public MarketBackupService() {
			Service.ServiceUtils.DebugBreak();
			try {
				using (Service.ServiceUtils.BeginUseMemory()) {
					try {
						LoadBackupJobs();
					}
					catch (Exception e) {
						Service.Log.WriteException(e, "Ошибка загрузки планов резервного копирования");
						Service.WriteEvent(EventLogEntryType.Error, "Ошибка загрузки планов резервного копирования", e);
					}
				}

				// Запускаем remoting службы
				remotingServer = new IpcRemotingServer(RemotingSettings.PortName, RemotingSettings.ObjectName, this);
			}
			catch (Exception e) {
				Service.Log.WriteException(e, "Ошибка запуска MarketBackupService");
				Service.WriteEvent(EventLogEntryType.Error, "Ошибка запуска MarketBackupService", e);
			}
		}

		~MarketBackupService() {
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

			// Taken so that shutdown does not interleave with a remote add, remove or rename.
			lock (syncActiveJobs) {
				if (remotingServer != null)
					remotingServer.Dispose();
				scheduler.Dispose();
			}
		}
		#endregion Dispose()

		#region Методы Remoting - IService
		/// <summary>
		/// The names are copied under the lock, so the caller can walk the enumerator while plans
		/// are added or removed.
		/// </summary>
		public IEnumerator<string> GetPlanNames() {
			lock (syncActiveJobs) {
				var names = new List<string>();
				foreach (var job in activeJobs.Values)
					names.Add(job.Plan.Name);
				return names.GetEnumerator();
			}
		}

		public IBackupJob GetBackupJob(string planName) {
			Service.Log.WriteLine("Удаленный вызов GetBackupJob('{0}')", planName);
			lock (syncActiveJobs) {
				BackupJob job;
				// An unknown name gives null rather than an exception; the lookup ignores case.
				return activeJobs.TryGetValue(planName, out job) ? job : null;
			}
		}

		public bool AddBackupJob(string planName) {
			Service.Log.WriteLine("Удаленный вызов AddBackupJob('{0}')", planName);
			lock (syncActiveJobs) {
				return AddCoreNoLock(planName);
			}
		}

		public bool RemoveBackupJob(string planName) {
			Service.Log.WriteLine("Удаленный вызов RemoveBackupJob('{0}')", planName);
			lock (syncActiveJobs) {
				BackupJob job;
				if (!activeJobs.TryGetValue(planName, out job)) {
					Service.Log.WriteLine("План '{0}' не найден.", planName);
					return false;
				}
				// The job is disposed before it leaves the dictionary; the plan file itself is not
				// touched here.
				job.Dispose();
				activeJobs.Remove(planName);
				return true;
			}
		}

		// Файл плана уже переименован: задание читает план из нового файла и сохраняет время последних копий
		public bool RenamePlan(string oldPlanName, string newPlanName) {
			Service.Log.WriteLine("Удаленный вызов RenamePlan('{0}', '{1}')", oldPlanName, newPlanName);
			lock (syncActiveJobs) {
				BackupJob job;
				// With no job under the old name, the rename works as adding the plan under the
				// new name.
				if (!activeJobs.TryGetValue(oldPlanName, out job))
					return AddCoreNoLock(newPlanName);
				try {
					// If the new file cannot be read, the job stays registered under the old name
					// and the call returns false.
					job.LoadPlan(newPlanName);
				}
				catch (Exception e) {
					Service.Log.WriteException(e, "Ошибка загрузки плана '{0}'", newPlanName);
					return false;
				}
				BackupJob other;
				// Another job already under the new name is disposed and replaced. The check other
				// != job matters when the names differ only in case: renaming "Daily" to "daily"
				// finds the same job under both keys, so it is removed and re-added under the new
				// spelling instead of being disposed.
				if (activeJobs.TryGetValue(newPlanName, out other) && other != job)
					other.Dispose();
				activeJobs.Remove(oldPlanName);
				activeJobs[newPlanName] = job;
				return true;
			}
		}

		/// <summary>
		/// A remote caller that gets any answer knows the service object is reachable; the result
		/// is always true.
		/// </summary>
		public bool Exists() {
			return true;
		}
		#endregion Методы Remoting - IService

		#region LoadBackupJobs
		private void LoadBackupJobs() {
			// Makes sure the folder exists, so listing plans does not fail on the first start.
			Directory.CreateDirectory(plansPath);
			using (ILog log = Service.Log.BeginContext()) {
				log.WriteLine("Загружаю планы из '{0}'", plansPath);
				lock (syncActiveJobs) {
					foreach (string fileName in BackupPlan.GetPlansFileName(plansPath))
						AddCoreNoLock(Path.GetFileNameWithoutExtension(fileName));
					log.WriteLine("Загружено: {0}", activeJobs.Count);
				}
			}
		}

		// Вызывающий код держит блокировку
		private bool AddCoreNoLock(string planName) {
			// Duplicates are detected ignoring case, as the dictionary compares keys.
			if (activeJobs.ContainsKey(planName)) {
				Service.Log.WriteLine("План '{0}' уже загружен.", planName);
				return false;
			}
			try {
				// If the BackupJob constructor throws, nothing is added and the error goes to both
				// logs.
				activeJobs.Add(planName, new BackupJob(scheduler, plansPath, planName));
				return true;
			}
			catch (Exception e) {
				var message = string.Format("Ошибка загрузки плана '{0}'", planName);
				Service.Log.WriteException(e, message);
				Service.WriteEvent(EventLogEntryType.Error, message, e);
				return false;
			}
		}
		#endregion LoadBackupJobs

		#region InitializeLifetimeService
		/// <summary>
		/// Returning null gives the remoting object an infinite lease, so it is not disconnected
		/// while the service stays idle.
		/// </summary>
		[SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService() {
			// Делаем это для того, что бы .NET remoting уничтожил наш экземпляр сервиса, в случае его остановки.
			return null;
		}
		#endregion
	}
}
