/*
 * Reads from the database which tables an export covers, with each table's stored procedure,
 * shared-data flag and parameter names. It serves them as a collection split by whether a call
 * takes parameters. LoadFull and LoadRest are the only ways to build one, and both go through
 * Load. Afterwards the list is only enumerated, filtered or emptied by Clear.
 */
namespace GaldaTix.PdaExchange.Export
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Text;
    using GaldaTix.Utils.Db;
    using Properties;

    internal class StoredProcCallInfoCollection : ICollection, IEnumerable<StoredProcCallInfo>
    {
        /// <summary>
        /// Filled once by Load; WithParameters and WithOutParameters return new lists built from
        /// it.
        /// </summary>
        private readonly List<StoredProcCallInfo> callInfos;

        private StoredProcCallInfoCollection(List<StoredProcCallInfo> callInfos)
        {
            this.callInfos = callInfos;
        }

        /// <summary>
        /// Runs the full-export table query, widened by the two flags as GetFullExportSql
        /// describes.
        /// </summary>
        public static StoredProcCallInfoCollection LoadFull(SqlConnection cnn, bool canExportTovarGroups, bool canExportReports)
        {
            return new StoredProcCallInfoCollection(Load(cnn, false, canExportTovarGroups, canExportReports));
        }

        /// <summary>
        /// Uses the rest-export query; the flags play no part there, so both are passed false.
        /// </summary>
        public static StoredProcCallInfoCollection LoadRest(SqlConnection cnn)
        {
            return new StoredProcCallInfoCollection(Load(cnn, true, false, false));
        }

        /// <summary>
        /// Tables whose procedure has at least one parameter and whose data is not shared; a shared
        /// table goes to WithOutParameters even when it has parameters.
        /// </summary>
        public IEnumerable<StoredProcCallInfo> WithParameters()
        {
            return callInfos.FindAll(s => s.Parameters.Count != 0 && !s.SharedData);
        }

        /// <summary>
        /// Exact complement of WithParameters, so each table lands in exactly one of the two
        /// results.
        /// </summary>
        public IEnumerable<StoredProcCallInfo> WithOutParameters()
        {
            return callInfos.FindAll(s => s.Parameters.Count == 0 || s.SharedData);
        }

        public IEnumerable<StoredProcCallInfo> WithSpecialParameter()
        {
            return null;
        }

        public void Clear()
        {
            callInfos.Clear();
        }

        private static List<StoredProcCallInfo> Load(SqlConnection cnn, bool loadRest, bool canExportTovarGroups, bool canExportReports)
        {
            var tableInfos = new List<TableInfo>();
            string sql = loadRest ? RS.SelectRestExportTables : GetFullExportSql(canExportTovarGroups, canExportReports);
            using (var reader = cnn.ExecuteReader(sql))
            {
                while(reader.Read())
                {
                    // Table names are stored lower-cased; TableInfo throws if the name or
                    // procedure is empty.
                    tableInfos.Add(new TableInfo((int)reader["Код записи"],
                        ((string)reader["Наименование таблицы"]).ToLower(),
                        (string)reader["Хранимая процедура"], (bool)reader["Общая таблица"]));
                }
                reader.Close();
            }

            // Every table row is read and the first reader closed before these queries run,
            // because they reuse the same connection, and a connection without multiple active
            // result sets allows only one open reader.
            var result = new List<StoredProcCallInfo>();
            foreach (var tableInfo in tableInfos)
            {
                var paramNames = new List<string>();
                // One query per table, bound by its record id; a table with no parameter rows gets
                // an empty list.
                using (var reader = cnn.ExecuteReader(RS.SelectExportParams,
                    new SqlParameter("@idTable", tableInfo.Id)))
                {
                    while (reader.Read())
                        paramNames.Add((string)reader["Имя параметра"]);
                    reader.Close();
                }
                result.Add(new StoredProcCallInfo(tableInfo.TableName, tableInfo.StoreProc, 
                    paramNames.AsReadOnly(), tableInfo.SharedData));
            }
            return result;
        }

        private static string GetFullExportSql(bool canExportTovarGroups, bool canExportReports)
        {
            // The added OR clauses assume the base query text ends in a condition they can extend;
            // with both flags true, the group clause and then the report clause are appended in
            // that order.
            var sql = new StringBuilder(RS.SelectFullExportTables);
            if (canExportTovarGroups)
                sql.Append(" OR ([Тип таблицы] = 'Товарные группы')");
            if (canExportReports)
                sql.Append(" OR ([Тип таблицы] = 'Отчеты')");
            return sql.ToString();
        }

        #region ICollection Members

        void ICollection.CopyTo(Array array, int index)
        {
            ((ICollection)callInfos).CopyTo(array, index);
        }

        int ICollection.Count
        {
            get { return callInfos.Count; }
        }

        bool ICollection.IsSynchronized
        {
            get { return false; }
        }

        object ICollection.SyncRoot
        {
            get { return this; }
        }

        #endregion

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        #region IEnumerable<StoredProcCallInfo> Members

        /// <summary>
        /// Boxes the list's enumerator; calling Clear during enumeration makes the next MoveNext
        /// throw.
        /// </summary>
        public IEnumerator<StoredProcCallInfo> GetEnumerator()
        {
            return (IEnumerator<StoredProcCallInfo>)callInfos.GetEnumerator();
        }

        #endregion

        private sealed class TableInfo
        {
            /// <summary>
            /// Rejects a null or empty name or procedure with ArgumentNullException, the empty
            /// string included.
            /// </summary>
            public TableInfo(int id, string tableName, string storeProc, bool sharedData)
            {
                if (string.IsNullOrEmpty(tableName))
                    throw new ArgumentNullException("tableName");
                if (string.IsNullOrEmpty(storeProc))
                    throw new ArgumentNullException("storeProc");
                Id = id;
                TableName = tableName;
                StoreProc = storeProc;
                SharedData = sharedData;
            }

            public int Id { get; private set; }
            public string TableName { get; private set; }
            public string StoreProc { get; private set; }
            public bool SharedData { get; private set; }
        }
    }
}
