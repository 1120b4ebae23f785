/*
 * Entry object the service host creates with its IServiceUtils. Start builds a MarketBackupService
 * and Stop disposes it, both under SyncRoot, and Running reports whether one exists. The log and
 * ServiceUtils are static, so the other classes reach them through Service.Log and
 * Service.ServiceUtils; Log gives the null log before Start and after Stop.
 */
using System;
using System.Diagnostics;
using System.IO;
using GaldaTix.MarketService;
using GaldaTix.Utils.Logging;

namespace GaldaTix.MarketBackup {
	// Служба резервного копирования баз Маркета по планам (*.mbk)
	public class Service: MarshalByRefObject, IMarketService {
		private const string MarketBackupLogName = "MarketBackup";
		private MarketBackupService mainThread;
		private static readonly object SyncRoot = new object();
		private static readonly object SyncLog = new object();
		private static ILog log;

		public Service(IServiceUtils serviceUtilsObj) {
			// Static, so the last Service constructed sets it for every class of the service.
			ServiceUtils = serviceUtilsObj;
		}

		~Service() {
			// Stops a still-running service if the host never called Stop.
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
		public string Name {
			get { return MarketBackupLogName; }
		}

		public string Description {
			get { return "Резервное копирование базы Маркета"; }
		}

		public bool Running {
			get {
				lock (SyncRoot) {
					return mainThread != null;
				}
			}
		}

		// Запускает обслуживание
		public bool Start() {
			lock (SyncRoot) {
				if (mainThread == null) {
					// The log is opened before the service is built, so loading the plans is
					// already logged.
					InitLog();
					mainThread = new MarketBackupService();
					WriteEvent(EventLogEntryType.Information, "Служба запущена.");
					Log.WriteLine("Служба запущена.");
				}
			}
			// Also true when the service was already running; a repeated Start does nothing more.
			return Running;
		}

		// Останавливает обслуживание
		public void Stop() {
			lock (SyncRoot) {
				if (mainThread == null)
					return;
				mainThread.Dispose();
				mainThread = null;
				WriteEvent(EventLogEntryType.Information, "Служба остановлена");
				Log.WriteLine("Служба остановлена");
				// Closed last, so the stop message still reaches the file.
				DoneLog();
			}
		}
		#endregion

		// Запись в журнал приложений под именем службы, как у других служб хоста
		internal static void WriteEvent(EventLogEntryType type, string message, Exception exception = null) {
			// Only the exception message goes to the event log, under the service name as source;
			// the full exception is left to the log file.
			EventLog.WriteEntry(MarketBackupLogName, exception == null ? message : string.Format("{0}\nИсключение:\n{1}", message, exception.Message), type);
		}

		private static void InitLog() {
			lock (SyncLog) {
				// The log file lives in the temp folder of the service account, named after the
				// service.
				log = new LogFile(Path.Combine(Path.GetTempPath(), MarketBackupLogName), true);
			}
		}

		private static void DoneLog() {
			lock (SyncLog) {
				if (log != null) {
					log.Dispose();
					log = null;
				}
			}
		}
	}
}
