/*
 * Remote EgaisExchange contract, keyed by base name. Unlike the other exchanges, its job offers
 * only a forced import.
 */
namespace GaldaTix.Remoting.EgaisExchange
{
    public interface IService : IBaseService
    {
        IEgaisExchangeJob GetEgaisExchangeJob(string baseName);
        void SettingsChanged(string baseName);
        void Delete(string baseName);
    }

    public interface IEgaisExchangeJob
    {
        bool ForceImport();
    }
}
