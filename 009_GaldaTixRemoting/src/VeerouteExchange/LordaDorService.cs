/*
 * Client proxy in the VeerouteExchange namespace, even though its class name matches the LordaDor
 * client. It connects to the VeerouteExchange port and object names. Job lookup, settings change
 * and delete calls for a base name are forwarded unchanged.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.VeerouteExchange.IService>;
namespace GaldaTix.Remoting.VeerouteExchange
{
    public class LordaDorService : IpcRemotingClient, IService
    {
        public LordaDorService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IVeerouteExchangeJob GetDatabaseJob(string baseName)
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
