/*
 * Holds the port and object names shared by the PdaExchange server and its clients.
 */
namespace GaldaTix.Remoting.PdaExchange
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.PdaExchange";
        public const string ObjectName = @"PdaExchangeService";
    }
}
