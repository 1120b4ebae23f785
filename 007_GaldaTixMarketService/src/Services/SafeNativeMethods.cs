#region Using directives
using System;
using System.Runtime.InteropServices;
#endregion

namespace GaldaTix.MarketService.Services
{
    static class SafeNativeMethods
    {
        /// <summary>
        /// Trims the working set of the process (-1, -1). Only Windows has it; elsewhere the
        /// garbage collection done before is all there is.
        /// </summary>
        public static bool SetProcessWorkingSetSize(IntPtr process, int minimumWorkingSetSize, int maximumWorkingSetSize)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return false;
            return SetProcessWorkingSetSize(process, new IntPtr(minimumWorkingSetSize), new IntPtr(maximumWorkingSetSize));
        }

        [DllImport("kernel32.dll", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        static extern bool SetProcessWorkingSetSize(IntPtr process, IntPtr minimumWorkingSetSize, IntPtr maximumWorkingSetSize);
    }
}
