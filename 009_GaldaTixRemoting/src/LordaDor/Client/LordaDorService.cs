/*
 * Client proxy for the LordaDor IPC endpoint, connected through the base class using this
 * namespace's port and object names. Job lookup, settings change and delete calls pass their base
 * name straight to the remote service. After Dispose, these calls throw ObjectDisposedException.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.LordaDor.IService>;
namespace GaldaTix.Remoting.LordaDor.Client
{
    public class LordaDorService : IpcRemotingClient, IService
    {
        public LordaDorService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public ILordaDorJob GetDatabaseJob(string baseName)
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
