/*
 * Holds the port and object names that the VeerouteExchange server and its clients must both use.
 */
namespace GaldaTix.Remoting.VeerouteExchange
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.VeerouteExchange";
        public const string ObjectName = @"VeerouteExchangeService";
    }
}
