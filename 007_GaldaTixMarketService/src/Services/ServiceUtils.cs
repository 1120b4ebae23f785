/*
 * Helper handed to a service: it reports the logging flag it was built with, breaks into a
 * debugger only when allowed, and opens memory-use blocks.
 */
#region Using directives
using System;
using System.Diagnostics;
#endregion

namespace GaldaTix.MarketService.Services
{
    /// <summary>
    /// Services of the host for a service; created in the service domain.
    /// </summary>
    sealed class ServiceUtils : IServiceUtils
    {
        public ServiceUtils(string serviceName, bool canDebugBreak, bool isAdvancedLogging)
        {
            this.serviceName = serviceName;
            this.canDebugBreak = canDebugBreak;
            IsAdvancedLogging = isAdvancedLogging;
        }

        public bool IsAdvancedLogging { get; private set; }

        public void DebugBreak()
        {
            if (canDebugBreak)
                Debugger.Break();
        }

        public IDisposable BeginUseMemory()
        {
            // The block is opened under this service's name.
            return MemoryOptimizer.BeginUseMemory(serviceName);
        }

        readonly string serviceName;
        readonly bool canDebugBreak;
    }
}
