/*
 * Extends Exception with a full text dump. It walks the InnerException chain from the outermost
 * exception and writes, for each level, the full type name, the message, every Data entry and the
 * stack trace when present. Levels are separated by numbered headers.
 */
using System;
using System.Collections;
using System.Text;

namespace GaldaTix.Utils
{
    public static class ExceptionExtension
    {
        /// <summary>
        /// Полный текст исключения: для него и каждого вложенного - тип, сообщение, данные (Data) и стек.
        /// </summary>
        public static string ToStringAdvanced(this Exception exception)
        {
            // A null exception gives an empty string, not an error.
            if (exception == null)
                return string.Empty;
            var sb = new StringBuilder();
            // The parameter itself is the loop variable. level counts depth, so the outer
            // exception gets no header and the first inner one is labelled 1.
            for (var level = 0; exception != null; level++, exception = exception.InnerException)
            {
                if (level > 0)
                    sb.AppendLine().AppendFormat("---> Вложенное исключение {0}:", level).AppendLine();
                sb.AppendFormat("{0}: {1}", exception.GetType().FullName, exception.Message).AppendLine();
                foreach (DictionaryEntry entry in exception.Data)
                    sb.AppendFormat("  {0} = {1}", entry.Key, entry.Value).AppendLine();
                if (exception.StackTrace != null)
                    sb.AppendLine(exception.StackTrace);
            }
            return sb.ToString();
        }
    }
}
