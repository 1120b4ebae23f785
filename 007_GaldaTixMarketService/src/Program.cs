using System;
using System.Threading;
using GaldaTix.HostRuntime.AppDomains;
using GaldaTix.HostRuntime.Remoting;

namespace GaldaTix.MarketService
{
    /// <summary>
    /// Process entry point: plays the host's part, runs the services until Ctrl-C or SIGTERM.
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            // The native host started Startup in a domain of its own; the shadow copies of the domains' files (below)
            // are kept in the host's folder, under ShadowCopy.
            AppDomainSetup setup = AppDomain.CurrentDomain.SetupInformation;
            setup.CachePath = setup.ApplicationBase;
            setup.ApplicationName = "ShadowCopy";
            AppDomain domain = AppDomain.CreateDomain("GaldaTix.MarketService", null, setup);
            StartupDomain startup = (StartupDomain)domain.CreateInstanceAndUnwrap(typeof(StartupDomain).Assembly.FullName, typeof(StartupDomain).FullName);
            startup.Start(AppDomainManagerServer.Instance);
            WaitForStop();
            startup.Stop();
        }

        /// <summary>
        /// Startup in its domain, given the host's server of the default domain. The domain's files are shadow-copied
        /// from the start on (this assembly, loaded before, stays in the host's folder, which Config.CurrentPath names):
        /// the service domains copy its setup, so a service DLL overwritten in place loads its new build.
        /// </summary>
        private sealed class StartupDomain : MarshalByRefObject
        {
            private readonly Startup startup = new Startup();

            public void Start(IAppDomainManagerServer server)
            {
                AppDomain.CurrentDomain.SetShadowCopyFiles();
                RemotingClient.HostServer = server;
                startup.Start();
            }

            public void Stop()
            {
                startup.Stop();
            }

            public override object InitializeLifetimeService()
            {
                return null;
            }
        }

        private static void WaitForStop()
        {
            ManualResetEvent stopEvent = new ManualResetEvent(false);
            Console.CancelKeyPress += (sender, e) =>
            {
                e.Cancel = true;
                stopEvent.Set();
            };
            // Mono on Unix: SIGTERM (and SIGINT) through Mono.Unix.UnixSignal, a WaitHandle
            Type signalType = Type.GetType("Mono.Unix.UnixSignal, Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756");
            if (signalType != null)
            {
                Type signumType = signalType.Assembly.GetType("Mono.Unix.Native.Signum");
                foreach (string signum in new[] { "SIGTERM", "SIGINT" })
                {
                    WaitHandle signal = (WaitHandle)Activator.CreateInstance(signalType, Enum.Parse(signumType, signum));
                    new Thread(() =>
                    {
                        signal.WaitOne();
                        stopEvent.Set();
                    }) { IsBackground = true }.Start();
                }
            }
            stopEvent.WaitOne();
        }
    }
}
