/*
 * Carries what is needed to derive one export table: the MySQL table name, the stored procedure
 * whose result schema defines the columns, the parameter names to bind, and whether the agent
 * column and index are added.
 */
using System;
using System.Collections.Generic;

namespace PdaExchangeUtils
{
    internal class TableInfo
    {
        /// <summary>
        /// Both names must be non-empty and parameters non-null; the sequence is stored as given,
        /// and each name in it must be one of those GetColumnsFromProcCall knows.
        /// </summary>
        public TableInfo(string tableName, string procName, IEnumerable<string> parameters, bool useIdAgent)
        {
            if (string.IsNullOrEmpty(tableName))
            {
                throw new ArgumentNullException("tableName");
            }

            if (string.IsNullOrEmpty(procName))
            {
                throw new ArgumentNullException("procName");
            }

            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }

            TableName = tableName;
            ProcName = procName;
            Parameters = parameters;
            UseIdAgent = useIdAgent;
        }

        public string TableName { get; private set; }
        public string ProcName { get; private set; }
        public IEnumerable<string> Parameters { get; private set; }
        public bool UseIdAgent { get; private set; }
    }
}
