// Заменяет объект SQL-DMO SQLServer (COM, sqldmo.dll) для работы под Mono: соединение с сервером
// и выполнение команд идут через System.Data.SqlClient, работа с базами, пользователями и файлами -
// T-SQL на сервере.
using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SQLDMO
{
    /// <summary>
    /// Сервер SQL (интерфейс SQL-DMO SQLServer).
    /// </summary>
    [CoClass(typeof(SQLServerClass))]
    public interface SQLServer
    {
        /// <summary>
        /// Вход с проверкой подлинности Windows (Integrated Security).
        /// </summary>
        bool LoginSecure { get; set; }

        /// <summary>
        /// Имя сервера: задается до Connect или Connect'ом.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Состояние службы SQL Server.
        /// </summary>
        SQLDMO_SVCSTATUS_TYPE Status { get; }

        Databases Databases { get; }

        Logins Logins { get; }

        /// <summary>
        /// Текущий вход - член роли sysadmin.
        /// </summary>
        bool Issysadmin { get; }

        /// <summary>
        /// Имя текущего входа на сервере.
        /// </summary>
        string TrueLogin { get; }

        void Connect(object ServerName = null, object Login = null, object Password = null);

        void ExecuteImmediate(string Command, SQLDMO_EXEC_TYPE ExecutionType = SQLDMO_EXEC_TYPE.SQLDMOExec_Default, object Length = null);

        QueryResults ExecuteWithResults(string Command, object Length = null);

        string AttachDB(string DBName, string DataFiles);

        string AttachDBWithSingleFile(string DBName, string DataFile);

        string DetachDB(string DBName, bool bCheck = false);

        void Start(bool StartMode, object Server = null, object Login = null, object Password = null);

        void Stop();

        void DisConnect();

        void Close();
    }

    /// <summary>
    /// Реализация <see cref="SQLServer"/>.
    /// </summary>
    public class SQLServerClass : SQLServer
    {
        private SqlConnection connection;
        private string name;
        private bool shutdownRequested;
        private DatabasesCollection databases;
        private LoginsCollection logins;

        public bool LoginSecure { get; set; }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public SQLDMO_SVCSTATUS_TYPE Status
        {
            get
            {
                if (connection != null && connection.State == ConnectionState.Open)
                    return SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Running;
                // Службы Windows здесь нет: сервер работает, если к нему можно подключиться.
                try
                {
                    var builder = CreateConnectionStringBuilder(name, null, null);
                    builder.ConnectTimeout = 5;
                    builder.Pooling = false;
                    using (var probe = new SqlConnection(builder.ConnectionString))
                        probe.Open();
                    return SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Running;
                }
                catch (Exception)
                {
                    return shutdownRequested ? SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Stopping : SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Stopped;
                }
            }
        }

        public Databases Databases
        {
            get { return databases ?? (databases = new DatabasesCollection(this)); }
        }

        public Logins Logins
        {
            get { return logins ?? (logins = new LoginsCollection(this)); }
        }

        public bool Issysadmin
        {
            get { return Convert.ToInt32(Scalar(null, "SELECT IS_SRVROLEMEMBER('sysadmin')")) == 1; }
        }

        public string TrueLogin
        {
            get { return Convert.ToString(Scalar(null, "SELECT SUSER_SNAME()")); }
        }

        public void Connect(object ServerName = null, object Login = null, object Password = null)
        {
            DisConnect();
            var serverName = ServerName == null || ServerName is Missing ? name : Convert.ToString(ServerName);
            var builder = CreateConnectionStringBuilder(serverName, Login, Password);
            connection = new SqlConnection(builder.ConnectionString);
            connection.Open();
            name = builder.DataSource;
            shutdownRequested = false;
        }

        public void ExecuteImmediate(string Command, SQLDMO_EXEC_TYPE ExecutionType = SQLDMO_EXEC_TYPE.SQLDMOExec_Default, object Length = null)
        {
            // ExecutionType and Length are ignored, so every command runs as a plain batch through
            // SqlClient, whereas SQL-DMO acts on ExecutionType. Length is also ignored in
            // ExecuteWithResults below.
            Execute(null, Command);
        }

        public QueryResults ExecuteWithResults(string Command, object Length = null)
        {
            return Query(null, Command);
        }

        public string AttachDB(string DBName, string DataFiles)
        {
            var files = Multistring.Parse(DataFiles);
            var parameters = new SqlParameter[files.Count + 1];
            var text = "EXEC sp_attach_db @dbname = @dbname";
            parameters[0] = new SqlParameter("@dbname", DBName);
            for (var i = 0; i < files.Count; i++)
            {
                text += string.Format(", @filename{0} = @filename{0}", i + 1);
                parameters[i + 1] = new SqlParameter("@filename" + (i + 1), files[i]);
            }
            Execute(null, text, parameters);
            databases = null;
            return string.Empty;
        }

        public string AttachDBWithSingleFile(string DBName, string DataFile)
        {
            Execute(null, "EXEC sp_attach_single_file_db @dbname = @dbname, @physname = @physname",
                new SqlParameter("@dbname", DBName), new SqlParameter("@physname", Multistring.Parse(DataFile)[0]));
            databases = null;
            return string.Empty;
        }

        public string DetachDB(string DBName, bool bCheck = false)
        {
            // bCheck - перед отключением обновить статистику, т.е. не пропускать проверки.
            Execute(null, "EXEC sp_detach_db @dbname = @dbname, @skipchecks = @skipchecks",
                new SqlParameter("@dbname", DBName), new SqlParameter("@skipchecks", bCheck ? "false" : "true"));
            databases = null;
            return string.Empty;
        }

        public void Start(bool StartMode, object Server = null, object Login = null, object Password = null)
        {
            // Диспетчера служб Windows здесь нет: запустить службу нельзя, можно только подключиться
            // к уже работающему серверу.
            if (Server != null && !(Server is Missing))
                name = Convert.ToString(Server);
            if (Status != SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Running)
                throw new InvalidOperationException("[SQL-DMO]Сервер " + name + " не отвечает, а запуск службы SQL Server здесь недоступен.");
            if (StartMode)
                Connect(name, Login, Password);
        }

        public void Stop()
        {
            // Stop sends T-SQL SHUTDOWN over the open connection, so it throws when Connect has
            // not been called, whereas SQL-DMO stops the Windows service. After this call, Status
            // reports Stopping rather than Stopped while its connection probe fails, until the
            // next Connect clears the flag.
            Execute(null, "SHUTDOWN");
            shutdownRequested = true;
            DisConnect();
        }

        public void DisConnect()
        {
            databases = null;
            logins = null;
            if (connection == null)
                return;
            connection.Dispose();
            connection = null;
        }

        public void Close()
        {
            DisConnect();
            name = null;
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

        internal void Execute(string database, string text, params SqlParameter[] parameters)
        {
            Run(database, text, parameters, command => command.ExecuteNonQuery());
        }

        internal object Scalar(string database, string text, params SqlParameter[] parameters)
        {
            return Run(database, text, parameters, command => command.ExecuteScalar());
        }

        internal QueryResults Query(string database, string text, params SqlParameter[] parameters)
        {
            return Run(database, text, parameters, command =>
            {
                var table = new DataTable();
                using (var reader = command.ExecuteReader())
                    table.Load(reader);
                return new QueryResultsClass(table);
            });
        }

        /// <summary>
        /// Выполняет команду в базе <paramref name="database"/> (null - текущая) и сообщает о
        /// процентах выполнения (сообщения STATS) через <paramref name="percent"/>.
        /// </summary>
        internal T Run<T>(string database, string text, SqlParameter[] parameters, Func<SqlCommand, T> action, Action<string, int> percent = null)
        {
            var current = Connection.Database;
            SqlInfoMessageEventHandler handler = null;
            if (percent != null)
            {
                handler = (sender, e) =>
                {
                    foreach (SqlError error in e.Errors)
                    {
                        var words = error.Message.Split(' ');
                        int value;
                        if (words.Length > 1 && words[1] == "percent" && int.TryParse(words[0], out value))
                            percent(error.Message, value);
                    }
                };
                Connection.InfoMessage += handler;
            }
            try
            {
                if (database != null && database != current)
                    Connection.ChangeDatabase(database);
                using (var command = Connection.CreateCommand())
                {
                    command.CommandText = text;
                    command.CommandTimeout = 0;
                    command.Parameters.AddRange(parameters);
                    return action(command);
                }
            }
            finally
            {
                if (handler != null)
                    Connection.InfoMessage -= handler;
                if (connection != null && connection.State == ConnectionState.Open && connection.Database != current)
                    connection.ChangeDatabase(current);
            }
        }

        private SqlConnectionStringBuilder CreateConnectionStringBuilder(string serverName, object login, object password)
        {
            var builder = new SqlConnectionStringBuilder();
            builder.DataSource = string.IsNullOrEmpty(serverName) || serverName == "(local)" || serverName == "." ? Environment.MachineName : serverName;
            if (LoginSecure || login == null || login is Missing || string.IsNullOrEmpty(Convert.ToString(login)))
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = Convert.ToString(login);
                builder.Password = password == null || password is Missing ? string.Empty : Convert.ToString(password);
            }
            return builder;
        }
    }
}
