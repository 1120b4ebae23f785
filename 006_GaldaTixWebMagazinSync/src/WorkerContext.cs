using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Logging;
using System.Data.SqlClient;

namespace GaldaTix.WebMagazinSync
{
    /// <summary>
    /// Контекст работы Worker-а.
    /// </summary>
    public sealed class WorkerContext
    {
        private readonly ILog logCtx;
        private readonly string marketBaseName;
        private readonly SqlConnection marketConnection;
        private readonly MySqlConnection mySqlConnection;
        private readonly WebMagazin webMagazin;

        /// <summary>
        /// Создает новый контекст работы.
        /// </summary>
        /// <param name="logCtx">Контекст лога.</param>
        /// <param name="marketBaseName">Название базы "Маркета".</param>
        /// <param name="marketConnection">SQL соединение базы "Маркета".</param>
        /// <param name="mySqlConnection">MySql соединение базы Веб магазина.</param>
        /// <param name="webMagazin">Настройки конфигурации выбранного в настоящее время веб магазина.</param>
        public WorkerContext(ILog logCtx, string marketBaseName, SqlConnection marketConnection,
                                    MySqlConnection mySqlConnection, WebMagazin webMagazin)
        {
            this.logCtx = logCtx;
            this.marketBaseName = marketBaseName;
            this.marketConnection = marketConnection;
            this.mySqlConnection = mySqlConnection;
            this.webMagazin = webMagazin;
        }
        
        /// <summary>
        /// Конфигурации выбранного в настоящее время веб магазина.
        /// </summary>
        public WebMagazin WebMagazin
        {
            get { return webMagazin; }
        }

        /// <summary>
        /// MySql соединение базы Веб магазина.
        /// </summary>
        public MySqlConnection MySqlConnection
        {
            get { return mySqlConnection; }
        }

        /// <summary>
        /// SQL соединение базы "Маркета".
        /// </summary>
        public SqlConnection MarketConnection
        {
            get { return marketConnection; }
        }

        /// <summary>
        /// Название базы "Маркета".
        /// </summary>
        public string MarketBaseName
        {
            get { return marketBaseName; }
        }

        /// <summary>
        /// Контекст лога.
        /// </summary>
        public ILog LogCtx
        {
            get { return logCtx; }
        }
    }
}
