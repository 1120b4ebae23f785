/*
 * Holds the port and object names shared by the WebMagazinSync server and its clients.
 */
namespace GaldaTix.Remoting.WebMagazinSync
{
    public static class RemotingSettings
    {
        public const string PortName = @"GaldaTix.WebMagazinSync";
        public const string ObjectName = @"WebMagazinService";
    }
}
