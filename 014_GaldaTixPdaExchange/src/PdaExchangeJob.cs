/*
 * Performs one scheduled exchange run for one database, as a full export, a rest export or an
 * import. The base Job class drives it. InitNextExecuteTime builds a schedule iterator from the
 * matching schedule in the exchange settings, and Execute does the work through an ExportWorker or
 * ImportWorker. UpdateNextExecuteTime first stores the slot just run as the last execution time in
 * the database, then moves the iterator past the current moment. NextExecuteTime only reads the
 * iterator, so the iterator holds all timing state.
 */
using System;
using System.Data.SqlClient;
using System.Text;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Threading;
using GaldaTix.PdaExchange.Export;
using GaldaTix.PdaExchange.Import;

namespace GaldaTix.PdaExchange
{
    internal class PdaExchangeJob : Job
    {
        #region Поля

        /// <summary>
        /// Written before and after each run so that a run's output is bracketed in the file log.
        /// Export jobs use this line and import jobs use the next.
        /// </summary>
        private const String LogPrefixStartStopExport = ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>";
        private const String LogPrefixStartStopImport = "<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<";

        private readonly String baseName;
        private readonly PdaExchangeJobType jobType;
        /// <summary>
        /// Guards the read of exchangeInfo in Execute.
        /// </summary>
        private readonly Object syncExchangeInfo = new object();
        private readonly PdaExchangeInfo exchangeInfo;
        /// <summary>
        /// Set by InitNextExecuteTime and null until then, so NextExecuteTime and
        /// UpdateNextExecuteTime need that call to have happened first.
        /// </summary>
        private ScheduleIterator scheduleIterator;
        private Object forceParams;
        private readonly DebugLog debugLog;

        #endregion

        #region Конструктор

        /// <summary>
        /// Private, so instances come only from the three Create methods, which fix the job kind.
        /// The base class gets the service log only when advanced logging is on, and a null log
        /// otherwise.
        /// </summary>
        private PdaExchangeJob(String baseName, MarketUser marketUser, PdaExchangeInfo exchangeInfo, PdaExchangeJobType jobType)
            : base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null)
        {
            MarketUser = marketUser;
            this.baseName = baseName;
            this.exchangeInfo = exchangeInfo;
            this.jobType = jobType;

            // jobType is assigned above this line because JobTypeString reads it to label the
            // debug log.
            debugLog = new DebugLog(String.Format("PdaExchangeJob[{0}]", JobTypeString), Service.Log);
        }

        #endregion

        public static PdaExchangeJob CreateFullExportJob(String baseName, MarketUser marketUser, PdaExchangeInfo exchangeInfo)
        {
            return new PdaExchangeJob(baseName, marketUser, exchangeInfo, PdaExchangeJobType.Export);
        }

        public static PdaExchangeJob CreateRestExportJob(String baseName, MarketUser marketUser, PdaExchangeInfo exchangeInfo)
        {
            return new PdaExchangeJob(baseName, marketUser, exchangeInfo, PdaExchangeJobType.ExportRest);
        }

        public static PdaExchangeJob CreateImportJob(String baseName, MarketUser marketUser, PdaExchangeInfo exchangeInfo)
        {
            return new PdaExchangeJob(baseName, marketUser, exchangeInfo, PdaExchangeJobType.Import);
        }

        #region Свойства

        public MarketUser MarketUser { get; private set; }

        public override DateTime NextExecuteTime
        {
            get
            {
                return scheduleIterator.Current;
            }
        }

        public String BaseName { get { return baseName; } }

        public PdaExchangeJobType JobType { get { return jobType; } }

        /// <summary>
        /// Job kind text used in log and event messages. An unknown kind gives an empty string.
        /// </summary>
        public String JobTypeString
        {
            get
            {
                switch (JobType)
                {
                    case PdaExchangeJobType.Export:
                        return "Экспорт";
                    case PdaExchangeJobType.ExportRest:
                        return "Экспорт остатков";
                    case PdaExchangeJobType.Import:
                        return "Импорт";
                    default:
                        return String.Empty;
                }
            }
        }

        protected Object ForceParam { get { return forceParams; } }

        #endregion

        #region Методы для работы с датой последнего обновления и датой следующего обновления

        /// <summary>
        /// Order matters here. UpdateLastExecuteTime saves NextExecuteTime, which is still the slot
        /// that just ran, and only then does the loop advance it. For example, if Current is 10:00,
        /// utcNow is 12:30 and the schedule steps hourly, 10:00 is stored, the loop steps to 11:00,
        /// 12:00 and 13:00, and it logs a count of 3.
        /// </summary>
        protected override void UpdateNextExecuteTime(DateTime utcNow)
        {
            using (var log = Service.Log.BeginContext())
            {
                log.WriteLine("UpdateNextExecuteTime");

                log.WriteLine("обновление последнего времени выполнения");
                UpdateLastExecuteTime();

                log.WriteLine("Цикл корекции следующего времени выполнения, now: {0}(UTC:{1})", utcNow.ToLocalTime(), utcNow);
                var loopCount = 0;
                // Loops until Current is no earlier than utcNow, so missed slots are skipped
                // rather than run one after another.
                while (scheduleIterator.Current < utcNow)
                {
                    scheduleIterator.Next();
                    loopCount++;
                }
                log.WriteLine("Счётчик цикла: {0}", loopCount);

                log.WriteLine("Запись следующего времени выполнения");
                WriteToLogNextExecuteTime();
            }
        }

        private void WriteToLogNextExecuteTime()
        {
            using (var log = Service.Log.BeginContext())
            {
                log.WriteLine(
                    "Следующее время выполнения 'Обмен с КПК' - '{0}' для базы: '{1}' будет {2} (UTC: {3})",
                    JobTypeString,
                    baseName,
                    NextExecuteTime.ToLocalTime(),
                    NextExecuteTime
                );
            }
        }

        /// <summary>
        /// Opens its own service connection and writes the time into the field that matches the job
        /// kind. Any failure is logged to the event log and the file log and then swallowed, so
        /// rescheduling continues even when the database write fails.
        /// </summary>
        private void UpdateLastExecuteTime()
        {
            try
            {
                using (var cnn = DbUtils.CreateServiceConnection(baseName))
                {
                    cnn.Open();
                    try
                    {
                        switch (jobType)
                        {
                            case PdaExchangeJobType.Export:
                                exchangeInfo.UpdateLastExportTime(cnn, NextExecuteTime);
                                break;
                            case PdaExchangeJobType.ExportRest:
                                exchangeInfo.UpdateLastExportRestTime(cnn, NextExecuteTime);
                                break;
                            case PdaExchangeJobType.Import:
                                exchangeInfo.UpdateLastImportTime(cnn, NextExecuteTime);
                                break;
                        }
                    }
                    finally
                    {
                        cnn.Close();
                    }
                }
            }
            catch (Exception e)
            {
                String message = String.Format("Ошибка обновления последнего времени 'Обмен с КПК' - '{0}' для базы '{1}'", JobTypeString, baseName);
                ServiceEventLog.Error(message, e);
                Service.Log.WriteException(e, message);
            }
        }

        /// <summary>
        /// Picks the schedule for the job's kind from the exchange settings and starts the iterator
        /// at utcNow. An unknown kind leaves the iterator unset.
        /// </summary>
        protected override void InitNextExecuteTime(DateTime utcNow)
        {
            switch (jobType)
            {
                case PdaExchangeJobType.Export:
                    scheduleIterator = new ScheduleIterator(exchangeInfo.ExportSchedule, utcNow);
                    break;
                case PdaExchangeJobType.ExportRest:
                    scheduleIterator = new ScheduleIterator(exchangeInfo.ExportRestSchedule, utcNow);
                    break;
                case PdaExchangeJobType.Import:
                    scheduleIterator = new ScheduleIterator(exchangeInfo.ImportSchedule, utcNow);
                    break;
            }
        }

        #endregion

        /// <summary>
        /// Builds a worker for the job kind and runs it; for an import it also writes the document
        /// counts to the event log and the file log. Exceptions from the worker are not caught
        /// here, but the finally block still writes the closing prefix before they leave.
        /// </summary>
        protected override void Execute()
        {
            var sMessage = String.Format("'{0}' база '{1}'", JobTypeString, baseName);
            debugLog.Print("Execute, {0}", sMessage);

            using (Service.ServiceUtils.BeginUseMemory())
                using (var logContext = Service.Log.BeginContext())
                {
                    logContext.WriteLine(sMessage);

                    PdaExchangeInfo localExchangeInfo;
                    // Takes the settings reference under syncExchangeInfo, and the rest of the run
                    // uses only this local reference.
                    lock (syncExchangeInfo)
                        localExchangeInfo = exchangeInfo;

                    var marketCnnString = DbUtils.CreateServiceConnectionString(baseName);
                    var primaryMySql = localExchangeInfo.PrimaryMySql;
                    var secondMySql = localExchangeInfo.SecondaryMySql;

                    var prefix = String.Empty;
                    IWorker worker = null;
                    ImportWorker importWorker = null;
                    switch (JobType)
                    {
                        case PdaExchangeJobType.Export:
                            prefix = LogPrefixStartStopExport;
                            // Full export passes false as the fifth argument and forwards the
                            // group and report flags and the report depth from the settings.
                            worker = new ExportWorker(marketCnnString, primaryMySql, secondMySql, logContext, false, localExchangeInfo.CanExportTovarGroups,
                                                      localExchangeInfo.CanExportReports, localExchangeInfo.DepthReports);
                            debugLog.Print("Execute, ExportWorker создан");
                            break;

                        case PdaExchangeJobType.ExportRest:
                            prefix = LogPrefixStartStopExport;
                            // Rest export passes true as the fifth argument and turns off groups
                            // and reports, with a depth of 0.
                            worker = new ExportWorker(marketCnnString, primaryMySql, secondMySql, logContext, true,false, false, 0);
                            debugLog.Print("Execute, ExportWorker создан");
                            break;

                        case PdaExchangeJobType.Import:
                            prefix = LogPrefixStartStopImport;
                            // Also kept in importWorker so that its statistics can be read after
                            // DoWork.
                            worker = importWorker = new ImportWorker(marketCnnString, primaryMySql, secondMySql, logContext, localExchangeInfo.DepthDeleteOldDocs);
                            debugLog.Print("Execute, ImportWorker создан");
                            break;
                    }

                    // For an unknown job kind the prefix is empty and no worker exists, so the
                    // else branch below only prints a debug message.
                    logContext.WriteLine(prefix);

                    try
                    {
                        if (worker != null)
                        {
                            debugLog.Print("Execute, перед вызовом worker.DoWork()");
                            worker.DoWork();
                            debugLog.Print("Execute, после вызова worker.DoWork()");

                            if (importWorker != null)
                            {
                                var statMessage = new StringBuilder();

                                statMessage
                                    .AppendFormat("База '{0}'", BaseName)
                                    .AppendLine()
                                    .Append("Всего документов: ").Append(importWorker.StatDocumentAll).AppendLine()
                                    .Append("Импортировано документов: ").Append(importWorker.StatDocumentImported).AppendLine();

                                debugLog.Print("Execute, перед логированием статистики импорта");
                                ServiceEventLog.Information(statMessage.ToString());
                                logContext.WriteLine(statMessage.ToString());
                                debugLog.Print("Execute, после логирования статистики импорта");
                            }
                        }
                        else
                            debugLog.Print("!!!!!!!!! worker == null !!!!!!!!!");
                    }
                    finally
                    {
                        // Written in finally so the closing prefix appears even when DoWork
                        // throws.
                        debugLog.Print("Execute, перед выводом префикса");
                        logContext.WriteLine(prefix);
                        debugLog.Print("Execute, после вывода префикса");
                    }

                    debugLog.Print("Execute, перед вызовм Dispose для logContext");
                }

            debugLog.Print("Execute, выход");
        }

        /// <summary>
        /// Records a failed run as an error event that names the job kind and the base.
        /// </summary>
        protected override void OnException(Exception exception)
        {
            ServiceEventLog.Error(String.Format("Ошибка 'Обмен с КПК' - '{0}', база '{1}'", JobTypeString, baseName), exception);
        }

        /// <summary>
        /// Keeps the parameter of a forced run for ForceParam. DatabaseJobs passes null.
        /// </summary>
        protected override void SetForceParams(object @params)
        {
            forceParams = @params;
        }
    }
}
