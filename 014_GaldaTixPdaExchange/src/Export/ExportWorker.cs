/*
 * Copies data from SQL Server to up to two MySQL servers. DoWork builds a report date window and
 * loads the stored-procedure call list and the agents. It then runs the procedures on two pool
 * threads into in-memory tables: one thread fills shared tables, the other fills tables for each
 * agent. Next it visits the primary server and then the secondary. For each valid server it reads
 * the matching MySQL table schemas and rewrites every table with batched INSERT statements,
 * between setting and clearing a lock flag. Results pass between steps through instance fields, so
 * LoadCallInfo must precede LoadMsSqlData, and LoadMySqlSchema must precede UploadDataToMySql. A
 * failure on one server is logged and does not stop the other.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using System.Threading;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.PdaExchange.Properties;

namespace GaldaTix.PdaExchange.Export
{
	public sealed class ExportWorker : IWorker, IDisposable
	{
		#region Constants

		/// <summary>
		/// Fallback of 65536 bytes, used when the server's max_allowed_packet value cannot be
		/// parsed or parses to zero.
		/// </summary>
		private const int DefaultMaxAllowedPacket = 0x10000;
		/// <summary>
		/// Attempt count handed to Utils.RetryExecute; the upload delegate treats iteration
		/// MaxRetryUplodaMySql - 1 as the final attempt.
		/// </summary>
		private const int MaxRetryUplodaMySql = 5;

		#endregion


		#region Fields

		private readonly string msSqlConnectionString;

		private readonly bool isRestExport;
		private readonly bool canExportTovarGroups;
		private readonly bool canExportReports;
		private readonly int depthReports;

		private readonly ILog log;

		private readonly MySqlInfo primaryMySql;
		private readonly MySqlInfo secondaryMySql;

		/// <summary>
		/// Set by the DoWork loop to the server being processed; LoadMySqlSchema and
		/// UploadDataToMySql connect to it.
		/// </summary>
		private MySqlInfo currentMySql;

		private bool disposed;

		/// <summary>
		/// Refreshed from the server each time the upload opens a new connection;
		/// GenerateInsertByTable keeps each statement under a third of it.
		/// </summary>
		private long maxAllowedPacket;

		private ICollection<Agent> agents;

		/// <summary>
		/// Only tables that exist on the current server, in call-list order; this order is the
		/// upload order.
		/// </summary>
		private List<TableSchema> mySqlSchema;
		private StoredProcCallInfoCollection procCallInfos;

		/// <summary>
		/// Written by pool threads in LoadMsSqlData; on a load error each becomes an empty list
		/// rather than partial data.
		/// </summary>
		private List<LightDataTable> commonAgentData;
		private List<AgentData> perAgentData;

		private string startDate;
		private string endDate;

		#endregion


		#region Constructors

		public ExportWorker(string msSqlConnectionString, MySqlInfo primaryMySql, MySqlInfo secondaryMySql, ILog log,
							bool isRestExport, bool canExportTovarGroups, bool canExportReports, int depthReports)
		{
			if (string.IsNullOrEmpty(msSqlConnectionString))
			{
				throw new ArgumentNullException("msSqlConnectionString");
			}

			if (log == null)
			{
				throw new ArgumentNullException("log");
			}

			this.msSqlConnectionString = msSqlConnectionString;
			this.primaryMySql          = primaryMySql;
			this.secondaryMySql        = secondaryMySql;

			this.log = log;

			this.isRestExport        = isRestExport;
			this.canExportTovarGroups = canExportTovarGroups;
			this.canExportReports    = canExportReports;
			this.depthReports        = depthReports;
		}

		#endregion


		#region IWorker Members

		public void DoWork()
		{
			var currentDate = DateTime.Now;
			// With depthReports 7, the window runs from seven days before now up to now.
			startDate = Formater.ToString(currentDate - TimeSpan.FromDays(depthReports), DateTimeFormat.ISO, ".");
			endDate = Formater.ToString(currentDate, DateTimeFormat.ISO, ".");

			LoadCallInfo();
			LoadMsSqlData();

			// Both servers are always visited; success on the primary does not skip the secondary.
			for (int i = 0; i < 2; i++)
			{
				currentMySql = i == 0 ? primaryMySql : secondaryMySql;

				if (!currentMySql.IsValid)
				{
					log.WriteLine("Параметры соединения с {0} MySql сервером не правильные!",
								  i == 0 ? "основным" : "резервным");
					continue;
				}

				try
				{
					LoadMySqlSchema();
					UploadDataToMySql();
					log.WriteLine("Экспорт завершен успешно");
				}
				catch (Exception ex)
				{
					var message = new StringBuilder();
					message.AppendLine("Ошибка выгрузки базы на MySql сервер");
					if (i == 0)
					{
						message.AppendLine("Попытка выгрузки на второй сервер");
					}

					ServiceEventLog.Error(message.ToString(), ex);
					log.WriteException(ex, message.ToString());
				}
			}
		}

		#endregion

		#region Other methods

		public void Dispose()
		{
			DisposeCore();
			GC.SuppressFinalize(this);
		}

		~ExportWorker()
		{
			DisposeCore();
		}

		#endregion

		#region Private methods

		/// <summary>
		/// Builds mySqlSchema for currentMySql. If no connection can be opened, the list stays
		/// empty, so the upload that follows writes no tables.
		/// </summary>
		private void LoadMySqlSchema()
		{
			log.WriteLine("Загрузка схемы из MySql");
			mySqlSchema = new List<TableSchema>();

			using (var cnn = DbUtils.OpenMySqlConnection(DbUtils.MySqlConnectionOpenTimeout, 5, log, currentMySql))
			{
				if (cnn == null)
				{
					return;
				}

				try
				{
					var dbSchema = cnn.GetAllTablesSchema(false);

					foreach (var callInfo in procCallInfos)
					{
						// Tables named in the call list but absent on the server are logged and
						// left out, so their data is never uploaded.
						var schema = dbSchema[callInfo.TableName];
						if (schema != null)
						{
							mySqlSchema.Add(schema);
						}
						else
						{
							var message = string.Format("Таблица '{0}' не найдена на MySql сервере", callInfo.TableName);
							ServiceEventLog.Warrning(message);
							log.WriteLine(message);
						}
					}
				}
				finally
				{
					cnn.Close();
				}
			}
		}

		/// <summary>
		/// Reads the Value column (index 1) of the single row returned for max_allowed_packet.
		/// </summary>
		private void GetMySqlSysVars(MySqlConnection cnn)
		{
			using (var reader = cnn.ExecuteReader(CommandBehavior.SingleRow, "show variables like 'max_allowed_packet'"))
			{
				if (reader.Read())
				{
					maxAllowedPacket = SafeConvertToLong(reader[1], DefaultMaxAllowedPacket);
				}

				reader.Close();
			}

			log.WriteLine("maxAllowedPacket = {0}", maxAllowedPacket);
		}

		/// <summary>
		/// The value may arrive as a string or an ASCII byte array. Example: "4194304" gives
		/// 4194304, while "abc", "0" or an unhandled type gives defaultValue.
		/// </summary>
		private static long SafeConvertToLong(object value, long defaultValue)
		{
			long maxAllowedPacket = defaultValue;
			long tmpVal;

			switch (value.GetType().Name)
			{
				case "String":
					if (long.TryParse((string)value, out tmpVal))
					{
						maxAllowedPacket = tmpVal;
					}
					break;
				case "Byte[]":
					try
					{
						if (long.TryParse(Encoding.ASCII.GetString((byte[])value), out tmpVal))
						{
							maxAllowedPacket = tmpVal;
						}
					}
					catch
					{
						maxAllowedPacket = defaultValue;
					}
					break;
				default:
					Service.Log.WriteLine("SafeConvertToLong, default case, type name = {0}", value.GetType().FullName);
					break;
			}

			if (maxAllowedPacket == 0)
			{
				return defaultValue;
			}

			return maxAllowedPacket;
		}

		/// <summary>
		/// Uploads every schema table under the lock flag, then stamps the export date. The index
		/// is captured by the closure and survives between attempts, so a retry resumes at the
		/// table that failed. Tables already committed are not rewritten. A connection that is
		/// still open is reused on the next attempt.
		/// </summary>
		private void UploadDataToMySql()
		{
			MySqlConnection mySqlCnn = null;
			var index = 0;
			Exception exception = null;
			try
			{
				if (!Utils.RetryExecute(MaxRetryUplodaMySql,
				                        delegate(int iteration, LightDataTable data)
				                        	{
				                        		// ReSharper disable AccessToModifiedClosure
				                        		try
												{
													// A fresh connection re-reads the packet size and
													// sets the lock flag again before any table is
													// written.
													if (mySqlCnn == null)
													{
														mySqlCnn = DbUtils.OpenMySqlConnection(DbUtils.MySqlConnectionOpenTimeout, 5, log,
		                                     										   currentMySql);

														// Не смогли установить соединение с MySql
														if (mySqlCnn == null)
														{
															return false;
														}

														GetMySqlSysVars(mySqlCnn);
														LockMySql(mySqlCnn);
													}

													// ReSharper restore AccessToModifiedClosure

													for (; index < mySqlSchema.Count; index++)
													{
														UpdateMySqlTable(mySqlCnn, mySqlSchema[index]);
													}

													UpdateExportDate(mySqlCnn, DateTime.Now);
													UnlockMySql(mySqlCnn);
													return true;
												}
												catch (Exception ex)
												{
													exception = ex;
													// On the final attempt the lock flag is cleared on a
													// best-effort basis, so the server is not left
													// marked as busy; errors from this are ignored.
													if (iteration == MaxRetryUplodaMySql - 1 && mySqlCnn != null)
													{
														try
														{
															UnlockMySql(mySqlCnn);
														}
														catch
														{
														}
													}
													if (iteration != MaxRetryUplodaMySql - 1)
													{
														log.WriteException(ex, "Ошибка обновления таблицы {0}",
				                                   						   mySqlSchema[index].TableName);
													}
													// A connection that has dropped is discarded so that
													// the next attempt opens a new one.
													if (mySqlCnn.State != ConnectionState.Open)
													{
														DbUtils.SafeCloseConnection(mySqlCnn);
														mySqlCnn = null;
													}
													return false;
												}
				                        	}, null))
				{
					// Rethrows the last error the delegate recorded, so DoWork reports it for this
					// server.
					if (exception != null)
					{
						throw exception;
					}
				}

				log.WriteLine("Данные выгружены на MySql сервер");
			}
			finally
			{
				DbUtils.SafeCloseConnection(mySqlCnn);
			}
		}

		/// <summary>
		/// A table found among the shared data is rewritten as a whole. Otherwise each agent's rows
		/// are replaced by that agent's data. Table names match case-insensitively.
		/// </summary>
		private void UpdateMySqlTable(MySqlConnection cnn, TableSchema dstTableSchema)
		{
			var commonTableData =
				commonAgentData.Find(t => string.Compare(t.TableName, dstTableSchema.TableName, true) == 0);

			if (commonTableData != null)
			{
				ExportTable(cnn, commonTableData, dstTableSchema);
				return;
			}

			foreach (var agentData in perAgentData)
			{
				var data = agentData.Data.Find(
				    t => string.Compare(t.TableName, dstTableSchema.TableName, true) == 0);

				if (data == null)
				{
					log.WriteLine("Таблица '{0}' не найдена в данных агента", dstTableSchema.TableName);
					continue;
				}

				ExportTable(cnn, data, dstTableSchema, agentData.Agent);
			}
		}

		/// <summary>
		/// For an empty source, the agent's rows are deleted without a transaction. Otherwise the
		/// delete and all inserts run inside one transaction, so a failure rolls back to the old
		/// rows before rethrowing.
		/// </summary>
		private void ExportTable(MySqlConnection cnn, ILightDataTable srcTableData, TableSchema dstTableSchema,
								 Agent agent)
		{
			if (srcTableData.Rows.Count == 0)
			{
				log.WriteLine("'{0}' пустая у агента '{1}'", dstTableSchema.TableName, agent.Name);
				ClearTableForAgent(cnn, dstTableSchema.TableName, agent.Id);
				return;
			}

			using (var trans = cnn.BeginTransaction())
			{
				try
				{
					ClearTableForAgent(cnn, dstTableSchema.TableName, agent.Id);
					log.WriteLine("'{0}' очищена для агента '{1}'", dstTableSchema.TableName, agent.Name);

					foreach (var query in GenerateInsertByTable(srcTableData, dstTableSchema, true, agent.Id))
					{
						cnn.ExecuteNonQuery(query);
					}

					trans.Commit();
					log.WriteLine("'{0}' загружена для агента '{1}'", dstTableSchema.TableName, agent.Name);
				}
				catch
				{
					trans.Rollback();
					throw;
				}
			}
		}

		/// <summary>
		/// Same as the agent version, but the delete removes every row in the table.
		/// </summary>
		private void ExportTable(MySqlConnection cnn, ILightDataTable srcTableData, TableSchema dstTableSchema)
		{
			if (srcTableData.Rows.Count == 0)
			{
				log.WriteLine("'{0}' пустая", dstTableSchema.TableName);
				ClearTable(cnn, dstTableSchema.TableName);
				return;
			}

			using (var trans = cnn.BeginTransaction())
			{
				try
				{
					ClearTable(cnn, dstTableSchema.TableName);
					log.WriteLine("'{0}' очищена", dstTableSchema.TableName);

					foreach (var query in GenerateInsertByTable(srcTableData, dstTableSchema))
					{
						cnn.ExecuteNonQuery(query);
					}

					trans.Commit();
					log.WriteLine("'{0}' загружена", dstTableSchema.TableName);
				}
				catch
				{
					trans.Rollback();
					throw;
				}
			}
		}

		private static void ClearTable(MySqlConnection mySqlCnn, string tableName)
		{
			mySqlCnn.ExecuteNonQuery("DELETE FROM `{0}`", tableName);
		}

		/// <summary>
		/// Rows are owned by agents through the `Код агента` column, the same column
		/// GenerateInsertByTable fills with the agent id.
		/// </summary>
		private static void ClearTableForAgent(MySqlConnection mySqlCnn, string tableName, int idAgent)
		{
			mySqlCnn.ExecuteNonQuery("DELETE FROM `{0}` WHERE `Код агента`={1}", tableName, idAgent);
		}

		/// <summary>
		/// Builds the INSERT text. Source columns with no type-compatible MySQL column are dropped,
		/// and an optional agent-id column is appended. Rows are packed into multi-row statements.
		/// Example: with maxAllowedPacket 65536 the limit is 21845 characters, and a row that would
		/// reach it starts a new statement.
		/// </summary>
		private IEnumerable<string> GenerateInsertByTable(ILightDataTable srcTableData, TableSchema dstTableSchema,
		                                                  bool useAgentId = false, int agentId = -1)
		{
			var columnMaps =
				new List<int>(srcTableData.Columns.Count + (useAgentId ? 1 : 0));


			for (var i = 0; i < srcTableData.Columns.Count; i++)
			{
				// Unmatched columns are logged with both types and skipped, so their values are
				// not uploaded.
				if (!FindMySqlColumn(srcTableData.Columns[i], dstTableSchema))
				{
					using (var contextLog = log.BeginContext())
					{
						contextLog.WriteLine("Соответсвие колонок не найдено (значения для них не будут выгружены):");
						contextLog.WriteLine("MsSql column name : {0}", srcTableData.Columns[i].ColumnName);
						contextLog.WriteLine("MsSql data type   : {0}", srcTableData.Columns[i].DataType.Name);

						var dstColumnType = string.Empty;
						var dstField = dstTableSchema.Fields[srcTableData.Columns[i].ColumnName];
						if (dstField != null)
						{
							dstColumnType = dstField.DataTypeName;
						}

						contextLog.WriteLine("MySql column name : {0}",
						              dstField != null ? srcTableData.Columns[i].ColumnName.ToLower() : "Не найдено");
						contextLog.WriteLine("MySql data type   : {0}",
						              dstField != null ? dstColumnType : "Не найдено");
					}

					continue;
				}

				columnMaps.Add(i);
			}

			if (useAgentId)
			{
				// The sentinel -1 marks the extra `Код агента` column, which is filled with
				// agentId for every row.
				columnMaps.Add(-1);
			}

			// The target table name comes from the source table, lowercased; earlier lookups
			// matched it case-insensitively.
			var queryBase = string.Format("INSERT INTO `{0}` ", srcTableData.TableName.ToLower());

			var columnsStr = new StringBuilder();
			columnsStr.Append('(');
			for (var i = 0; i < columnMaps.Count; i++)
			{
				var columnName = columnMaps[i] == -1 ? "Код агента" : srcTableData.Columns[columnMaps[i]].ColumnName;
				columnsStr.AppendFormat("`{0}`", columnName);
				if (i != columnMaps.Count - 1)
				{
					columnsStr.Append(',');
				}
			}
			columnsStr.Append(')');

			log.WriteLine("Колонки: {0}", columnsStr.ToString());
			columnsStr.Append(" VALUES ");

			var columnsStrPart = columnsStr.ToString();

			var query = new StringBuilder();
			var hasValues = false;

			List<string> queryParts = new List<string>();

			var agentIdStr = ConvertToString(agentId);

			query.Append(queryBase).Append(columnsStrPart);

			for (var row = 0; row < srcTableData.Rows.Count; row++)
			{
				columnsStr = new StringBuilder();
				columnsStr.Append('(');

				for (var col = 0; col < columnMaps.Count; col++)
				{
					var value = columnMaps[col] == -1 ? agentIdStr : ConvertToString(srcTableData.Rows[row][columnMaps[col]]);

					columnsStr.Append(value);

					if (col != columnMaps.Count - 1)
					{
						columnsStr.Append(',');
					}
				}
				columnsStr.Append(')');

				// If the row still fits under the limit, it joins the current statement, with a
				// comma after any earlier row.
				if (query.Length + columnsStr.Length < maxAllowedPacket / 3)
				{
					if (hasValues)
					{
						query.Append(',');
					}

					hasValues = true;
				}
				else
				{
					// Otherwise the current statement is closed off and a new one begins with the
					// same header.
					queryParts.Add(query.ToString());
					query = new StringBuilder();

					query.Append(queryBase).Append(columnsStrPart);
				}

				query.Append(columnsStr.ToString());
			}

			queryParts.Add(query.ToString());

			return queryParts;
		}

		/// <summary>
		/// A column matches when the schema has a field of the same name whose type prefix suits
		/// the CLR type. Example: Int32 accepts "int(11)" or "tinyint", String needs "varchar", and
		/// Boolean needs exactly "tinyint". Unlisted types such as Int64 are logged and rejected.
		/// </summary>
		private bool FindMySqlColumn(LightDataColumn column, TableSchema schema)
		{
			var columnType = schema.Fields[column.ColumnName];
			if (columnType == null)
			{
				return false;
			}

			var dbTypeStr = columnType.DataTypeName;

			switch (column.DataType.Name)
			{
				case "Boolean":
					return string.Compare(dbTypeStr, "tinyint", true) == 0;
				case "Byte":
				case "Int16":
				case "Int32":
				case "SByte":
				case "UInt16":
				case "UInt32":
					return dbTypeStr.StartsWith("int", StringComparison.OrdinalIgnoreCase)
					       || dbTypeStr.StartsWith("tinyint", StringComparison.OrdinalIgnoreCase);
				case "String":
					return dbTypeStr.StartsWith("varchar", StringComparison.OrdinalIgnoreCase);
				case "DateTime":
					return dbTypeStr.StartsWith("date", StringComparison.OrdinalIgnoreCase);
				case "Decimal":
					return dbTypeStr.StartsWith("decimal", StringComparison.OrdinalIgnoreCase);
				case "Double":
					return dbTypeStr.StartsWith("double", StringComparison.OrdinalIgnoreCase);
				case "Single":
					return dbTypeStr.StartsWith("double", StringComparison.OrdinalIgnoreCase)
					       || dbTypeStr.StartsWith("float", StringComparison.OrdinalIgnoreCase);
			}

			log.WriteLine("Не известный тип '{0}' (MySql тип '{1}')", column.DataType.Name, dbTypeStr);
			return false;
		}

		/// <summary>
		/// Renders a value as a MySQL literal. Strings and DateTime values are quoted, and strings
		/// are escaped. DBNull becomes NULL, Boolean becomes true or false, and other types use
		/// ToString; for example, Int32 5 becomes 5.
		/// </summary>
		private static string ConvertToString(object value)
		{
			switch (value.GetType().Name)
			{
				case "String":
					return string.Format("'{0}'", PrepareString((string)value));
				case "Boolean":
					return (bool)value ? "true" : "false";
				case "Decimal":
					return Formater.ToString((decimal)value, false);
				case "Double":
					return Formater.ToString((double)value, false);
				case "Single":
					return Formater.ToString((float)value, false);
				case "DateTime":
					return string.Format("'{0}'", Formater.ToString((DateTime)value, DateTimeFormat.SqlDateTime, "-"));
				case "DBNull":
					return "NULL";
			}

			return value.ToString();
		}

		/// <summary>
		/// Backslash-escapes characters that are special inside a quoted MySQL literal, and also ?
		/// and @. Example: O'Neil becomes O\'Neil. When nothing needs escaping, the input string
		/// itself is returned.
		/// </summary>
		private static string PrepareString(string s)
		{
			var ret = new StringBuilder();

			var hasToEscape = false;
			for (var i = 0; i < s.Length; i++)
			{
				switch (s[i])
				{
					case '\0':
						ret.Append("\\0");
						hasToEscape = true;
						continue;
					case '\n':
						ret.Append("\\n");
						hasToEscape = true;
						continue;
					case '\r':
						ret.Append("\\r");
						hasToEscape = true;
						continue;
					case '\x1a':
						ret.Append("\\Z");
						hasToEscape = true;
						continue;
				}

				if (((s[i] == '?') || (s[i] == '@') || (s[i] == '\\') || (s[i] == '\'') || (s[i] == '"')))
				{
					ret.Append('\\');
					hasToEscape = true;
				}

				ret.Append(s[i]);
			}

			if (!hasToEscape)
			{
				return s;
			}

			return ret.ToString();
		}

		/// <summary>
		/// A rest export loads its own call list. A full export's list depends on the tovar-group
		/// and report flags. Agents are loaded either way.
		/// </summary>
		private void LoadCallInfo()
		{
			using (var cnn = new SqlConnection(msSqlConnectionString))
			{
				cnn.Open();

				try
				{
					procCallInfos =
						isRestExport
							? StoredProcCallInfoCollection.LoadRest(cnn)
							: StoredProcCallInfoCollection.LoadFull(cnn, canExportTovarGroups, canExportReports);

					agents = Agent.LoadAgents(cnn);
				}
				finally
				{
					DbUtils.SafeCloseConnection(cnn);
				}
			}
		}

		/// <summary>
		/// Calls from WithOutParameters are run once, and calls from WithParameters are run per
		/// agent. The two threads share a limiter of three connections. The limiter is disposed
		/// only after WaitAll sees both events, and each worker sets its event in finally.
		/// </summary>
		private void LoadMsSqlData()
		{
			var commonData = procCallInfos.WithOutParameters();
			var agentData = procCallInfos.WithParameters();

			var endWorkCommonEvent = new ManualResetEvent(false);
			var endWorkAgentsEvent = new ManualResetEvent(false);

			using (var connectionLimiter = new ConnectionLimiter(msSqlConnectionString, 3))
			{
				ThreadPool.QueueUserWorkItem(s => LoadCommonData(endWorkCommonEvent, connectionLimiter, commonData));
				ThreadPool.QueueUserWorkItem(s => LoadPerAgentData(endWorkAgentsEvent, connectionLimiter, agentData));
				WaitHandle.WaitAll(new WaitHandle[] { endWorkCommonEvent, endWorkAgentsEvent });
			}
		}

		/// <summary>
		/// Any failure clears the whole list, so no shared table is exported from partial results.
		/// The list is published and the event set in finally, so the waiter is always released.
		/// </summary>
		private void LoadCommonData(EventWaitHandle endWorkEvent, ConnectionLimiter connectionLimiter, IEnumerable<StoredProcCallInfo> commongCallInfos)
		{
			var lightData = new List<LightDataTable>();
			var cnn = connectionLimiter.AllocConnection();

			try
			{
				foreach (var info in commongCallInfos)
				{
					using (var cmd = cnn.CreateMsSqlCommand(info.ProcName))
					{
						cmd.CommandType = CommandType.StoredProcedure;

						// For shared data, the first parameter is given -1 in place of an agent
						// id.
						if (info.SharedData)
						{
							log.WriteLine("Shared data, table name: {0}, param name: {1}",
										  info.TableName, info.Parameters[0]);
							cmd.Parameters.AddWithValue(info.Parameters[0], -1);
						}

						using (var reader = cmd.ExecuteReader())
						{
							var data = LightDataTable.FromReader(reader);
							data.TableName = info.TableName;
							lightData.Add(data);
							reader.Close();
						}
					}
				}
			}
			catch (Exception ex)
			{
				log.WriteException(ex, "Ошибка при загрузке общих данных торговых агентов");
				lightData.Clear();
			}
			finally
			{
				connectionLimiter.FreeConnection(cnn);
                

				commonAgentData = lightData;
				endWorkEvent.Set();
			}
		}

		/// <summary>
		/// Agents are loaded one after another on this thread. An error outside LoadAgentData
		/// discards the data of every agent.
		/// </summary>
		private void LoadPerAgentData(EventWaitHandle endWorkEvent, ConnectionLimiter connectionLimiter, IEnumerable<StoredProcCallInfo> agentCallInfos)
		{
			var agentsData = new List<AgentData>();

			try
			{
				foreach (var agent in agents)
				{
					var data = LoadAgentData(connectionLimiter, agentCallInfos, agent);
					agentsData.Add(data);
				}
			}
			catch (Exception ex)
			{
				log.WriteException(ex, "Ошибка загрузки данных для торговых агентов");
				agentsData.Clear();
			}
			finally
			{
				perAgentData = agentsData;
				endWorkEvent.Set();
			}
		}

		/// <summary>
		/// Parameters are bound by case-insensitive name: either agent-id spelling, the window
		/// start or the window end. Unknown parameters are logged and left unbound. A failure is
		/// logged and the tables loaded so far are still returned, so missing tables show up later
		/// as not found in the agent's data.
		/// </summary>
		private AgentData LoadAgentData(ConnectionLimiter connectionLimiter, IEnumerable<StoredProcCallInfo> agentCallInfos, Agent agent)
		{
			var lightData = new List<LightDataTable>();

			var cnn = connectionLimiter.AllocConnection();

			try
			{
				foreach (var info in agentCallInfos)
				{
					using (var cmd = cnn.CreateMsSqlCommand(info.ProcName))
					{
						cmd.CommandType = CommandType.StoredProcedure;

						foreach (var param in info.Parameters)
						{
							if (string.Compare(param, "@Kod_agenta", true) == 0 || string.Compare(param, "@Код_агента", true) == 0)
							{
								cmd.Parameters.AddWithValue(param, agent.Id);
							}
							else if (string.Compare(param, "@nach_data", true) == 0)
							{
								cmd.Parameters.AddWithValue(param, startDate);
							}
							else if (string.Compare(param, "@kon_data", true) == 0)
							{
								cmd.Parameters.AddWithValue(param, endDate);
							}
							else
							{
								log.WriteLine(string.Format("Хранимая процедура '{0}', неизвестный параметр '{1}'", info.ProcName, param));
							}
						}

						using (var reader = cmd.ExecuteReader())
						{
							var data = LightDataTable.FromReader(reader);
							data.TableName = info.TableName;
							lightData.Add(data);
							reader.Close();
						}
					}
				}
			}
			catch (Exception ex)
			{
				var errorMessage = string.Format("Ошибка загрузки данных торгового агента '{0}'(Код: {1})", agent.Name, agent.Id);

				ServiceEventLog.Error(errorMessage, ex);
				log.WriteException(ex, errorMessage);
			}
			finally
			{
				connectionLimiter.FreeConnection(cnn);
			}

			return new AgentData(agent, lightData);
		}

		/// <summary>
		/// Sets the activity flag to 1 with the RS.LockUnlockMySqlDb statement. The flag name
		/// depends on whether this is a rest or full export; UnlockMySql writes 0 to the same flag.
		/// </summary>
		private void LockMySql(MySqlConnection cnn)
		{
			var paramName = isRestExport ? "Выгрузка остатков активна" : "Полная выгрузка активна";
			cnn.ExecuteNonQuery(RS.LockUnlockMySqlDb, paramName, 1);
		}

		private void UnlockMySql(MySqlConnection cnn)
		{
			var paramName = isRestExport ? "Выгрузка остатков активна" : "Полная выгрузка активна";
			cnn.ExecuteNonQuery(RS.LockUnlockMySqlDb, paramName, 0);
		}

		/// <summary>
		/// Records the export time under a name that also depends on the export kind.
		/// </summary>
		private void UpdateExportDate(MySqlConnection cnn, DateTime updateDate)
		{
			var paramName = isRestExport ? "Дата выгрузки остатков" : "Дата полной выгрузки";
			cnn.ExecuteNonQuery(RS.UpdateExportDateNoParam, paramName, Formater.ToString(updateDate, DateTimeFormat.German, "-"));
		}

		private sealed class AgentData
		{
			public AgentData(Agent agent, List<LightDataTable> data)
			{
				Agent = agent;
				Data = data;
			}

			public Agent Agent { get; private set; }

			public List<LightDataTable> Data { get; private set; }
		}

		/// <summary>
		/// The disposed flag makes repeated calls, including the finalizer's, do nothing. The
		/// method clears the loaded collections and disposes every in-memory table.
		/// </summary>
		private void DisposeCore()
		{
			if (disposed)
			{
				return;
			}

			disposed = true;

			if (agents != null) agents.Clear();

			if (procCallInfos != null) procCallInfos.Clear();
			if (mySqlSchema != null) mySqlSchema.Clear();

			SafeDisposeDataTableList(commonAgentData);

			if (perAgentData != null)
			{
				foreach (var data in perAgentData)
				{
					SafeDisposeDataTableList(data.Data);
				}
			}
		}

		/// <summary>
		/// A Dispose error is swallowed and ends disposal of the remaining tables, but the list is
		/// cleared regardless.
		/// </summary>
		private static void SafeDisposeDataTableList(ICollection<LightDataTable> tables)
		{
			if (tables == null)
			{
				return;
			}

			try
			{
				foreach (var table in tables)
				{
					table.Dispose();
				}
			}
			catch
			{
			} finally
			{
				tables.Clear();
			}
		}

		#endregion
	}
}
