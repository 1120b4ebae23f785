using System;

namespace GaldaTix.MarketService.Remoting
{
    /// <summary>Служба хоста, как её видит менеджер по IPC.</summary>
    public interface IService
    {
        string DllPath { get; }
        IServiceConfig ServiceConfig { get; }
        IServiceResult GetName(out string serviceName);
        IServiceResult GetDescription(out string description);
        IServiceResult GetRunning(out bool running);
        IServiceResult Start(out bool returnValue);
        IServiceResult Stop();
    }

    /// <summary>Итог вызова службы: успех, превышение времени ожидания или исключение.</summary>
    public interface IServiceResult
    {
        bool IsSuccess { get; }
        bool IsTimeout { get; }
        Exception Exception { get; }
    }

    /// <summary>Настройки запуска и перезапуска службы (хранятся в services.config).</summary>
    public interface IServiceConfig
    {
        ServiceStartType StartType { get; set; }
        ServiceFailureAction FirstFailureAction { get; set; }
        ServiceFailureAction SecondFailureAction { get; set; }
        ServiceFailureAction NextFailureAction { get; set; }
        /// <summary>Через сколько дней сбрасывается счётчик сбоев (0 - никогда).</summary>
        int ResetFailureCounterDelay { get; set; }
        /// <summary>Задержка перезапуска после сбоя, минут.</summary>
        int RestartDelay { get; set; }
        int FailureCounter { get; }
        bool CanDebugBreak { get; }
        bool IsAdvancedLogging { get; }
    }

    /// <summary>Список служб хоста: ipc://GaldaTix.MarketServices/ServiceManager.</summary>
    public interface IServiceManager
    {
        /// <summary>Службы хоста; refresh - сначала подхватить новые DLL из папки служб.</summary>
        IService[] GetServices(bool refresh);
        int MaxFailureCount { get; }
    }

    /// <summary>Тип запуска службы.</summary>
    public enum ServiceStartType
    {
        /// <summary>Запускается при старте хоста.</summary>
        Automatic,
        /// <summary>Запускается вручную.</summary>
        Manual
    }

    /// <summary>Действие при сбое службы.</summary>
    public enum ServiceFailureAction
    {
        /// <summary>Ничего не делать.</summary>
        Nothing = 0,
        /// <summary>Перезапустить службу.</summary>
        Restart = 1
    }
}
