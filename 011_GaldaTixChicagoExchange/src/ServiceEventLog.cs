/*
 * Writes messages to the Windows event log under one event source through a lazily created shared
 * instance, so callers use only the static methods. Disposing that instance, directly or by
 * finalization, clears the shared reference, and the next write creates a fresh one.
 */
using System;
using System.Diagnostics;

namespace GaldaTix.ChicagoExchange {
	// Реализует запись в системный журнал
	public sealed class ServiceEventLog: IDisposable {
		private const string EventSourceType = "ChicagoExchange";
		private static readonly object SyncInstance = new object();
		private static ServiceEventLog instance;
		private EventLog eventLog;

		#region constructors
		public ServiceEventLog() {
			eventLog = new EventLog() {Source = EventSourceType};
		}

		~ServiceEventLog() {
			DisposeCore();
		}
		#endregion

		private void DisposeCore() {
			if (eventLog != null) {
				eventLog.Dispose();
				eventLog = null;
			}
			// Clearing the static reference lets the next static call build a new instance with a
			// new EventLog.
			lock (SyncInstance) {
				instance = null;
			}
		}

		#region Public functions
		public static void Information(string message) {
			Instance.WriteMessageCore(EventLogEntryType.Information, message);
		}

		public static void Warrning(string message) {
			Instance.WriteMessageCore(EventLogEntryType.Warning, message);
		}

		public static void Warrning(string message, Exception exception) {
			string msg = message;
			if (exception != null) {
				msg += Environment.NewLine + exception.Message;
			}
			Warrning(msg);
		}

		public static void Error(string message) {
			Instance.WriteMessageCore(EventLogEntryType.Error, message);
		}

		public static void Error(string message, Exception exception) {
			if (exception == null)
				throw new ArgumentNullException("exception");
			// Unlike the Warrning overload, a null exception is rejected rather than ignored; only
			// the exception's Message is written, not its stack.
			Error(string.Format("{0}\nИсключение:\n{1}", message, exception.Message));
		}

		public static void WriteMessage(EventLogEntryType eventType, string message) {
			Instance.WriteMessageCore(eventType, message);
		}
		#endregion

		private void WriteMessageCore(EventLogEntryType eventType, string message) {
			eventLog.WriteEntry(message, eventType);
		}

		private static ServiceEventLog Instance {
			get {
				// Checks again inside the lock so two threads racing here create only one
				// instance.
				if (instance == null) {
					lock (SyncInstance) {
						if (instance == null) {
							instance = new ServiceEventLog();
						}
					}
				}
				return instance;
			}
		}

		#region IDisposable Members
		public void Dispose() {
			DisposeCore();
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
