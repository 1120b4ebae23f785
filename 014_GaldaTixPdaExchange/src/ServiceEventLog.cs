/*
 * Writes messages to the Windows event log under the source PdaExchange through one lazily created
 * shared instance. All public write methods are static and go through Instance. Dispose or
 * finalization clears that instance, so the next write creates a new one.
 */
using System;
using System.Diagnostics;

namespace GaldaTix.PdaExchange
{
    public sealed class ServiceEventLog : IDisposable
    {
        #region Поля

        private const String EventSourceType = "PdaExchange";
        private static readonly Object SyncInstance = new Object();
        private static ServiceEventLog instance;
        private EventLog eventLog;

        #endregion

        #region Constructors

        public ServiceEventLog()
        {
            eventLog = new EventLog {Source = EventSourceType};
        }

        #endregion

        #region Destructors

        ~ServiceEventLog()
        {
            DisposeCore();
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Clears the static instance even when called on an object other than the current
        /// instance.
        /// </summary>
        private void DisposeCore()
        {
            if (eventLog != null)
            {
                eventLog.Dispose();
                eventLog = null;
            }
            lock (SyncInstance)
                instance = null;
        }

        #endregion

        #region Methods

        public static void Information(String message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Information, message);
        }

        public static void Warrning(String message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Warning, message);
        }

        /// <summary>
        /// A null exception is allowed here; otherwise its Message is added on a new line. Only the
        /// message is written, not the stack trace.
        /// </summary>
        public static void Warrning(String message, Exception exception)
        {
            String str = message;
            if (exception != null)
                str += Environment.NewLine + exception.Message;

            Warrning(str);
        }

        public static void Error(String message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Error, message);
        }

        /// <summary>
        /// Unlike the warning overload, a null exception throws ArgumentNullException. The text
        /// written is the message, a line with the exception label, and the exception's Message.
        /// </summary>
        public static void Error(String message, Exception exception)
        {
            if (exception == null)
                throw new ArgumentNullException("exception");

            Error(String.Format("{0}\nИсключение:\n{1}", message, exception.Message));
        }

        public static void WriteMessage(EventLogEntryType eventType, String message)
        {
            Instance.WriteMessageCore(eventType, message);
        }

        private void WriteMessageCore(EventLogEntryType eventType, String message)
        {
            eventLog.WriteEntry(message, eventType);
        }

        #endregion

        #region Properties

        private static ServiceEventLog Instance
        {
            get
            {
                // Double-checked locking: the first test skips the lock once an instance exists,
                // and the second stops two threads that both saw null from creating two instances.
                if (instance == null)
                    lock (SyncInstance)
                        if (instance == null)
                            instance = new ServiceEventLog();
                return instance;
            }
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
