using System;
using System.IO;
using System.Text;
using System.Threading;

namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Лог в файл
    /// </summary>
    public sealed class LogFile : Log
    {
        #region Fields

        // для логов однодневных пауза равна одним суткам
        private static readonly TimeSpan OneDay = TimeSpan.FromDays(1);

        // число дней, после которых старые однодневные логи удаляются
        private const int MaxOldLogDay = 5;

        // признак того, что лог будет однодневным
        private readonly bool oneDayLog;

        private readonly string baseFileName;

        // время создания файла
        private DateTime creationTime;

        // поток файла
        private FileStream stream;

        // признак того, что лог создается в юникодовском режиме
        private readonly bool isUnicodeLog;

        #endregion

        #region Type initializer
        /// <summary>
        /// Создает экземпляр класса 
        /// </summary>
        /// <param name="fileName">имя файла</param>
        /// <param name="oneDayLog">признак однодневного лога</param>
        public LogFile(string fileName, bool oneDayLog)
            : this(fileName, oneDayLog, new UnicodeEncoding(false, false))
        {
        }

        /// <summary>
        /// Создает экземпляр класса
        /// </summary>
        /// <param name="fileName">имя файла</param>
        /// <param name="oneDayLog">признак однодневного лога</param>
        /// <param name="encoding">кодировка</param>
        public LogFile(string fileName, bool oneDayLog, Encoding encoding)
            : base(encoding)
        {
            this.oneDayLog = oneDayLog;
            baseFileName = fileName;
            creationTime = DateTime.UtcNow;
            isUnicodeLog = Encoding is UnicodeEncoding;

            stream = CreateLogFile(creationTime);
        }
        #endregion

        #region Methods

        #region protected

        protected override void WriteToStream(byte[] buffer, int length)
        {
            stream.Write(buffer, 0, length);
            stream.Flush();
        }

        protected override void WriteCore(string text, bool newLine)
        {
            base.WriteCore(text, newLine);
            lock (SyncRoot)
            {
                CheckOneDayLog();
            }
        }

        protected override void Dispose(bool disposing)
        {
            lock (SyncRoot)
            {
                base.Dispose(disposing);

                if (stream == null)
                {
                    return;
                }

                stream.Close();
                stream = null;
            }
        }

        #endregion

        #region private

        /// <summary>
        /// Создает лог файл по имени и времени создания
        /// </summary>
        /// <param name="creationTimeUtc">время создания (UTC)</param>
        /// <returns>поток созданного файла</returns>
        private FileStream CreateLogFile(DateTime creationTimeUtc)
        {
            string resultFileName = baseFileName;
            if (oneDayLog)
            {
                resultFileName = GetOneDayLogFileName(baseFileName, creationTimeUtc.ToLocalTime());

                // запуска обработчик для удаления старых логов
                DeleteOldLogs(baseFileName, creationTimeUtc);
            }

            FileStream result = File.Open(resultFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read);
            if (isUnicodeLog)
            {
                result.WriteByte(0xFF);
                result.WriteByte(0xFE);
            }

            return result;
        }

        /// <summary>
        /// Рабочая функция удаления старых логов
        /// </summary>
        /// <param name="state">сведения об удаляемых логах</param>
        private static void DeleteOldLogsThreadBody(object state)
        {
            try
            {
                var args = (DeleteOldLogInfo)state;
                var dirName = Path.GetDirectoryName(GetOneDayLogFileName(args.BaseFileName, args.Now.ToLocalTime()));

                var filePattern = string.Format("{0}_??????????????.log", Path.GetFileName(args.BaseFileName));

                var files = Directory.GetFiles(
                    dirName,
                    filePattern,
                    SearchOption.TopDirectoryOnly);

                string deletingFileName = GetOneDayLogFileName(
                    args.BaseFileName,
                    (args.Now - TimeSpan.FromDays(MaxOldLogDay)).ToLocalTime());

                foreach (string file in files)
                {
                    if (string.Compare(file, deletingFileName) < 0)
                    {
                        try
                        {
                            File.Delete(file);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Запускает поток для удаления старых логов
        /// </summary>
        /// <param name="baseFileName">базовое имя файла</param>
        /// <param name="nowUtc">текущее время (UTC)</param>
        private static void DeleteOldLogs(string baseFileName, DateTime nowUtc)
        {
            try
            {
                ThreadPool.QueueUserWorkItem(DeleteOldLogsThreadBody, new DeleteOldLogInfo(baseFileName, nowUtc));
            }
            catch
            {
            }
        }

        /// <summary>
        /// Получает имя файла 
        /// </summary>
        /// <param name="baseFileName">базовое имя файла</param>
        /// <param name="creationTime">время создания</param>
        /// <returns>имя однодневного лог файла</returns>
        private static string GetOneDayLogFileName(string baseFileName, DateTime creationTime)
        {
            return string.Format(
                "{0}_{1}.log",
                baseFileName,
                creationTime.ToString("yyyyMMddHHmmss"));
        }

        /// <summary>
        /// Проверяет необходимость создания нового лог файла
        /// </summary>
        private void CheckOneDayLog()
        {
            DateTime nowUtc = DateTime.UtcNow;
            if (!oneDayLog)
            {
                return;
            }

            if ((nowUtc - creationTime).Duration() < OneDay)
            {
                return;
            }

            try
            {
                FileStream newStream = CreateLogFile(nowUtc);
                try
                {
                    try
                    {
                        stream.Flush();
                        stream.Close();
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    stream = newStream;
                    creationTime = nowUtc;
                }
            }
            catch (Exception ex)
            {
                string message =
                    String.Format(
                        "{0}Произошло исключение при создании лог файла:\n{1}",
                        DateTimeNowToString,
                        ex);

                WriteText(message);
            }
        }
        #endregion

        #endregion

        #region Nested type: DeleteOldLogInfo

        /// <summary>
        ///     Описывает информацию о для удаления старых файлов лог
        /// </summary>
        private sealed class DeleteOldLogInfo
        {
            #region Properties

            public string BaseFileName { get; private set; }

            public DateTime Now { get; private set; }

            #endregion

            #region Type initializer

            public DeleteOldLogInfo(string baseFileName, DateTime now)
            {
                BaseFileName = baseFileName;
                Now = now;
            }

            #endregion
        }

        #endregion
    }
}
