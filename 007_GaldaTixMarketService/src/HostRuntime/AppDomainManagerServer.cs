using System;
using GaldaTix.HostRuntime.Remoting;

namespace GaldaTix.HostRuntime.AppDomains
{
    /// <summary>
    /// The host's server in the default domain: the host's events and log for GaldaTix.MarketService.
    /// </summary>
    public sealed class AppDomainManagerServer : MarshalByRefObject, IAppDomainManagerServer
    {
        private AppDomainManagerServer()
        {
            Log = new HostLog();
            UnmanagedHost = new UnmanagedHost(Log);
        }

        /// <summary>The server of the process.</summary>
        public static readonly AppDomainManagerServer Instance = new AppDomainManagerServer();

        public UnmanagedHost UnmanagedHost { get; private set; }

        public HostLog Log { get; private set; }

        public override object InitializeLifetimeService()
        {
            return null;
        }
    }
}
