/*
 * Lets the host start and stop the exchange. Start opens a log file in the temp folder and creates
 * the PdaExchangeService, and Stop disposes that service and then closes the log. ServiceUtils and
 * Log are static, so every class in the exchange reaches them through Service. Both methods hold
 * syncRoot: a repeated Start keeps the first service, and Stop returns at once when nothing is
 * running.
 */
using System;
using System.IO;
using GaldaTix.Utils;
using GaldaTix.MarketService;
using GaldaTix.Remoting;
using GaldaTix.Utils.Logging;

namespace GaldaTix.PdaExchange
{
    public class Service : MarshalByRefObject, IMarketService
    {
        #region Поля

        private static readonly Object syncRoot = new object();
        private static readonly Object syncLog = new Object();

        private const String PdaExchangeLogName = "PdaExchange";
        private PdaExchangeService mainThread;

        private static ILog log;

        #endregion

        #region Конструкторы

        public Service(IServiceUtils serviceUtilsObj)
        {
            // ServiceUtils is static, so each new Service replaces the value for all users.
            ServiceUtils = serviceUtilsObj;
        }


        #endregion

        #region Деструкторы

        ~Service()
        {
            Stop();
        }

        #endregion

        #region Свойства

        public static IServiceUtils ServiceUtils { get; private set; }

        /// <summary>
        /// Never returns null: when no log file is open it returns Log.Null.
        /// </summary>
        public static ILog Log
        {
            get
            {
                lock (syncLog)
                    return log ?? GaldaTix.Utils.Logging.Log.Null;
            }
        }

        #endregion

        #region IMarketService Members

        public String Name
        {
            get { return PdaExchangeLogName; }
        }

        public String Description
        {
            get { return "Обмен данными с КПК"; }
        }

        public Boolean Running
        {
            get
            {
                lock (syncRoot)
                    return mainThread != null;
            }
        }

        public bool Start()
        {
            lock (syncRoot)
            {
                if (mainThread == null)
                {
                    // The log is opened before the service is built because the service
                    // constructor already writes to it.
                    InitLog();
                    mainThread = new PdaExchangeService();
                    ServiceEventLog.Information("Служба запущена.");
                    Log.WriteLine("Служба запущена.");
                }
            }
            return Running;
        }

        public void Stop()
        {
            lock (syncRoot)
            {
                if (mainThread == null)
                    return;
                mainThread.Dispose();
                mainThread = null;
                ServiceEventLog.Information("Служба остановлена");
                Log.WriteLine("Служба остановлена");
                // The log is closed last so that the stop message above is still written to the
                // file.
                DoneLog();
            }
        }

        private static void InitLog()
        {
            lock (syncLog)
            {
                // Creates the log at the temp folder path combined with PdaExchange.
                log = new LogFile(Path.Combine(Path.GetTempPath(), PdaExchangeLogName), true);
            }
        }

        private static void DoneLog()
        {
            lock (syncLog)
            {
                if (log == null)
                    return;
                log.Dispose();
                log = null;
            }
        }


        #endregion
    }
}
