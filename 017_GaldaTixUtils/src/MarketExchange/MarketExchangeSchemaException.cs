/*
 * Exception type raised by the market-exchange code, e.g. when the last exchange time of an
 * unsaved schedule is updated. It is internal to the assembly.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    class MarketExchangeSchemaException : Exception
    {
        public MarketExchangeSchemaException()
        {
        }

        public MarketExchangeSchemaException(string message)
            : base(message)
        {
        }

        public MarketExchangeSchemaException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Serialization constructor, so the exception can be restored after it has been
        /// serialized.
        /// </summary>
        protected MarketExchangeSchemaException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
        }
    }
}
