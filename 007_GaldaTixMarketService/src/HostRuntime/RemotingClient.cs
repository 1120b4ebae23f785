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
    /// Connection to the host's server; Startup runs in a domain of its own, the server in the default domain.
    /// </summary>
    public static class RemotingClient
    {
        /// <summary>The server, as the host hands it to Startup's domain (Program).</summary>
        internal static IAppDomainManagerServer HostServer;

        public static IAppDomainManagerServer AppDomainManagerServer { get; private set; }

        public static void Init()
        {
            AppDomainManagerServer = HostServer;
        }

        public static void Done()
        {
            AppDomainManagerServer = null;
        }
    }
}
