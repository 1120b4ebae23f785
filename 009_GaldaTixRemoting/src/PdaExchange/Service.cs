/*
 * Remote PdaExchange contract: for each base name, a job with forced export and import, plus
 * settings and delete notifications.
 */
namespace GaldaTix.Remoting.PdaExchange
{
    public interface IService : IBaseService
    {
        IPdaExchangeJob GetDatabaseJob(string baseName);
        void SettingsChanged(string baseName);
        void Delete(string baseName);
    }

    public interface IPdaExchangeJob
    {
        bool ForceExport(bool restExport);
        bool ForceImport();
    }
}
