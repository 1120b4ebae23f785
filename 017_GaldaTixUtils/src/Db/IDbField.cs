using System;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Описание поля таблицы (из схемы результата запроса).
    /// </summary>
    public interface IDbField
    {
        string ColumnName { get; }

        int ColumnOrdinal { get; }

        int ColumnSize { get; }

        int NumericPrecision { get; }

        int NumericScale { get; }

        bool IsUnique { get; }

        bool IsKey { get; }

        string BaseTableName { get; }

        Type DataType { get; }

        bool AllowDBNull { get; }

        int ProviderType { get; }

        /// <summary>
        /// Имя типа поля на сервере (для MySQL без размера: int, tinyint, varchar ...).
        /// </summary>
        string DataTypeName { get; }
    }
}
