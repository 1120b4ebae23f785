#region Using directives
using System;
using System.Collections;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting;
using System.Runtime.Serialization.Formatters;
using System.Security.Principal;
using System.Threading;
using GaldaTix.MarketService.Services;
#endregion

namespace GaldaTix.MarketService
{
    /// <summary>
    /// Sets up the remoting and services. Requires that the true current security 
    /// principal be available (is set before calling this).
    /// </summary>
    internal sealed class MainThread : IDisposable
    {
        #region  -  Constructor and Finalizer  -
        /// <summary>
        /// Constructor
        /// </summary>
        public MainThread()
        {
            thread = new Thread(Run);
            thread.Name = "MarketService.MainThread";
            thread.Start();
        }

        /// <summary>
        /// Attempts to stop this service and free the remoting configuration, 
        /// though they would be torn down by the system anyway on process exit.
        /// </summary>
        ~MainThread()
        {
            DisposeCore();
        }
        #endregion

        #region  -  Public methods  -
        /// <summary>
        /// Frees the remoting, etc.
        /// </summary>
        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Actually does the original for Dispose() though the name doesn't imply such,
        /// as we may want to call it ourselves here...
        /// </summary>
        private void DisposeCore()
        {
            if (disposed)
                return;

            disposed = true;
            stopEvent.Close();
            waitDoneStoppingEvent.Close();
        }

        /// <summary>
        /// Signals the running thread to stop, and waits for that to occur before
        /// returning.
        /// </summary>
        /// <remarks>
        /// Calling Stop() is optional (though recommended if you expect to design for 
        /// durable use [ie. you may be querying for network connectivity] or otherwise
        /// designed proper shutdown). In the current scheme, on process termination
        /// all this stuff would be taken down anyway, so the only reason for these
        /// hoops is if we want to do the cleanup on shutdown due to other reasons.
        /// </remarks>
        public void Stop()
        {
            stopEvent.Set();
            if (thread != null)
            {
                // wait for the thread to complete it's shutdown
                waitDoneStoppingEvent.WaitOne();
                thread = null;
            }
        }

        /// <summary>
        /// Remove the bad service by name service domain from domain service list
        /// </summary>
        /// <param name="serviceDomainName">name service domain</param>
        public void RemoveBadService(string serviceDomainName)
        {
            if (serviceManager != null)
                serviceManager.ReporAndRestarttBadService(serviceDomainName);
        }

        #endregion

        #region  -  Static private methods  -

        /// <summary>
        /// Translates the well known Everyone sid into its account name.
        /// </summary>
        /// <returns>Account name of the Everyone group.</returns>
        private static string GetEveryoneGroupName()
        {
            SecurityIdentifier securityIdentifier = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
            return securityIdentifier.Translate(typeof(NTAccount)).Value;
        }
        #endregion

        #region  -  Private methods  -
        /// <summary>
        /// Thread - performs on the newly allocated MTA (multi-threaded apartment)
        /// </summary>
        private void Run()
        {
            try
            {
                /* initalize the system data*/
                using (ServiceManager serviceManager = new ServiceManager())
                {
                    this.serviceManager = serviceManager;
                    /* server remoting preparation*/
                    InitRemoting();
                    /* waiting close event*/
                    stopEvent.WaitOne();
                    /* clear all serveces*/
                    serviceManager.DoneServices();
                    /* shutdown remoting support*/
                    DoneRemoting();
                }
            }
            finally
            {
                waitDoneStoppingEvent.Set();
            }
        }

        /// <summary>
        /// Create and initializes the server channel srevices.
        /// </summary>
        private void InitRemoting()
        {
            // for props, see http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpref/html/frlrfSystemRuntimeRemotingChannelsIpcIpcChannelClassTopic.asp

            Hashtable tblProps = new Hashtable();
            tblProps["portName"] = "GaldaTix.MarketServices";
            tblProps["secure"] = "false";
            tblProps["authorizedGroup"] = GetEveryoneGroupName();
            tblProps["exclusiveAddressUse"] = false;

            // See http://msdn.microsoft.com/msdnmag/issues/02/08/Remoting/ for info on the following formatter+sink props...
            BinaryServerFormatterSinkProvider serverProv = new BinaryServerFormatterSinkProvider();
            serverProv.TypeFilterLevel = TypeFilterLevel.Low;
            BinaryClientFormatterSinkProvider clientProv = new BinaryClientFormatterSinkProvider();

            ipcChannel = new IpcChannel(tblProps, clientProv, serverProv);
            // since an Ipc channel (vs a network TCP channel) don't register it publicly, since it would be pointless, 
            // as ipc are only intended for use on the machine they are run on...
            ChannelServices.RegisterChannel(ipcChannel, false);

            // Now publish the singleton ServiceManager, so remote clients can get access...
            RemotingServices.Marshal(this.serviceManager, "ServiceManager");
        }

        /// <summary>
        /// Closes the remoting support (don't have to as the process will shut
        /// everything down anyway, but it is nice cleanup).
        /// </summary>
        private void DoneRemoting()
        {
            try
            {
                if (ipcChannel != null)
                {
                    ChannelServices.UnregisterChannel(ipcChannel);
                    ipcChannel = null;
                }
            }
            catch
            {
            }
        }
        #endregion

        #region  -  Private instance members  -
        /// <summary>
        /// Set once the events have been closed.
        /// </summary>
        private bool disposed;

        private Thread thread;
        // container for remoting-ed service objects...
        private GaldaTix.MarketService.Services.ServiceManager serviceManager;
        private IpcChannel ipcChannel;

        private readonly ManualResetEvent stopEvent = new ManualResetEvent(false);
        private readonly ManualResetEvent waitDoneStoppingEvent = new ManualResetEvent(false);

        #endregion
    }
}
