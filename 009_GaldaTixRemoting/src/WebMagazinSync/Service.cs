/*
 * Remote WebMagazinSync contract, keyed by base name and shop code. Each shop can force an import,
 * or an export with flags for all images and for resetting documents.
 */
namespace GaldaTix.Remoting.WebMagazinSync
{
    public interface IService : IBaseService
    {
        IWebMagazin GetWebMagazin(string baseName, int codWebMagazin);
        void SettingsChange(string baseName, int codWebMagazin);
        void Delete(string baseName, int codWebMagazin);
    }

    public interface IWebMagazin
    {
        void ForceExport(bool allImages, bool resetDocuments);
        void ForceImport();
    }
}
