/*
 * Holds the outcome of one email job, built either from the AsyncCompletedEventArgs of a finished
 * send or from an exception caught around it.
 */
using System;
using System.ComponentModel;
using System.Net.Mail;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Результат выполнения задачи по отправке почты
    /// </summary>
    public sealed class EmailJobResult
    {
        /// <summary>
        /// Основная конструкция
        /// </summary>
        internal EmailJobResult(IEmailJob emailJob, AsyncCompletedEventArgs completedEventArgs)
        {
            this.emailJob = emailJob;
            Canceled = completedEventArgs.Cancelled;
            Exception = completedEventArgs.Error;
        }

        ///<summary>
        /// Конструкция для обработки исключений
        ///</summary>
        internal EmailJobResult(IEmailJob emailJob, Exception exception)
        {
            this.emailJob = emailJob;
            // The exception path never counts as cancellation.
            Canceled = false;
            Exception = exception;
        }

        private readonly IEmailJob emailJob;

        public IEmailJob EmailJob { get { return emailJob; } }

        /// <summary>
        /// True only when the job was neither canceled nor failed. A canceled job with no error
        /// still gives false.
        /// </summary>
        public bool Ok { get { return !Canceled && Exception == null; } }

        public bool Canceled { get; private set; }

        public Exception Exception { get; private set; }
    }
}
