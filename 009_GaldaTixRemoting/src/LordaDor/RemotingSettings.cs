/*
 * Holds the port and object names shared by the LordaDor server and its clients.
 */
namespace GaldaTix.Remoting.LordaDor
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.LordaDor";
        public const string ObjectName = @"LordaDorService";
    }
}
