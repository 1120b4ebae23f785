// Заменяет объекты SQL-DMO (COM, sqldmo.dll) базы данных: список баз сервера, база, ее параметры,
// пользователи и роли. Все читается и меняется T-SQL через соединение объекта SQLServer.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Runtime.InteropServices;

namespace SQLDMO
{
    /// <summary>
    /// Базы сервера (коллекция SQL-DMO Databases, индексы с 1 или имя).
    /// </summary>
    public interface Databases : IEnumerable
    {
        int Count { get; }

        _Database this[object Index] { get; }

        void Refresh(bool ReleaseMemberObjects = false);
    }

    /// <summary>
    /// База данных (интерфейс SQL-DMO _Database).
    /// </summary>
    public interface _Database
    {
        string Name { get; }

        /// <summary>
        /// Биты состояния базы (sysdatabases.status).
        /// </summary>
        SQLDMO_DBSTATUS_TYPE Status { get; }

        /// <summary>
        /// Папка первичного файла данных.
        /// </summary>
        string PrimaryFilePath { get; }

        string CreateDate { get; }

        string Owner { get; }

        /// <summary>
        /// Размер файлов базы, Мб.
        /// </summary>
        float Size { get; }

        /// <summary>
        /// Свободное место в файлах данных, Мб.
        /// </summary>
        float SpaceAvailableInMB { get; }

        Users Users { get; }

        DatabaseRoles DatabaseRoles { get; }

        DBOption DBOption { get; }

        void ExecuteImmediate(string Command, SQLDMO_EXEC_TYPE ExecutionType = SQLDMO_EXEC_TYPE.SQLDMOExec_Default, object Length = null);

        QueryResults ExecuteWithResults(string Command, object Length = null);
    }

    /// <summary>
    /// База данных (интерфейс SQL-DMO Database).
    /// </summary>
    public interface Database : _Database
    {
    }

    /// <summary>
    /// База данных (интерфейс SQL-DMO Database2, SQL Server 2000).
    /// </summary>
    public interface Database2 : Database
    {
    }

    /// <summary>
    /// Параметры базы (интерфейс SQL-DMO DBOption).
    /// </summary>
    public interface DBOption
    {
    }

    /// <summary>
    /// Параметры базы SQL Server 2000 (интерфейс SQL-DMO DBOption2): модель восстановления.
    /// </summary>
    public interface DBOption2 : DBOption
    {
        SQLDMO_RECOVERY_TYPE RecoveryModel { get; set; }
    }

    /// <summary>
    /// Пользователи базы (коллекция SQL-DMO Users).
    /// </summary>
    public interface Users : IEnumerable
    {
        int Count { get; }

        _User this[object Index] { get; }

        /// <summary>
        /// Создает в базе пользователя для входа <see cref="_User.Login"/>.
        /// </summary>
        void Add(_User User);
    }

    /// <summary>
    /// Пользователь базы (интерфейс SQL-DMO _User).
    /// </summary>
    public interface _User
    {
        string Name { get; set; }

        /// <summary>
        /// Вход сервера пользователя; пусто - пользователь без входа.
        /// </summary>
        string Login { get; set; }

        void Remove();
    }

    /// <summary>
    /// Пользователь базы (интерфейс SQL-DMO User).
    /// </summary>
    [CoClass(typeof(UserClass))]
    public interface User : _User
    {
    }

    /// <summary>
    /// Роли базы (коллекция SQL-DMO DatabaseRoles).
    /// </summary>
    public interface DatabaseRoles
    {
        DatabaseRole this[object Index] { get; }
    }

    /// <summary>
    /// Роль базы (интерфейс SQL-DMO DatabaseRole).
    /// </summary>
    public interface DatabaseRole
    {
        string Name { get; }

        void AddMember(string UserName);
    }

    /// <summary>
    /// Коллекция объектов по именам, читаемым с сервера при первом обращении и после Refresh.
    /// </summary>
    public abstract class NamedCollection<T> : IEnumerable where T : class
    {
        private List<T> items;

        protected abstract IEnumerable<T> Load();

        protected abstract string NameOf(T item);

        /// <summary>
        /// Удаляет объект с сервера и перечитывает коллекцию.
        /// </summary>
        internal void Remove(string name)
        {
            Drop(name);
            Refresh();
        }

        protected virtual void Drop(string name)
        {
            throw new NotSupportedException("[SQL-DMO]Объект " + name + " так не удаляется.");
        }

        public int Count
        {
            get { return Items.Count; }
        }

        public T this[object Index]
        {
            get
            {
                if (Index is string)
                {
                    Predicate<T> named = x => string.Equals(NameOf(x), (string)Index, StringComparison.OrdinalIgnoreCase);
                    var item = Items.Find(named);
                    // объект, созданный на сервере после чтения коллекции (восстановленная база), находится после перечитывания
                    if (item == null)
                    {
                        Refresh();
                        item = Items.Find(named);
                    }
                    if (item == null)
                        throw new ArgumentException("[SQL-DMO]Объект '" + Index + "' не найден в коллекции.");
                    return item;
                }
                var i = Convert.ToInt32(Index);
                if (i < 1 || i > Items.Count)
                    throw new ArgumentOutOfRangeException("Index", Index, "[SQL-DMO]Индекс вне коллекции.");
                return Items[i - 1];
            }
        }

        public void Refresh(bool ReleaseMemberObjects = false)
        {
            items = null;
        }

        public IEnumerator GetEnumerator()
        {
            return Items.GetEnumerator();
        }

        private List<T> Items
        {
            get { return items ?? (items = new List<T>(Load())); }
        }
    }

    /// <summary>
    /// Элемент коллекции: новый (New) или прочитанный с сервера; удаляется через свою коллекцию.
    /// </summary>
    public abstract class CollectionMember
    {
        public string Name { get; set; }

        internal Action<string> Remover { get; set; }

        public void Remove()
        {
            if (Remover == null)
                throw new InvalidOperationException("[SQL-DMO]Объект " + Name + " не добавлен на сервер.");
            Remover(Name);
        }
    }

    internal sealed class DatabasesCollection : NamedCollection<_Database>, Databases
    {
        private readonly SQLServerClass server;

        public DatabasesCollection(SQLServerClass server)
        {
            this.server = server;
        }

        protected override IEnumerable<_Database> Load()
        {
            var names = server.Query(null, "SELECT name FROM master.dbo.sysdatabases ORDER BY dbid");
            for (var row = 1; row <= names.Rows; row++)
                yield return new DatabaseClass(server, names.GetColumnString(row, 1));
        }

        protected override string NameOf(_Database item)
        {
            return item.Name;
        }
    }

    /// <summary>
    /// Реализация <see cref="Database2"/>.
    /// </summary>
    public class DatabaseClass : Database2, DBOption2
    {
        private readonly SQLServerClass server;
        private readonly UsersCollection users;

        internal DatabaseClass(SQLServerClass server, string name)
        {
            this.server = server;
            Name = name;
            users = new UsersCollection(this);
        }

        public string Name { get; private set; }

        public SQLDMO_DBSTATUS_TYPE Status
        {
            // Состояние DMO - только биты состояния из sysdatabases.status (загрузка 32, восстановление 64|128,
            // подозрительная 256, вне сети 512, аварийный режим 32768); у обычной базы 0.
            get { return (SQLDMO_DBSTATUS_TYPE)(Convert.ToInt32(Scalar("status")) & (32 | 64 | 128 | 256 | 512 | 32768)); }
        }

        public string PrimaryFilePath
        {
            get
            {
                var file = Convert.ToString(server.Scalar(Name, "SELECT filename FROM sysfiles WHERE fileid = 1")).Trim();
                return file.Substring(0, Math.Max(0, file.LastIndexOfAny(new[] { '\\', '/' })));
            }
        }

        public string CreateDate
        {
            get { return Convert.ToString(Scalar("crdate")); }
        }

        public string Owner
        {
            get { return Convert.ToString(Scalar("SUSER_SNAME(sid)")); }
        }

        public float Size
        {
            get { return Convert.ToSingle(server.Scalar(Name, "SELECT SUM(size) FROM sysfiles")) * 8 / 1024; }
        }

        public float SpaceAvailableInMB
        {
            get
            {
                // Файлы данных - без бита журнала 0x40 в sysfiles.status.
                return Convert.ToSingle(server.Scalar(Name,
                    "SELECT SUM(size - FILEPROPERTY(name, 'SpaceUsed')) FROM sysfiles WHERE (status & 64) = 0")) * 8 / 1024;
            }
        }

        public Users Users
        {
            get { return users; }
        }

        public DatabaseRoles DatabaseRoles
        {
            get { return new DatabaseRolesClass(this); }
        }

        public DBOption DBOption
        {
            get { return this; }
        }

        public SQLDMO_RECOVERY_TYPE RecoveryModel
        {
            get
            {
                var model = Convert.ToString(server.Scalar(null, "SELECT DATABASEPROPERTYEX(@name, 'Recovery')", new SqlParameter("@name", Name)));
                return model == "FULL" ? SQLDMO_RECOVERY_TYPE.SQLDMORecovery_Full
                    : model == "BULK_LOGGED" ? SQLDMO_RECOVERY_TYPE.SQLDMORecovery_BulkLogged
                    : model == "SIMPLE" ? SQLDMO_RECOVERY_TYPE.SQLDMORecovery_Simple : SQLDMO_RECOVERY_TYPE.SQLDMORecovery_Unknown;
            }
            set
            {
                var model = value == SQLDMO_RECOVERY_TYPE.SQLDMORecovery_Full ? "FULL"
                    : value == SQLDMO_RECOVERY_TYPE.SQLDMORecovery_BulkLogged ? "BULK_LOGGED" : "SIMPLE";
                server.Execute(null, "ALTER DATABASE " + Quote(Name) + " SET RECOVERY " + model);
            }
        }

        /// <summary>
        /// ExecutionType and Length are ignored in this stub, and the command always runs once as
        /// given, unlike SQL-DMO, where ExecutionType options such as SQLDMOExec_NoExec or
        /// SQLDMOExec_ContinueOnError change how the batch runs.
        /// </summary>
        public void ExecuteImmediate(string Command, SQLDMO_EXEC_TYPE ExecutionType = SQLDMO_EXEC_TYPE.SQLDMOExec_Default, object Length = null)
        {
            server.Execute(Name, Command);
        }

        public QueryResults ExecuteWithResults(string Command, object Length = null)
        {
            return server.Query(Name, Command);
        }

        internal SQLServerClass Server
        {
            get { return server; }
        }

        internal static string Quote(string name)
        {
            return "[" + name.Replace("]", "]]") + "]";
        }

        private object Scalar(string column)
        {
            return server.Scalar(null, "SELECT " + column + " FROM master.dbo.sysdatabases WHERE name = @name", new SqlParameter("@name", Name));
        }

        private sealed class DatabaseRolesClass : DatabaseRoles
        {
            private readonly DatabaseClass database;

            public DatabaseRolesClass(DatabaseClass database)
            {
                this.database = database;
            }

            /// <summary>
            /// Roles are found only by name in this stub, and an ordinal index is turned into a
            /// name string, unlike SQL-DMO collections, which also accept a position.
            /// </summary>
            public DatabaseRole this[object Index]
            {
                get
                {
                    var name = Convert.ToString(database.server.Scalar(database.Name, "SELECT name FROM sysusers WHERE issqlrole = 1 AND name = @name",
                        new SqlParameter("@name", Convert.ToString(Index))));
                    if (string.IsNullOrEmpty(name))
                        throw new ArgumentException("[SQL-DMO]Роль '" + Index + "' не найдена в базе " + database.Name + ".");
                    return new DatabaseRoleClass(database, name);
                }
            }
        }

        private sealed class DatabaseRoleClass : DatabaseRole
        {
            private readonly DatabaseClass database;

            public DatabaseRoleClass(DatabaseClass database, string name)
            {
                this.database = database;
                Name = name;
            }

            public string Name { get; private set; }

            public void AddMember(string UserName)
            {
                database.server.Execute(database.Name, "EXEC sp_addrolemember @rolename = @rolename, @membername = @membername",
                    new SqlParameter("@rolename", Name), new SqlParameter("@membername", UserName));
            }
        }
    }

    internal sealed class UsersCollection : NamedCollection<_User>, Users
    {
        private readonly DatabaseClass database;

        public UsersCollection(DatabaseClass database)
        {
            this.database = database;
        }

        protected override IEnumerable<_User> Load()
        {
            var users = database.Server.Query(database.Name,
                "SELECT name, ISNULL(SUSER_SNAME(sid), '') FROM sysusers WHERE issqlrole = 0 AND isapprole = 0 ORDER BY uid");
            for (var row = 1; row <= users.Rows; row++)
                yield return new UserClass { Remover = Remove, Name = users.GetColumnString(row, 1), Login = users.GetColumnString(row, 2) };
        }

        protected override string NameOf(_User item)
        {
            return item.Name;
        }

        public void Add(_User User)
        {
            var name = string.IsNullOrEmpty(User.Name) ? User.Login : User.Name;
            database.Server.Execute(database.Name, "CREATE USER " + DatabaseClass.Quote(name) + " FOR LOGIN " + DatabaseClass.Quote(User.Login));
            User.Name = name;
            var added = User as UserClass;
            if (added != null)
                added.Remover = Remove;
            Refresh();
        }

        protected override void Drop(string name)
        {
            database.Server.Execute(database.Name, "DROP USER " + DatabaseClass.Quote(name));
        }
    }

    /// <summary>
    /// Реализация <see cref="User"/>: новый (New SQLDMO.User) или прочитанный из базы.
    /// </summary>
    public class UserClass : CollectionMember, User
    {
        public string Login { get; set; }
    }
}
