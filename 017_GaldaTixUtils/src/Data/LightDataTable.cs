/*
 * Holds a result set fully in memory as a list of columns and rows of raw values. FromReader
 * captures the column names and types, then reads every row of the reader's current result into
 * value arrays, each wrapped in a LightDataRow tied to its table. LightDataColumnCollection gives
 * positional access and a case-insensitive name-to-index lookup for those columns.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace GaldaTix.Utils.Data
{
    /// <summary>
    /// Таблица данных в памяти: колонки и строки значений.
    /// </summary>
    public interface ILightDataTable
    {
        string TableName { get; }

        LightDataColumnCollection Columns { get; }

        IList<LightDataRow> Rows { get; }
    }

    /// <summary>
    /// Колонка <see cref="LightDataTable"/>.
    /// </summary>
    public sealed class LightDataColumn
    {
        public LightDataColumn(string columnName, Type dataType)
        {
            ColumnName = columnName;
            DataType = dataType;
        }

        public string ColumnName { get; private set; }

        public Type DataType { get; private set; }
    }

    /// <summary>
    /// Колонки <see cref="LightDataTable"/>.
    /// </summary>
    public sealed class LightDataColumnCollection : IEnumerable<LightDataColumn>
    {
        private readonly List<LightDataColumn> columns;

        /// <summary>
        /// Filled once in the constructor; for duplicate names the first column's index is kept.
        /// </summary>
        private readonly Dictionary<string, int> nameToIndex = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        internal LightDataColumnCollection(List<LightDataColumn> columns)
        {
            // The list is kept by reference; FromReader creates it fresh, so no other code holds
            // it.
            this.columns = columns;
            for (var i = 0; i < columns.Count; i++)
            {
                if (!nameToIndex.ContainsKey(columns[i].ColumnName))
                    nameToIndex.Add(columns[i].ColumnName, i);
            }
        }

        public int Count
        {
            get { return columns.Count; }
        }

        public LightDataColumn this[int index]
        {
            get { return columns[index]; }
        }

        /// <summary>
        /// Номер колонки по имени без учета регистра; -1, если колонки нет.
        /// </summary>
        public int IndexOf(string name)
        {
            int index;
            // A null name is looked up as an empty name, avoiding the exception Dictionary throws
            // for a null key.
            return nameToIndex.TryGetValue(name ?? string.Empty, out index) ? index : -1;
        }

        public IEnumerator<LightDataColumn> GetEnumerator()
        {
            return columns.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>
    /// Таблица, целиком прочитанная из <see cref="IDataReader"/>.
    /// </summary>
    public sealed class LightDataTable : ILightDataTable, IDisposable
    {
        private List<LightDataRow> rows = new List<LightDataRow>();

        private LightDataTable(List<LightDataColumn> columns)
        {
            Columns = new LightDataColumnCollection(columns);
        }

        public string TableName { get; set; }

        public LightDataColumnCollection Columns { get; private set; }

        /// <summary>
        /// The live list is returned, so changes made through Rows change the table.
        /// </summary>
        public IList<LightDataRow> Rows
        {
            get { return rows; }
        }

        /// <summary>
        /// Читает текущий результат <paramref name="reader"/> до конца.
        /// </summary>
        public static LightDataTable FromReader(IDataReader reader)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");

            var columns = new List<LightDataColumn>(reader.FieldCount);
            for (var i = 0; i < reader.FieldCount; i++)
                columns.Add(new LightDataColumn(reader.GetName(i), reader.GetFieldType(i)));

            var table = new LightDataTable(columns);
            // Only the current result is read; the reader is neither moved to its next result nor
            // closed.
            while (reader.Read())
            {
                // A new array per row is needed because GetValues fills the array in place;
                // database nulls stay as DBNull.Value.
                var values = new object[reader.FieldCount];
                reader.GetValues(values);
                table.rows.Add(new LightDataRow(table, values));
            }
            return table;
        }

        public void Dispose()
        {
            // Dispose only empties the rows; the columns and the table name stay readable.
            rows.Clear();
        }
    }
}
