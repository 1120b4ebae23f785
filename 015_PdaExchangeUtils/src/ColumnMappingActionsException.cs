using System;
using System.Runtime.Serialization;

namespace PdaExchangeUtils
{
    /// <summary>
    /// Возникает в случае попытки воспользоваться маппингом, не реализованным в этом классе
    /// </summary>
    [Serializable]
    public class ColumnMappingActionsException : Exception
    {
        #region Constructors

        /// <summary>Initializes a new instance of the ColumnMappingActionsException class.</summary>
        public ColumnMappingActionsException()
        {
        }

        /// <summary>Initializes a new instance of the ColumnMappingActionsException class.</summary>
        /// <param name="message">The message that describes the error.</param>
        public ColumnMappingActionsException(string message) : base(message)
        {
        }

        /// <summary>Initializes a new instance of the ColumnMappingActionsException class.</summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="inner">The exception that is the cause of the current exception, or a null reference, if no inner exception is specified.</param>
        public ColumnMappingActionsException(string message, Exception inner) : base(message, inner)
        {
        }

        /// <summary>Initializes a new instance of the ColumnMappingActionsException class.</summary>
        /// <param name="info">The object that holds the serialized object data.</param>
        /// <param name="context">An object that describes the source or destination of the serialized data.</param>
        protected ColumnMappingActionsException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        #endregion
    }
}
