/*
 * Raised by PdaExchangeInfo's update methods when asked to write back an instance whose id is 0.
 */
using System;
using System.Runtime.Serialization;

namespace GaldaTix.Utils
{
	[Serializable]
	public class PdaExchangeInfoException : Exception
	{
		public PdaExchangeInfoException() { }

		public PdaExchangeInfoException(string message) : base(message) { }

		public PdaExchangeInfoException(string message, Exception inner) : base(message, inner) { }

		protected PdaExchangeInfoException(
		  SerializationInfo info,
		  StreamingContext context)
			: base(info, context) { }
	}
}
