/*
 * Runs one kind of exchange with ST-Chicago (full export, rest export or import) for one database
 * on a schedule. The three factory methods fix the kind, and every later switch reads it to pick a
 * schedule, a last-run column and a ChicagoExchangeUtils operation. InitNextExecuteTime must run
 * first, since it creates the schedule iterator that NextExecuteTime reads. UpdateNextExecuteTime
 * stores the slot the iterator still points at in the database and then moves the iterator past
 * the current time, while Execute performs the exchange itself.
 */
using System;
using System.Data.SqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Threading;
using GaldaTix.ChicagoExchangeUtils;

namespace GaldaTix.ChicagoExchange {
	// Описывает задания для баз данных
	internal class ChicagoExchangeJob: Job {
		private const string LogPrefixStartStopExport = ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>";
		private const string LogPrefixStartStopImport = "<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<";
		private ScheduleIterator _scheduleIterator;
		private readonly ChicagoExchangeJobType _jobType;
		private readonly ChicagoExchangeInfo _exchangeInfo;
		private readonly DebugLog _debugLog;
		private readonly string _baseName;
		private readonly ChicagoExchangeUtils.ChicagoExchangeUtils _chicagoUtils;
		private readonly object _syncExchangeInfo = new object();
		
		private ChicagoExchangeJob(string baseName, MarketUser marketUser, ChicagoExchangeInfo exchangeInfo, ChicagoExchangeJobType jobType)
			: base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null) {
			MarketUser = marketUser;
			_baseName = baseName;
			_exchangeInfo = exchangeInfo;
			_jobType = jobType;
			// JobTypeString reads _jobType, so that field must be assigned above before this name
			// is built.
			_debugLog = new DebugLog(string.Format("ChicagoExchangeJob[{0}]", JobTypeString), Service.Log);
			_chicagoUtils = new ChicagoExchangeUtils.ChicagoExchangeUtils(_debugLog);
		}
	
		public static ChicagoExchangeJob CreateFullExportJob(string baseName, MarketUser marketUser, ChicagoExchangeInfo exchangeInfo) {
			return new ChicagoExchangeJob(baseName, marketUser, exchangeInfo, ChicagoExchangeJobType.Export);
		}

		public static ChicagoExchangeJob CreateRestExportJob(string baseName, MarketUser marketUser, ChicagoExchangeInfo exchangeInfo) {
			return new ChicagoExchangeJob(baseName, marketUser, exchangeInfo, ChicagoExchangeJobType.ExportRest);
		}

		public static ChicagoExchangeJob CreateImportJob(string baseName, MarketUser marketUser, ChicagoExchangeInfo exchangeInfo) {
			return new ChicagoExchangeJob(baseName, marketUser, exchangeInfo, ChicagoExchangeJobType.Import);
		}

		public MarketUser MarketUser { get; private set; }

		public string BaseName {
			get { return _baseName; }
		}

		public ChicagoExchangeJobType JobType {
			get { return _jobType; }
		}

		public string JobTypeString {
			get {
				switch (JobType) {
					case ChicagoExchangeJobType.Export:
						return "Экспорт";
					case ChicagoExchangeJobType.ExportRest:
						return "Экспорт остатков";
					case ChicagoExchangeJobType.Import:
						return "Импорт";
				}
				return string.Empty;
			}
		}

		// Время следующего выполнения
		public override DateTime NextExecuteTime {
			// Reads the iterator created in InitNextExecuteTime; before that call the field is
			// null.
			get { return _scheduleIterator.Current; }
		}
	
		// Обновляем последнее время выполнения задания
		protected override void UpdateNextExecuteTime(DateTime utcNow) {
			lock (_syncExchangeInfo) {
				_debugLog.Print("Execute - {0} обновление последнего времени выполнения", _jobType);
				// Runs before the loop because NextExecuteTime still holds the slot that just came
				// due; advancing first would store the following slot instead.
				UpdateLastExecuteTime();
				// Skips every slot not later than now, so missed runs are not replayed: if the
				// schedule steps hourly, with a current slot of 10:00 and utcNow 12:30, the loop
				// passes 11:00 and 12:00 and stops at 13:00.
				while (_scheduleIterator.Current <= utcNow) {
					_scheduleIterator.Next();
				}

				WriteToLogNextExecuteTime();
			}
		}
		#region WriteToLogNextExecuteTime
		private void WriteToLogNextExecuteTime() {
			using (var log = Service.Log.BeginContext()) {
				log.WriteLine(
					"Следующее время выполнения 'Обмен с ST-Чикаго' - '{0}' будет {1} (UTC: {2})",
					JobTypeString, NextExecuteTime.ToLocalTime(), NextExecuteTime);
			}
		}
		#endregion

		// Инициализируем время начала первого выполнения
		protected override void InitNextExecuteTime(DateTime utcNow) {
			// Each kind starts its own schedule from the exchange settings at utcNow.
			switch (_jobType) {
				case ChicagoExchangeJobType.Export:
					_scheduleIterator = new ScheduleIterator(_exchangeInfo.ExportSchedule, utcNow);
					break;
				case ChicagoExchangeJobType.ExportRest:
					_scheduleIterator = new ScheduleIterator(_exchangeInfo.ExportRestSchedule, utcNow);
					break;
				case ChicagoExchangeJobType.Import:
					_scheduleIterator = new ScheduleIterator(_exchangeInfo.ImportSchedule, utcNow);
					break;
			}
		}

		private void UpdateLastExecuteTime() {
			// Any failure to connect or write is logged to the event log and the service log and
			// then swallowed, so UpdateNextExecuteTime still advances the schedule.
			try {
				using (SqlConnection cnn = DbUtils.CreateServiceConnection(_baseName, "MarketManager_ChicagoExchange", false)) {
					cnn.Open();
					try {
						switch (_jobType) {
							case ChicagoExchangeJobType.Export:
								_exchangeInfo.UpdateLastExportTime(cnn, NextExecuteTime);
								break;
							case ChicagoExchangeJobType.ExportRest:
								_exchangeInfo.UpdateLastExportRestTime(cnn, NextExecuteTime);
								break;
							case ChicagoExchangeJobType.Import:
								_exchangeInfo.UpdateLastImportTime(cnn, NextExecuteTime);
								break;
						}
					}
					finally {
						cnn.Close();
					}
				}
			}
			catch (Exception e) {
				var msg = string.Format("Ошибка обновления последнего времени 'Обмен с ST-Чикаго' - '{0}' для базы '{1}'", _jobType, _baseName);
				ServiceEventLog.Error(msg, e);
				Service.Log.WriteException(e, msg);
			}
		}
		// Собственно выполнение
		protected override void Execute() {
      string logMsg = string.Format("'{0}' база '{1}'", JobTypeString, _baseName);
      _debugLog.Print("Execute, {0}", logMsg);
			using (Service.ServiceUtils.BeginUseMemory()) {
				using (var log = Service.Log.BeginContext()) {
					log.WriteLine(logMsg);

					#region Чтение параметров обмена
					ChicagoExchangeInfo exchangeInfo;
					// Taken under the same lock as the schedule update, so the settings reference
					// is not read while UpdateNextExecuteTime holds that lock.
					lock (_syncExchangeInfo) {
						exchangeInfo = _exchangeInfo;
					}
					#endregion

					// Stays empty for an unknown kind, which then runs nothing and writes an empty
					// line below.
					string logPrefix = string.Empty;
					switch (JobType) {
						case ChicagoExchangeJobType.Export:
							logPrefix = LogPrefixStartStopExport;
							_debugLog.Print(logPrefix);
							// If the operation throws, the closing marker and the service-log line
							// below are skipped and the exception leaves Execute.
							_chicagoUtils.ExportFull(_baseName, exchangeInfo);
							_debugLog.Print(logPrefix);
							break;
						case ChicagoExchangeJobType.ExportRest:
							logPrefix = LogPrefixStartStopExport;
							_debugLog.Print(logPrefix);
							_chicagoUtils.ExportCurentRests(_baseName, exchangeInfo);
							_debugLog.Print(logPrefix);
							break;
						case ChicagoExchangeJobType.Import:
							logPrefix = LogPrefixStartStopImport;
							_debugLog.Print(logPrefix);
							_chicagoUtils.ImportPreorders(_baseName, exchangeInfo);
							_debugLog.Print(logPrefix);
							break;
					}
					// The marker, '>' for exports and '<' for import, goes once to the service log
					// after the work, while the debug log gets it on both sides.
					log.WriteLine(logPrefix);
				}
			}
			_debugLog.Print("Execute, выход");
		}
	}
}
