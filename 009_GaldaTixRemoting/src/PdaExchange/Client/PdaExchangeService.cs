/*
 * Client proxy for the PdaExchange IPC endpoint, connected through the base class using this
 * namespace's port and object names. Job lookup, settings change and delete calls forward their
 * base name unchanged.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.PdaExchange.IService>;
namespace GaldaTix.Remoting.PdaExchange.Client
{
    public class PdaExchangeService : IpcRemotingClient, IService
    {
        public PdaExchangeService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IPdaExchangeJob GetDatabaseJob(string baseName)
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
