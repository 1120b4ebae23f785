/*
 * Integration tests that start the market service host under Mono in a fresh temporary folder and
 * drive its test service over .NET remoting IPC. StartHost lays out the folder and launches the
 * host, and WaitForService polls the host's service manager until the service in that folder
 * reports an expected name. The first test runs a stop and start cycle, checks that a config
 * change is saved to disk, and checks that SIGTERM gives a clean exit. The second test overwrites
 * the loaded DLL and waits for the new build to answer.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using GaldaTix.MarketService.Remoting;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// xUnit never runs two tests of one collection at once, so hosts from both tests, which listen
    /// on the same IPC URL, never run side by side.
    /// </summary>
    [Collection("IPC")]
    public class MarketServiceTests
    {
        // The host's folder: the exe, the contracts, a test service and, scanned before and after it, files that are no assembly.
        private readonly string folder = Path.Combine(Path.GetTempPath(), "MarketServiceHost_" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Launches a host whose working directory is the test folder and returns it running; the
        /// caller must kill it and delete the folder.
        /// </summary>
        private Process StartHost()
        {
            Directory.CreateDirectory(folder);
            foreach (string file in new[] { "GaldaTix.MarketService.exe", "GaldaTix.Remoting.dll", "GaldaTix.Utils.dll", "GaldaTix.TestService.dll" })
            {
                // A file missing from the test output is skipped without error, so the host may
                // start with fewer files.
                string source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file);
                if (File.Exists(source))
                    File.Copy(source, Path.Combine(folder, file));
            }
            foreach (string bad in new[] { "Bad.dll", "ZBad.dll" })
                File.WriteAllText(Path.Combine(folder, bad), "no assembly");

            var start = new ProcessStartInfo("mono", "GaldaTix.MarketService.exe")
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // Mono's IOMAP setting lets Mono resolve paths whose case or separators differ from
            // the files on disk.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process host = Process.Start(start);
            // Both redirected streams are read asynchronously into empty handlers, so the host
            // cannot block on a full pipe.
            host.OutputDataReceived += (s, e) => { };
            host.ErrorDataReceived += (s, e) => { };
            host.BeginOutputReadLine();
            host.BeginErrorReadLine();
            return host;
        }

        /// <summary>The test service of the host's folder once it answers with the name (a minute at most).</summary>
        private IService WaitForService(Process host, string name)
        {
            // GetObject only builds a proxy; nothing is contacted until the first call, which is
            // why that call sits inside the retry loop.
            var manager = (IServiceManager)Activator.GetObject(typeof(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager");
            // Polls every 500 ms until 60 seconds have passed.
            for (DateTime until = DateTime.Now.AddSeconds(60); DateTime.Now < until; Thread.Sleep(500))
            {
                try
                {
                    string answer;
                    // Other hosts' folders are excluded by matching DllPath against this test's
                    // unique folder.
                    IService service = manager.GetServices(false).FirstOrDefault(s => s.DllPath.StartsWith(folder));
                    // Checking the reported name lets a caller wait for a particular build, not
                    // just for any loaded service.
                    if (service != null && service.GetName(out answer).IsSuccess && answer == name)
                        return service;
                }
                catch (Exception) when (!host.HasExited)
                {
                }
            }
            // Null after the timeout; callers assert on it.
            return null;
        }

        [Fact]
        public void HostLoadsServiceDllAndManagerDrivesItOverIpc()
        {
            Process host = StartHost();
            try
            {
                IService service = WaitForService(host, "TestService");
                Assert.NotNull(service);

                string description;
                bool running, started;
                Assert.True(service.GetDescription(out description).IsSuccess);
                // The description must begin with the assembly name, then the service type name,
                // each followed by an underscore.
                Assert.StartsWith("GaldaTix.TestService_GaldaTix.TestService.Service_", description);
                Assert.True(service.GetRunning(out running).IsSuccess && running);

                Assert.True(service.Stop().IsSuccess);
                Assert.True(service.GetRunning(out running).IsSuccess && !running);
                Assert.True(service.Start(out started).IsSuccess && started);
                Assert.True(service.GetRunning(out running).IsSuccess && running);

                IServiceConfig config = service.ServiceConfig;
                // Choosing the value that differs from the current one makes the later file check
                // prove that a write happened, whatever the file held before.
                ServiceFailureAction action = config.FirstFailureAction == ServiceFailureAction.Restart
                    ? ServiceFailureAction.Nothing : ServiceFailureAction.Restart;
                config.FirstFailureAction = action;
                string configPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    "GaldaTix", "MarketService", "services.config");
                // Single fails unless the saved file has exactly one Service entry for the test
                // service type, so the setter must have written the file by now.
                XElement saved = XDocument.Load(configPath).Descendants("Service")
                    .Single(e => (string)e.Element("ServiceTypeName") == "GaldaTix.TestService.Service");
                Assert.Equal(action.ToString(), (string)saved.Element("FirstFailureAction"));

                // SIGTERM is sent through sh; the host must then exit within 30 seconds with code
                // 0.
                Process.Start("sh", "-c \"kill -TERM " + host.Id + "\"").WaitForExit();
                Assert.True(host.WaitForExit(30000));
                Assert.Equal(0, host.ExitCode);
            }
            finally
            {
                // Runs even after a failed assertion, so no host is left running and the folder is
                // removed with all its contents.
                if (!host.HasExited)
                    host.Kill();
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ServiceDllOverwrittenWhileTheHostRunsIsReinstalledAndRunsItsNewBuild()
        {
            Process host = StartHost();
            try
            {
                Assert.NotNull(WaitForService(host, "TestService"));
                // The changed build (tests/GaldaTix.TestService, UPDATED) written over the loaded file, as a copy does.
                using (var target = new FileStream(Path.Combine(folder, "GaldaTix.TestService.dll"), FileMode.Truncate))
                using (var source = File.OpenRead(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updated", "GaldaTix.TestService.dll")))
                    source.CopyTo(target);
                // The updated build reports "TestService 2", so a match means the host reloaded
                // the new DLL and did not keep the old one.
                IService service = WaitForService(host, "TestService 2");
                Assert.NotNull(service);
                bool running;
                Assert.True(service.GetRunning(out running).IsSuccess && running);
            }
            finally
            {
                if (!host.HasExited)
                    host.Kill();
                Directory.Delete(folder, true);
            }
        }
    }
}
