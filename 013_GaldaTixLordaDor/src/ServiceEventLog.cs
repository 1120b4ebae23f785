/*
 * Writes messages to the Windows event log under the source "LordaDor" through static methods
 * backed by one lazily created instance. Disposing that instance clears the static reference, so
 * the next static call creates a fresh one.
 */
using System;
using System.Diagnostics;

namespace GaldaTix.LordaDor
{
    public sealed class ServiceEventLog: IDisposable {
        private const string EventSourceType = "LordaDor";
        private static readonly object SyncInstance = new object();
        private static ServiceEventLog _instance;
        private EventLog _eventLog;

        public ServiceEventLog() {
            _eventLog = new EventLog {Source = EventSourceType};
        }
        ~ServiceEventLog() {
            DisposeCore();
        }
        /// <summary>
        /// Creates the shared instance on first use and reuses it afterwards.
        /// </summary>
        private static ServiceEventLog Instance {
            get {
                if (_instance == null)
                    lock (SyncInstance)
                        _instance = new ServiceEventLog();
                return _instance;
            }
        }

        /// <summary>
        /// Clearing _instance makes any later static write build a new EventLog instead of reusing
        /// the disposed one.
        /// </summary>
        private void DisposeCore() {
            if(_eventLog!=null) {
                _eventLog.Dispose();
                _eventLog=null;
            }
            lock(SyncInstance) {
                _instance = null;
            }
        }

        public static void Information(string message) {
            Instance.WriteMessageCore(EventLogEntryType.Information, message);
        }
        public static void Warrning(string message) {
            Instance.WriteMessageCore(EventLogEntryType.Warning, message);
        }

        /// <summary>
        /// A non-null exception adds its message on a new line; a null exception writes the message
        /// alone.
        /// </summary>
        public static void Warrning(string message, Exception exception) {
            var sb = message;
            if (exception != null) {
                sb = sb+Environment.NewLine+exception.Message;
            }
            Warrning(sb);
        }

        public static void Error(string message) {
            Instance.WriteMessageCore(EventLogEntryType.Error, message);
        }
        /// <summary>
        /// Unlike the Warrning overload, a null exception throws ArgumentNullException instead of
        /// writing the bare message. Only the exception's Message is included, without its stack
        /// trace.
        /// </summary>
        public static void Error(string message, Exception exception) {
            if (exception == null)
                throw new ArgumentNullException("exception");
            Error(string.Format("{0}\nИсключение:\n{1}", message, exception.Message));
        }

        public static void WriteMessage(EventLogEntryType eventType, string message) {
            Instance.WriteMessageCore(eventType, message);
        }

        /// <summary>
        /// The entry's source is the one set in the constructor.
        /// </summary>
        private void WriteMessageCore(EventLogEntryType eventType, string message) {
            _eventLog.WriteEntry(message, eventType);
        }

        public void Dispose() {
            DisposeCore();
            GC.SuppressFinalize(this);
        }
    }
}
