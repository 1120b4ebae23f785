using GaldaTix.HostRuntime.AppDomains;

namespace GaldaTix.HostRuntime.Remoting
{
    /// <summary>The host's server as GaldaTix.MarketService sees it.</summary>
    public interface IAppDomainManagerServer
    {
        UnmanagedHost UnmanagedHost { get; }
        HostLog Log { get; }
    }

    /// <summary>
    /// Connection to the host's server; Startup runs in the default domain, beside the server.
    /// </summary>
    public static class RemotingClient
    {
        public static IAppDomainManagerServer AppDomainManagerServer { get; private set; }

        public static void Init()
        {
            AppDomainManagerServer = AppDomains.AppDomainManagerServer.Instance;
        }

        public static void Done()
        {
            AppDomainManagerServer = null;
        }
    }
}
