/*
 * Keeps a map from each service DLL path in the host folder to its loaded services. It starts
 * automatic services, loads new DLLs on refresh or reinstall, and schedules one-shot restarts of
 * failed services. The map, the restart timers and the done flag are guarded by one lock in every
 * member except the constructor. DoneServices cancels pending restarts, stops the helpers and
 * disposes every service, and no restart is scheduled after that.
 */
#region Using directives
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using GaldaTix.MarketService.Remoting;
#endregion

namespace GaldaTix.MarketService.Services
{
    /// <summary>
    /// The services of the host: the service DLLs of its folder, their start, restart after failures and auto install.
    /// </summary>
    internal sealed class ServiceManager : MarshalByRefObject, IServiceManager, IDisposable
    {
        #region Public instance constructor
        public ServiceManager()
        {
            // Created before any DLL loads, because a failed automatic start already schedules a
            // restart through it; auto install is created only after every DLL in the folder is in
            // the map.
            serviceRestart = new ServiceRestart(this);
            string[] files = Directory.GetFiles(Config.CurrentPath, "*.dll");
            // Sorting makes the load and auto-start order independent of how the file system lists
            // files; for example, a.dll comes before B.dll regardless of case.
            Array.Sort(files, StringComparer.OrdinalIgnoreCase);
            foreach (string dllPath in files)
                LoadServiceDll(dllPath, true);
            serviceAutoInstall = new ServiceAutoInstall(this, Config.CurrentPath, Config.Instance.AutoInstallNew);
        }
        #endregion

        #region IServiceManager members
        public int MaxFailureCount
        {
            get { return Config.Instance.MaxFailureCount; }
        }

        /// <summary>
        /// Gets the services; with refresh the service DLLs new to the folder are loaded first.
        /// </summary>
        public IService[] GetServices(bool refresh)
        {
            lock (syncServices)
            {
                if (refresh)
                {
                    foreach (string dllPath in Directory.GetFiles(Config.CurrentPath, "*.dll"))
                    {
                        // Known paths are skipped, including DLLs without services, so a refresh
                        // loads only files new to the folder; deleted files stay in the map.
                        if (!serviceDlls.ContainsKey(dllPath))
                            LoadServiceDll(dllPath, Config.Instance.AutoStartNew);
                    }
                }
                List<IService> services = new List<IService>();
                foreach (ServiceDll dll in serviceDlls.Values)
                {
                    if (dll != null)
                        services.AddRange(dll.Services);
                }
                return services.ToArray();
            }
        }
        #endregion

        #region Public instance methods
        /// <summary>
        /// Installs (or reinstalls) the service DLL: the old services of the DLL are stopped.
        /// </summary>
        public void AddService(string dllPath)
        {
            lock (syncServices)
            {
                ServiceDll oldDll;
                if (serviceDlls.TryGetValue(dllPath, out oldDll) && oldDll != null)
                {
                    foreach (ServiceControl sc in oldDll.Services)
                    {
                        // Freezing first means a failure reported by an old service while it stops
                        // is ignored instead of scheduling a restart.
                        sc.SetFrozen();
                        sc.Stop();
                        sc.Dispose();
                    }
                }
                serviceDlls.Remove(dllPath);
                LoadServiceDll(dllPath, Config.Instance.AutoStartNew);
            }
        }

        /// <summary>
        /// Reports the failed service and restarts it as its failure actions say.
        /// </summary>
        /// <param name="appDomainName">The service domain name.</param>
        public void ReporAndRestarttBadService(string appDomainName)
        {
            ServiceControl sc = FindService(appDomainName);
            if (sc == null || sc.IsFrozen)
                return;
            sc.Reset();
            ServiceConfigProxy config = sc.ServiceConfigInternal;
            // The counter plus one goes to UpdateFailureCounter, and the count it returns picks
            // the action: 1 selects the first action, 2 the second, and 3 or more the next.
            int failureCount = config.UpdateFailureCounter(config.FailureCounter + 1);
            config.FailureDay = DateTime.UtcNow;
            ServiceFailureAction action = failureCount == 1 ? config.FirstFailureAction
                : failureCount == 2 ? config.SecondFailureAction : config.NextFailureAction;
            // For example, with MaxFailureCount 3, a fourth failure is only logged, even if the
            // action is Restart.
            bool restart = action == ServiceFailureAction.Restart && failureCount <= MaxFailureCount;
            Startup.DomainManagerServer.Log.ReportException(string.Format(
                "Сбой службы {0} ({1}), сбоев: {2}.{3}", sc.TypeName, sc.DllPath, failureCount,
                restart ? string.Format(" Перезапуск через {0} мин.", config.RestartDelay) : string.Empty), null);
            if (!restart)
                return;
            lock (syncServices)
            {
                if (done)
                    return;
                // Declared before assignment so the callback can refer to its own timer. It is
                // created unarmed and armed only after it is in restartTimers, with an infinite
                // period so it fires once.
                Timer timer = null;
                timer = new Timer(state =>
                {
                    lock (syncServices)
                    {
                        // If DoneServices already cleared this timer, the callback does nothing;
                        // otherwise the timer removes itself and restarts the service under the
                        // lock.
                        if (!restartTimers.Remove(timer))
                            return;
                        timer.Dispose();
                        serviceRestart.RestartBadService(sc);
                    }
                });
                restartTimers.Add(timer);
                timer.Change(TimeSpan.FromMinutes(config.RestartDelay), TimeSpan.FromMilliseconds(-1));
            }
        }

        /// <summary>
        /// Stops the auto install, the restarts and all services.
        /// </summary>
        public void DoneServices()
        {
            lock (syncServices)
            {
                if (done)
                    return;
                // Set under the lock so no new restart timer is created. A callback already queued
                // finds its timer gone from the list and returns.
                done = true;
                foreach (Timer timer in restartTimers)
                    timer.Dispose();
                restartTimers.Clear();
            }
            // The auto install and restart helpers stop before any service is stopped and
            // disposed.
            serviceAutoInstall.Stop();
            serviceRestart.Stop();
            lock (syncServices)
            {
                foreach (ServiceDll dll in serviceDlls.Values)
                {
                    if (dll == null)
                        continue;
                    foreach (ServiceControl sc in dll.Services)
                    {
                        sc.Stop();
                        sc.Dispose();
                    }
                }
                serviceDlls.Clear();
            }
        }

        public void Dispose()
        {
            DoneServices();
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }
        #endregion

        #region Public static methods
        public static bool TryStartService(ServiceControl sc)
        {
            bool started;
            // True only when the call completed without timeout or exception and the service
            // reported that it is running.
            return sc.Start(out started).IsSuccess && started;
        }
        #endregion

        #region Private instance methods
        /// <summary>
        /// Detects the services of the DLL (a null entry marks a DLL without services).
        /// </summary>
        private void LoadServiceDll(string dllPath, bool autoStart)
        {
            ServiceDll dll = ServiceDll.CreateFrom(dllPath);
            // A null entry is stored too, so a DLL without services is not loaded again on
            // refresh.
            serviceDlls[dllPath] = dll;
            if (dll == null || !autoStart)
                return;
            foreach (ServiceControl sc in dll.Services)
            {
                // Only Automatic services start here; a failed start goes through the same failure
                // count and restart path as a crash.
                if (sc.ServiceConfig.StartType == ServiceStartType.Automatic && !TryStartService(sc))
                    ReporAndRestarttBadService(sc.AppDomainName);
            }
        }

        private ServiceControl FindService(string appDomainName)
        {
            lock (syncServices)
            {
                foreach (ServiceDll dll in serviceDlls.Values)
                {
                    if (dll == null)
                        continue;
                    foreach (ServiceControl sc in dll.Services)
                    {
                        // Returns the first service whose domain name matches, or null when none
                        // does.
                        if (sc.AppDomainName == appDomainName)
                            return sc;
                    }
                }
            }
            return null;
        }
        #endregion

        #region Private instance fields
        readonly ServiceRestart serviceRestart;
        readonly ServiceAutoInstall serviceAutoInstall;
        readonly Dictionary<string, ServiceDll> serviceDlls = new Dictionary<string, ServiceDll>();
        readonly List<Timer> restartTimers = new List<Timer>();
        readonly object syncServices = new object();
        bool done;
        #endregion
    }
}
