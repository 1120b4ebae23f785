using System;
using System.Security.Principal;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using Hashtable = System.Collections.Hashtable;

namespace GaldaTix.Remoting
{
    /// <summary>Предоставляет методы для публикации объекта в IPC канале.</summary>
    public sealed class IpcRemotingServer : IDisposable
    {

        /// <summary>
        /// Becomes null after DisposeCore, so the null check there makes a second disposal do
        /// nothing.
        /// </summary>
        private IpcChannel ipcChannel;

        public IpcRemotingServer(string portName, string objectName, MarshalByRefObject obj)
        {
            if (string.IsNullOrEmpty(portName))
            {
                throw new ArgumentNullException("portName");
            }
            if (string.IsNullOrEmpty(objectName))
            {
                throw new ArgumentNullException("objectName");
            }
            if (obj == null)
            {
                throw new ArgumentNullException("obj");
            }
            Hashtable properties = new Hashtable();
            properties[@"portName"] = portName;
            properties[@"secure"] = @"false";
            // The World SID is translated to its account name, so the group name matches the
            // system's language.
            properties[@"authorizedGroup"] = GetEveryoneGroupName();
            properties[@"exclusiveAddressUse"] = false;
            properties[@"typeFilterLevel"] = @"Low";
            // Поставщикам форматтера - только их свойство: свойства канала Mono у них отвергает.
            Hashtable providerProperties = new Hashtable();
            // The formatter providers reuse the channel's Low filter level, so deserialization is
            // limited to the restricted type set.
            providerProperties[@"typeFilterLevel"] = properties[@"typeFilterLevel"];
            BinaryClientFormatterSinkProvider clientProvider = new BinaryClientFormatterSinkProvider(providerProperties, null);
            BinaryServerFormatterSinkProvider serverProvider = new BinaryServerFormatterSinkProvider(providerProperties, null);
            ipcChannel = new IpcChannel(properties, clientProvider, serverProvider);
            // Passing false means the channel is registered without enforced security.
            ChannelServices.RegisterChannel(ipcChannel, false);
            // Publishes this one instance under objectName, so every client gets a proxy to the
            // same object.
            RemotingServices.Marshal(obj, objectName);
        }

        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        ~IpcRemotingServer()
        {
            DisposeCore();
        }

        private void DisposeCore()
        {
            if (ipcChannel == null)
            {
                return;
            }
            try
            {
            }
            finally
            {
                // Runs in a finally block so that a thread abort cannot interrupt unregistration.
                ChannelServices.UnregisterChannel(ipcChannel);
                ipcChannel = null;
            }
        }

        private static string GetEveryoneGroupName()
        {
            return new SecurityIdentifier(WellKnownSidType.WorldSid, null).Translate(typeof(NTAccount)).Value;
        }
    }
}
