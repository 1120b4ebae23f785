/*
 * Holds table schemas: TableSchema pairs a table name with its fields wrapped in a
 * DbFieldCollection, and TableSchemaCollection keys schemas by name ignoring case. Adding a schema
 * whose name differs from an existing one only in case replaces the earlier one, and lookups
 * return null instead of throwing.
 */
using System.Collections.Generic;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Схема таблицы: имя и поля.
    /// </summary>
    public sealed class TableSchema
    {
        internal TableSchema(string tableName, IList<IDbField> fields)
        {
            TableName = tableName;
            Fields = new DbFieldCollection(fields);
        }

        public string TableName { get; private set; }

        public DbFieldCollection Fields { get; private set; }
    }

    /// <summary>
    /// Схемы таблиц базы по имени (без учета регистра); для неизвестного имени - null.
    /// </summary>
    public sealed class TableSchemaCollection : IEnumerable<TableSchema>
    {
        private readonly Dictionary<string, TableSchema> tables =
            new Dictionary<string, TableSchema>(System.StringComparer.OrdinalIgnoreCase);

        internal void Add(TableSchema schema)
        {
            // Indexer assignment instead of Dictionary.Add: adding "Orders" after "ORDERS"
            // overwrites the first schema rather than throwing on the duplicate key.
            tables[schema.TableName] = schema;
        }

        public int Count
        {
            get { return tables.Count; }
        }

        public TableSchema this[string tableName]
        {
            get
            {
                TableSchema schema;
                // A null name is looked up as an empty string, because Dictionary throws on a null
                // key. A missing name gives null.
                return tables.TryGetValue(tableName ?? string.Empty, out schema) ? schema : null;
            }
        }

        public IEnumerator<TableSchema> GetEnumerator()
        {
            return tables.Values.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
