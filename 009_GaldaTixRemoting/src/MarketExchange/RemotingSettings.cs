/*
 * Holds the port and object names shared by the MarketExchange server and its clients.
 */
namespace GaldaTix.Remoting.MarketExchange
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.MarketExchange";
        public const string ObjectName = @"MarketExchangeService";
    }
}
