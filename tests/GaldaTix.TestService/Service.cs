using System;
using GaldaTix.MarketService;

namespace GaldaTix.TestService
{
    /// <summary>
    /// Test-only service: its description is the name of the domain the host loaded it into; its changed build
    /// (UPDATED) has another name.
    /// </summary>
    public class Service : MarshalByRefObject, IMarketService
    {
        private readonly IServiceUtils serviceUtils;
        private bool running;

        public Service(IServiceUtils serviceUtils)
        {
            this.serviceUtils = serviceUtils;
        }

        public string Name
        {
#if UPDATED
            get { return "TestService 2"; }
#else
            get { return "TestService"; }
#endif
        }

        public string Description
        {
            get { return AppDomain.CurrentDomain.FriendlyName; }
        }

        public bool Running
        {
            get { return running; }
        }

        public bool Start()
        {
            using (serviceUtils.BeginUseMemory())
                running = true;
            return running;
        }

        public void Stop()
        {
            running = false;
        }
    }
}
