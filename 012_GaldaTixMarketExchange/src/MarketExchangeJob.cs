/*
 * Runs one scheduled market exchange, either an import or an export, for one database as a Job on
 * the scheduler. InitNextExecuteTime builds the schedule iterator that NextExecuteTime reads.
 * After each run, UpdateNextExecuteTime writes the run time to the database and moves the iterator
 * past the current time. Execute chooses import or export from the schedule's flag and passes the
 * shared schema and the linked import or export schema to MarketExchangeUtils. _syncExchangeSchema
 * guards both the schema read in Execute and the schedule update.
 */
using System;
using System.Data.SqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.MarketExchange;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketExchange {
	internal sealed class MarketExchangeJob : Job {
		/// <summary>
		/// Matching lines of these markers are printed before and after each export or import, so
		/// one run's output stands out in the debug log.
		/// </summary>
		private const string LogPrefixStartStopExport = ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>";
		private const string LogPrefixStartStopImport = "<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<";

		#region Fields

		/// <summary>
		/// This is assigned only in InitNextExecuteTime and stays null until then, so
		/// NextExecuteTime and UpdateNextExecuteTime must not be used before it.
		/// </summary>
		private ScheduleIterator _scheduleIterator;
		private readonly MarketExchangeSchema _exchangeSchema;
		private readonly MarketExchangeSchedule _exchangeSchedule;
		private readonly DebugLog _debugLog;
		private readonly MarketExchangeUtils _exchangeUtils;

		private readonly object _syncExchangeSchema = new object();

		#endregion

		#region Constructors

		private MarketExchangeJob(string baseName, MarketExchangeSchema exchangeSchema, MarketExchangeSchedule exchangeSchedule)
			: base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null) {
			this.BaseName = baseName;
			_exchangeSchedule = exchangeSchedule;
			_exchangeSchema = exchangeSchema;
			// _exchangeSchedule must already be set here, because ExchangeScheduleName reads the
			// name of its linked schema.
			_debugLog = new DebugLog(string.Format("MarketExchangeJob[{0}]", ExchangeScheduleName), Service.Log);
			_exchangeUtils = new MarketExchangeUtils(_debugLog);
		}

		#endregion

		#region Properties

		public string BaseName { get; private set; }

		public bool IsImport {
			get { return _exchangeSchedule.IsImportSchema; }
		}

		public int ExchangeScheduleId {
			get { return _exchangeSchedule.Id; }
		}

		public string ExchangeScheduleType {
			// This label comes from the linked schema's flag, while IsImport and Execute read the
			// schedule's own flag.
			get { return _exchangeSchedule.LinkedSchema.IsImportSchema ? "Импорт" : "Экспорт"; }
		}

		public string ExchangeScheduleName {
			get { return _exchangeSchedule.LinkedSchema.Name; }
		}

		public override DateTime NextExecuteTime {
			get { return _scheduleIterator.Current; }
		}

		#endregion

		#region Methods

		public static MarketExchangeJob CreateJob(string baseName, MarketExchangeSchema schema, MarketExchangeSchedule exchangeSchedule) {
			return new MarketExchangeJob(baseName, schema, exchangeSchedule);
		}

		/// <summary>
		/// Under the lock, this records the run and then steps the iterator until its time is
		/// strictly later than utcNow. For times 10:00, 11:00 and 12:00 with utcNow at 11:00, the
		/// &lt;= test skips 11:00 as well and stops at 12:00.
		/// </summary>
		protected override void UpdateNextExecuteTime(DateTime utcNow) {
			lock (_syncExchangeSchema) {
				_debugLog.Print("Execute - {0} обновление последнего времени выполнения (utcNow={1})", ExchangeScheduleName, utcNow.ToString("yyyy-MM-dd HH:mm"));

				// Errors are caught and logged inside this call, so a failed database write does
				// not stop the iterator from advancing.
				UpdateLastExecuteTime(utcNow);

				// поиск следующего времени выполнения
				while (_scheduleIterator.Current <= utcNow) {
					_scheduleIterator.Next();
				}

				_debugLog.Print("Следующее время выполнения 'Обмен с {0}' - '{1}' будет {2} (UTC: {3})", _exchangeSchema.Name, ExchangeScheduleName, NextExecuteTime.ToLocalTime(), NextExecuteTime);
			}
		}

		protected override void InitNextExecuteTime(DateTime utcNow) {
			_scheduleIterator = new ScheduleIterator(_exchangeSchedule.Schedule, utcNow);
		}

		private void UpdateLastExecuteTime(DateTime utcNow) {
			try {
				// A fresh service connection is opened for each update, and the using block
				// disposes it even when the update throws.
				using (SqlConnection conn = DbUtils.CreateServiceConnection(BaseName, "MarketManager_MarketExchange", false)) {
					conn.Open();

					_exchangeSchedule.UpdateLastExchangeTime(conn, utcNow);

					conn.Close();
				}
			} catch (Exception ex) {
				string errorMessage = string.Format("Ошибка обновления последнего времени задачи '{1}' схемы 'MarketExchange.{0}' для базы '{2}'", _exchangeSchema.Name, ExchangeScheduleName, BaseName);

				Service.Log.WriteException(ex, errorMessage);
				ServiceEventLog.Error(errorMessage, ex);
			}
		}

		protected override void Execute() {
			string taskInfo = string.Format("{0} '{1}' база '{2}'", ExchangeScheduleType, ExchangeScheduleName, BaseName);
			_debugLog.Print("Execute, {0}", taskInfo);

			using (Service.ServiceUtils.BeginUseMemory()) {
				_debugLog.Print("Execute start, {0}", taskInfo);

				MarketExchangeSchema schema;
				// The reference is copied under the same lock that UpdateNextExecuteTime holds.
				lock (_syncExchangeSchema) {
					schema = _exchangeSchema;
				}

				// Direction comes from the schedule's own flag, and each cast below expects
				// LinkedSchema to be the matching export or import type. A mismatch throws
				// InvalidCastException out of Execute.
				if (!_exchangeSchedule.IsImportSchema) {
					_debugLog.Print(LogPrefixStartStopExport);

					_exchangeUtils.Export(BaseName, schema, (MarketExportSchema)_exchangeSchedule.LinkedSchema);

					_debugLog.Print(LogPrefixStartStopExport);
				} else {
					_debugLog.Print(LogPrefixStartStopImport);

					_exchangeUtils.Import(BaseName, schema, (MarketImportSchema)_exchangeSchedule.LinkedSchema);

					_debugLog.Print(LogPrefixStartStopImport);
				}

				_debugLog.Print("Execute end, {0}", taskInfo);
			}

			_debugLog.Print("---------------------------------------------------------------");
		}

		#endregion
	}
}
