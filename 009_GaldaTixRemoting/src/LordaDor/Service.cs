/*
 * Remote LordaDor contract: for each base name, a job with forced export and import, plus settings
 * and delete notifications.
 */
namespace GaldaTix.Remoting.LordaDor
{
    public interface IService : IBaseService
    {
        ILordaDorJob GetDatabaseJob(string baseName);
        void SettingsChanged(string baseName);
        void Delete(string baseName);
    }

    public interface ILordaDorJob
    {
        bool ForceExport(bool restExport);
        bool ForceImport();
    }
}
