using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace GaldaTix.Utils.Logging
{
    internal sealed class LogContextHashSet
    {
        #region Field

        private readonly Dictionary<ContextLog, ContextLog> logs = new Dictionary<ContextLog, ContextLog>();

        #endregion

        #region Methods

        public void Add(ContextLog contextLog)
        {
            logs.Add(contextLog, contextLog);
        }

        public void Remove(ContextLog contextLog)
        {
            logs.Remove(contextLog);
        }

        public void Clear()
        {
            logs.Clear();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Изменение коллекции приводит к ошибкам обхода
        /// При создании/закрывании логгеров синхронизированно
        /// работать с коллекцией
        /// </summary>
        public IEnumerable<ContextLog> Logs
        {
            get
            {
                foreach (ContextLog log in logs.Values)
                {
                    yield return log;
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Лог контекста - завершается сразу если был сделана обертка
    /// в базовый лог.
    /// </summary>
    internal sealed class ContextLog : Log
    {
        #region Fields

        // признак того, что лог закрыт
        private bool disposed;

        // обертываемый лог
        private readonly Log baseLog;

        // буфер для записи
        private readonly MemoryStream stream = new MemoryStream();
        #endregion

        #region Type initializer

        public ContextLog(Log baseLog)
            : base(baseLog.Encoding)
        {
            this.baseLog = baseLog;
        }
        #endregion

        #region Methods

        #region protected

        protected override void WriteToStream(byte[] buffer, int length)
        {
            stream.Write(buffer, 0, length);
        }

        protected override void Dispose(bool disposing)
        {
            lock (SyncRoot)
            {
                base.Dispose(disposing);

                if (disposed)
                {
                    return;
                }

                //
                // Теперь можно догадаться для чего понадобился memory stream.
                // Даже в закрытом состоянии пользователь ожидает что лог будет записан.
                // Выходит что теперь закрытый лог контекста который был обернут будет
                // принадлежать базовому логу в все записи которые были сделаны будут
                // добавлены в конец обернутого лога.
                // 
                // важно заметить, что завершать лог будет уже базовый. Тем самым если например
                // включена опция однодневных логов, ответственный за эту опцию будет лог
                // а последняя запись будет сделана в логе на следующий день
                //
                byte[] buffer = stream.GetBuffer();
                baseLog.WriteToStreamInternal(this, buffer, (int)stream.Length);

                //
                // погашаем
                //
                stream.Close();
                disposed = true;
            }
        }
        #endregion

        #endregion
    }
}
