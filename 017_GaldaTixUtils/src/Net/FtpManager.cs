using System;
using System.Net;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// FTP менеджер.
    /// </summary>
    public sealed class FtpManager : IDisposable
    {
        private readonly FtpJobScheduler downloader;
        private readonly FtpJobScheduler uploader;
        private bool disposed;

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FtpManager"/> с 5 потоками для скачивания
        /// и выгрузки файлов.
        /// </summary>
        public FtpManager() :
            this(5, 5)
        {
        }

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FtpManager"/> с указанием максимального
        /// количество потоков для скачивания и выгрузки файлов.
        /// </summary>
        /// <param name="maxDownloadThread">
        /// Максимальное количество потоков для скачивания файлов.
        /// </param>
        /// <param name="maxUploadThread">
        /// Максимальное количество потоков для выгрузки файлов.
        /// </param>
        public FtpManager(int maxDownloadThread, int maxUploadThread)
        {
            downloader = new FtpJobScheduler(maxDownloadThread);
            uploader = new FtpJobScheduler(maxUploadThread);
        }

        /// <summary>
        /// Уничтожить менеджер.
        /// </summary>
        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        ~FtpManager()
        {
            DisposeCore();
        }

        /// <summary>
        /// Начать процесс скачивания указанного файла в локальный файл.
        /// </summary>
        /// <param name="srcUri">
        /// Uri ресурса для скачивания.
        /// </param>
        /// <param name="dstFileName">
        /// Имя локального файла.
        /// </param>
        /// <param name="credential">
        /// Учетные данные для подключения на удаленном сервере. Указав значение null будет
        /// выполнено анонимное подключение к удаленному серверу.
        /// </param>
        /// <param name="completed">
        /// Метод обратного вызова вызываемый после окончания скачивания.
        /// </param>
        /// <returns>
        /// Объект <see cref="FtpJob"/> для отмены задания или проверки результата его выполнения.
        /// </returns>
        public FtpJob DownloadFile(Uri srcUri, string dstFileName, NetworkCredential credential, FtpJobCompleted completed)
        {
            var job = new FtpDownloadJob(srcUri, dstFileName, credential, completed);
            downloader.AddJob(job);
            return job;
        }

        /// <summary>
        /// Удалить указанный файл.
        /// </summary>
        /// <param name="fileUri">Полное имя удаляемого файла в Uri формате.</param>
        /// <param name="credential">
        /// Учетные данные для подключения на удаленном сервере. Указав значение null будет
        /// выполнено анонимное подключение к удаленному серверу.        
        /// </param>
        public static void DeleteFile(Uri fileUri, NetworkCredential credential)
        {
            using (FtpUtils.CreateFtpWebRequest(fileUri, WebRequestMethods.Ftp.DeleteFile, credential).GetResponse())
            {
            }
        }

        private void DisposeCore()
        {
            if (disposed)
                return;

            disposed = true;
            uploader.Dispose();
            downloader.Dispose();
        }
    }
}
