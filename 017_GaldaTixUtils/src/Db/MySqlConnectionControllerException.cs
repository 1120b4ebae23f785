/*
 * Raised when a MySQL connection cannot be set up; it carries only a message.
 */
using System;
using System.Runtime.Serialization;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Не удалось установить соединение с MySQL.
    /// </summary>
    [Serializable]
    public class MySqlConnectionControllerException : Exception
    {
        public MySqlConnectionControllerException(string message) : base(message)
        {
        }

        /// <summary>
        /// Needed so the [Serializable] exception can be deserialized.
        /// </summary>
        protected MySqlConnectionControllerException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
