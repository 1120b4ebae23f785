/*
 * Describes one stored-procedure call for export: the destination table, the procedure to run, its
 * parameter names and whether it returns shared data. The constructor rejects an empty or null
 * table or procedure name, and a null parameter list.
 */
using System;
using System.Collections.Generic;

namespace GaldaTix.PdaExchange.Export
{
	[Serializable]
	public class StoredProcCallInfo
	{
		public StoredProcCallInfo(string tableName, string procName, IList<string> parameters, bool sharedData)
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
			SharedData = sharedData;
		}

		public string TableName { get; private set; }

		public string ProcName { get; private set; }

		public IList<string> Parameters { get; private set; }

		public bool SharedData { get; private set; }
	}
}
