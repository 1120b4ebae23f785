using GaldaTix.MarketService.Services;
using GaldaTix.HostRuntime.Remoting;

namespace GaldaTix.MarketService
{
    /// <summary>
    /// Main point of entry for the Service.
    /// </summary>
    internal sealed class Startup
    {
        internal static IAppDomainManagerServer DomainManagerServer { get; private set; }
        #region Public methods
        public void Start()
        {
            RemotingClient.Init();
            DomainManagerServer = RemotingClient.AppDomainManagerServer;
            CheckServiceDll.Init(
                DomainManagerServer.UnmanagedHost.CheckServiceDllNowHandle,
                DomainManagerServer.UnmanagedHost.CheckServiceDllBadHandle);
            mainThread = new MainThread();
        }

        public void Stop()
        {
            mainThread.Stop();
            mainThread.Dispose();
            GaldaTix.MarketService.Services.CheckServiceDll.Done();
            RemotingClient.Done();
        }

        /// <summary>
        /// Remove the bad service by name service domain from domain service list
        /// </summary>
        /// <param name="serviceDomainName">name service domain</param>
        public void RemoveBadService(string serviceDomainName)
        {
            mainThread.RemoveBadService(serviceDomainName);
        }
        #endregion

        #region Private instance member
        MainThread mainThread;
        #endregion
    }
}
