/*
 * Remote VeerouteExchange contract: for each base name, a job with forced export and import, plus
 * settings change and delete notifications.
 */
namespace GaldaTix.Remoting.VeerouteExchange
{
    public interface IService : IBaseService
    {
        IVeerouteExchangeJob GetDatabaseJob(string baseName);
        void SettingsChanged(string baseName);
        void Delete(string baseName);
    }

    public interface IVeerouteExchangeJob
    {
        bool ForceExport(bool restExport);
        bool ForceImport();
    }
}
