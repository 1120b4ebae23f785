/*
 * Client proxy for the MarketExchange IPC endpoint. Calls are keyed by base name plus an integer
 * schema id, not by base name alone. The constructor connects through the base class, and each
 * method forwards both arguments unchanged to the remote service.
 */
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.MarketExchange.IService>;
namespace GaldaTix.Remoting.MarketExchange.Client
{
    public class MarketExchangeService : IpcRemotingClient, IService
    {
        public MarketExchangeService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IMarketExchange GetExchangeSchema(string baseName, int exchangeSchemeId)
        {
            return this.Service.GetExchangeSchema(baseName, exchangeSchemeId);
        }
        public void SettingsChange(string baseName, int exchangeSchemeId)
        {
            this.Service.SettingsChange(baseName, exchangeSchemeId);
        }
        public void Delete(string baseName, int exchangeSchemeId)
        {
            this.Service.Delete(baseName, exchangeSchemeId);
        }
        #endregion
    }
}
