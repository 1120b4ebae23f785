using System;
using System.IO;
using System.Threading;

namespace GaldaTix.HostRuntime
{
    /// <summary>
    /// The host of the service process: the two watchdog events of the DLL check and the fatal shutdown.
    /// </summary>
    public sealed class UnmanagedHost : MarshalByRefObject
    {
        internal UnmanagedHost(HostLog log)
        {
            this.log = log;
        }

        /// <summary>Set while a service DLL is being checked.</summary>
        public IntPtr CheckServiceDllNowHandle
        {
            get { return checkServiceDllNow.SafeWaitHandle.DangerousGetHandle(); }
        }

        /// <summary>Set when the DLL check has failed.</summary>
        public IntPtr CheckServiceDllBadHandle
        {
            get { return checkServiceDllBad.SafeWaitHandle.DangerousGetHandle(); }
        }

        /// <summary>Ends the process with the message in the host's log.</summary>
        public void FatalShutdown(string message)
        {
            log.ReportException("Аварийное завершение: " + message, null);
            Environment.Exit(1);
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        private readonly HostLog log;
        private readonly ManualResetEvent checkServiceDllNow = new ManualResetEvent(false);
        private readonly ManualResetEvent checkServiceDllBad = new ManualResetEvent(false);
    }

    /// <summary>
    /// The host's log: MarketService.log in the temp folder, and standard error.
    /// </summary>
    public sealed class HostLog : MarshalByRefObject
    {
        public void ReportException(string message, Exception ex)
        {
            string text = string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{3}", DateTime.Now, message,
                Environment.NewLine, ex == null ? string.Empty : ex + Environment.NewLine);
            lock (syncLog)
            {
                Console.Error.Write(text);
                File.AppendAllText(Path.Combine(Path.GetTempPath(), "MarketService.log"), text);
            }
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        private readonly object syncLog = new object();
    }
}
