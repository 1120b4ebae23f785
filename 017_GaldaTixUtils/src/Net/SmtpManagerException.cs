using System;
using System.Runtime.Serialization;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Исключение SMTP менеджера.
    /// </summary>
    [Serializable]
    public class SmtpManagerException : Exception
    {
        internal SmtpManagerException(String message) :
            base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SmtpManagerException"/> class.
        /// </summary>
        /// <param name="info">
        /// The SerializationInfo that holds the serialized object data about the exception being thrown.
        ///</param>
        /// <param name="context">
        /// The StreamingContext that contains contextual information about the source or destination.
        ///</param>
        protected SmtpManagerException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
