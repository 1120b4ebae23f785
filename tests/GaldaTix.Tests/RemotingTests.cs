/*
 * Publishes a fake service object over IPC under the shared port and object names, then checks
 * that the client class reaches it.
 */
using System;
using GaldaTix.Remoting;
using GaldaTix.Remoting.LordaDor;
using GaldaTix.Remoting.LordaDor.Client;
using Xunit;

namespace GaldaTix.Tests
{
    [Collection("IPC")]
    public class RemotingTests
    {
        private sealed class LordaDorServer : MarshalByRefObject, IService
        {
            public string ChangedBase;
            public bool Exists() { return true; }
            public ILordaDorJob GetDatabaseJob(string baseName) { return null; }
            public void SettingsChanged(string baseName) { ChangedBase = baseName; }
            public void Delete(string baseName) { }
        }

        [Fact]
        public void ServiceEndpointPublishedByIpcRemotingServerAnswersItsClient()
        {
            var server = new LordaDorServer();
            // The client connects to the names the server publishes, so SettingsChanged crosses
            // IPC and lands in the fake's ChangedBase. The IPC collection keeps this test from
            // running alongside others that use the same port.
            using (new IpcRemotingServer(RemotingSettings.PortName, RemotingSettings.ObjectName, server))
            using (var client = new LordaDorService())
            {
                client.SettingsChanged("Market");
                Assert.Equal("Market", server.ChangedBase);
            }
        }
    }
}
