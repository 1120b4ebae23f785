/*
 * Exception raised when the generator's mapping fails, such as when two properties claim one
 * column. It carries only the standard message and inner exception.
 */
using System;
using System.Runtime.Serialization;

namespace GaldaTix.Utils.Data
{
    [Serializable]
    public class SqlGeneratorException : Exception
    {
        public SqlGeneratorException()
        {
        }

        public SqlGeneratorException(string message)
            : base(message)
        {
        }

        public SqlGeneratorException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Restores the exception during deserialization, which the Serializable attribute relies
        /// on.
        /// </summary>
        protected SqlGeneratorException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
        }
    }
}
