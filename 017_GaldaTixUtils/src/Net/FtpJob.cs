using System;
using System.Net;
using System.Threading;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Результат задания.
    /// </summary>
    public sealed class FtpJobResult
    {
        internal FtpJobResult()
        {
        }

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FtpJobResult"/>.
        /// </summary>
        /// <param name="canceled">
        /// Признак, указывающий, принудительное завершение задания.
        /// </param>
        internal FtpJobResult(bool canceled)
        {
            Canceled = canceled;
        }

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FtpJobResult"/> с указанником ошибки генерируемой
        /// во время выполнения задания.
        /// </summary>
        /// <param name="exception">
        /// Ошибка генерируемая во время выполнения задания.
        /// </param>
        internal FtpJobResult(Exception exception)
        {
            Exception = exception;
        }

        /// <summary>
        /// Получает ошибку генерируемую во время выполнения задания.
        /// </summary>
        /// <value>
        /// Ошибка генерируемая во время выполнения задания или пустая ссылка, если задание
        /// успешно выполнено.
        /// </value>
        public Exception Exception { get; private set; }

        /// <summary>
        /// Получает признак, указывающий, принудительное завершение задания.
        /// </summary>
        /// <value>
        /// <b>True</b> если задание было принудительно отменено, иначе - <b>False</b>.
        /// </value>
        public bool Canceled { get; private set; }
    }

    /// <summary>
    /// FTP задание.
    /// </summary>
    public abstract class FtpJob
    {
        private readonly FtpJobCompleted completed;
        private bool isCanceled;
        private WaitHandle stopJobEvent;

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FtpJob"/>.
        /// </summary>
        /// <param name="ftpUri">
        /// Uri ресурса на удаленном сервере для выполнения операции.
        /// </param>
        /// <param name="localFile">
        /// Локальное имя файла для выполнения операции.
        /// </param>
        /// <param name="credential">
        /// Учетные данные пользователя для FTP подключения.
        /// </param>
        /// <param name="completed">
        /// Метод обратного вызова вызываемый по окончании задания.
        /// </param>
        protected FtpJob(Uri ftpUri, string localFile, NetworkCredential credential, FtpJobCompleted completed)
        {
            if (ftpUri == null)
                throw new ArgumentNullException("ftpUri");

            if (String.IsNullOrEmpty(localFile))
                throw new ArgumentNullException("localFile");

            FtpUri = ftpUri;
            LocalFile = localFile;
            Credential = credential;

            this.completed = completed;
        }

        /// <summary>
        /// Получает Uri ресурса на удаленном сервере для выполнения операции.
        /// </summary>
        /// <value>
        /// Uri ресурса на удаленном сервере для выполнения операции.
        /// </value>
        public Uri FtpUri { get; private set; }

        /// <summary>
        /// Получает локальное имя файла для выполнения операции.
        /// </summary>
        /// <value>
        /// Локальное имя файла для выполнения операции.
        /// </value>
        public string LocalFile { get; private set; }

        /// <summary>
        /// Получает учетные данные пользователя для FTP подключения.
        /// </summary>
        /// <value>
        /// Объект <see cref="NetworkCredential"/>, содержащий учетные данные пользователя для
        /// FTP подключения или пустая ссылка, если для подключения используются запроса со значением "anonymous".
        /// </value>
        public NetworkCredential Credential { get; private set; }

        /// <summary>
        /// Получает результат выполнения задания.
        /// </summary>
        /// <value>
        /// Объект <see cref="FtpJobResult"/>, содержащий результат выполнения задания
        /// или пустая ссылка, если задание еще не было выполнено.
        /// </value>
        public FtpJobResult Result { get; protected set; }

        /// <summary>
        /// Получает признак, указывающий, принудительное завершение задания.
        /// </summary>
        /// <value>
        /// <b>True</b> если задание было принудительно отменено, иначе - <b>False</b>.
        /// </value>
        public bool IsCanceled
        {
            get { return (isCanceled || (stopJobEvent != null && stopJobEvent.WaitOne(0, false))); }
        }

        /// <summary>
        /// Отменить задание.
        /// </summary>
        public void Cancel()
        {
            isCanceled = true;
        }

        internal void ExecuteInternal(WaitHandle stopEvent)
        {
            try
            {
                stopJobEvent = stopEvent;
                Result = Execute();
            }
            catch (Exception exc)
            {
                Result = new FtpJobResult(exc);
            }
            finally
            {
                InvokeCompleted();
            }
        }

        private void InvokeCompleted()
        {
            if (completed == null)
                return;

            completed(Result);
        }

        protected abstract FtpJobResult Execute();
    }
}
