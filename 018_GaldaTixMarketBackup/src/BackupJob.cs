/*
 * Runs backups for one plan read from a plan file. LoadPlan builds a full-backup job and, when
 * LogMin is positive, a log-backup job, and registers them with the shared scheduler in place of
 * any earlier jobs. syncPlan guards the plan and the job array against a reload or Dispose.
 * syncBackup serialises this plan's backups, and a log backup also waits while the full-backup job
 * is queued or running. SQL Server writes each copy into BackupPath, and the file is duplicated
 * into CopyBackupPath when that is set.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Security.Permissions;
using System.Threading;
using GaldaTix.Remoting.MarketBackup;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketBackup {
	// Задание одного плана: полная копия базы по расписанию плана и копия журнала каждые LogMin минут
	internal sealed class BackupJob: MarshalByRefObject, IBackupJob, IDisposable {
		private readonly JobScheduler scheduler;
		private readonly string plansPath;
		private readonly object syncPlan = new object();
		// Копии одного плана делаются по очереди
		private readonly object syncBackup = new object();
		private BackupPlan plan;
		/// <summary>
		/// Starts empty so RemoveJobs can run before the first plan is loaded.
		/// </summary>
		private BackupPlanJob[] jobs = new BackupPlanJob[0];

		public BackupJob(JobScheduler scheduler, string plansPath, string planName) {
			this.scheduler = scheduler;
			this.plansPath = plansPath;
			// The plan is read and its jobs registered before the constructor returns.
			LoadPlan(planName);
		}

		#region IBackupJob Members
		public IBackupPlan Plan {
			get {
				lock (syncPlan) {
					return plan;
				}
			}
		}

		public DateTime LastBackTime { get; private set; }

		public DateTime LastLogTime { get; private set; }

		// Перечитывает файл плана после его изменения
		public bool ChangePlan() {
			Service.Log.WriteLine("Удаленный вызов ChangePlan(), план '{0}'", Plan.Name);
			try {
				// The current plan's name is reused, so the same file is read again; on failure
				// the exception is logged and false is returned.
				LoadPlan(Plan.Name);
				return true;
			}
			catch (Exception e) {
				Service.Log.WriteException(e, "Ошибка загрузки плана '{0}'", Plan.Name);
				return false;
			}
		}
		#endregion

		// Читает план из его файла и ставит задания плана в планировщик заново
		internal void LoadPlan(string planName) {
			// Built outside the lock and before removal, so a file that cannot be read leaves the
			// old plan and jobs in place; e.g. plansPath "C:\Plans" and name "main" give
			// "C:\Plans\main" with FileExtension.
			var newPlan = new BackupPlan(Path.ChangeExtension(Path.Combine(plansPath, planName), BackupPlan.FileExtension));
			lock (syncPlan) {
				RemoveJobs();
				plan = newPlan;
				// The full-backup job is always jobs[0]; BackupLog relies on that order.
				jobs = plan.LogMin > 0
					? new[] {new BackupPlanJob(this, plan, false), new BackupPlanJob(this, plan, true)}
					: new[] {new BackupPlanJob(this, plan, false)};
				foreach (var job in jobs)
					scheduler.Add(job);
				Service.Log.WriteLine("План '{0}': база '{1}', {2}", plan.Name, plan.BaseName, plan.Schedule.ToTextDescription());
			}
		}

		public void Dispose() {
			lock (syncPlan) {
				RemoveJobs();
			}
		}

		private void RemoveJobs() {
			foreach (var job in jobs) {
				// Setting Frozen also ends the wait loop in BackupLog for a log backup already
				// waiting on this job.
				job.Frozen = true;
				scheduler.Remove(job);
				job.Dispose();
			}
			jobs = new BackupPlanJob[0];
		}

		#region Резервное копирование
		// Полная копия базы в BackupPath (и ее дубликат в CopyBackupPath)
		internal void BackupDatabase(BackupPlan backupPlan) {
			lock (syncBackup) {
				var now = DateTime.Now;
				Backup(backupPlan, "BACKUP DATABASE [{0}] TO DISK = @path", "{0}_db_{1:yyyyMMddHHmm}.BAK", now);
				LastBackTime = now;
			}
		}

		// Копия журнала транзакций; копии журнала старше DeleteOldLogDays дней удаляются.
		// Полная копия, пришедшая в ту же минуту (планировщик ставит ее в очередь раньше), делается первой:
		// без нее журнал не копируется
		internal void BackupLog(BackupPlan backupPlan) {
			// A local copy keeps the array fixed even if LoadPlan replaces jobs during the wait.
			var current = jobs;
			// The wait runs outside syncBackup; inside it the full backup could not take the lock
			// it needs.
			while (current.Length > 0 && !current[0].Frozen && (current[0].InQueue || current[0].Executing))
				Thread.Sleep(100);
			lock (syncBackup) {
				var now = DateTime.Now;
				Backup(backupPlan, "BACKUP LOG [{0}] TO DISK = @path", "{0}_tlog_{1:yyyyMMddHHmm}.trn", now);
				LastLogTime = now;
				// Zero or a negative DeleteOldLogDays keeps every log copy.
				if (backupPlan.DeleteOldLogDays <= 0)
					return;
				// The mask matches only this database's log copies, e.g. base "Shop" gives
				// "shop_tlog_*.trn".
				foreach (var file in Directory.GetFiles(backupPlan.BackupPath, backupPlan.BaseName.ToLower() + "_tlog_*.trn")) {
					// Age is judged by write time: with DeleteOldLogDays 7, a file written more
					// than 7 days before now is deleted.
					if (File.GetLastWriteTime(file) < now.AddDays(-backupPlan.DeleteOldLogDays)) {
						File.Delete(file);
						Service.Log.WriteLine("Удалена старая копия журнала '{0}'", file);
					}
				}
			}
		}

		private static void Backup(BackupPlan backupPlan, string sql, string fileNameFormat, DateTime now) {
			// The name is the lower-cased base name, the kind, then year, month, day, hour and
			// minute, so two copies of one kind in the same minute get the same name.
			var fileName = string.Format(fileNameFormat, backupPlan.BaseName.ToLower(), now);
			var path = Path.Combine(backupPlan.BackupPath, fileName);
			using (SqlConnection cnn = DbUtils.CreateServiceConnection("master")) {
				cnn.Open();
				// The base name is bracket-quoted with each ] doubled, as T-SQL requires; the path
				// is passed as a parameter.
				using (var cmd = new SqlCommand(string.Format(sql, backupPlan.BaseName.Replace("]", "]]")), cnn)) {
					// Zero removes the command timeout, so a long backup is not cut off.
					cmd.CommandTimeout = 0;
					cmd.Parameters.AddWithValue("@path", path);
					cmd.ExecuteNonQuery();
				}
			}
			Service.Log.WriteLine("План '{0}': создана копия '{1}'", backupPlan.Name, path);
			// The duplicate overwrites any file of the same name in CopyBackupPath.
			if (!string.IsNullOrEmpty(backupPlan.CopyBackupPath))
				File.Copy(path, Path.Combine(backupPlan.CopyBackupPath, fileName), true);
		}
		#endregion

		#region InitializeLifetimeService
		/// <summary>
		/// Returning null gives the remoted object an infinite lease, so remoting never disconnects
		/// it.
		/// </summary>
		[SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService() {
			// Задание живет, пока служба его держит
			return null;
		}
		#endregion
	}
}
