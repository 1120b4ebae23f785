/*
 * Defines one scheduled exchange job for a database, with a job type that selects its schedule,
 * its operation and the column that records its last run. The scheduler base class calls
 * InitNextExecuteTime to build a schedule iterator, and UpdateNextExecuteTime to store the time
 * that just came due in the database and move the iterator past the current time. Execute reads
 * the exchange settings under the same lock and hands them to the NorsaLio helper for a full
 * export, a rest export or a preorder import. The three static factories are the only way to
 * create an instance.
 */
using System;
using System.Data.SqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.LordaDor;
using GaldaTix.Utils.Threading;
using GaldaTix.NorsaLio;

namespace GaldaTix.LordaDor {
    class LordaDorJob : Job {
        /// <summary>
        /// Full and rest exports share the '&gt;' line and import uses the '&lt;' line, so runs in
        /// the logs can be told apart by direction.
        /// </summary>
        private const string LogPrefixStartStopExport = ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>";
        private const string LogPrefixStartStopImport = "<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<";
        /// <summary>
        /// Null until InitNextExecuteTime runs, so NextExecuteTime and UpdateNextExecuteTime depend
        /// on that call happening first.
        /// </summary>
        private ScheduleIterator _scheduleIterator;
        private readonly LordaDorJobType _jobType;
        private readonly LordaDorInfo _exchangeInfo;
        private readonly DebugLog _debugLog;
        private readonly string _baseName;
        private readonly NorsaLio.NorsaLio _elnovikUtils;
        /// <summary>
        /// Guards reads of _exchangeInfo in Execute against the last-time update in
        /// UpdateNextExecuteTime.
        /// </summary>
        readonly object _syncExchangeInfo = new object();

        /// <summary>
        /// The base class logs to the service log only when advanced logging is on; otherwise it
        /// gets the null log.
        /// </summary>
        private LordaDorJob(string baseName, MarketUser marketUser, LordaDorInfo exchangeInfo, LordaDorJobType jobType)
            : base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null) {
            MarketUser = marketUser;
            _baseName = baseName;
            _exchangeInfo = exchangeInfo;
            _jobType = jobType;
            _debugLog = new DebugLog(string.Format("LordaDorJob[{0}]", JobTypeString), Service.Log);
            _elnovikUtils = new NorsaLio.NorsaLio(_debugLog);
        }

        public MarketUser MarketUser { get; private set; }

        public string BaseName {
            get { return _baseName; }
        }

        public LordaDorJobType JobType {
            get { return _jobType; }
        }

        /// <summary>
        /// Used in log headers; for a value outside the three known types it returns an empty
        /// string, so the header shows nothing for the type.
        /// </summary>
        public string JobTypeString {
            get {
                switch (JobType) {
                    case LordaDorJobType.Export:
                        return "Экспорт";
                    case LordaDorJobType.ExportRest:
                        return "Экспорт остатков";
                    case LordaDorJobType.Import:
                        return "Импорт";
                    default:
                        return string.Empty;
                }
            }
        }
        /// <summary>
        /// Reads the iterator's current slot, which stays on the slot that is due until
        /// UpdateNextExecuteTime moves it.
        /// </summary>
        public override DateTime NextExecuteTime {
            get { return _scheduleIterator.Current; }
        }

        public static LordaDorJob CreateFullExportJob(string baseName, MarketUser marketUser, LordaDorInfo exchangeInfo) {
            return new LordaDorJob(baseName, marketUser, exchangeInfo, LordaDorJobType.Export);
        }

        public static LordaDorJob CreateRestExportJob(string baseName, MarketUser marketUser, LordaDorInfo exchangeInfo) {
            return new LordaDorJob(baseName, marketUser, exchangeInfo, LordaDorJobType.ExportRest);
        }
        public static LordaDorJob CreateImportJob(string baseName, MarketUser marketUser, LordaDorInfo exchangeInfo) {
            return new LordaDorJob(baseName, marketUser, exchangeInfo, LordaDorJobType.Import);
        }
        /// <summary>
        /// The order matters: the last execute time is saved from NextExecuteTime before the
        /// iterator moves, so the database gets the slot that just came due and not the next one.
        /// </summary>
        protected override void UpdateNextExecuteTime(DateTime utcNow) {
            lock (_syncExchangeInfo) {
                _debugLog.Print("Execute - {0} обновление последнего времени выполнения", _jobType);
                UpdateLastExecuteTime();
                // Skips every slot that is not later than utcNow, so missed runs are not replayed.
                // For example, with hourly slots, Current at 10:00 and utcNow at 12:30, the loop
                // moves through 11:00 and 12:00 and stops at 13:00.
                while (_scheduleIterator.Current <= utcNow)
                    _scheduleIterator.Next();
                WriteToLogNextExecuteTime();
            }
        }

        void WriteToLogNextExecuteTime() {
            using (var log = Service.Log.BeginContext())
                log.WriteLine(
                    "Следующее время выполнения 'Обмен с САП Молния' - '{0}' будет {1} (UTC: {2})",
                    JobTypeString, 
                    NextExecuteTime.ToLocalTime(), 
                    NextExecuteTime
                );
        }

        /// <summary>
        /// The job type picks which of the three schedules from the exchange settings drives this
        /// job; the iterator starts from utcNow.
        /// </summary>
        protected override void InitNextExecuteTime(DateTime utcNow) {
            switch (_jobType) {
                case LordaDorJobType.Export:
                     _scheduleIterator = new ScheduleIterator(_exchangeInfo.ExportSchedule, utcNow);
                    break;
                case LordaDorJobType.ExportRest:
                     _scheduleIterator = new ScheduleIterator(_exchangeInfo.ExportRestSchedule, utcNow);
                    break;
                case LordaDorJobType.Import:
                     _scheduleIterator = new ScheduleIterator(_exchangeInfo.ImportSchedule, utcNow);
                    break;
            }
        }

        /// <summary>
        /// Opens its own service connection for each update and closes it in finally, even when the
        /// update throws.
        /// </summary>
        void UpdateLastExecuteTime() {
            try {
                using (var connection = DbUtils.CreateServiceConnection(_baseName, "MarketManager_LordaDor", false)) {
                    connection.Open();
                    try {
                        switch (_jobType) {
                            case LordaDorJobType.Export:
                                _exchangeInfo.UpdateLastExportTime(connection, NextExecuteTime);
                                break;
                            case LordaDorJobType.ExportRest:
                                _exchangeInfo.UpdateLastExportRestTime(connection, NextExecuteTime);
                                break;
                            case LordaDorJobType.Import:
                                _exchangeInfo.UpdateLastImportTime(connection, NextExecuteTime);
                                break;
                        }
                    } finally {
                        connection.Close();
                    }
                }
            } catch (Exception exception) {
                // A failed update is reported to both the Windows event log and the service log
                // but does not stop the job, so the schedule still moves forward.
                var message = string.Format(
                    "Ошибка обновления последнего времени 'Обмен с САП Молния' - '{0}' для базы '{1}'",
                    _jobType,
                    _baseName
                );
                
                ServiceEventLog.Error(message, exception);
                Service.Log.WriteException(exception, message);
            }

        }

        /// <summary>
        /// The whole run sits inside a memory-use scope and a log context. The operation is wrapped
        /// by two prefix lines in the debug log, and the context log gets one prefix line after it.
        /// </summary>
        protected override void Execute() {
            string logHeader = string.Format(
                "'{0}' база '{1}'",
                JobTypeString,
                _baseName
            );

            _debugLog.Print("Execute, {0}", logHeader);
            using(Service.ServiceUtils.BeginUseMemory())
            using (var log = Service.Log.BeginContext()) {
                log.WriteLine(
                    logHeader
                );
                LordaDorInfo exchangeInfo;
                // The settings reference is taken under _syncExchangeInfo so this read is ordered
                // with the last-time update done under the same lock.
                lock (_syncExchangeInfo) {
                    exchangeInfo = _exchangeInfo;
                }
                // Stays empty for an unknown job type, so no operation runs and an empty line is
                // logged.
                string logPrefixStartStop = string.Empty;
                switch (JobType) {
                    case LordaDorJobType.Export:
                        logPrefixStartStop = LogPrefixStartStopExport;
                        _debugLog.Print(logPrefixStartStop);
                        _elnovikUtils.ExportFull(_baseName, exchangeInfo);
                        _debugLog.Print(logPrefixStartStop);
                        break;
                    case LordaDorJobType.ExportRest:
                        logPrefixStartStop = LogPrefixStartStopExport;
                        _debugLog.Print(logPrefixStartStop);
                        _elnovikUtils.ExportCurentRests(_baseName, exchangeInfo);
                        _debugLog.Print(logPrefixStartStop);
                        break;
                    case LordaDorJobType.Import:
                        logPrefixStartStop = LogPrefixStartStopImport;
                        _debugLog.Print(logPrefixStartStop);
                        _elnovikUtils.ImportPreorders(_baseName, exchangeInfo);
                        _debugLog.Print(logPrefixStartStop);
                        break;
                }
                log.WriteLine(logPrefixStartStop);
            }
            _debugLog.Print("Execute, выход");
        }
    }

    enum LordaDorJobType {
        Export,
        ExportRest,
        Import
    }
}
