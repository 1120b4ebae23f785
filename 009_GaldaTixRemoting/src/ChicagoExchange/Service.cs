/*
 * Remote contract for ChicagoExchange: look up the job for a base name, report changed settings,
 * delete a base, and force a job's export or import.
 */
namespace GaldaTix.Remoting.ChicagoExchange
{
    public interface IService : IBaseService
    {
        IChicagoExchangeJob GetDatabaseJob(string baseName);
        void SettingsChanged(string baseName);
        void Delete(string baseName);
    }

    public interface IChicagoExchangeJob
    {
        bool ForceExport(bool restExport);
        bool ForceImport();
    }
}
