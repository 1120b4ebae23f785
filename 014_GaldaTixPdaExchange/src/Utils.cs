/*
 * Runs an action up to a given number of times and stops at the first iteration that returns true.
 */
using System;
using System.Data.SqlClient;

namespace GaldaTix.PdaExchange
{
    static class Utils
    {
        public delegate Boolean RetryAction<in T>(Int32 iteration, T state);

        /// <summary>
        /// Returns true if any call returned true. With retryCount 3 and results false then true,
        /// the action runs twice. A count of zero throws, and a negative count runs nothing and
        /// returns false.
        /// </summary>
        public static Boolean RetryExecute<T>(Int32 retryCount, RetryAction<T> action, T state)
        {
            if (action == null)
                throw new ArgumentNullException("action");
            if (retryCount == 0)
                throw new ArgumentException("retryCount равен нулю");
            var doRetry = false;
            for (var i = 0; i < retryCount; i++)
            {
                doRetry = action(i, state);
                if (doRetry)
                    break;
            }
            return doRetry;
        }

        public static Boolean RetryExecute(Int32 retryCount, RetryAction<Object> action, Object state)
        {
            return RetryExecute<Object>(retryCount, action, state);
        }
    }
}
