using System;
using System.Diagnostics;
using System.IO;

using GaldaTix.MarketService;
using GaldaTix.Utils.Logging;

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Класс фоновой службы Обмен Маркета (демона).
    /// </summary>
    public sealed class Service : MarshalByRefObject, IMarketService
    {
        public Service(IServiceUtils serviceUtilsObj)
        {
            ServiceUtils = serviceUtilsObj;
        }

        ~Service()
        {
            ServiceUtils = null;
            DoneLog();
        }

        /// <summary>
        /// Базовое имя журнала для отладки (без расширения).
        /// </summary>
        private const string BaseLogFileName = "MarketExchange";

        /// <summary>
        /// Получить или установить настроечный объект.
        /// </summary>
        public static IServiceUtils ServiceUtils { get; private set; }
        
        /// <summary>
        /// Получить описание фоновой службы.
        /// </summary>
        public string Description
        {
            get { return "Службы обмена маркета"; }
        }

        /// <summary>
        /// Получить имя фоновой службы.
        /// </summary>
        public string Name
        {
            get { return BaseLogFileName; }
        }

        /// <summary>
        /// Синхронизированный журнал процесса.
        /// </summary>
        private static LogFile _log;

        /// <summary>
        /// Получить признак запущенности фоновой службы.
        /// </summary>
        public bool Running
        {
            get
            {
                lock (_syncMainThread)
                {
                    return _mainThread != null;
                }
            }
        }

        /// <summary>
        /// Получить синхронизированный журнал процесса.
        /// </summary>
        [CLSCompliant(false)]
        public static ILog Log
        {
            get { return _log ?? Utils.Logging.Log.Null; }
        }

        /// <summary>
        /// Запустить фоновую службу (демона).
        /// </summary>
        /// <returns>Результат операции.</returns>
        public bool Start()
        {
            lock (_syncMainThread)
            {
                if (_mainThread == null)
                {
                    try
                    {
                        InitLog();

                        _mainThread = new MarketExchangeService();

                        // Записать в журнал событий.
                        ServiceEventLog.Information("Служба запущена");
                        // Записать в журнал программы.
                        Log.WriteLine("Служба запущена");
                    }
                    catch
                    {
                        _mainThread = null;
                        throw;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Остановить фоновую службу (демона).
        /// </summary>
        public void Stop()
        {
            lock (_syncMainThread)
            {
                if (_mainThread != null)
                {
                    _mainThread.Dispose();
                    _mainThread = null;

                    // Записать в журнал событий.
                    ServiceEventLog.Information("Служба остановлена");
                    // Записать в журнал программы.
                    Log.WriteLine("Служба остановлена");
                }
            }
        }

        /// <summary>
        /// Создать журнал работы службы.
        /// </summary>
        private static void InitLog()
        {
            _log = new LogFile(Path.Combine(Path.GetTempPath(), BaseLogFileName), true);
        }

        /// <summary>
        /// Закрыть журнал работы службы.
        /// </summary>
        private static void DoneLog()
        {
            if (_log == null)
                return;
            _log.Dispose();
            _log = null;
        }

        /// <summary>
        /// Фоновая служба, основной поток выполнения.
        /// </summary>
        private MarketExchangeService _mainThread;

        /// <summary>
        /// Синхронизатор работы фоновой службы.
        /// </summary>
        private readonly object _syncMainThread = new object();
    }

    /// <summary>
    /// Класс-синглетон обёртки журнала событий ОС в форме сервиса Windows.
    /// </summary>
    public sealed class ServiceEventLog : IDisposable
    {
        #region static
        private const string EventSourceType = "MarketExchange";

        private static ServiceEventLog instance;

        private static readonly object SyncInstance = new object();
        #endregion static

        /// <summary>
        /// Eventlog для регистрации событий сервиса.
        /// </summary>
        private EventLog eventLog;

        /// <summary>
        /// Внутренний конструктор.
        /// </summary>
        private ServiceEventLog()
        {
            eventLog = new EventLog { Source = EventSourceType };
        }

        /// <summary>
        /// Внутренний дестуктор.
        /// </summary>
        ~ServiceEventLog()
        {
            DisposeCore();
        }

        /// <summary>
        /// Выполнить освобождение ресурсов.
        /// </summary>
        private void DisposeCore()
        {
            if (eventLog != null)
            {
                eventLog.Dispose();
                eventLog = null;
            }

            lock (SyncInstance)
            {
                instance = null;
            }
        }

        /// <summary>
        /// Записать информационное сообщение в журнал событий.
        /// </summary>
        /// <param name="message">Информационное сообщение.</param>
        public static void Information(string message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Information, message);
        }

        /// <summary>
        /// Записать сообщение об ошибке выполнения в журнал событий.
        /// </summary>
        /// <param name="message">Сообщение об ошибке.</param>
        public static void Warrning(string message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Warning, message);
        }

        /// <summary>
        /// Записать сообщение об ошибке выполнения в журнал событий.
        /// </summary>
        /// <param name="message">Сообщение об ошибке.</param>
        /// <param name="exception">Исходящее исключение или null.</param>
        public static void Warrning(string message, Exception exception)
        {
            string msg = message;
            if (exception != null)
            {
                msg = msg + Environment.NewLine + exception.Message;
            }
            Warrning(msg);
        }

        /// <summary>
        /// Записать сообщение об ошибке выполнения в журнал событий.
        /// </summary>
        /// <param name="message">Сообщение об ошибке.</param>
        public static void Error(string message)
        {
            Instance.WriteMessageCore(EventLogEntryType.Error, message);
        }

        /// <summary>
        /// Записать сообщение об ошибке выполнения в журнал событий.
        /// </summary>
        /// <param name="message">Сообщение об ошибке.</param>
        /// <param name="exception">Исходящее исключение.</param>
        public static void Error(string message, Exception exception)
        {
            if (exception == null)
                throw new ArgumentNullException("exception");
            Error(string.Format("{0}\nИсключение:\n{1}", message, exception.Message));
        }

        /// <summary>
        /// Записать сообщение в журнал событий.
        /// </summary>
        /// <param name="eventType">Тип записи.</param>
        /// <param name="message">Сообщение.</param>
        public static void WriteMessage(EventLogEntryType eventType, string message)
        {
            Instance.WriteMessageCore(eventType, message);
        }

        /// <summary>
        /// Записать сообщение в журнал событий.
        /// </summary>
        /// <param name="eventType">Тип записи.</param>
        /// <param name="message">Сообщение.</param>
        private void WriteMessageCore(EventLogEntryType eventType, string message)
        {
            eventLog.WriteEntry(message, eventType);
        }

        /// <summary>
        /// Получить экземпляр журнала событий (только для чтения).
        /// </summary>
        private static ServiceEventLog Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (SyncInstance)
                    {
                        if (instance == null)
                        {
                            instance = new ServiceEventLog();
                        }
                    }
                }
                return instance;
            }
        }

        /// <summary>
        /// Выполнить освобождение ресурсов.
        /// </summary>
        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }
    }
}
