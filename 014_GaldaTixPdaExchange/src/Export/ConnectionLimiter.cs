/*
 * Caps how many MS SQL connections are handed out at once, and reuses the ones already opened. A
 * Semaphore sized to maxConnection counts free slots. AllocConnection takes a slot, then under a
 * lock picks an idle pooled connection or opens a new one. FreeConnection marks that connection
 * idle and returns the slot. Each connection AllocConnection returns must be passed back once to
 * FreeConnection as the same object. Dispose closes the semaphore and all pooled connections, and
 * must come after the last caller, since the other methods use the semaphore without a null check.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading;
using GaldaTix.Utils.Db;

namespace GaldaTix.PdaExchange.Export
{
    public sealed class ConnectionLimiter : System.IDisposable
    {
        private readonly string connectionString;
        private readonly List<ConnectionInfo> connections;
        private Semaphore limiter;
        /// <summary>
        /// Guards the list and every used flag; the semaphore only limits how many callers get in,
        /// not which entry each one takes.
        /// </summary>
        private readonly object syncConnection = new object();

        public ConnectionLimiter(string connectionString, int maxConnection)
        {
            if (string.IsNullOrEmpty(connectionString))
                throw new System.ArgumentNullException("connectionString");
            if (maxConnection < 1)
                throw new System.ArgumentOutOfRangeException("maxConnection", "Должно быть не меньше одного");
            this.connectionString = connectionString;
            limiter = new Semaphore(maxConnection, maxConnection);
            // The list never grows past maxConnection: a caller that got a slot finds at most
            // maxConnection - 1 entries in use, so it either reuses an idle one or adds the last.
            connections = new List<ConnectionInfo>(maxConnection);
        }
        public void Dispose()
        {
            DisposeCore();
            System.GC.SuppressFinalize(this);
        }
        public SqlConnection AllocConnection()
        {
            return AllocConnection(-1);
        }
        public SqlConnection AllocConnection(int timeout)
        {
            // A timeout of -1 waits without limit; on timeout null is returned and no slot is
            // held.
            if (!limiter.WaitOne(timeout, false))
                return null;
            lock (syncConnection)
            {
                var connectioninfo = connections.Find(c => !c.IsUsed);
                if (connectioninfo == null)
                {
                    try
                    {
                        connectioninfo = new ConnectionInfo(new SqlConnection(connectionString));
                    }
                    catch
                    {
                        // The slot was taken before the open was tried, so a failed open must give
                        // it back, or the limiter would lose one slot for good.
                        limiter.Release();
                        throw;
                    }
                    connections.Add(connectioninfo);
                }
                connectioninfo.Use();
                return connectioninfo.Cnn;
            }
        }
        public void FreeConnection(SqlConnection connection)
        {
            if (connection == null)
                throw new System.ArgumentNullException("connection");
            try
            {
                lock (syncConnection)
                    connections.Find(c => c.Cnn == connection).Free();
            }
            finally
            {
                // In finally so the slot comes back even if marking the entry idle throws.
                limiter.Release();
            }
        }
        ~ConnectionLimiter()
        {
            DisposeCore();
        }
        private void DisposeCore()
        {
            lock (syncConnection)
            {
                if (limiter != null)
                {
                    limiter.Close();
                    limiter = null;
                }
                if (connections.Count == 0)
                    return;
                connections.ForEach(c => c.Dispose());
                connections.Clear();
            }
        }

        private sealed class ConnectionInfo : System.IDisposable
        {
            private bool used = false;

            /// <summary>
            /// The connection is opened on creation, so an open failure surfaces from this
            /// constructor.
            /// </summary>
            public ConnectionInfo(SqlConnection cnn)
            {
                Cnn = cnn;
                Cnn.Open();
            }
            public SqlConnection Cnn { get; private set; }
            public bool IsUsed { get { return used; } }
            public void Dispose()
            {
                DisposeCore();
                System.GC.SuppressFinalize(this);
            }
            public void Use()
            {
                used = true;
            }
            public void Free()
            {
                used = false;
            }
            ~ConnectionInfo()
            {
                DisposeCore();
            }
            private void DisposeCore()
            {
                if (Cnn == null)
                    return;
                DbUtils.SafeCloseConnection(Cnn);
                Cnn = null;
            }
        }
    }
}
