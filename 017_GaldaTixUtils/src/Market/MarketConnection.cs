using System;
using System.Data.SqlClient;
using System.Threading;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Market;

namespace GaldaTix.Utils
{
    /// <summary>
    /// Соединение задания с базой Маркет: в каждый момент им пользуется только один вызывающий.
    /// </summary>
    public sealed class MarketConnection : IDisposable
    {
        private readonly SemaphoreSlim useLock = new SemaphoreSlim(1, 1);
        private readonly string applicationName;

        public MarketConnection(string baseName, string applicationName, MarketUser user)
        {
            if (string.IsNullOrEmpty(baseName))
                throw new ArgumentNullException("baseName");
            if (user == null)
                throw new ArgumentNullException("user");
            BaseName = baseName;
            User = user;
            this.applicationName = applicationName;
        }

        public string BaseName { get; private set; }

        /// <summary>
        /// Пользователь Маркет, для которого открыто соединение.
        /// </summary>
        public MarketUser User { get; private set; }

        /// <summary>
        /// Ждет, пока соединение освободится (не дольше <paramref name="timeout"/> мс, -1 - без ограничения),
        /// и возвращает открытое соединение; если не дождались - null.
        /// </summary>
        public SqlConnection BeginUseConnection(int timeout)
        {
            if (!useLock.Wait(timeout))
                return null;
            try
            {
                var connection = DbUtils.CreateServiceConnection(BaseName, applicationName);
                connection.Open();
                return connection;
            }
            catch
            {
                useLock.Release();
                throw;
            }
        }

        /// <summary>
        /// Закрывает соединение, полученное от <see cref="BeginUseConnection"/>, и освобождает его для других.
        /// </summary>
        public void EndUseConnection(SqlConnection connection)
        {
            connection.SafeCloseConnection();
            useLock.Release();
        }

        public void Dispose()
        {
            useLock.Dispose();
        }
    }
}
