/*
 * Null object for ILog: every write and exception method discards its input and Dispose does
 * nothing, so code can hold a log without checking for null.
 */
using System;
using System.Text;

namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Используется там, где нет лога, а объекты 
    /// надо инициализировать.
    /// </summary>
    internal sealed class NullLog : ILog
    {
        #region Properties

        public Encoding Encoding
        {
            get
            {
                // Reports the system default encoding, though nothing is ever encoded.
                return Encoding.Default;
            }
        }
        #endregion

        #region ILog implementation

        public ILog BeginContext()
        {
            // Each context is another new NullLog, so nested contexts also discard everything.
            return new NullLog();
        }

        public void Write(object value)
        {
        }

        public void Write(string message)
        {
        }

        public void Write(string format, params object[] args)
        {
        }

        public void WriteLine(object value)
        {
        }

        public void WriteLine(string message)
        {
        }

        public void WriteLine(string format, params object[] args)
        {
        }

        public void WriteLine()
        {
        }

        public void WriteException(Exception exception)
        {
        }

        public void WriteException(Exception exception, string message)
        {
        }

        public void WriteException(Exception exception, string format, params object[] args)
        {
        }

        public void Dispose()
        {
        }
        #endregion
    }
}
