/*
 * Runs one service type from a DLL inside its own AppDomain and relays Name, Description, Running,
 * Start and Stop calls to it with a timeout. Public calls are serialized on inMethodCallLock. When
 * no domain exists, LoadService creates one, ServiceLoader builds the type inside it, and the
 * remote object is wrapped in ServiceSponsor to keep its lease alive. CallMethod queues
 * CallMethodThread on the thread pool and waits on endMethodCallEvent. The worker passes its
 * result back through shared fields, which are accepted only if its generation number is still
 * current. Name and Description are cached after the first non-empty answer, and a query that had
 * to load the domain unloads it again, while Start leaves it loaded until Stop.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Security.Policy;
using System.Text;
using System.Threading;
using GaldaTix.MarketService.Remoting;

namespace GaldaTix.MarketService.Services {
    internal sealed partial class ServiceControl : MarshalByRefObject, IDisposable, IService {
        /// <summary>
        /// Both limits are 30 seconds. CallMethod uses the second one for Stop and this one for
        /// every other call.
        /// </summary>
        private readonly TimeSpan MethodCallTimeout = TimeSpan.FromSeconds(30);
        private readonly TimeSpan StopMethodCallTimeout = TimeSpan.FromSeconds(30);
        /// <summary>
        /// Serializes the public calls. Monitor locks are re-entrant, so Start can call GetName
        /// while already holding this lock.
        /// </summary>
        private readonly object inMethodCallLock = new object();
        private readonly ManualResetEvent endMethodCallEvent = new ManualResetEvent(false);
        /// <summary>
        /// Guards the generation counter and the result fields, which the pool thread writes and
        /// CallMethod reads.
        /// </summary>
        private readonly object methodCallStateLock = new object();
        /// <summary>
        /// Incremented by each CallMethod and by Done. A worker whose captured number no longer
        /// matches throws away its result instead of finishing a later wait.
        /// </summary>
        private int methodCallGeneration;
        private AppDomain domain;
        private ServiceSponsor service;
        private Exception callException;
        private bool badMethodCall;
        private object resultMethodCall;
        private string cachedServiceDescription;
        /// <summary>
        /// Starts empty rather than null. GetName treats both as not cached, and LoadService passes
        /// this value to the service's ServiceUtils.
        /// </summary>
        private string cachedServiceName = string.Empty;

        public ServiceControl(string dllPath, string typeName) {
            this.DllPath = dllPath;
            this.TypeName = typeName;
            this.DenyCallUnloadService = false;
            // The config entry is created or stamped with LastUse and saved before any domain
            // exists.
            this.ServiceConfigInternal = this.GetServiceConfig();
            this.AppDomainName = this.GetAppDomainName();

            if (this.ServiceConfig.FailureCounter == 0) {
                return;
            }

            int n_day;
            // The failure record is cleared once ResetFailureCounterDelay whole days have passed
            // since FailureDay, and a delay of 0 never clears it. Example: FailureDay 10 days ago
            // with a delay of 7 gives n_day 10; since 7 <= 10, the counter becomes 0 and
            // FailureDay becomes DateTime.MinValue.
            n_day = (DateTime.UtcNow - this.ServiceConfigInternal.FailureDay).Days;
            if (this.ServiceConfigInternal.ResetFailureCounterDelay != 0 &&
                this.ServiceConfigInternal.ResetFailureCounterDelay <= n_day) {
                this.ServiceConfigInternal.UpdateFailureCounter(0);
                this.ServiceConfigInternal.FailureDay = DateTime.MinValue;
            }
        }

        /// <summary>
        /// Runs when Dispose was not called. Done unloads a loaded domain and closes the wait
        /// event.
        /// </summary>
        ~ServiceControl() {
            this.Done();
        }

        public string DllPath {
            get ;
            private set ;
        }

        public string TypeName {
            get ;
            private set ;
        }

        /// <summary>
        /// When true, UnloadService does nothing, so a domain loaded for a query, or still loaded
        /// at Stop, stays alive. Reset sets it back to false.
        /// </summary>
        public bool DenyCallUnloadService {
            get ;
            set ;
        }

        public string AppDomainName {
            get ;
            private set ;
        }

        public IServiceConfig ServiceConfig {
            get { return this.ServiceConfigInternal; }
        }

        public ServiceConfigProxy ServiceConfigInternal {
            get ;
            private set ;
        }

        public bool IsFrozen {
            get ;
            private set ;
        }

        public override object InitializeLifetimeService() {
            return null;
        }

        public void SetFrozen() {
            this.IsFrozen = true;
        }

        public void ResetFrozen() {
            this.IsFrozen = false;
        }

        public void Reset() {

            // Tears down any loaded instance and domain without reporting errors, so the next call
            // starts from an unloaded state.
            if (this.service != null) {
                service.Dispose();
                service = null;
            }

            if (this.domain != null) {
                try {
                    // Unload failures are swallowed here, whereas UnloadService returns them as a
                    // result.
                    AppDomain.Unload(this.domain);
                }
                catch {
                }
                this.domain = null;
            }

            // Set followed by Reset releases any thread blocked in CallMethod's wait and leaves
            // the event unsignaled for the next call.
            this.endMethodCallEvent.Set();
            this.endMethodCallEvent.Reset();
            this.callException = null;
            this.badMethodCall = false;
            this.resultMethodCall = null;
            this.DenyCallUnloadService = false;
            // A new GUID-based name means the next LoadService creates a domain under a fresh
            // name. The cached name and description survive the reset.
            this.AppDomainName = this.GetAppDomainName();
        }

        public IServiceResult GetName(out string serviceName) {
            serviceName = string.Empty;
            ServiceControlResult result_method_call;

            lock (this.inMethodCallLock) {
                // Only a non-empty name counts as cached, so an empty answer is fetched again on
                // every call.
                if (string.IsNullOrEmpty(this.cachedServiceName) == false) {
                    serviceName = this.cachedServiceName;
                    return ServiceControlResult.Success;
                }

                bool is_load_service_in_this_method = false;
                // With no running instance, one is loaded just for this query and unloaded
                // afterwards. The cache is cleared first, so LoadService hands the service an
                // empty name.
                if (this.service == null) {
                    is_load_service_in_this_method = true;
                    this.cachedServiceName = string.Empty;
                    result_method_call = this.LoadService();
                    if (result_method_call != ServiceControlResult.Success) {
                        return result_method_call;
                    }
                }

                result_method_call = this.CallMethod(CallMethodName.Name);

                // The unload happens before the result check, so the temporary domain is released
                // even when the call failed or timed out. The unload's own result is ignored.
                if (is_load_service_in_this_method) {
                    this.UnloadService();
                }

                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }

                // The cast is only reached on Success, where resultMethodCall holds the string
                // returned by the Name property.
                serviceName = (string)this.resultMethodCall;
                this.cachedServiceName = serviceName;
            }

            return result_method_call;
        }

        public IServiceResult GetDescription(out string description) {
            description = string.Empty;
            ServiceControlResult result_method_call;

            lock (this.inMethodCallLock) {
                // Uses the same caching and temporary-load pattern as GetName, but does not clear
                // cachedServiceName before loading.
                if (string.IsNullOrEmpty(this.cachedServiceDescription) == false) {
                    description = this.cachedServiceDescription;
                    return ServiceControlResult.Success;
                }

                bool is_load_service_in_this_method = false;
                if (this.service == null) {
                    is_load_service_in_this_method = true;
                    result_method_call = this.LoadService();
                    if (result_method_call != ServiceControlResult.Success) {
                        return result_method_call;
                    }
                }

                result_method_call = this.CallMethod(CallMethodName.Description);
                if (is_load_service_in_this_method) {
                    this.UnloadService();
                }

                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }

                description = (string)this.resultMethodCall;
                this.cachedServiceDescription = description;
            }

            return result_method_call;
        }

        public IServiceResult GetRunning(out bool running) {
            running = false;
            ServiceControlResult result_method_call;

            lock (this.inMethodCallLock) {
                // With no loaded instance, the answer is Success with running left false, and
                // nothing gets loaded.
                if (this.service == null) {
                    return ServiceControlResult.Success;
                }

                result_method_call = this.CallMethod(CallMethodName.Running);
                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }

                running = (bool)this.resultMethodCall;
            }

            return result_method_call;
        }

        public IServiceResult Start(out bool returnValue) {
            returnValue = false;
            ServiceControlResult result_method_call;

            lock (this.inMethodCallLock) {
                if (this.service == null) {
                    // the service gets its name with the utils (MemoryOptimizer needs it)
                    string name;
                    // The returned result is ignored; if the call fails, cachedServiceName stays
                    // empty and LoadService passes an empty name. GetName does its own temporary
                    // load, so this step may create and release a domain before LoadService
                    // creates the one that stays loaded.
                    this.GetName(out name);
                    result_method_call = this.LoadService();
                    if (result_method_call != ServiceControlResult.Success) {
                        return result_method_call;
                    }
                }

                result_method_call = this.CallMethod(CallMethodName.Start);
                // After a successful call the domain stays loaded. Only Stop, Reset or disposal
                // releases it.
                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }

                returnValue = (bool)this.resultMethodCall;
            }

            return result_method_call;
        }

        public IServiceResult Stop() {
            ServiceControlResult result_method_call;

            lock (this.inMethodCallLock) {
                // With nothing loaded there is nothing to stop, and the result is Success.
                if (this.service == null) {
                    return ServiceControlResult.Success;
                }
                result_method_call = this.CallMethod(CallMethodName.Stop);
                // A failed or timed-out Stop returns here and leaves the domain loaded.
                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }

                result_method_call = this.UnloadService();
                if (result_method_call != ServiceControlResult.Success) {
                    return result_method_call;
                }
            }

            return result_method_call;
        }

        public void Dispose() {
            this.Done();
            GC.SuppressFinalize(this);
        }

        private ServiceConfigProxy GetServiceConfig() {
            Config config = Config.Instance;
            string service_key = GaldaTix.MarketService.Services.ServiceConfig.GetServiceKey(this.DllPath, this.TypeName);
            ServiceConfig config_proxy;

            // Entries are keyed by a value derived from the DLL path and type name. A default
            // entry is added on first use, so each pair maps to one stored config.
            if (config.Services.TryGetValue(service_key, out config_proxy) == false) {
                config_proxy = new ServiceConfig(this.DllPath, this.TypeName);
                config.Services.Add(service_key, config_proxy);
            }

            // LastUse is refreshed and saved on every construction, including when the entry
            // already existed.
            config_proxy.LastUse = DateTime.UtcNow;
            Config.Save();

            return new ServiceConfigProxy(config_proxy);
        }

        private ServiceControlResult LoadService() {
            ServiceControlResult result = ServiceControlResult.Success;
            this.domain = null;
            try {
                // The new domain reuses the current domain's setup information.
                var info = AppDomain.CurrentDomain.SetupInformation;
                this.domain = AppDomain.CreateDomain(this.AppDomainName, null, info);

                var prms = new object[] { this.DllPath, this.TypeName, this.cachedServiceName, this.ServiceConfig.CanDebugBreak, this.ServiceConfig.IsAdvancedLogging };
                // ServiceLoader is constructed inside the new domain with these five arguments in
                // this order, so the service DLL is loaded there and only a proxy comes back.
                var loader = (IServiceLoader)this.domain.CreateInstanceAndUnwrap(Assembly.GetExecutingAssembly().FullName,
                    typeof(ServiceLoader).FullName, false, BindingFlags.CreateInstance, null, prms, null, null);
                // If the type could not be created, loader.Service is null and the ServiceSponsor
                // constructor throws ArgumentNullException, which the catch turns into a failure
                // result.
                this.service = new ServiceSponsor(loader.Service);
            }
            catch (Exception ex) {
                result = new ServiceControlResult(ex);
                // A domain created before the failure is unloaded, so a failed load leaves no
                // domain behind.
                if (this.domain != null) {
                    try {
                        AppDomain.Unload(this.domain);
                    }
                    catch {
                    }
                    this.domain = null;
                }
            }
            return result;
        }

        private ServiceControlResult UnloadService() {
            // Returns Success without touching the sponsor or the domain, so the instance keeps
            // running.
            if (this.DenyCallUnloadService == true) {
                return ServiceControlResult.Success;
            }

            ServiceControlResult result = ServiceControlResult.Success;
            if (this.service != null) {
                // Disposing the sponsor unregisters it from the service's lease before the domain
                // is unloaded.
                this.service.Dispose();
            }

            this.service = null;
            try {
                AppDomain.Unload(this.domain);
            }
            catch (Exception ex) {
                // Unload errors become the returned result, but both references are cleared either
                // way.
                result = new ServiceControlResult(ex);
            }

            this.domain = null;

            return result;
        }

        private ServiceControlResult CallMethod(CallMethodName methodName) {
            ServiceControlResult result;
            try {
                int generation;
                // A new generation, with the flag, event and result reset under the state lock,
                // keeps an older worker from signaling or overwriting this call.
                lock (this.methodCallStateLock) {
                    generation = ++this.methodCallGeneration;
                    this.badMethodCall = false;
                    this.endMethodCallEvent.Reset();
                    this.resultMethodCall = null;
                }

                // The call runs on a pool thread so this thread can give up after the timeout. The
                // worker is not cancelled and may still finish later.
                ThreadPool.QueueUserWorkItem(this.CallMethodThread, new object[] { methodName, generation });

                TimeSpan timeout = (methodName == CallMethodName.Stop) ? this.StopMethodCallTimeout : this.MethodCallTimeout;
                if (this.endMethodCallEvent.WaitOne(timeout, false) == false) {
                    result = ServiceControlResult.Timeout;
                }
                else {
                    // Success carries no value, and callers read resultMethodCall themselves. A
                    // captured exception becomes a failure result.
                    result = (this.badMethodCall == true) ? new ServiceControlResult(this.callException) : ServiceControlResult.Success;
                }
            }
            catch (Exception ex) {
                result = new ServiceControlResult(ex);
            }

            return result;
        }

        private enum CallMethodName {
            Name,
            Running,
            Start,
            Stop,
            Description
        }

        private void CallMethodThread(object state) {
            object[] call_state = (object[])state;
            CallMethodName method_name = (CallMethodName)call_state[0];
            int generation = (int)call_state[1];
            object call_result = null;
            Exception call_exception = null;
            try {
                // The caller object is created inside the service's domain and given the sponsor,
                // so the call crosses the domain boundary from this pool thread.
                var worker = (ICrossAppDomainAndThreadCaller)this.domain.CreateInstanceAndUnwrap(Assembly.GetExecutingAssembly().FullName,
                    typeof(CrossAppDomainAndThreadCaller).FullName, false, BindingFlags.CreateInstance, null, new object[] { this.service }, null, null);
                switch (method_name) {
                    case CallMethodName.Name: call_result = worker.Name; break;
                    case CallMethodName.Running: call_result = worker.Running; break;
                    case CallMethodName.Start: call_result = worker.Start(); break;
                    // Stop returns nothing, so call_result stays null.
                    case CallMethodName.Stop: worker.Stop(); break;
                    case CallMethodName.Description: call_result = worker.Description; break;
                }
            }
            catch (Exception ex) {
                call_exception = ex;
            }
            finally {
                lock (this.methodCallStateLock) {
                    // Only the worker of the current generation publishes. A stale one, after a
                    // timeout followed by a new call or after Done, drops its result and leaves
                    // the event untouched.
                    if (generation == this.methodCallGeneration) {
                        this.resultMethodCall = call_result;
                        if (call_exception != null) {
                            this.callException = call_exception;
                            this.badMethodCall = true;
                        }
                        this.endMethodCallEvent.Set();
                    }
                }
            }
        }

        private void Done() {
            if (this.service != null) {
                this.UnloadService();
            }

            // The generation is incremented under the lock the worker takes before signaling, so
            // no worker can Set the event once it is closed.
            lock (this.methodCallStateLock) {
                ++this.methodCallGeneration;
                this.endMethodCallEvent.Close();
            }
            this.domain = null;
            this.service = null;
        }

        private string GetAppDomainName() {
            StringBuilder app_domain_name = new StringBuilder();
            // The name is the file name without extension, the type name and a fresh GUID, joined
            // by underscores. For example, Market.dll with type A.B gives Market_A.B_ followed by
            // the GUID.
            app_domain_name.Append(Path.GetFileNameWithoutExtension(this.DllPath));
            app_domain_name.Append('_');
            app_domain_name.Append(this.TypeName);
            app_domain_name.Append('_');
            app_domain_name.Append(Guid.NewGuid().ToString());

            return app_domain_name.ToString();
        }

        private sealed class ServiceLoader : MarshalByRefObject, IServiceLoader {
            /// <summary>
            /// Runs inside the service's domain. A type with a public constructor taking
            /// IServiceUtils receives a new ServiceUtils built from the name and flags, and any
            /// other type is created through its parameterless constructor.
            /// </summary>
            public ServiceLoader(string dllPath, string typeName, string serviceName, bool canDebugBreak, bool isAdvancedLogging) {
                Assembly assem = Assembly.LoadFile(dllPath);
                if (IsHaveSupportServiceUtils(assem, typeName) == true) {
                    this.Service = (IMarketService)assem.CreateInstance(typeName, false, BindingFlags.Instance | BindingFlags.Public,
                            null, new object[] { new ServiceUtils(serviceName, canDebugBreak, isAdvancedLogging) }, null, null);
                }
                else {
                    this.Service = (IMarketService)assem.CreateInstance(typeName);
                }
            }

            public IMarketService Service {
                get ;
                private set ;
            }

            private static bool IsHaveSupportServiceUtils(Assembly assembly, string typeName) {
                try {
                    // Returns false when the type is missing or reflection throws, which sends
                    // creation down the parameterless path.
                    Type service_type = assembly.GetType(typeName, false);
                    if (service_type != null) {
                        return (service_type.GetConstructor(new Type[1] { typeof(IServiceUtils) }) != null);
                    }
                }
                catch {
                }

                return false;
            }
        }

        private interface IServiceLoader {
            IMarketService Service { get ; }
        }

        /// <summary>
        /// Forwards each member to the given service. CallMethodThread creates a new one inside the
        /// service domain for every call.
        /// </summary>
        private sealed class CrossAppDomainAndThreadCaller : MarshalByRefObject, ICrossAppDomainAndThreadCaller, IMarketService {
            private readonly IMarketService service;
            public CrossAppDomainAndThreadCaller(IMarketService service) {
                this.service = service;
            }

            public string Name {
                get { return service.Name; }
            }

            public string Description {
                get { return service.Description; }
            }

            public bool Running {
                get { return service.Running; }
            }

            public bool Start() {
                return service.Start();
            }

            public void Stop() {
                service.Stop();
            }
        }

        /// <summary>
        /// Keeps the remote service reachable by acting as a sponsor on its lease. After disposal,
        /// every member throws ObjectDisposedException.
        /// </summary>
        private sealed class ServiceSponsor : MarshalByRefObject, ISponsor, IDisposable, IMarketService {
            private IMarketService service;
            private ILease leaseServiceObject;
            public ServiceSponsor(IMarketService service) {
                if (service == null) {
                    throw new ArgumentNullException("service");
                }

                this.service = service;
                // The lease belongs to the remote object in the other domain, and registering here
                // lets that lease ask this sponsor for renewals.
                this.leaseServiceObject = (ILease)RemotingServices.GetLifetimeService((MarshalByRefObject)this.service);
                this.leaseServiceObject.Register(this);
            }

            ~ServiceSponsor() {
                this.DisposeCore();
            }

            public TimeSpan Renewal(ILease lease) {
                // Each renewal extends the lease by its initial lease time, so the service stays
                // reachable while this sponsor is registered.
                return lease.InitialLeaseTime;
            }

            public void Dispose() {
                this.DisposeCore();
                GC.SuppressFinalize(this);
            }

            public string Name {
                get {
                    if (this.leaseServiceObject == null) {
                        throw new ObjectDisposedException("leaseServiceObject");
                    }

                    return this.service.Name;
                }
            }

            public string Description {
                get {
                    if (this.leaseServiceObject == null) {
                        throw new ObjectDisposedException("leaseServiceObject");
                    }

                    return this.service.Description;
                }
            }

            public bool Running {
                get {
                    if (this.leaseServiceObject == null) {
                        throw new ObjectDisposedException("leaseServiceObject");
                    }

                    return this.service.Running;
                }
            }

            public bool Start() {
                if (this.leaseServiceObject == null) {
                    throw new ObjectDisposedException("leaseServiceObject");
                }

                return this.service.Start();
            }

            public void Stop() {
                if (this.leaseServiceObject == null) {
                    throw new ObjectDisposedException("leaseServiceObject");
                }

                this.service.Stop();
            }

            public override object InitializeLifetimeService() {
                // Null gives the sponsor itself an unlimited lease, so the service's lease can
                // always call back into it.
                return null;
            }

            private void DisposeCore() {
                if (this.leaseServiceObject != null) {
                    try {
                        this.leaseServiceObject.Unregister(this);
                    }
                    catch (AppDomainUnloadedException) {
                    }
                }

                this.leaseServiceObject = null;
                this.service = null;
            }
        }
    }
}
