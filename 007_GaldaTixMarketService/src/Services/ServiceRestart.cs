#region Using directives
using System;
using System.Collections.Generic;
using System.Threading;
#endregion

namespace GaldaTix.MarketService.Services
{
	/// <summary>
	/// Class, that restart crash services 
	/// </summary>
	sealed class ServiceRestart : IDisposable
    {
		#region Instance constructor
		/// <summary>
		/// Initializes a new instance of the <see cref="ServiceRestart"/> class.
		/// </summary>
		/// <param name="serviceManager">The service manager.</param>
		public ServiceRestart(ServiceManager serviceManager)
		{
			this.serviceManager = serviceManager;
			restartServiceThread = new Thread(RestartService);
			restartServiceThread.Name = "MarketService.RestartService";
			restartServiceThread.Start();
		}
		#endregion

		#region Public instance methods
		/// <summary>
		/// Stop class
		/// </summary>
		public void Stop()
		{
            if (restartServiceThread == null)
                return;
			stopRestartServiceThread.Set();
            restartServiceThread.Join();
            serviceManager = null;
			restartServiceThread = null;
			stopRestartServiceThread.Close();
			haveBadService.Close();
			serviceQueue.Clear();
		}

		/// <summary>
		/// Restarts the bad service.
		/// </summary>
		/// <param name="badService">bad Service.</param>
		public void RestartBadService(ServiceControl badService)
		{
			lock (syncServiceQueue)
			{
				serviceQueue.Enqueue(badService);
				haveBadService.Set();
			}
		}

		/// <summary>
		/// Restarts the queued bad services until stopped.
		/// </summary>
		void RestartService()
		{
			while (true)
			{
				int waitResult = WaitHandle.WaitAny(new WaitHandle[] { stopRestartServiceThread, haveBadService });
				if (waitResult == 0)
					break;
				ServiceControl currentService = null;
				lock (syncServiceQueue)
				{
					if (serviceQueue.Count > 0)
						currentService = serviceQueue.Dequeue();
                    if (serviceQueue.Count == 0)
                        haveBadService.Reset();
				}
				if (currentService != null)
				{
					if (!ServiceManager.TryStartService(currentService))
						serviceManager.ReporAndRestarttBadService(currentService.AppDomainName);
				}
			}
		}
		#endregion

		#region IDisposable members
		/// <summary>
		/// Dispose Class
		/// </summary>
		public void Dispose()
		{
            Stop();
		}
		#endregion

		#region Fields
		/// <summary>
		/// Reference on ServiceManager
		/// </summary>
		ServiceManager serviceManager;
		/// <summary>
		/// Thread that restarts bad services
		/// </summary>
		Thread restartServiceThread;
		/// <summary>
		/// Signaled to stop the restart thread
		/// </summary>
		readonly ManualResetEvent stopRestartServiceThread = new ManualResetEvent(false);
		/// <summary>
		/// Sync object for the queue of bad services
		/// </summary>
		readonly object syncServiceQueue=new object();
		/// <summary>
		/// Queue for bad services
		/// </summary>
		readonly Queue<ServiceControl> serviceQueue = new Queue<ServiceControl>();
		/// <summary>
		/// Signed if we have bad service
		/// </summary>
		readonly ManualResetEvent haveBadService = new ManualResetEvent(false);
		#endregion
	}
}
