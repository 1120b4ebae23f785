#region Using directives
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Policy;
using System.Threading;
using GaldaTix.HostRuntime;
using GaldaTix.HostRuntime.Threading;
using GaldaTix.HostRuntime.AppDomains;
using GaldaTix.HostRuntime.Remoting;
#endregion

namespace GaldaTix.MarketService.Services
{
	/// <summary>
	/// Detects the services of a DLL in a separate application domain
	/// </summary>
	sealed class CheckServiceDll:IDisposable
	{
		#region Private instance constructor
		private CheckServiceDll()
		{
            AppDomainSetup setup = AppDomain.CurrentDomain.SetupInformation;
            domain = AppDomain.CreateDomain("CheckServiceDll", null, setup);
            checker = (IServiceChecker)domain.CreateInstanceAndUnwrap(
                Assembly.GetExecutingAssembly().FullName,
                typeof(ServiceChecker).FullName,
                false,
                BindingFlags.CreateInstance,
                null,
                null,
                null,
                null,
                null
                );
            checkServiceDllNow.Reset();
            checkerThread = new Thread(CheckerThread);
            checkerThread.Name = "MarketService.CheckerThread";
            /* a dropped checker's thread may wait on for a next check: it must not keep the process*/
            checkerThread.IsBackground = true;
            checkerThread.Start();
		}
        #endregion

		#region IDisposable members
		~CheckServiceDll()
		{
			DisposeCore();
		}

		public void Dispose()
		{
			DisposeCore();
			GC.SuppressFinalize(this);
		}
		#endregion
		#region Private core method
		private void DisposeCore()
		{
			if(disposed)
				return;
			disposed = true;
            checkServiceDllEnd.Close();
		}
		#endregion

        #region Public static methods
        /// <summary>
        /// Initializes for specified unmanaged handles.
        /// </summary>
        /// <param name="checkServiceDllNowHandle">The check service DLL now handle.</param>
        /// <param name="checkServiceDllBadHandle">The check service DLL bad handle.</param>
        public static void Init(IntPtr checkServiceDllNowHandle, IntPtr checkServiceDllBadHandle)
        {
            checkServiceDllNow = new EventWaitHandleEx(checkServiceDllNowHandle);
            checkServiceDllBad = new EventWaitHandleEx(checkServiceDllBadHandle);
        }

        /// <summary>
        /// Stops the checker thread and releases the handles.
        /// </summary>
        public static void Done()
        {
            try
            {
                if (instance != null)
                {
                    instance.dllPath = null;
                    checkServiceDllNow.Set();
                }
            }
            catch { }
            checkServiceDllNow = null;
            checkServiceDllBad = null;
        }

        /// <summary>
        /// Check the specified DLL path.
        /// </summary>
        /// <param name="dllPath">The DLL path.</param>
        /// <returns>Names of the detected service types, or null if the check failed.</returns>
        public static string[] Check(string dllPath)
        {
            lock (SyncInstance)
            {
                if (instance == null)
                {
                    try
                    {
                        instance = new CheckServiceDll();
                    }
                    catch (Exception ex)
                    {
                        Startup
                            .DomainManagerServer
                            .UnmanagedHost
                            .FatalShutdown(ex.ToString() + " \n\nDLLPATH:" + dllPath);
                        return null;
                    }
                }
                if (!instance.CheckInternal(dllPath))
                {
                    try
                    {
                        /* the dropped checker thread ends at the next check*/
                        instance.dllPath = null;
                        instance.checker = null;
                        AppDomain.Unload(instance.domain);
                    }
                    catch { }
                    finally
                    {
                        instance.domain = null;
                        instance = null;
                    }
                    return null;
                }
                return instance.detectedServices;
            }
        }
        #endregion

        #region Private static SyncInstance member
        static readonly object SyncInstance = new object();
        #endregion

        #region Private instance check method

        /// <summary>
        /// Check service from main thread
        /// </summary>
        /// <param name="dllPath">Dll path.</param>
        /// <returns>true if the services were detected.</returns>
        private bool CheckInternal(string dllPath)
        {
            detectedServices = null;
            this.dllPath = dllPath;
            /* reset event*/
            checkServiceDllBad.Reset();
            checkServiceDllEnd.Reset();
            /* notify check trhead*/
            checkServiceDllNow.Set();
            /*declare bad or ready detects*/
            int id = WaitHandle.WaitAny(new WaitHandle[] { checkServiceDllEnd, checkServiceDllBad });
            /* all reset*/
            checkServiceDllBad.Reset();
            checkServiceDllEnd.Reset();
            /*return detects*/
            return id == 0;
        }

        /// <summary>
        /// Checkers the thread. Thread from AppDomain --> ServiceChecker.
        /// </summary>
        /// <param name="state">The state.</param>
        private void CheckerThread(object state)
        {
            /* wait for message*/
            while (true)
            {
                checkServiceDllNow.WaitOne();
                if (dllPath == null)
                    break;
                try
                {
                    detectedServices = checker.DetectServices(dllPath);
                    /*reset first event*/
                    checkServiceDllNow.Reset();
                    /*signed main thread about ready*/
                    checkServiceDllEnd.Set();
                }
                catch (Exception ex)
                {
                    Startup.DomainManagerServer.Log.ReportException("CheckerThread", ex);
                    /*reset first event*/
                    checkServiceDllNow.Reset();
                    /*signed main thread about reset services no support*/
                    checkServiceDllBad.Set();
                }
            }
        }
        #endregion

        #region Private check services nested class

        private sealed class ServiceChecker : MarshalByRefObject, IServiceChecker
        {
            public override object InitializeLifetimeService()
            {
                return null;
            }

            public string[] DetectServices(string dllPath)
            {
                List<string> readyServices = new List<string>();
                Assembly assembly = Assembly.LoadFile(dllPath);
                foreach (Type type in assembly.GetTypes())
                {
                    if (IsValidServiceType(type))
                        readyServices.Add(type.FullName);
                }
                return readyServices.ToArray();
            }

            private static bool IsValidServiceType(Type type)
            {
                if (type.IsClass && !type.IsAbstract)
                {
                    if (type.GetInterface(typeof(IMarketService).FullName) != null)
                    {
                        if (
                            type.GetConstructor(Type.EmptyTypes) != null ||
                            type.GetConstructor(new Type[] { typeof(IServiceUtils) })!=null)
                            return type.IsSubclassOf(typeof(MarshalByRefObject));
                    }
                }
                return false;
            }
        }
        #endregion

        #region Private static Singelton members
        static CheckServiceDll instance;
        #endregion

        #region Private instance fields

        /// <summary>
        /// Firt query to App domain.
        /// </summary>
        static EventWaitHandleEx checkServiceDllNow;
        /// <summary>
        /// Signaled when the DLL could not be checked
        /// </summary>
        static EventWaitHandleEx checkServiceDllBad;

        bool disposed;
        AppDomain domain;
        IServiceChecker checker;
        string dllPath;
        string[] detectedServices;
        readonly Thread checkerThread;
        readonly ManualResetEvent checkServiceDllEnd = new ManualResetEvent(false);
        #endregion

        #region Private nested interfaces
        private interface IServiceChecker
        {
            string[] DetectServices(string dllPath);
        }
        #endregion
    }
}
