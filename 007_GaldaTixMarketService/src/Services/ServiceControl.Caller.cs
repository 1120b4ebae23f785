/*
 * A private contract for a loaded service: name, description, running flag, start and stop.
 */
namespace GaldaTix.MarketService.Services {
    internal sealed partial class ServiceControl {
        private interface ICrossAppDomainAndThreadCaller {
            string Name { get ; }
            string Description { get ; }
            bool Running { get ; }
            bool Start();
            void Stop();
        }
    }
}
