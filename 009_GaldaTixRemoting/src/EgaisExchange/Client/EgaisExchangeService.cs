/*
 * Client proxy for the EgaisExchange IPC endpoint, built on the generic base with this namespace's
 * port and object names. Its job lookup, settings notification and delete calls forward their base
 * name unchanged. After Dispose, each call throws ObjectDisposedException.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.EgaisExchange.IService>;
namespace GaldaTix.Remoting.EgaisExchange.Client
{
    public class EgaisExchangeService : IpcRemotingClient, IService
    {
        public EgaisExchangeService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IEgaisExchangeJob GetEgaisExchangeJob(string baseName)
        {
            return this.Service.GetEgaisExchangeJob(baseName);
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
