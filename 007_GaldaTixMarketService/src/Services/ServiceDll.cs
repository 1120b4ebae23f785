/*
 * Builds the set of ServiceControl objects for one DLL, one for each type name that
 * CheckServiceDll.Check returns.
 */
namespace GaldaTix.MarketService.Services {
    internal sealed class ServiceDll {
        private ServiceDll(string dllPath, ServiceControl[] services) {
            this.DllPath = dllPath;
            this.Services = services;
        }

        public string DllPath {
            get ;
            private set ;
        }

        public ServiceControl[] Services {
            get ;
            private set ;
        }

        public static ServiceDll CreateFrom(string dllPath) {
            // A null or empty path, or a null result from the check, gives null rather than an
            // empty set. Each ServiceControl created below also looks up or adds its stored config
            // entry and saves it.
            if (string.IsNullOrEmpty(dllPath) == true) {
                return null;
            }

            string[] services_name = CheckServiceDll.Check(dllPath);
            if (services_name == null) {
                return null;
            }

            ServiceControl[] services = new ServiceControl[services_name.Length];
            for (int i = 0; i < services_name.Length; i++) {
                services[i] = new ServiceControl(dllPath, services_name[i]);
            }

            return new ServiceDll(dllPath, services);
        }
    }
}
