// Заменяет объекты SQL-DMO (COM, sqldmo.dll) входов сервера: список входов (syslogins), новый вход
// Windows (CREATE LOGIN ... FROM WINDOWS) и его удаление (DROP LOGIN).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace SQLDMO
{
    /// <summary>
    /// Входы сервера (коллекция SQL-DMO Logins, индексы с 1 или имя).
    /// </summary>
    public interface Logins : IEnumerable
    {
        int Count { get; }

        _Login this[object Index] { get; }

        /// <summary>
        /// Создает на сервере вход Windows <see cref="_Login.Name"/>.
        /// </summary>
        void Add(_Login Login);

        void Refresh(bool ReleaseMemberObjects = false);
    }

    /// <summary>
    /// Вход сервера (интерфейс SQL-DMO _Login).
    /// </summary>
    public interface _Login
    {
        string Name { get; set; }

        SQLDMO_LOGIN_TYPE Type { get; set; }

        void Remove();
    }

    /// <summary>
    /// Вход сервера (интерфейс SQL-DMO Login).
    /// </summary>
    [CoClass(typeof(LoginClass))]
    public interface Login : _Login
    {
    }

    internal sealed class LoginsCollection : NamedCollection<_Login>, Logins
    {
        private readonly SQLServerClass server;

        public LoginsCollection(SQLServerClass server)
        {
            this.server = server;
        }

        protected override IEnumerable<_Login> Load()
        {
            var logins = server.Query(null, "SELECT name, isntuser, isntgroup FROM master.dbo.syslogins ORDER BY name");
            for (var row = 1; row <= logins.Rows; row++)
            {
                var type = logins.GetColumnLong(row, 2) == 1 ? SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTUser
                    : logins.GetColumnLong(row, 3) == 1 ? SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTGroup : SQLDMO_LOGIN_TYPE.SQLDMOLogin_Standard;
                yield return new LoginClass { Remover = Remove, Name = logins.GetColumnString(row, 1), Type = type };
            }
        }

        protected override string NameOf(_Login item)
        {
            return item.Name;
        }

        public void Add(_Login Login)
        {
            if (Login.Type == SQLDMO_LOGIN_TYPE.SQLDMOLogin_Standard)
                throw new NotSupportedException("[SQL-DMO]Вход SQL Server без пароля не создается.");
            server.Execute(null, "CREATE LOGIN " + DatabaseClass.Quote(Login.Name) + " FROM WINDOWS");
            var added = Login as LoginClass;
            if (added != null)
                added.Remover = Remove;
        }

        protected override void Drop(string name)
        {
            server.Execute(null, "DROP LOGIN " + DatabaseClass.Quote(name));
        }
    }

    /// <summary>
    /// Реализация <see cref="Login"/>: новый (New SQLDMO.LoginClass) или прочитанный с сервера.
    /// </summary>
    public class LoginClass : CollectionMember, Login
    {
        public SQLDMO_LOGIN_TYPE Type { get; set; }
    }
}
