using System;
namespace GaldaTix.Remoting
{
    public class IpcRemotingClient<T> : IBaseService, IDisposable where T : class, IBaseService
    {
        private T service;
        protected IpcRemotingClient(string portName, string objectName)
        {
            // An empty name is rejected the same way as null, with ArgumentNullException.
            if (string.IsNullOrEmpty(portName))
            {
                throw new ArgumentNullException("portName");
            }
            if (string.IsNullOrEmpty(objectName))
            {
                throw new ArgumentNullException("objectName");
            }
            System.Text.StringBuilder url = new System.Text.StringBuilder();
            url.Append(@"ipc://").Append(portName).Append('/').Append(objectName);
            service = (T)Activator.GetObject(typeof(T), url.ToString());
            try
            {
                service.Exists();
            }
            catch
            {
                service = default(T);
                throw;
            }
        }
        protected T Service
        {
            get
            {
                if (service == null)
                {
                    throw new ObjectDisposedException("IpcRemotingClient");
                }
                return service;
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        ~IpcRemotingClient()
        {
            Dispose(false);
        }
        /// <summary>
        /// This only drops the proxy reference. It releases no channel or remote object.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            service = default(T);
        }
        public bool Exists()
        {
            return service.Exists();
        }
    }
}
