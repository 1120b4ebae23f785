/*
 * Is the service entry point that the host starts and stops. Start opens a log file in the temp
 * folder and creates the LordaDorService that loads and schedules the jobs, and Stop disposes it
 * and then closes the log. SyncRoot serializes Start, Stop and Running. ServiceUtils and Log are
 * static, so every class in the service reaches them through Service.
 */
using System;
using System.IO;
using GaldaTix.MarketService;
using GaldaTix.Utils.Logging;


namespace GaldaTix.LordaDor
{  

    public class Service: MarshalByRefObject, IMarketService
    {
        private const string ChicagoExchangeLogName = "LordaDor";
        private static readonly object SyncRoot = new object();
        private static readonly object SyncLog = new object();
        private LordaDorService _mainThread;
        private static ILog _log;


        /// <summary>
        /// ServiceUtils is static, so the most recently constructed Service sets the value every
        /// class reads.
        /// </summary>
        public Service(IServiceUtils serviceUtilsObj)
        {
            ServiceUtils = serviceUtilsObj;
        }
        ~Service() {
            Stop();
        }
        public static IServiceUtils ServiceUtils { get; private set; }

        /// <summary>
        /// Returns the null log whenever no log file is open, before Start or after Stop, so
        /// callers never need a null check.
        /// </summary>
        public static ILog Log {
            get {
                lock (SyncLog)
                    return _log ?? GaldaTix.Utils.Logging.Log.Null;
            }
        }

        static void InitLog() {
            lock (SyncLog)
                _log=new LogFile(Path.Combine(Path.GetTempPath(), ChicagoExchangeLogName), true);
        }
        static void DoneLog() {
            lock (SyncLog) {
                if (_log == null)
                    return;
                _log.Dispose();
                _log = null;
            }
        }
        public string Name {
            get { return ChicagoExchangeLogName; }
        }

        public string Description { get { return "Обмен данными с САП-Молния"; } }

        /// <summary>
        /// The service counts as running exactly while the LordaDorService instance exists.
        /// </summary>
        public bool Running { get { lock (SyncRoot) return _mainThread != null; } }

        /// <summary>
        /// A second call while running does nothing. The log is opened before LordaDorService is
        /// created so its load messages reach the file.
        /// </summary>
        public bool Start() {
            lock (SyncRoot) {
                if (_mainThread == null) {
                    InitLog();
                    _mainThread = new LordaDorService();
                    ServiceEventLog.Information("Служба запущена.");
                    Log.WriteLine("Служба запущена.");
                }
            }
            return Running;
        }

        /// <summary>
        /// Writes the stop message before DoneLog, because after DoneLog Log returns the null log
        /// and the message would be lost.
        /// </summary>
        public void Stop()
        {
            lock (SyncRoot) {
                if (_mainThread == null)
                    return;
                _mainThread.Dispose();
                _mainThread = null;
                ServiceEventLog.Information("Служба остановлена");
                Log.WriteLine("Служба остановлена");
                DoneLog();
            }
        }

    }
}
