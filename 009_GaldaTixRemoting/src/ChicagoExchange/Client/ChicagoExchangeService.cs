/*
 * Client proxy for the ChicagoExchange IPC endpoint. The base constructor connects using this
 * namespace's port and object names. Each interface method passes its base name straight to the
 * remote service, and after Dispose every call throws ObjectDisposedException.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.ChicagoExchange.IService>;
namespace GaldaTix.Remoting.ChicagoExchange.Client
{
    public class ChicagoExchangeService : IpcRemotingClient, IService
    {
        public ChicagoExchangeService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IChicagoExchangeJob GetDatabaseJob(string baseName)
        {
            return this.Service.GetDatabaseJob(baseName);
        }
        public void SettingsChanged(string baseName)
        {
            this.Service.SettingsChanged(baseName);
        }
        public void Delete(string baseName)
        {
            this.Service.Delete(baseName);
        }
        #endregion
    }
}
