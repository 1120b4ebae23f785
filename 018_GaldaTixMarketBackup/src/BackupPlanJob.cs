/*
 * Runs one kind of backup for one plan on the scheduler: full copies follow the plan's own
 * schedule, log copies a schedule built from LogMin, and each run hands the plan back to the
 * owning BackupJob, which does the copying. InitNextExecuteTime must run before NextExecuteTime is
 * read, because it creates the iterator. Failures go to the service log and to the Windows event
 * log.
 */
using System;
using System.Diagnostics;
using GaldaTix.Utils;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketBackup {
	// Задание планировщика: полная копия по расписанию плана или копия журнала каждые LogMin минут
	internal sealed class BackupPlanJob: Job {
		private readonly BackupJob owner;
		private readonly BackupPlan plan;
		private readonly bool isLog;
		private ScheduleIterator scheduleIterator;

		public BackupPlanJob(BackupJob owner, BackupPlan plan, bool isLog)
			: base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null) {
			this.owner = owner;
			this.plan = plan;
			this.isLog = isLog;
		}

		// Время следующего выполнения
		public override DateTime NextExecuteTime {
			get { return scheduleIterator.Current; }
		}

		protected override void InitNextExecuteTime(DateTime utcNow) {
			var schedule = isLog
				? new Schedule(new ScheduleTime(plan.LogMin), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)
				: plan.Schedule;
			scheduleIterator = new ScheduleIterator(schedule, utcNow);
		}

		protected override void UpdateNextExecuteTime(DateTime utcNow) {
			// Several overdue times collapse into one run: the iterator stops at the first time
			// after now, so runs missed while a copy was running or the service was stopped are
			// not repeated.
			while (scheduleIterator.Current <= utcNow)
				scheduleIterator.Next();
		}

		protected override void Execute() {
			using (Service.ServiceUtils.BeginUseMemory()) {
				if (isLog)
					owner.BackupLog(plan);
				else
					owner.BackupDatabase(plan);
			}
		}

		protected override void OnException(Exception exception) {
			// The message names the plan, the kind of copy and the database, so the event log
			// entry can be told apart without the log file.
			var message = string.Format("План '{0}': ошибка резервного копирования {1} '{2}'", plan.Name, isLog ? "журнала базы" : "базы", plan.BaseName);
			Service.Log.WriteException(exception, message);
			Service.WriteEvent(EventLogEntryType.Error, message, exception);
		}
	}
}
