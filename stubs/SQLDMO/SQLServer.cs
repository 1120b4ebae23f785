// Заменяет объект SQL-DMO SQLServer (COM, sqldmo.dll) для работы под Mono: соединение с сервером
// и выполнение команд идут через System.Data.SqlClient.
using System;
using System.Data.SqlClient;

namespace SQLDMO
{
    /// <summary>
    /// Сервер SQL (интерфейс SQL-DMO SQLServer).
    /// </summary>
    public interface SQLServer
    {
        /// <summary>
        /// Вход с проверкой подлинности Windows (Integrated Security).
        /// </summary>
        bool LoginSecure { get; set; }

        /// <summary>
        /// Имя сервера, с которым установлено соединение.
        /// </summary>
        string Name { get; }

        void Connect(object ServerName, object Login, object Password);

        void ExecuteImmediate(string Command);

        void DisConnect();

        void Close();
    }

    /// <summary>
    /// Реализация <see cref="SQLServer"/>.
    /// </summary>
    public class SQLServerClass : SQLServer
    {
        private SqlConnection connection;

        public bool LoginSecure { get; set; }

        public string Name { get; private set; }

        public void Connect(object ServerName, object Login, object Password)
        {
            DisConnect();
            var builder = new SqlConnectionStringBuilder();
            builder.DataSource = Convert.ToString(ServerName);
            if (string.IsNullOrEmpty(builder.DataSource) || builder.DataSource == "(local)" || builder.DataSource == ".")
                builder.DataSource = Environment.MachineName;
            if (LoginSecure || string.IsNullOrEmpty(Convert.ToString(Login)))
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = Convert.ToString(Login);
                builder.Password = Convert.ToString(Password);
            }
            connection = new SqlConnection(builder.ConnectionString);
            connection.Open();
            Name = builder.DataSource;
        }

        public void ExecuteImmediate(string Command)
        {
            using (var command = Connection.CreateCommand())
            {
                command.CommandText = Command;
                command.CommandTimeout = 0;
                command.ExecuteNonQuery();
            }
        }

        public void DisConnect()
        {
            if (connection == null)
                return;
            connection.Dispose();
            connection = null;
        }

        public void Close()
        {
            DisConnect();
            Name = null;
        }

        /// <summary>
        /// Открытое соединение; без Connect - исключение, как у SQL-DMO.
        /// </summary>
        protected SqlConnection Connection
        {
            get
            {
                if (connection == null)
                    throw new InvalidOperationException("[SQL-DMO]Нет соединения с сервером.");
                return connection;
            }
        }
    }
}
