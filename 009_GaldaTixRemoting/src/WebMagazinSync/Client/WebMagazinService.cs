/*
 * Client proxy for the WebMagazinSync IPC endpoint, with calls keyed by base name plus an integer
 * shop code. The constructor connects through the base class, and each method forwards both
 * arguments unchanged to the remote service.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.WebMagazinSync.IService>;
namespace GaldaTix.Remoting.WebMagazinSync.Client
{
    public class WebMagazinService : IpcRemotingClient, IService
    {
        public WebMagazinService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IWebMagazin GetWebMagazin(string baseName, int codWebMagazin)
        {
            return this.Service.GetWebMagazin(baseName, codWebMagazin);
        }
        public void SettingsChange(string baseName, int codWebMagazin)
        {
            this.Service.SettingsChange(baseName, codWebMagazin);
        }
        public void Delete(string baseName, int codWebMagazin)
        {
            this.Service.Delete(baseName, codWebMagazin);
        }
        #endregion
    }
}
