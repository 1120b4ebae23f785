using System;
using System.Threading;

namespace GaldaTix.MarketService
{
    /// <summary>
    /// Process entry point: plays the host's part, runs the services until Ctrl-C or SIGTERM.
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            Startup startup = new Startup();
            startup.Start();
            WaitForStop();
            startup.Stop();
        }

        private static void WaitForStop()
        {
            ManualResetEvent stopEvent = new ManualResetEvent(false);
            Console.CancelKeyPress += (sender, e) =>
            {
                e.Cancel = true;
                stopEvent.Set();
            };
            // Mono on Unix: SIGTERM (and SIGINT) through Mono.Unix.UnixSignal, a WaitHandle
            Type signalType = Type.GetType("Mono.Unix.UnixSignal, Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756");
            if (signalType != null)
            {
                Type signumType = signalType.Assembly.GetType("Mono.Unix.Native.Signum");
                foreach (string signum in new[] { "SIGTERM", "SIGINT" })
                {
                    WaitHandle signal = (WaitHandle)Activator.CreateInstance(signalType, Enum.Parse(signumType, signum));
                    new Thread(() =>
                    {
                        signal.WaitOne();
                        stopEvent.Set();
                    }) { IsBackground = true }.Start();
                }
            }
            stopEvent.WaitOne();
        }
    }
}
