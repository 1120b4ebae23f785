// Заменяет объект SQL-DMO SQLServer2 (COM, sqldmo.dll, SQL Server 2000): то же, что SQLServer.
namespace SQLDMO
{
    /// <summary>
    /// Сервер SQL (интерфейс SQL-DMO SQLServer2).
    /// </summary>
    public interface SQLServer2 : SQLServer
    {
    }

    /// <summary>
    /// Реализация <see cref="SQLServer2"/>.
    /// </summary>
    public class SQLServer2Class : SQLServerClass, SQLServer2
    {
    }
}
