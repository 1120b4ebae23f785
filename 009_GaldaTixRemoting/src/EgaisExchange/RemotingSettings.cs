/*
 * Holds the port and object names shared by the EgaisExchange server and its clients.
 */
namespace GaldaTix.Remoting.EgaisExchange
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.EgaisExchange";
        public const string ObjectName = @"EgaisExchangeService";
    }
}
