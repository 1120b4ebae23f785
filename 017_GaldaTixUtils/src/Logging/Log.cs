/*
 * Base class for logs that write encoded bytes to a stream supplied by a subclass. Every public
 * write goes through WriteCore, which adds a timestamp when the previous write ended a line,
 * encodes the text and hands the bytes to WriteToStream, all under one lock. Contexts from
 * BeginContext are tracked in a set. WriteToStreamInternal receives a context's bytes, removes the
 * context and appends its block whole, starting on a fresh line. Dispose first disposes any open
 * contexts, then marks the log closed, after which writes are dropped.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Базовый лог: потокобезопасная запись строк с отметкой времени в начале каждой строки
    /// и контексты (<see cref="BeginContext"/>), записи которых добавляются в лог при их закрытии.
    /// </summary>
    public abstract class Log : ILog
    {
        #region Fields

        /// <summary>
        /// Лог, который ничего не пишет.
        /// </summary>
        public static readonly ILog Null = new NullLog();

        /// <summary>
        /// Used both for log text and for the newline that WriteToStreamInternal inserts.
        /// </summary>
        private readonly Encoding encoding;

        /// <summary>
        /// A single lock shared by writes, context tracking and disposal. Subclasses reach it
        /// through SyncRoot so they can take the same lock.
        /// </summary>
        private readonly object syncRoot = new object();

        // открытые контексты этого лога
        private readonly LogContextHashSet contexts = new LogContextHashSet();

        // признак начала строки: перед записью ставится отметка времени
        private bool atLineStart = true;

        // признак того, что лог закрыт
        private bool closed;

        #endregion

        #region Type initializer

        protected Log(Encoding encoding)
        {
            if (encoding == null)
                throw new ArgumentNullException("encoding");
            this.encoding = encoding;
        }

        #endregion

        #region Properties

        public Encoding Encoding
        {
            get { return encoding; }
        }

        protected object SyncRoot
        {
            get { return syncRoot; }
        }

        /// <summary>
        /// Отметка текущего времени, с которой начинается строка лога.
        /// </summary>
        protected string DateTimeNowToString
        {
            // The trailing space separates the timestamp from the text that follows it.
            get { return Formater.ToString(DateTime.Now, DateTimeFormat.ddMMyy_HHmmssfff) + " "; }
        }

        #endregion

        #region ILog implementation

        public ILog BeginContext()
        {
            // Creating and registering the context under the lock means a concurrent Dispose
            // cannot miss it.
            lock (SyncRoot)
            {
                var context = new ContextLog(this);
                contexts.Add(context);
                return context;
            }
        }

        public void Write(object value)
        {
            // Convert.ToString turns a null value into an empty string, so null still produces a
            // write and, at line start, a timestamp.
            WriteCore(Convert.ToString(value), false);
        }

        public void Write(string message)
        {
            WriteCore(message, false);
        }

        public void Write(string format, params object[] args)
        {
            WriteCore(string.Format(format, args), false);
        }

        public void WriteLine(object value)
        {
            WriteCore(Convert.ToString(value), true);
        }

        public void WriteLine(string message)
        {
            WriteCore(message, true);
        }

        public void WriteLine(string format, params object[] args)
        {
            WriteCore(string.Format(format, args), true);
        }

        public void WriteLine()
        {
            WriteCore(string.Empty, true);
        }

        public void WriteException(Exception exception)
        {
            // The exception is formatted through its ToString, so type, message and stack trace
            // are included. A null exception leaves only the label.
            WriteCore(string.Format("Исключение: {0}", exception), true);
        }

        public void WriteException(Exception exception, string message)
        {
            WriteCore(string.Format("{0}{1}Исключение: {2}", message, Environment.NewLine, exception), true);
        }

        public void WriteException(Exception exception, string format, params object[] args)
        {
            // The message is formatted first and then passed to the two-argument overload, so both
            // overloads share one layout.
            WriteException(exception, string.Format(format, args));
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Methods

        protected abstract void WriteToStream(byte[] buffer, int length);

        /// <summary>
        /// Пишет текст, в начале строки ставит отметку времени.
        /// </summary>
        protected virtual void WriteCore(string text, bool newLine)
        {
            lock (SyncRoot)
            {
                var sb = new StringBuilder();
                // The timestamp is added only when the previous write ended a line. For example,
                // Write("Copy ") followed by WriteLine("done") gives one line, "<timestamp> Copy
                // done".
                if (atLineStart)
                    sb.Append(DateTimeNowToString);
                sb.Append(text);
                if (newLine)
                    sb.AppendLine();
                // Records the state for the next call: a write without a newline leaves the line
                // open.
                atLineStart = newLine;
                WriteText(sb.ToString());
            }
        }

        /// <summary>
        /// Пишет текст как есть.
        /// </summary>
        protected void WriteText(string text)
        {
            lock (SyncRoot)
            {
                // After Dispose, text is silently discarded.
                if (closed)
                    return;
                var buffer = encoding.GetBytes(text);
                WriteToStream(buffer, buffer.Length);
            }
        }

        /// <summary>
        /// Закрывает лог; открытые контексты закрываются и записываются в лог до его закрытия.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            lock (SyncRoot)
            {
                if (closed)
                    return;
                // The loop runs over a copy, so it is not broken if disposing a context changes
                // the set.
                foreach (var context in new List<ContextLog>(contexts.Logs))
                    context.Dispose();
                contexts.Clear();
                // closed is set only after the contexts are disposed. Any block a context passes
                // to WriteToStreamInternal during its disposal is therefore still written.
                closed = true;
            }
        }

        /// <summary>
        /// Добавляет в лог записи закрытого контекста.
        /// </summary>
        internal void WriteToStreamInternal(ContextLog context, byte[] buffer, int length)
        {
            lock (SyncRoot)
            {
                // The context is removed even when nothing is written, so an empty context, or one
                // that arrives after closing, no longer counts as open.
                contexts.Remove(context);
                if (closed || length == 0)
                    return;
                // If a line is still open after a plain Write, a newline is written first so the
                // block starts on its own line. The next write then gets a fresh timestamp.
                if (!atLineStart)
                {
                    var newLine = encoding.GetBytes(Environment.NewLine);
                    WriteToStream(newLine, newLine.Length);
                    atLineStart = true;
                }
                WriteToStream(buffer, length);
            }
        }

        #endregion
    }
}
