/*
 * Reference-counts open memory-use blocks across the process. When the last one ends, it forces
 * full garbage collection and trims the process working set. BeginUseMemory hands out a remotable
 * MemoryUser from a single shared optimizer. Disposing or finalizing that object decrements the
 * shared counter under a lock.
 */
#region Using directives
using System;
using System.Diagnostics;
using System.Runtime.Remoting.Lifetime;
#endregion

namespace GaldaTix.MarketService.Services
{
    /// <summary>
    /// Manager of usage process memory
    /// </summary>
    class MemoryOptimizer : MarshalByRefObject
    {
        #region Private instance constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="MemoryOptimizer"/> class.
        /// </summary>
        private MemoryOptimizer()
        {
        }
        #endregion

        #region Public static members
        /// <summary>
        /// Starts a memory optimization block.
        /// </summary>
        /// <param name="serviceName">Name of the creator service.</param>
        /// <returns>Object that ends the block when disposed.</returns>
        public static IDisposable BeginUseMemory(string serviceName)
        {
            // The name is only checked for presence; it plays no further part in counting.
            if (string.IsNullOrEmpty(serviceName))
                throw new ArgumentNullException("serviceName");
            return Instance.CreateMemoryUser();
        }
        #endregion

        #region Private instance members

        /// <summary>
        /// Derives from MarshalByRefObject so a caller in another application domain gets a proxy
        /// whose Dispose runs here.
        /// </summary>
        private sealed class MemoryUser : MarshalByRefObject, IDisposable
        {
            #region Instance public constructor
            public MemoryUser(MemoryOptimizer optimizer)
            {
                this.optimizer = optimizer;
            }
            #endregion

            #region IDisposable members
            public void Dispose()
            {
                DisposeCore();
                GC.SuppressFinalize(this);
            }

            ~MemoryUser()
            {
                DisposeCore();
            }
            #endregion

            /// <summary>
            /// A null lease keeps the object alive for as long as the proxy is held, so a long
            /// block does not lose its object.
            /// </summary>
            public override object InitializeLifetimeService()
            {
                return null;
            }

            #region Private method

            private void DisposeCore()
            {
                // Clearing optimizer after the first call makes a repeat Dispose or the later
                // finalizer a no-op, so each user decrements once.
                if (optimizer == null)
                    return;

                optimizer.DeleteMemoryUser();
                optimizer = null;
            }
            #endregion

            private MemoryOptimizer optimizer;
        }
        #endregion

        #region Singleton support members
        /// <summary>
        /// Gets the singleton instance of this instance.
        /// </summary>
        /// <value>The instance.</value>
        private static MemoryOptimizer Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (SyncInstance)
                    {
                        if (instance == null)
                            instance = new MemoryOptimizer();
                    }
                }
                return instance;
            }
        }
        static readonly object SyncInstance = new object();
        static MemoryOptimizer instance;
        #endregion

        #region Memory optimization methods
        IDisposable CreateMemoryUser()
        {
            lock (syncMemory)
            {
                ++userCounter;
                return new MemoryUser(this);
            }
        }

        void DeleteMemoryUser()
        {
            lock (syncMemory)
            {
                --userCounter;
                // Example: two open blocks give a count of 2. Ending the first leaves 1, and
                // ending the second reaches 0 and triggers compression.
                if (userCounter == 0)
                    CompressMemory();
            }
        }

        private static void CompressMemory()
        {
            // The second collection reclaims objects whose finalizers ran after the first pass.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
            GC.WaitForPendingFinalizers();
            // Passing -1 for both sizes, as with the Win32 call of that name, asks the system to
            // remove as many pages as it can from the working set.
            SafeNativeMethods.SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1);
        }
        #endregion

        #region Multi-thread sync
        readonly object syncMemory = new object();
        #endregion

        #region Private instance members
        int userCounter;
        #endregion
    }
}
