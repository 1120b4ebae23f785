/*
 * Holds the port and object names that the server and its clients must both use for
 * ChicagoExchange.
 */
namespace GaldaTix.Remoting.ChicagoExchange
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.ChicagoExchange";
        public const string ObjectName = @"ChicagoExchangeService";
    }
}
