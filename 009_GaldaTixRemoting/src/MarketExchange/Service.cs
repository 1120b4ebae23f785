/*
 * Remote MarketExchange contract, keyed by base name and schema id. Each schema can force an
 * export or import by schedule id.
 */
namespace GaldaTix.Remoting.MarketExchange
{
    public interface IService : IBaseService
    {
        IMarketExchange GetExchangeSchema(string baseName, int exchangeSchemaId);
        void SettingsChange(string baseName, int exchangeSchemaId);
        void Delete(string baseName, int exchangeSchemaId);
    }

    public interface IMarketExchange
    {
        void ForceExport(int exportScheduleId);
        void ForceImport(int importScheduleId);
    }
}
