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
    [Collection("IPC")]
    public class MarketServiceTests
    {
        [Fact]
        public void HostLoadsServiceDllAndManagerDrivesItOverIpc()
        {
            // The host's folder: the exe, the contracts, a test service and, scanned before and after it, files that are no assembly.
            string folder = Path.Combine(Path.GetTempPath(), "MarketServiceHost_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            foreach (string file in new[] { "GaldaTix.MarketService.exe", "GaldaTix.Remoting.dll", "GaldaTix.Utils.dll", "GaldaTix.TestService.dll" })
            {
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
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process host = Process.Start(start);
            host.OutputDataReceived += (s, e) => { };
            host.ErrorDataReceived += (s, e) => { };
            host.BeginOutputReadLine();
            host.BeginErrorReadLine();
            try
            {
                var manager = (IServiceManager)Activator.GetObject(typeof(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager");
                IService service = null;
                for (DateTime until = DateTime.Now.AddSeconds(60); service == null && DateTime.Now < until; Thread.Sleep(500))
                {
                    try
                    {
                        service = manager.GetServices(false).FirstOrDefault(s => s.DllPath.StartsWith(folder));
                    }
                    catch (Exception) when (!host.HasExited)
                    {
                    }
                }
                Assert.NotNull(service);

                string name, description;
                bool running, started;
                Assert.True(service.GetName(out name).IsSuccess);
                Assert.Equal("TestService", name);
                Assert.True(service.GetDescription(out description).IsSuccess);
                Assert.StartsWith("GaldaTix.TestService_GaldaTix.TestService.Service_", description);
                Assert.True(service.GetRunning(out running).IsSuccess && running);

                Assert.True(service.Stop().IsSuccess);
                Assert.True(service.GetRunning(out running).IsSuccess && !running);
                Assert.True(service.Start(out started).IsSuccess && started);
                Assert.True(service.GetRunning(out running).IsSuccess && running);

                IServiceConfig config = service.ServiceConfig;
                ServiceFailureAction action = config.FirstFailureAction == ServiceFailureAction.Restart
                    ? ServiceFailureAction.Nothing : ServiceFailureAction.Restart;
                config.FirstFailureAction = action;
                string configPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    "GaldaTix", "MarketService", "services.config");
                XElement saved = XDocument.Load(configPath).Descendants("Service")
                    .Single(e => (string)e.Element("ServiceTypeName") == "GaldaTix.TestService.Service");
                Assert.Equal(action.ToString(), (string)saved.Element("FirstFailureAction"));

                Process.Start("sh", "-c \"kill -TERM " + host.Id + "\"").WaitForExit();
                Assert.True(host.WaitForExit(30000));
                Assert.Equal(0, host.ExitCode);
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
