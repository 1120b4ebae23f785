using System;
using System.Threading;
using Microsoft.Win32.SafeHandles;

namespace GaldaTix.HostRuntime.Threading
{
    /// <summary>
    /// An event of the host given by its handle. The host owns the handle: this wrapper never closes it.
    /// </summary>
    public sealed class EventWaitHandleEx : EventWaitHandle
    {
        public EventWaitHandleEx(IntPtr nativeEventHandle)
            : base(false, EventResetMode.ManualReset)
        {
            SafeWaitHandle.Dispose();
            SafeWaitHandle = new SafeWaitHandle(nativeEventHandle, false);
        }
    }
}
