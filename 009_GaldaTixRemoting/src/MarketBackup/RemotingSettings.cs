/*
 * Holds the port and object names shared by the MarketBackup server and its clients.
 */
namespace GaldaTix.Remoting.MarketBackup
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.MarketBackup";
        public const string ObjectName = @"MarketBackup";
    }
}
