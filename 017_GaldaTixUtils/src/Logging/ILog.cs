using System;
using System.Text;

namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Журнал работы.
    /// </summary>
    public interface ILog : IDisposable
    {
        /// <summary>
        /// Кодировка журнала.
        /// </summary>
        Encoding Encoding { get; }

        /// <summary>
        /// Начинает контекст: вложенный журнал, записи которого попадают
        /// в этот журнал одним блоком при закрытии контекста.
        /// </summary>
        ILog BeginContext();

        void Write(object value);

        void Write(string message);

        void Write(string format, params object[] args);

        void WriteLine(object value);

        void WriteLine(string message);

        void WriteLine(string format, params object[] args);

        void WriteLine();

        void WriteException(Exception exception);

        void WriteException(Exception exception, string message);

        void WriteException(Exception exception, string format, params object[] args);
    }
}
