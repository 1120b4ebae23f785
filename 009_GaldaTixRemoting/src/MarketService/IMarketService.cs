using System;

namespace GaldaTix.MarketService
{
    /// <summary>Служба, которую хост (GaldaTix.MarketService) загружает из DLL в свой домен приложения.</summary>
    public interface IMarketService
    {
        string Name { get; }
        string Description { get; }
        bool Running { get; }
        /// <summary>Запускает обслуживание, возвращает признак работы.</summary>
        bool Start();
        /// <summary>Останавливает обслуживание.</summary>
        void Stop();
    }

    /// <summary>Услуги хоста, передаваемые конструктору службы.</summary>
    public interface IServiceUtils
    {
        /// <summary>Вести ли подробный журнал.</summary>
        bool IsAdvancedLogging { get; }
        /// <summary>Останавливает службу в отладчике, если это разрешено в её настройках.</summary>
        void DebugBreak();
        /// <summary>Начинает блок работы с памятью: по закрытию последнего блока хост сжимает память процесса.</summary>
        IDisposable BeginUseMemory();
    }
}
