/*
 * Implements IMarketService for the exchange: Start opens a log file under the temp folder and
 * creates one ChicagoExchangeService, and Stop disposes it and closes the log. ServiceUtils and
 * Log are static and read by the other classes here, so a Service must be constructed before they
 * run, and Log falls back to a null log while no file is open.
 */
using System;
using System.IO;
using GaldaTix.MarketService;
using GaldaTix.Utils.Logging;

namespace GaldaTix.ChicagoExchange {
	public class Service: MarshalByRefObject, IMarketService {
		private const string ChicagoExchangeLogName = "ChicagoExchange";
		private ChicagoExchangeService mainThread;
		private static readonly object SyncRoot = new object();
		private static readonly object SyncLog = new object();
		private static ILog log;

		/// <summary>
		/// Each new instance replaces the static ServiceUtils shared by all classes.
		/// </summary>
		public Service(IServiceUtils serviceUtilsObj) {
			ServiceUtils = serviceUtilsObj;
		}

		~Service() {
			Stop();
		}

		#region Public properties
		public static IServiceUtils ServiceUtils { get; private set; }

		public static ILog Log {
			get {
				lock (SyncLog) {
					return log ?? GaldaTix.Utils.Logging.Log.Null;
				}
			}
		}
		#endregion

		#region Члены IMarketService
		#region Properties
		public string Name {
			get { return ChicagoExchangeLogName; }
		}

		public string Description {
			get { return "Обмен данными с ST-Чикаго"; }
		}

		public bool Running {
			get {
					lock (SyncRoot) {
						return mainThread != null;
					}
			}
		}
		#endregion

		#region Public functions
		// Запускает обслуживание
		public bool Start() {
			lock (SyncRoot) {
				if (mainThread == null) {
					// The log is opened before the service is created so its constructor's
					// messages reach the file.
					InitLog();
					mainThread = new ChicagoExchangeService();
					ServiceEventLog.Information("Служба запущена.");
					Log.WriteLine("Служба запущена.");
				}
			}
			return Running;
		}
	
		// Останавливает обслуживание
		public void Stop() {
			lock (SyncRoot) {
				if (mainThread == null)
					return;
				mainThread.Dispose();
				mainThread = null;

				ServiceEventLog.Information("Служба остановлена");
				Log.WriteLine("Служба остановлена");
				// Closed last, after the stop message has been written.
				DoneLog();
			}
		}
		#endregion
		#endregion

		private static void InitLog() {
			lock (SyncLog) {
				var logPath = Path.Combine(Path.GetTempPath(), ChicagoExchangeLogName);
				log = new LogFile(logPath, true);
			}
		}

		private static void DoneLog() {
			lock (SyncLog) {
				if (log != null) {
					((IDisposable)log).Dispose();
					log = null;
				}
			}
		}
	}
}
