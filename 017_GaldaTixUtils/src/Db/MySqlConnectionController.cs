using System;
using MySql.Data.MySqlClient;
using GaldaTix.Utils.Logging;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Предоставляет функционал безопасной работы с соединением к БД MySql. Если соединение к базе данных по какой-либо причине будет закрыто, загаданная команда не закончится исключением, а получит новое свежее соединение. Перед следующей командой используется пинг к БД для проверки, что сервер сервер еще не закрыл соединение, например, из-за "MySQL server has gone away".
    /// </summary>
    public sealed class MySqlConnectionController : IDisposable
    {
        /// <summary>
        /// Конструктор, инициализирующий контроллер соединения с базой данных MySql.
        /// </summary>
        public MySqlConnectionController(MySqlInfo mySqlInfo, int maxOpenRetry = 5, ILog log = null)
        {
            this.mySqlInfo = mySqlInfo;
            this.log = log;
            string msg = string.Format("MySqlConnectionController[{0}]", new MySqlConnectionStringBuilder(this.mySqlInfo.ToConnectionString()).Database);
            debugLog = new DebugLog(msg, new NullLog());
            this.maxOpenRetry = (maxOpenRetry > 0) ? maxOpenRetry : 1;
        }

        /// <summary>
        /// Деструктор, не будь забывчивым разработчик, обязательно вызывай IDisposable!
        /// </summary>
        ~MySqlConnectionController()
        {
            DisposeCore();
        }

        /// <summary>
        /// Инициализированное соединение к базе данных MySql.
        /// </summary>
        public MySqlConnection Connection
        {
            get
            {
                VerifyConnection();
                return connection;
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Закрывает и удаляет соединение к MySql.
        /// </summary>
        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Метод проверяет текущее соединение и в случае невалидности заменяет на новое. 
        /// То есть, если после проверки вызов Connection вернет соединие (или кинет исключение), позволяющие уверенно использовать его в обычном режиме.
        /// </summary>
        private void VerifyConnection()
        {
            debugLog.Print("VerifyConnection.");
            if (connection != null)
            {
                debugLog.Print("Call Ping.");
                if (connection.Ping())
                {
                    debugLog.Print("Ping is OK.");
                    return;
                }
                debugLog.Print("Ping is BAD, disposing");
                connection.Dispose();
                debugLog.Print("Disposing end");
                connection = null;
            }
            var mySqlConnection = DbUtils.OpenMySqlConnection(TimeSpan.FromSeconds(10), maxOpenRetry, log, mySqlInfo);
            if (mySqlConnection != null)
            {
                connection = mySqlConnection;
            }
            else
            {
                throw new MySqlConnectionControllerException("Не могу соединиться с MySql сервером");
            }
        }

        /// <summary>
        ///  Закрывает и удаляет соединение к MySql.
        /// </summary>
        void DisposeCore()
        {
            if (connection == null)
            {
                return;
            }
            try
            {
                connection.Dispose();
            }
            finally
            {
                connection = null;
            }
        }

        #region Закрытые поля

        readonly MySqlInfo mySqlInfo;
        readonly ILog log;
        readonly DebugLog debugLog;
        readonly int maxOpenRetry;
        MySqlConnection connection;


        #endregion

    }
}
