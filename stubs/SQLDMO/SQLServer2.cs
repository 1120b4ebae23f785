// Заменяет объект SQL-DMO SQLServer2 (COM, sqldmo.dll, SQL Server 2000): то же, что SQLServer, и
// сведения об отключенной базе по ее первичному файлу.
using System.Data.SqlClient;
using System.Runtime.InteropServices;

namespace SQLDMO
{
    /// <summary>
    /// Сервер SQL (интерфейс SQL-DMO SQLServer2).
    /// </summary>
    [CoClass(typeof(SQLServer2Class))]
    public interface SQLServer2 : SQLServer
    {
        /// <summary>
        /// Свойства отключенной базы по ее первичному файлу данных (DBCC CHECKPRIMARYFILE, режим 2):
        /// строки "свойство - значение", первая - имя базы.
        /// </summary>
        QueryResults DetachedDBInfo(string MDFName);
    }

    /// <summary>
    /// Реализация <see cref="SQLServer2"/>.
    /// </summary>
    public class SQLServer2Class : SQLServerClass, SQLServer2
    {
        public QueryResults DetachedDBInfo(string MDFName)
        {
            return Query(null, "DBCC CHECKPRIMARYFILE (@file, 2)", new SqlParameter("@file", MDFName));
        }
    }
}
