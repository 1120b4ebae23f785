/*
 * Runs data exchange between the market database and files or TMS Veeroute. Export reads an export
 * schema, can first run a price recalculation, derives the target path from the template path and
 * dispatches on the schema type. Import reads an import schema and either hands off to the
 * Veeroute or web-service helpers or loads a delimited text file into temporary tables keyed by
 * spid. The document and route exports share one pattern: open a named service connection, call a
 * stored procedure that fills a temporary table and returns its name through an output parameter,
 * check the row count, then write the output. A local state string records the current step so
 * each method's catch can log where it stopped, and each method closes the connection it opened in
 * its finally block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Text;
using GaldaTix.MarketService;
using GaldaTix.Utils;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Excel;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.MarketExchange;
using DataUtils = GaldaTix.Utils.Data.DataUtils;
using Workbook = GaldaTix.Utils.Excel.Workbook;
using Worksheet = GaldaTix.Utils.Excel.Worksheet;

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Экспорт - импорт данных в маркет
    /// </summary>
    public class MarketExchangeUtils
    {
        #region Экспорт
        /// <summary>
        /// Extensions that ExportFile matches against the lowercased template extension; .txt is
        /// also the fallback when the schema has no template path.
        /// </summary>
        private const string ExtTxt = ".txt";
        private const string ExtCsv = ".csv";
        private const string ExtXls = ".xls";
        private const string ExtXlsx = ".xlsx";
        private const string ExtXml = ".xml";

        /// <summary>
        /// Shared by every export and import method; the parameterless constructor builds one over
        /// Log.Null, the other takes the caller's log.
        /// </summary>
        private readonly DebugLog _debugLog;

        /// <summary>
        /// Creates an instance that skips the old TMS response cleanup done by the other
        /// constructor.
        /// </summary>
        public MarketExchangeUtils()
        {
            _debugLog = new DebugLog("MarketExchangeJob[noJob]", Log.Null);
        }
        /// <summary>
        /// Uses the given log and, before any exchange runs, deletes TMS response files matching
        /// '*Respon*_*.xml' whose last write is more than 180 days old. A failure there is only
        /// logged, so construction still succeeds.
        /// </summary>
        public MarketExchangeUtils(DebugLog debugLog)
        {
            _debugLog = debugLog;
            try
            {
                var directory = TmsVeerouteExchangeUtils.GetResponseSaveDirPath();
                debugLog.Print("Удаление старых отчетов TMS (-180дней) test4. dir='{0}'",directory);
                // RemoveOldFiles returns 0 without touching anything when the directory does not
                // exist.
                RemoveOldFiles(directory, 180, "*Respon*_*.xml");
            }
            catch (Exception ex)
            {
                debugLog.Print("Ошибка удаления старых отчетов TMS");
                debugLog.PrintException(ex);
            }
        }

        /// <summary>
        /// Passed to Formater.ToString for decimal columns in text exports; read as a .NET custom
        /// format it keeps at least one integer digit and at most two fractional digits, dropping
        /// trailing zeros, so 3.10 gives 3.1.
        /// </summary>
        private const string FloatFormat = "0.##";

        /// <summary>
        /// Entry point for one export schema: runs the optional price recalculation, derives
        /// filePath and extension from TemplateFilePath, then dispatches on ExportSchemaType.
        /// Failures in these steps are logged and end the method instead of being thrown to the
        /// caller.
        /// </summary>
        public void Export(string baseName, MarketExchangeSchema exchangeSchema, MarketExportSchema exportSchema)
        {
            _debugLog.Print("Execute, Export '{1}' - Начало (версия модуля экспорта - {0})",
                          Assembly.GetExecutingAssembly().GetName().Version, exportSchema.Name);
			
			#region Предварительный расчет
		    // Recalculation runs only when ActionType is 1 and ActionItemId is set; ActionItemId
		    // is passed to the procedure as the report code.
		    if (exportSchema.ActionType == 1 && exportSchema.ActionItemId != null)
		    {
		        // Every export builds the same name argument: the schema name with spaces removed,
		        // appended to 'MarketManager_MarketExchange_', so 'Price List' gives
		        // 'MarketManager_MarketExchange_PriceList'.
		        SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
		            baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), true);
		        _debugLog.Print("Execute, Export '{0}' - Предварительный расчет [Пересчет прайса : {1}]",
                          exportSchema.Name, exportSchema.ActionItemId);
		        try
		        {
		            sqlCnn.Open();

		            var message = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) { Direction = ParameterDirection.Output };

		            // A negative result from the procedure is only logged and the export still
		            // goes on; an exception instead returns from Export before any file is
		            // written.
		            if (sqlCnn.ExecuteNonQuerySp(
						"Прайсы_Пересчет_по_отчету",
                        new SqlParameter("@Код_отчета", SqlDbType.Int) { Value = exportSchema.ActionItemId },
						new SqlParameter("@Код_Пользователя", SqlDbType.Int) { Value = exchangeSchema.MarketUserId },
                        message
                    ) < 0)
		            {
                        _debugLog.Print("Execute, Export '{0}' - Неудачный предварительный расчет [Пересчет прайса : {1}]: {2}",
                          exportSchema.Name, exportSchema.ActionItemId, message.Value);
					}
		        }
		        catch (Exception ex)
		        {
		            _debugLog.Print("Execute, Export '{1}' - Exception [Пересчет прайса : {2}. Отчет={2} : {0}",
		                ex, exportSchema.Name, exportSchema.ActionItemId);
		            return;
		        }
		        finally
		        {
		            _debugLog.Print("Execute, Export '{0}' - Предварительный расчет [Пересчет прайса : {1}] - Завершение",
		                exportSchema.Name, exportSchema.ActionItemId);
		            // Closed in finally so the recalculation connection is released on both paths;
		            // the dispatched export opens its own connection.
		            sqlCnn.Close();
		        }
		    }
		    #endregion

			#region Чтение и определение параметров
            string filePath;
		    string extension;
            try
		    {
				// определим параметры экспорта схемы
				// полное имя файла
				var fileName = Path.GetFileName(exportSchema.TemplateFilePath) ?? exportSchema.Name + ExtTxt; 
                // With no template the directory falls back to SyncFolderPath and the extension to
                // .txt. The extension is lowercased so '.XLSX' or '.Txt' still match the constants
                // in ExportFile.
                var directory = Path.GetDirectoryName(exportSchema.TemplateFilePath) ?? exchangeSchema.SyncFolderPath;
				// расширение файла
                extension = (Path.GetExtension(exportSchema.TemplateFilePath) ?? ExtTxt).ToLower();

			    // The directory is created if missing so the writers can open the file. When
			    // TemplateFilePath is a full path, filePath resolves back to that same path:
			    // 'Exch\out.XLSX' gives directory 'Exch', file 'out.XLSX' and extension '.xlsx'.
			    if (!Directory.Exists(directory))
			    {
			        Directory.CreateDirectory(directory);
			    }

                // полное имя файла
				filePath = Path.Combine(directory, fileName);
			}
			catch(Exception ex)
			{
			    _debugLog.Print("Execute, Export '{1}' - Exception [Анализ имени файла шаблона] : {0}",
			                  ex, exportSchema.Name);
			    return;
			}

			if (string.IsNullOrEmpty(filePath))
			{
                _debugLog.Print("Execute, Export '{0}' - Exception: Не удалось сформировать путь к файлу",
                    exportSchema.Name);
				return;
			}
			#endregion

			try
			{
                // DocumentsToXml and DocumentsToTms share one method, which chooses between plain
                // XML and Veeroute by the type; a type not listed here performs no export and logs
                // nothing.
                switch (exportSchema.ExportSchemaType.Value)
			    {
					case MarketExportSchemaType.Values.DocumentsToXml: // xml
					case MarketExportSchemaType.Values.DocumentsToTms:
						ExportDocumentsToXml(baseName, exportSchema, filePath, exchangeSchema); 
						break;
					case MarketExportSchemaType.Values.RoutesToTMS: // xml
						ExportRoutesToTms(baseName, exportSchema, filePath, exchangeSchema);
						break;
					case MarketExportSchemaType.Values.DocumentsToExcel: // txt/Excel
						// Only the documents export receives the market user id, which it resolves
						// to the user name passed to its procedure.
						ExportDocuments(baseName, exportSchema, filePath, extension, exchangeSchema.MarketUserId);
						break;
					case MarketExportSchemaType.Values.ReportsToExcel: // excel
						// Reports use the schema's ReportId as the row source and go through
						// ExportFile with no spid or user name.
						ExportReports(baseName, exportSchema, filePath, extension);
						break;
				}
			}
			catch (Exception exception)
			{
                // Exceptions from the dispatched writers end here and are logged, so a failing
                // schema does not reach the caller.
                _debugLog.Print("Execute, Export '{1}' - Exception : {0}",
                              exception, exportSchema.Name);
			}
		}

        /// <summary>
        /// Exports route sheets to TMS Veeroute. A stored procedure fills a temporary table for
        /// this spid and user and returns its name, the row count is checked, and the table is
        /// handed to VeerouteExportRoutes together with spid and user name as XML parameters.
        /// </summary>
        private void ExportRoutesToTms(string baseName, MarketExportSchema exportSchema, string filePath, MarketExchangeSchema exchangeSchema)
        {
            // Names the current step; the catch below logs it, so a failure message shows where
            // the export stopped.
            string state="";
            _debugLog.Print("Execute, ExportRoutesToTms");
            SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
                baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), true);
            try
            {
                state = "00 - Подключение";
                sqlCnn.Open();

                state = "01 Получение spid";
                // Passed to the procedure as @spid and to the Veeroute export as a parameter;
                // global temp table names elsewhere in this class are suffixed with it.
                int spid = sqlCnn.GetSpid();

                state = "02 Получение пользователя";
                string userName = sqlCnn.GetUserNameById(exchangeSchema.MarketUserId);
                _debugLog.Print("Execute, Export - Экспорт маршрутов от имени : '{0}'", userName);


                state = "03 - Запрос на получение данных";
                string tableName;
                using (SqlCommand cmd = sqlCnn.CreateCommand())
                {
                    try
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        // 3600 seconds, so the procedure may run for up to one hour before the
                        // command times out.
                        cmd.CommandTimeout = 3600;
                        cmd.CommandText = "RS_Экспорт_в_TMS_Маршрутных_листов";
                        cmd.Parameters.Add(new SqlParameter("@spid", spid));
                        cmd.Parameters.Add(new SqlParameter("@Схема_экспорта", exportSchema.Id));
                        cmd.Parameters.Add(new SqlParameter("@Пользователь", userName));
                        // Output parameter of up to 50 characters that receives the name of the
                        // temporary table the procedure filled.
                        var outputParam = DbUtils.NewOutputStringSqlParameter(50, "@Таблица");
                        cmd.Parameters.Add(outputParam);
                        cmd.ExecuteNonQuery();
                        // ToString turns a DBNull output into an empty string, which the check
                        // below treats as no table.
                        tableName = outputParam.Value.ToString();
                    }
                    catch (SqlException)
                    {
                        // The command text and its parameters are appended to the step name before
                        // rethrowing, so the outer catch logs exactly which call failed.
                        state += " " + DataUtils.CommandToString(cmd);
                        throw;
                    }
                }

                // An empty table name means the procedure produced no data source; the method logs
                // and stops, and finally still closes the connection.
                if (string.IsNullOrEmpty(tableName))
                {
                    _debugLog.Print("Экспорт - Ошибка. Не удалось получить таблицу с данными");
                    return;
                }

                // проверим количество записей для выгрузки
                var documentsCount = (int) sqlCnn.ExecuteScalarFmt("SELECT COUNT(*) FROM [{0}]", tableName);
                // Zero rows ends the export quietly, so no empty file is sent to TMS.
                if (documentsCount < 1)
                {
                    _debugLog.Print("Экспорт - Нет данных для выгрузки");
                    return;
                }
                _debugLog.Print("Экспорт - Документов к выгрузке: {0}", documentsCount);

                state = "04 - Подготовка параметров для выгрузки";
                // Spid and user name go to the Veeroute helper as named parameters, together with
                // the table name.
                var parameters = new List<MarketXmlParameter>
                                     {
                                         new MarketXmlParameter("spid", spid),
                                         new MarketXmlParameter("Пользователь", userName),
                                     };
                state = "05 - Выгрузка";
                // Экспорт рейсов и путевых в TMS Veeroute
                if (exportSchema.ExportSchemaType==MarketExportSchemaType.RoutesToTMS)
                {
                    // filePath, the temporary table name and the parameter list go to the Veeroute
                    // helper, which does the actual transfer.
                    TmsVeerouteExchangeUtils.VeerouteExportRoutes(sqlCnn, exchangeSchema, exportSchema, filePath, tableName, parameters, _debugLog);
                }
                else
                {
                    _debugLog.Print("Execute, Export - Неправильный тип выгрузки: '{0}'", exportSchema.ExportSchemaType);
                }
            }
            catch (Exception e)
            {
                // All exceptions, including rethrown SQL errors with their command text, end here
                // and are logged with the last step name; nothing is rethrown.
                _debugLog.Print("Execute, ExportRoutesToTms '{2}' - Exception [state - {0}] : {1}",
                              state, e, exportSchema.Name);
            }
            finally
            {
                _debugLog.Print("Execute, ExportRoutesToTms - Завершение");
                sqlCnn.Close();
            }
        }

		/// <summary>
		/// Выгрузка документа в Xml
		/// </summary>
		private void ExportDocumentsToXml(string baseName, MarketExportSchema exportSchema, 
            string filePath, MarketExchangeSchema exchangeSchema)
		{
            // Follows the same steps as the route export, using
            // 'RS_Экспорт_документов_в_XML_по_схеме'. For DocumentsToTms the table goes to
            // Veeroute and documents deleted in the market are then removed there; otherwise the
            // rows are written as an XML file through the schema's structure.
            string state="";
            _debugLog.Print("Execute, ExportDocumentsToXml");
            SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
                baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), true);
            try
            {
                state = "00 - Подключение";
                sqlCnn.Open();

                state = "01 Получение spid и реквизитов";
                int spid = sqlCnn.GetSpid();

                state = "02 Получение пользователя";
                string userName = sqlCnn.GetUserNameById(exchangeSchema.MarketUserId);
                _debugLog.Print("Execute, ExportDocument - Экспорт документов от имени : '{0}'", userName);


			    state = "03 - Запрос на получение данных";
                string tableName;
                using (SqlCommand cmd = sqlCnn.CreateCommand())
                {
                    try
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandTimeout = 3600;
                        cmd.CommandText = "RS_Экспорт_документов_в_XML_по_схеме";
                        cmd.Parameters.Add(new SqlParameter("@spid", spid));
                        cmd.Parameters.Add(new SqlParameter("@Схема_экспорта", exportSchema.Id));
                        cmd.Parameters.Add(new SqlParameter("@Пользователь", userName));
					    var outputParam = new SqlParameter { ParameterName = "@Таблица", SqlDbType = SqlDbType.VarChar, Size = 50, Direction = ParameterDirection.Output };
                        cmd.Parameters.Add(outputParam);
                        cmd.ExecuteNonQuery();
                        tableName = outputParam.Value.ToString();
                    }
                    catch (SqlException)
                    {
                        state += " " + DataUtils.CommandToString(cmd);
                        throw;
                    }
                }

                // As in the route export, an empty table name or a zero row count ends the method
                // before anything is written.
                if (string.IsNullOrEmpty(tableName))
                {
                    _debugLog.Print("Экспорт - Ошибка. Не удалось получить таблицу с данными");
                    return;
                }

                // проверим количество записей для выгрузки
                var documentsCount = (int)sqlCnn.ExecuteScalarFmt("SELECT COUNT(*) FROM [{0}]", tableName);
                if ( documentsCount< 1)
                {
                    _debugLog.Print("Экспорт - Нет данных для выгрузки");
                    return;
                }
                _debugLog.Print("Экспорт - Документов к выгрузке: {0}", documentsCount);

                // запрос на выборку данных
                string query = string.Format("exec RS_Все_поля_временной_таблицы '{0}'", tableName);

                state = "04 - Подготовка параметров для выгрузки";
                // ExportXmlFile later appends the schema id and the query to this same list.
                var parameters = new List<MarketXmlParameter>
                                     {
                                         new MarketXmlParameter("spid", spid),
                                         new MarketXmlParameter("Пользователь", userName),
                                     };

                state = "06 - Выгрузка";
                // Экспорт документов в TMS Veeroute
                if(exportSchema.ExportSchemaType==MarketExportSchemaType.DocumentsToTms)
                {
                    // VeerouteExportDocuments runs on the open connection; the deletion pass is
                    // given a separate, newly created service connection rather than sqlCnn.
                    TmsVeerouteExchangeUtils.VeerouteExportDocuments(sqlCnn, exchangeSchema, exportSchema, filePath, tableName, parameters, _debugLog);
                    // удаление из Veeroute документов, удаленных в Маркете
                    state = "06 - Удаление из Veeroute удаленных в Маркете документов";
                    TmsVeerouteExchangeUtils.VeerouteRemoveDeletedDocuments(DbUtils.CreateServiceConnection(
                        baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), false),
                        exchangeSchema, exportSchema, filePath, tableName, _debugLog);
                }
                else
                {
                    // Non-TMS document exports go straight to ExportXmlFile with a query over all
                    // columns of the temporary table, bypassing ExportFile and its extension
                    // switch, so the output is XML whatever the template extension.
                    ExportXmlFile(sqlCnn, exportSchema, filePath, query, parameters);
                }

            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, ExportDocuments '{2}' - Exception [state - {0}] : {1}",
                              state, e, exportSchema.Name);
            }
            finally
            {
                _debugLog.Print("Execute, ExportDocumentsToXml - Завершение");
                sqlCnn.Close();
            }
		}

		/// <summary>
		/// Экспорт документов
		/// </summary>
		/// <param name="baseName">База данных</param>
		/// <param name="exportSchema">Параметры схемы экспорта</param>
		/// <param name="filePath">Путь к результирующему файлу</param>
		/// <param name="extension">Расширение файла</param>
		/// <param name="marketUserId">Код пользователя от имени которого запущен экспорт</param>
		private void ExportDocuments(string baseName, MarketExportSchema exportSchema, 
            string filePath, string extension, int marketUserId)
		{
            // Writes documents to a text or Excel file. A procedure fills a temporary table and
            // the document list, the field map is read, an optional rename is computed, the file
            // is written at filePath, copied to the renamed or export location, and the exported
            // documents can be recorded in the export protocol.
            string state="";
            string newFilePath = "";
            _debugLog.Print("Execute, ExportDocument");
            SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
                baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), false);
            try
            {
                state = "00 - Подключение";
                sqlCnn.Open();

                state = "01 Получение spid и реквизитов";
                int spid = sqlCnn.GetSpid();

                state = "02 Получение пользователя";
                // The export procedures receive the user name, not the id, as @Пользователь.
                string userName = sqlCnn.GetUserNameById(marketUserId);
                _debugLog.Print("Execute, ExportDocument - Экспорт документов от имени : '{0}'", userName);


			    state = "03 - Запрос на получение данных во временную таблицу";
                string tableName;
                using (SqlCommand cmd = sqlCnn.CreateCommand())
                {
                    try
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandTimeout = 3600;
                        cmd.CommandText = "Экспорт_документов_в_Excel";
                        cmd.Parameters.Add(new SqlParameter("@spid", spid));
                        cmd.Parameters.Add(new SqlParameter("@Схема_экспорта", exportSchema.Id));
                        var outputParam = new SqlParameter{ParameterName = "@Таблица",SqlDbType = SqlDbType.VarChar,Size = 50,Direction = ParameterDirection.Output};
					    cmd.Parameters.Add(outputParam);
                        // Asks the procedure to build the document list from the export schema as
                        // well as the data table.
                        cmd.Parameters.Add(new SqlParameter("@Создать_Список_документов_из_Схемы_экспорта", true));
                        cmd.Parameters.Add(new SqlParameter("@Пользователь", userName));
                        cmd.ExecuteNonQuery();
                        tableName = outputParam.Value.ToString();
                    }
                    catch (SqlException)
                    {
                        state += " " + DataUtils.CommandToString(cmd);
                        throw;
                    }
                }

                // An empty table name or a zero row count below ends the method without writing a
                // file.
                if (string.IsNullOrEmpty(tableName))
                {
                    _debugLog.Print("Экспорт - Ошибка. Не удалось получить таблицу с данными");
                    return;
                }

                // проверим количество записей для выгрузки
                if ((int)sqlCnn.ExecuteScalarFmt("SELECT COUNT(*) FROM [{0}]", tableName) < 1)
                {
                    _debugLog.Print("Экспорт - Нет данных для выгрузки");
                    return;
                }

                // запрос на выборку данных
                string query = string.Format("exec RS_Все_поля_временной_таблицы '{0}'", tableName);

                state = "04 - Подготовка списка полей для выгрузки";
				// Maps template column numbers, held as strings, to column names of the temporary
				// table; the text and Excel writers look values up through it.
				var marketFields = ExportSchemaFields(sqlCnn, exportSchema);
                
				state = "05 - Формирование имени файла";
				// Renaming is skipped when NewFileNameFormat is empty or the literal 'Не
				// переименовывать'; otherwise a procedure computes the new name from the current
				// filePath.
				if (!string.IsNullOrEmpty(exportSchema.NewFileNameFormat) && exportSchema.NewFileNameFormat!="Не переименовывать")
				{
					using (var cmd = sqlCnn.CreateCommand())
					{
						cmd.CommandTimeout = 3600;
						cmd.CommandType = CommandType.StoredProcedure;
						cmd.CommandText = "Экспорт_Автоматическое_формирование_имени_файла";
						// InputOutput: the procedure receives filePath and returns the renamed
						// path, up to 1024 characters.
						var filePathParam = new SqlParameter
						    {
						        ParameterName = "@Путь_к_Файлу",
						        SqlDbType = SqlDbType.VarChar,
						        Size = 1024,
						        Direction = ParameterDirection.InputOutput,
						        Value = filePath
						    };
					    cmd.Parameters.Add(new SqlParameter("@spid",spid));
						cmd.Parameters.Add(new SqlParameter("@Схема_экспорта",exportSchema.Id));
						cmd.Parameters.Add(filePathParam);
						// @Сообщение receives the procedure's error text and the return value
						// signals success; both are read only after ExecuteNonQuery.
						cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
						cmd.Parameters.Add(new SqlParameter("return",SqlDbType.Int)).Direction=ParameterDirection.ReturnValue;

						cmd.ExecuteNonQuery();
						// A negative return value aborts before any file is written, logging the
						// procedure's message or a fallback text.
						if ((int)cmd.Parameters["return"].Value < 0)
						{
							_debugLog.Print("Execute, Export - Exception [state - {0}] \n{1}", 
                                          state, cmd.Parameters["@Сообщение"].Value ?? "Ошибка при формировании имени файла");
							return;
						}
					    // The file is still written at filePath; newFilePath is only the target of
					    // the copy in step 07.
					    newFilePath = filePathParam.Value.ToString();
					}
				}

                state = "06 - Выгрузка";
				// A false result from ExportFile, for example an unsupported extension, an empty
				// path or a text export with no rows, ends the export before copying and protocol
				// logging.
				if (!ExportFile(sqlCnn, exportSchema, filePath, extension, marketFields, query, spid, userName)) return;

                state = "07 - Переименование и Перемещение";
				// Step 07 runs only when a rename produced a new path or an export folder is
				// configured.
				if (!string.IsNullOrEmpty(newFilePath) || !string.IsNullOrEmpty(exportSchema.ExportPath))
				{
					// With ExportPath set, the file keeps its renamed name, or the original name
					// if no rename happened, but goes into ExportPath: no rename, filePath
					// 'Exch\out.txt' and ExportPath 'Out' give 'Out\out.txt'.
					if (!string.IsNullOrEmpty(exportSchema.ExportPath))
					{
						if (string.IsNullOrEmpty(newFilePath)) newFilePath = filePath;
						if(!Directory.Exists(exportSchema.ExportPath))
						{
							Directory.CreateDirectory(exportSchema.ExportPath);
						}
						newFilePath = Path.Combine(exportSchema.ExportPath, Path.GetFileName(newFilePath));
					}

					if (newFilePath != filePath)
                    {
                        // Copy with overwrite, so the written file also stays at filePath and an
                        // existing file at the target is replaced.
                        File.Copy(filePath, newFilePath, true);
				    }
				    _debugLog.Print("Execute, ExportDocuments - Файл записан: {0}",newFilePath);
				}

                state = "08 - Запись в протокол";
				// Protocol logging runs only when Logging is true; null counts as false.
				if (exportSchema.Logging ?? false)
				{
					var param = new SqlParameter("@Сообщение", SqlDbType.VarChar, 3000) { Direction = ParameterDirection.Output };

					// The sample-document list is named '##Список_документов_' plus spid; a
					// negative result is logged and the export still counts as done.
					if (sqlCnn.ExecuteNonQuerySp(
						"Экспорт_Внести_документы_в_протокол_по_образцу",
						new SqlParameter("@Документы_для_образца", string.Format("##Список_документов_{0}", spid)),
						new SqlParameter("@Вид_экспорта", "Excel/DBF"),
						new SqlParameter("@Код_записи_в_справочнике", exportSchema.Id),
						param
					) < 0)
						_debugLog.Print("Execute, ExportDocuments - Ошибка внесения документов в протокол экспорта. {0}",param.Value);
				}
			}
            catch (Exception e)
            {
                _debugLog.Print("Execute, ExportDocuments '{2}' - Exception [state - {0}] : {1}",
                              state, e, exportSchema.Name);
            }
            finally
            {
                _debugLog.Print("Execute, ExportDocuments - Завершение");
                sqlCnn.Close();
            }
		}
		
		/// <summary>
		/// Экспорт отчетов
		/// </summary>
		/// <param name="baseName">База данных</param>
		/// <param name="exportSchema">Параметры схемы экспорта</param>
		/// <param name="filePath">Путь к результирующему файлу</param>
		/// <param name="extension">Расширение файла</param>
		private void ExportReports(string baseName, MarketExportSchema exportSchema, string filePath, string extension)
		{
            // Exports a report using 'RS_Экспорт_отчета_в_Excel' with the schema's ReportId as the
            // row source. There is no row-count check here, so the chosen writer decides what
            // happens when the report is empty.
            string state = "";
            _debugLog.Print("Execute, ExportReport");
            SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
                baseName, "MarketManager_MarketExchange_" + exportSchema.Name.Replace(" ", ""), false);
            try
            {
                state = "00 - Подключение";
                sqlCnn.Open();

                state = "01 - Подготовка списка полей для выгрузки";
                var marketFields = ExportSchemaFields(sqlCnn, exportSchema);

                state = "02 - Выгрузка";
				// ReportId is formatted straight into the exec text as the procedure's argument.
				var query = string.Format("exec RS_Экспорт_отчета_в_Excel {0}", exportSchema.ReportId);
			    
			    ExportFile(sqlCnn, exportSchema, filePath, extension, marketFields, query);
			}
            catch (Exception e)
            {
                _debugLog.Print("Execute, ExportReport '{2}' - Exception [state - {0}] : {1}",
                              state, e, exportSchema.Name);
            }
            finally
            {
                _debugLog.Print("Execute, ExportReport - Завершение");
                sqlCnn.Close();
            }
		}
		
		/// <summary>
		/// Получить список соответствия полей
		/// </summary>
		private static Dictionary<string, string> ExportSchemaFields(SqlConnection sqlCnn, MarketExportSchema exportSchema)
		{
            // Reads the schema's field map, keyed by 'Поле в таблице' with 'Alias' as the value;
            // for DocumentsToXml it returns null without querying. A duplicate key makes
            // Dictionary.Add throw, which the caller's catch logs.
            if (exportSchema.ExportSchemaType.Value == MarketExportSchemaType.Values.DocumentsToXml)
            {
                return null;
            }
            var fields = new Dictionary<string, string>();
			using (var cmd = sqlCnn.CreateCommand())
			{
				cmd.CommandType = CommandType.Text;
				cmd.CommandTimeout = 3600;
				cmd.CommandText = "exec [RS_Экспорт_список_полей_в_схеме]" + exportSchema.Id;
				
				using (var rd = cmd.ExecuteReader())
				{
					while (rd.Read())
					{
						fields.Add(rd["Поле в таблице"].ToString(), rd["Alias"].ToString());
					}
				}
			}

			return fields;
		}
		
		/// <summary>
		/// Выгрузить файл
		/// </summary>
		/// <param name="sqlCnn">Соединение к базе</param>
		/// <param name="exportSchema">Параметры схемы экспорта</param>
		/// <param name="resultFilePath">Путь к результирующему файлу</param>
		/// <param name="extension">Расширение файла</param>
		/// <param name="marketFields">Список соответствия полей выгрузки с полями в маркете</param>
		/// <param name="rowSource">Запрос на выборку данных</param>
		/// <param name="spid">для Xml выгрузки используется. Процесс пользователя</param>
		/// <param name="userName">для Xml выгрузки используется. Пользователь для сохранения файла на томе</param>
		private bool ExportFile(SqlConnection sqlCnn, MarketExportSchema exportSchema, string resultFilePath, string extension, Dictionary<string, string> marketFields, string rowSource,int spid=0,string userName="")
		{
			// Dispatches on the lowercased extension: .csv and .txt to the text writer, .xls and
			// .xlsx to Excel, .xml to XML with spid and user name wrapped as parameters. Any other
			// extension, or an empty path, returns false without writing.
			if(string.IsNullOrEmpty(resultFilePath)) return false;
			switch (extension)
			{
				case ExtCsv:
				case ExtTxt: return ExportTxtFile(sqlCnn, exportSchema, resultFilePath, marketFields, rowSource);
			
				case ExtXlsx:
				// The Excel writer opens TemplateFilePath itself and starts writing at
				// DataRowNumber.
				case ExtXls: return ExportExcelFile(sqlCnn, exportSchema.TemplateFilePath, resultFilePath, exportSchema.DataRowNumber, marketFields, rowSource);

                    //для Xml выгрузки параметры запроса указываем отдельно
				case ExtXml:
                    var parameters = new List<MarketXmlParameter>
                                         {
                                             new MarketXmlParameter("spid", spid),
                                             new MarketXmlParameter("Пользователь", userName),
                                         };
			        // ExportFile passes its own spid and userName here; ExportReports leaves them
			        // at 0 and empty.
			        return ExportXmlFile(sqlCnn, exportSchema, resultFilePath, rowSource, parameters);
			}
			return false;
		}

        #region Запись в TXT
        /// <summary>
        /// Создание txt файла для загрузки в учетную систему
        /// </summary>
        /// <param name="sqlCnn">Соединение к базе</param>
        /// <param name="exportSchema">Параметры схемы экспорта</param>
        /// <param name="resultFilePath">Путь к результирующему файлу</param>
        /// <param name="marketFields">Список соответствия полей выгрузки с полями в маркете</param>
        /// <param name="rowSource">Запрос на выборку данных</param>
        /// <returns></returns>
		private bool ExportTxtFile(SqlConnection sqlCnn, MarketExportSchema exportSchema, 
            string resultFilePath, Dictionary<string, string> marketFields, string rowSource)
		{
			// Writes a delimited text file. Lines above DataRowNumber are copied from the
			// template, the header row's column count sets how many columns each output line has,
			// and each column is filled from its mapped field in the current row. Columns are
			// numbered from '1' as strings, matching the keys of marketFields.
			string templatePath = exportSchema.TemplateFilePath;
			int headerRowNumber = exportSchema.HeaderRowNumber;
			int dataRowNumber = exportSchema.DataRowNumber;
			string delimeter = exportSchema.Delimeter;
			string decimalSeparator=exportSchema.DecimalSeparator;
            int codepage = exportSchema.Encoding;
			string badCharsReplacement = exportSchema.BadCharsReplacement;
			// Any format other than exactly 'dd.MM.yyyy' selects the month-first format.
			DateTimeFormat dateFormat = exportSchema.DateFormat == "dd.MM.yyyy" ? DateTimeFormat.ddmmyyyy : DateTimeFormat.mmddyyyy;


			// Without a template path the text export is refused, even when the template has no
			// header lines.
			if(string.IsNullOrEmpty(templatePath) || string.IsNullOrEmpty(resultFilePath)) return false;

            if (string.IsNullOrEmpty(decimalSeparator))
                decimalSeparator = ".";
            // Formater holds the separator as shared state; it is set here and reset in finally on
            // every exit after this point, including the early returns below.
            Formater.SetCustomDecimalSeparator(decimalSeparator);

		    _debugLog.Print("codepage = {0}",codepage);
			// An empty delimiter or 'TAB' in any case means a tab; the template header is split
			// only on the delimiter's first character.
			if (string.IsNullOrEmpty(delimeter) || delimeter.ToUpper() == "TAB") delimeter = "\t";

			try
			{
				Encoding encoding = Encoding.GetEncoding(codepage);

				string[] headerFields = new string[] {};
			    var templeteRows= new List<string>();

				try
				{
	                // Данная обработка выполняется, если есть несколько строк заголовков в файле
					if (dataRowNumber > 1)
					{
						using (StreamReader sr = new StreamReader(templatePath, encoding))
						{
							for (int i = 1; i < dataRowNumber; i++)
							{
								// ReadLine returns null past the end of a short template; that
								// null is still added and is written as an empty line.
								var line = sr.ReadLine();
							    templeteRows.Add(line);
							    
	                            // считаем количество полей по разделителю в строке заголовка
								if (i == headerRowNumber && line != null)
								{
									// For example 'A;B;C' split on ';' gives three columns named
									// '1', '2' and '3'.
									int columnCount = line.Split(delimeter[0]).Length;
									headerFields = new string[columnCount];
									for (int ii = 0; ii < columnCount; ii++)
									{
										headerFields[ii] = (ii + 1).ToString();
									}
								}
							}
						}
					}
				}
				catch (Exception ex)
				{
					// A template that cannot be read stops the export; the decimal separator is
					// still reset by the outer finally.
					_debugLog.Print("Execute, Export - Exception: Ошибка открытия текстового файла '{0}' : {1}", templatePath, ex);
					return false;
				}

				// Opened with append false, so an existing file at resultFilePath is replaced. The
				// template reader is already closed, so this also works when resultFilePath is the
				// template itself.
				using (StreamWriter sw = new StreamWriter(resultFilePath, false, encoding))
				{
				    foreach (var row in templeteRows)
				    {
				        sw.WriteLine(row);
				    }
					using (SqlDataReader rd = sqlCnn.ExecuteReader(rowSource))
					{
						// With no rows the method returns false, leaving a file that holds only
						// the copied template lines.
						if (!rd.HasRows)
						{
							_debugLog.Print("Нет данных для выгрузки.");
							return false;
						}

						// Если заголовок не определен в шаблонном файле выгрузки, то добавим заголовок
						if (headerFields.Length < 1)
						{
							headerFields = new string[rd.FieldCount];
							for (int ii = 0; ii < rd.FieldCount; ii++)
							{
								headerFields[ii] = (ii + 1).ToString();
							}
						}

						if (headerFields.Length < 1)
						{
							throw new InvalidDataException("Не удается определить заголовки полей в файле выгрузки");
						}

						while (rd.Read())
						{
							StringBuilder sb = new StringBuilder();
							// Every column after the first emits its delimiter before any skip, so
							// a column missing from marketFields still leaves an empty slot: with
							// three columns and only '1' and '3' mapped, a line reads like 'x;;y'.
							for (int ii = 0; ii < headerFields.Length; ii++)
							{
								if (ii > 0) sb.Append(delimeter);
							    string header = "";
							    string marketField = "";
							    string fieldValueString="";
								try
								{
									header = headerFields[ii];
									// Если в шаблоне не указано поле с номером из источника выборки данных
									if(!marketFields.ContainsKey(header))continue;

                                    marketField = marketFields[header];
								    // GetValidatedValue rewrites only the 'Шипы' field; other
								    // values, DBNull included, pass through unchanged.
								    var fieldValue = GetValidatedValue(marketField, rd[marketField]);
                                    fieldValueString = fieldValue.ToString();
                                    // The branch is chosen by the CLR type name of the value:
                                    // DateTime goes through Formater with the date format and a
                                    // '.' separator, Decimal through FloatFormat, DBNull writes
                                    // nothing, and anything else is written as text.
                                    switch (fieldValue.GetType().Name)
                                    {
                                        case "DBNull": break;
                                        case "Date":
                                        case "Time":
                                        case "DateTime":
                                        case "TimeStamp":
                                        case "DBDate":
                                        case "DBTime":
                                        case "DBTimeStamp":
                                            {
                                                sb.Append(Formater.ToString((DateTime)fieldValue, dateFormat, "."));
                                                break;
                                            }
                                        case "single":
                                        case "float":
                                        case "double":
                                        case "numeric":
                                        case "Decimal":
                                            {
                                                // Decimal values are formatted after the custom
                                                // separator has been set on Formater.
                                                sb.Append(Formater.ToString((decimal)fieldValue, FloatFormat, true));
                                                break;
                                            }
                                        default:
                                            {
                                                // Text containing the delimiter or a double quote is
                                                // either cleaned or quoted. 'a;b"c' with ';' becomes
                                                // 'a_bc' when BadCharsReplacement is '_', or
                                                // '"a;b""c"' when no replacement is set.
                                                var value= fieldValue.ToString();
                                                if( value.Contains(delimeter) || value.Contains("\""))
                                                value = badCharsReplacement != null ?
                                                        value.Replace("\"", "").Replace(delimeter, badCharsReplacement)
                                                        :
                                                        string.Format("\"{0}\"",
                                                        value.Replace("\"", "\"\"")
                                                        );

                                                sb.Append(value);
                                                break;
                                            }
                                    }
								}
								catch (Exception)
								{
                                    // Logs the column index, template column, mapped field and
                                    // value text, then rethrows so the outer catch reports the
                                    // failure and returns false; a field name absent from the
                                    // reader also fails here.
                                    _debugLog.Print("Execute, Export - Exception: ОШИБКА при записи в Txt: Столбец ({0} - {1}). Поле в маркете '{2}'. Значение '{3}'.", ii, header, marketField, fieldValueString);
									throw;
								}
							}
							// Each reader row produces exactly one output line, even when no
							// column is mapped.
							sw.WriteLine(sb.ToString());
						}
					}
				}
				return true;
			}
			catch (Exception e)
			{
				_debugLog.Print("Execute, Export - Exception: ОШИБКА при записи в Txt '{0}'", e);
				return false;
			}
			finally
			{
                // Runs on every exit from the try block, restoring Formater's default separator
                // for later exports.
                Formater.SetDefaultDecimalSeparator();
			}
		}
		#endregion

        #region  Запись в Excel
		/// <summary>
		/// Создание excel файла для загрузки в учетную систему
		/// </summary>
		private bool ExportExcelFile(SqlConnection sqlCnn, string templateFilePath, string resultFilePath, int dataRowNumber, Dictionary<string, string> marketFields, string rowSource)
		{
			// Fills a copy of the Excel template. It opens TemplateFilePath, clears the old data
			// rows, writes each reader row from DataRowNumber downward into the columns named by
			// the marketFields keys, and saves to resultFilePath. The Excel application is
			// disposed by the using block on every path.
			using (ExcelApplication excApp = new ExcelApplication(true))
			{
				string state = "";
				try
				{
					state = "Открытие файла шаблона.";
					Workbook workBookReport = excApp.Workbooks.Open(templateFilePath);
					Worksheet workSheetReport = workBookReport.Worksheets.GetWorksheet(1);

					state = "Очистка строк данных в шаблоне.";
					// Clears rows from DataRowNumber through the last used row: data starting at
					// row 5 with the last used cell on row 40 clears the range '5:40'.
					int lastRow = workSheetReport.GetUsedRange().SpecialCells(XlCellType.xlCellTypeLastCell).Row;
					if (lastRow > dataRowNumber)
					{
						string clearRange = string.Format("{0}:{1}", dataRowNumber, lastRow);
						workSheetReport.GetRows(clearRange).Clear();
					}

					state = "Выгрузка из источника данных.";
					using (SqlDataReader rd = sqlCnn.ExecuteReader(rowSource))
					{
						// One sheet row per reader row, starting at DataRowNumber; with no reader
						// rows the template is saved with its data rows cleared.
						int rowNumber = dataRowNumber;
						while (rd.Read())
						{
							foreach (var field in marketFields)
							{
								// Keys must be numeric column numbers; a non-numeric key throws
								// and the export returns false.
								int columnNumber = int.Parse(field.Key);
								// Columns mapped to an empty field name are left blank.
								if (!string.IsNullOrEmpty(field.Value))
								{
									var cell = workSheetReport.GetCell(rowNumber, columnNumber);
									var fieldValue = GetValidatedValue(field.Value, rd[field.Value]);
                                    // The number format is set before cell.Value is assigned
                                    // below, so Excel applies it when it takes the value.
                                    switch (fieldValue.GetType().Name)
                                    {
                                        case "string":
                                        case "String":
                                        case "VarChar":
                                        case "Char":
                                        case "LongVarChar":
                                        case "LongVarWChar":
                                        case "BSTR":
                                        case "VarWChar":
                                        case "WChar":
                                            {
                                                // многие строковые коды начинаются с 0, а excel их обрезает
                                                cell.NumberFormat = "@";
                                                break;
                                            }
                                        case "Date":
                                        case "Time":
                                        case "DateTime":
                                        case "TimeStamp":
                                        case "DBDate":
                                        case "DBTime":
                                        case "DBTimeStamp":
                                            {
                                                // даты выгрузим в формате, чтобы он распознавался не как текст
                                                cell.NumberFormat = "dd.mm.yy";
                                                break;
                                            }
                                    }
									// Values are assigned as the reader returned them, apart from
									// the 'Шипы' rewrite.
									cell.Value = fieldValue;
								}
							}
							rowNumber++;
						}
					}

					state = "Запись результата.";
					// Turning off the compatibility check keeps SaveAs from stopping on a
					// compatibility prompt, and setting Saved keeps Close from asking to save
					// again.
					workBookReport.CheckCompatibility = false;
					workBookReport.SaveAs(resultFilePath);
					workBookReport.Saved = true;
					workBookReport.Close();
				}
				catch (Exception e)
				{
					_debugLog.Print("Execute, Export - Exception: ОШИБКА при записи в Excel. State={1}: '{0}'", e, state);
					return false;
				}
			}
			// Reached after a successful save; the failure path returns false from inside the
			// catch.
			return true;
		}
		
		/// <summary>
		/// Проверяет данные на корректность для записи в Excel
		/// </summary>
		private object GetValidatedValue(string fieldName, object fieldValue)
		{
			// Special-cases only the field named 'Шипы': null or DBNull become an empty string,
			// the text 'Нет' becomes empty, and any other value is returned as its string. Every
			// other field's value comes back unchanged, and a conversion error is only logged
			// before the original value is returned.
			try
			{
				if(fieldName=="Шипы")
				{
					if (fieldValue == null || fieldValue is DBNull) return string.Empty;
					var str = fieldValue.ToString();
					return str=="Нет" ? string.Empty : str;
				}				
			}
			catch (Exception e)
			{
				_debugLog.Print("Execute, Export - Exception: ОШИБКА Не удалось привести значение '{1}' поля '{0}' : {2}", fieldName, fieldValue, e);
			}

			return fieldValue;
		}
		#endregion

        #region  Запись в XML
        /// <summary>
        /// Создает xml файл для загрузки в учетную систему
        /// </summary>
        /// <param name="sqlCnn">Соединение к базе маркета</param>
        /// <param name="exportSchema">Параметры схемы экспорта</param>
        /// <param name="resultFilePath">путь к сохраняемому файлу</param>
        /// <param name="rowSource">Запрос на выборку данных</param>
        /// <param name="parameters">Параметры запроса с количеством и типом = количество и тип параметров хранимой процедры </param>
        /// <returns>true если успешно</returns>
        private bool ExportXmlFile(SqlConnection sqlCnn, MarketExportSchema exportSchema, string resultFilePath,string rowSource, List<MarketXmlParameter> parameters)
        {
            // Builds XML through XmlGenerator from the schema's StructureId, the encoding for the
            // schema's code page and its decimal separator; the result of GenerateXml is returned,
            // and any exception is logged and yields false.
            int codepage = exportSchema.Encoding;
            _debugLog.Print("codepage = {0}", codepage);

            try
            {
                // Encoding.GetEncoding throws for an unknown code page, which the catch turns into
                // false.
                Encoding encoding = Encoding.GetEncoding(codepage);

                // The schema id and the row-source query are appended to the caller's list, so
                // that list holds them after the call; each caller here builds a fresh list.
                parameters.Add(new MarketXmlParameter("СхемаЭкспорта", exportSchema.Id));
                parameters.Add(new MarketXmlParameter("Query", rowSource));

                var gen = new XmlGenerator(parameters, encoding, _debugLog, exportSchema.DecimalSeparator);
                return gen.GenerateXml(sqlCnn, exportSchema.StructureId, resultFilePath);
            }
            catch (Exception e)
            {
                _debugLog.Print("Execute, Export - Exception: ОШИБКА при записи в Xml файл '{0}'", e);
                return false;
            }
        }
        #endregion

		#endregion // экспорт

		#region импорт

        /// <summary>
        /// Runs the import with the current time as the date, which only the Veeroute
        /// order-parameters import uses.
        /// </summary>
        public void Import(string baseName, MarketExchangeSchema exchangeSchema, MarketImportSchema importSchema)
        {
            Import(baseName,exchangeSchema,importSchema,DateTime.Now);
        }
        /// <summary>
        /// Entry point for one import schema. Operations served by Veeroute or a web service are
        /// handed off once the connection is open; the rest load TemplateFilePath as a
        /// ';'-delimited text file into temporary tables, then run the check and create procedures.
        /// Failures are logged, not thrown.
        /// </summary>
        public void Import(string baseName, MarketExchangeSchema exchangeSchema, MarketImportSchema importSchema, DateTime date)
		{
            _debugLog.Print("Execute, Import '{1}' - Начало (версия модуля экспорта - {0})",
                          Assembly.GetExecutingAssembly().GetName().Version, importSchema.Name);
            string filePath = importSchema.TemplateFilePath;

            // Only the four remote operations may run without an existing file; any other
            // operation stops here when TemplateFilePath is missing.
            if (importSchema.Operation != "Veeroute Статусы Документов"
                && importSchema.Operation != "Veeroute Параметры документов по AOC"
                && importSchema.Operation != "Veeroute Территории"
                && importSchema.Operation != "Веб-сервис"
                && !File.Exists(filePath))
            {
                _debugLog.Print("Execute, Import - Файл не существует");
                return;
            }

            string state = "Подключение";
            _debugLog.Print("Execute, Import - Подключение");
			SqlConnection sqlCnn = DbUtils.CreateServiceConnection(
		        baseName, "MarketManager_MarketExchange_" + importSchema.Name.Replace(" ", ""), false);

            try
            {
                sqlCnn.Open();

                state = "01 Получение spid и реквизитов";
                // Spid names the global temp tables used below, such as '##Список_записей_' plus
                // spid.
                int spid = sqlCnn.GetSpid();

                // Если необходимо обработать документы в Veeroute
                if (importSchema.Operation == "Veeroute Статусы Документов")
                {
                    // Each remote operation returns right after its handler, skipping the file
                    // pipeline; finally still closes the connection.
                    state = "02 - Импорт статусов документов из Veeroute";
                    TmsVeerouteExchangeUtils.VeerouteImportDocumentStatuses(sqlCnn,spid, exchangeSchema, importSchema, _debugLog);
                    return;
                }

                // Если необходимо обработать параметры документов в Veeroute
                if (importSchema.Operation == "Veeroute Параметры документов по AOC")
                {
                    state = "02 - Импорт дополнительных полей документов";
                    TmsVeerouteExchangeUtils.VeerouteImportOrderParametersByAOC(sqlCnn,spid, exchangeSchema, importSchema, _debugLog, date);
                    return;
                }

                // Если необходимо получить информацию по территориям
                if (importSchema.Operation == "Veeroute Территории")
                {
                    state = "02 - Импорт Территорий";
                    TmsVeerouteExchangeUtils.VeerouteImportSchedulingZonesByAOC(sqlCnn,spid, exchangeSchema, importSchema, _debugLog);
                    return;
                }

                // Если необходимо обработать данные по схемам импорта Веб-сервиса
                if (importSchema.Operation == "Веб-сервис")
                {
                    state = $"02 - Импорт из Веб-Сервиса {importSchema.Name}";
                    WebApiExchangeUtils.Import(sqlCnn, spid, exchangeSchema, importSchema, _debugLog);
                    return;
                }

                state = "03 - Подготовка списка полей для импорта";
                // Maps 1-based column numbers in the file to market field names for this schema; a
                // repeated column number makes Add throw.
                var marketFields = new Dictionary<int, string>();
                using (var cmd = sqlCnn.CreateCommand())
                {
                    var commandText = "SELECT [Номер поля в таблице] ,[Поле в Маркете]";
                    commandText += " FROM [Поля в схемах импорта] WITH (NOLOCK) ";
                    commandText += " WHERE [Поля в схемах импорта].[Код схемы импорта]=" + importSchema.Id;
                    
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandTimeout = 3600;
                    cmd.CommandText = commandText;

                    using (var rd = cmd.ExecuteReader())
                    {
                        while (rd.Read())
                        {
                            marketFields.Add((int)rd["Номер поля в таблице"], rd["Поле в Маркете"].ToString());
                        }
                    }
                }

                state = "04 - Создание и наполнение временной таблицы";
                _debugLog.Print("Execute - Import - Файл {0}", filePath);

                // определим сервисную функцию
                string import_specific = ImportСервиснаяФункция(importSchema.Operation);
                // Only 'Партнеры' maps to a procedure kind in ImportСервиснаяФункция, so every
                // other file operation stops here with a log message.
                if(String.IsNullOrEmpty(import_specific))
                {
                    _debugLog.Print("Execute - Import - Ошибка: Не реализован импорт для операции '{0}'" , importSchema.Operation);
                    return;
                }
                // создаем временную таблицу для загрузки данных к обработке
                if( !ImportСозданиеВременнойТаблицы(sqlCnn, spid, importSchema.Operation) )
                {
                    return;
                }

                // заполняем временную таблицу данными
                ImportReadTxtFile(sqlCnn, spid, marketFields, filePath, importSchema.HeaderRowNumber + 1, ";", importSchema.Encoding);

                using (var cmd1 = sqlCnn.CreateCommand())
                {
                    cmd1.CommandType = CommandType.StoredProcedure;
                    cmd1.CommandTimeout = 3600;
                    cmd1.CommandText = "Импорт_из_Excel_Список_записей_в_таблицу";
                    cmd1.Parameters.Add(new SqlParameter("@spid", spid));
                    cmd1.Parameters.Add(new SqlParameter("@Вид_импорта", import_specific));
                    cmd1.Parameters.Add(new SqlParameter("@Синхронизация_товара", importSchema.TovarSynchronisation));
                    cmd1.ExecuteNonQuery();
                }

                // проверяем загруженные данные
                if (!ImportПроверкаЗаписей(sqlCnn, importSchema.Operation, spid, importSchema.Id))
                {
                    return;
                }

                // ImportСозданиеЗаписей does work only for 'Партнеры' and returns true for any
                // other operation; a false result is logged with the file path.
                if (!ImportСозданиеЗаписей(sqlCnn, spid, importSchema, exchangeSchema.SyncFolderPath))
                {
                    _debugLog.Print("Execute - Import - Неудача. Файл {0}", filePath);
                }
            }
            catch (Exception e)
            {
                // Logs the step, exception type, message and stack trace, plus the first inner
                // exception, without rethrowing.
                _debugLog.Print("Execute, Import - Exception [state - {0}] \n{1} : {2} \n  {3}", state,
                                e.GetType(), e.Message, e.StackTrace);
                if (e.InnerException != null)
                {
                    _debugLog.Print("Inner Exception: {0} - {1}", e.InnerException.GetType(), e.InnerException.Message);
                }
            }
            finally
            {
                _debugLog.Print("Execute, Import - Завершение");
				if(sqlCnn!=null) sqlCnn.Close();
            }
		}
		
		/// <summary>
		/// Загрузить данные из текстового файла
		/// </summary>
        private void ImportReadTxtFile(SqlConnection sqlCnn, int spid, Dictionary<int, string> поляВМаркете, string filePath,
                                    int dataRowNumber, string delimeter, int codepage = 1251)
		{
			// Each mapped cell of each data line becomes one row in '##Список_записей_' plus spid:
			// Код holds the line number, Наименование the market field name and Примечание the
			// cell text. With 3 data lines and 4 mapped columns it issues 12 INSERT commands.
			if(string.IsNullOrEmpty(filePath)) return;

			if(string.IsNullOrEmpty(delimeter) || delimeter.ToUpper() == "TAB") delimeter = "\t";

			try
			{
				// определим имя временной таблицы для накопления данных
				sqlCnn.ExecuteNonQuery("exec Список_записей_новая_таблица "+spid);
				// Built from the same spid passed to 'Список_записей_новая_таблица' just above.
				string tableName = "##Список_записей_"+spid;
				
				Encoding encoding = Encoding.GetEncoding(codepage);
				using (StreamReader sr = new StreamReader(filePath, encoding))
				{
					int rowNumber = 0;
					while (!sr.EndOfStream)
					{
						rowNumber++;
						string line = sr.ReadLine();
						// Line numbers count from 1 and include skipped lines, so Код keeps the
						// file's own line number; empty lines are skipped but still counted.
						if (rowNumber >= dataRowNumber && !string.IsNullOrEmpty(line))
						{
							string[] row = line.Split(delimeter[0]);
							foreach (var field in поляВМаркете)
							{
								// Column numbers in the map are 1-based; a line with fewer cells
								// than a mapped number throws IndexOutOfRangeException, which ends
								// the read.
								int colNumber = field.Key - 1;
								var запись = string.Format(
									"INSERT INTO [{0}](Код, Наименование, Примечание) VALUES(@Код,@Наименование,@Примечание)",
									tableName);
								using (var cmd = sqlCnn.CreateCommand())
								{
									cmd.CommandType = CommandType.Text;
									cmd.CommandTimeout = 3600;
									cmd.CommandText = запись;
									cmd.Parameters.AddWithValue("@Код", rowNumber);
									cmd.Parameters.AddWithValue("@Наименование", (object)field.Value ?? DBNull.Value);
									// Values are passed as parameters, so cell text is inserted
									// as-is whatever characters it holds.
									cmd.Parameters.AddWithValue("@Примечание", (object)row[colNumber] ?? DBNull.Value);
				
									cmd.ExecuteNonQuery();
								}
							}
						}
					}
				}
			}
			catch (Exception e)
			{
				_debugLog.Print("Execute, Export - Exception: Ошибка открытия текстового файла '{0}' : {1}", filePath, e);
				// Импорт не продолжается с частично загруженными строками
				throw;
			}
		}
		
		/// <summary>
		/// Общая сервисная функция для всех операций
		/// </summary>
		private static string ImportСервиснаяФункция(string operation)
		{
			// Returns the procedure kind passed as @Вид_импорта; only 'Партнеры' has one, and
			// every other operation gets an empty string.
			switch (operation)
			{
				case "Партнеры": return "Импорт партнеров из Excel и DBF";
				default: return ""; 
			}
		}

		/// <summary>
		/// Специфические вызовы для каждой операции
		/// </summary>
        private static bool ImportСозданиеВременнойТаблицы(SqlConnection sqlCnn, int spid, string operation)
		{
			// Creates the operation's working table for this spid through a procedure chosen by
			// operation name; 'Марки автомобиля' creates none, and unlisted operations get the
			// turnover table. It returns true in every case, so failures surface only as
			// exceptions.
			switch (operation)
			{
				case "Марки автомобиля":
					{
						break;
					}
				case "Партнеры":
					{
						sqlCnn.ExecuteNonQuery("exec Партнеры_для_импорта_новая_таблица " + spid);
						break;
					}
				case "Сотрудники":
					{
						sqlCnn.ExecuteNonQuery("exec Импорт_из_Excel_Сотрудников_новая_таблица " + spid);
						break;
					}
				case "Дисконтные карты":
					{
						sqlCnn.ExecuteNonQuery("exec Импорт_из_Excel_Дисконтных_карт_новая_таблица " + spid);
						break;
					}
				default:
					{
						sqlCnn.ExecuteNonQuery("exec Товарооборот_для_импорта_новая_таблица " + spid);
						break;
					}
			}
			return true;
		}

		/// <summary>
		/// Специфические вызовы для каждой операции
		/// </summary>
        private bool ImportПроверкаЗаписей(SqlConnection sqlCnn, string operation, int spid, int importSchemaId)
		{
			// Runs the operation's check procedure with spid and schema id. For 'Партнеры',
			// 'Товарные аналоги' and the default goods check, a negative return value fails the
			// import; the 'Марки автомобиля', 'Дисконтные карты' and 'Сотрудники' checks do not
			// read a result.
			switch (operation)
			{
				case "Марки автомобиля":
				// 'Марки автомобиля' shares the discount-card check procedure.
				case "Дисконтные карты":
					{
						using (var cmd = sqlCnn.CreateCommand())
						{
							cmd.CommandType = CommandType.StoredProcedure;
							cmd.CommandTimeout = 3600;
							cmd.CommandText = "Импорт_из_Excel_Дисконтных_карт_проверка_записей";
							cmd.Parameters.Add(new SqlParameter("@spid", spid));
							cmd.Parameters.Add(new SqlParameter("@Код_схемы_импорта", importSchemaId));
							cmd.ExecuteNonQuery();
						}
						break;
					}
				case "Сотрудники":
					{
						using (var cmd = sqlCnn.CreateCommand())
						{
							cmd.CommandType = CommandType.StoredProcedure;
							cmd.CommandTimeout = 3600;
							cmd.CommandText = "Импорт_из_Excel_Сотрудников_проверка_записей";
							cmd.Parameters.Add(new SqlParameter("@spid", spid));
							cmd.Parameters.Add(new SqlParameter("@Код_схемы_импорта", importSchemaId));
							cmd.ExecuteNonQuery();
						}
						break;
					}
				case "Партнеры":
					{
						using (var cmd = sqlCnn.CreateCommand())
						{
							cmd.CommandType = CommandType.StoredProcedure;
							cmd.CommandTimeout = 3600;
							cmd.CommandText = "Импорт_из_Excel_Партнеров_проверка_записей";
							cmd.Parameters.Add(new SqlParameter("@spid", spid));
							cmd.Parameters.Add(new SqlParameter("@Код_схемы_импорта", importSchemaId));
							cmd.Parameters.Add(new SqlParameter("return", SqlDbType.Int)).Direction = ParameterDirection.ReturnValue;
							cmd.ExecuteNonQuery();
							if ((int) cmd.Parameters["return"].Value < 0)
							{
	                            _debugLog.Print("Execute, Import - Ошибка: Отсутствуют узнанные партнеры.");
								return false;
							}
						}
						break;
					}
				case "Товарные аналоги":
					{
						using (var cmd = sqlCnn.CreateCommand())
						{
							cmd.CommandType = CommandType.StoredProcedure;
							cmd.CommandTimeout = 3600;
							cmd.CommandText = "Импорт_из_Excel_Аналогов_проверка_записей";
							cmd.Parameters.Add(new SqlParameter("@spid", spid));
							cmd.Parameters.Add(new SqlParameter("@Код_схемы_импорта", importSchemaId));
							cmd.Parameters.Add(new SqlParameter("return", SqlDbType.Int)).Direction = ParameterDirection.ReturnValue;
							cmd.ExecuteNonQuery();
							if ((int)cmd.Parameters["return"].Value < 0)
							{
	                            _debugLog.Print("Execute, Import - Ошибка: Отсутствуют узнанные товары.");
								return false;
							}
						}
						break;
					}
				default:
					{
						using (var cmd = sqlCnn.CreateCommand())
						{
							cmd.CommandType = CommandType.StoredProcedure;
							cmd.CommandTimeout = 3600;
							cmd.CommandText = "Импорт_из_Excel_проверка_товаров";
							cmd.Parameters.Add(new SqlParameter("@spid", spid));
							cmd.Parameters.Add(new SqlParameter("@Код_схемы_импорта", importSchemaId));
							cmd.Parameters.Add(new SqlParameter("return", SqlDbType.Int)).Direction = ParameterDirection.ReturnValue;
							cmd.ExecuteNonQuery();
							if ((int) cmd.Parameters["return"].Value < 0)
							{
	                            _debugLog.Print("Execute, Import - Ошибка: Отсутствуют узнанные товары.");
								return false;
							}
						}
						break;
					}
			}

			return true;
		}

		/// <summary>
		/// Используется для загрузки данных из источника и определения списка обрабатываемых записей
		/// </summary>
        private bool ImportСозданиеЗаписей(SqlConnection sqlCnn, int spid, MarketImportSchema importSchema, string exchangeFolderPath)
		{
			// Creates market records only for 'Партнеры'. A return value of -2 or 2 sends the
			// per-record messages to the error log and fails the import; any other negative value
			// logs @Сообщение and fails; zero or any other positive value succeeds.
			switch (importSchema.Operation)
			{
				case "Партнеры":
				{
					using (var cmd = sqlCnn.CreateCommand())
					{
						cmd.CommandType = CommandType.StoredProcedure;
						cmd.CommandTimeout = 3600;
						cmd.CommandText = "Импорт_из_Excel_Партнеров";
						cmd.Parameters.Add("@spid", SqlDbType.Int).Value=spid;
						cmd.Parameters.Add("@Код_схемы_импорта", SqlDbType.Int).Value = importSchema.Id;
						cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar,300).Direction=ParameterDirection.Output;
						cmd.Parameters.Add("return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
						cmd.ExecuteNonQuery();
						if ((int)cmd.Parameters["return"].Value == -2 || (int)cmd.Parameters["return"].Value == 2)
						{
	                        ImportСписокСообщенийЗаписьОшибок(sqlCnn, spid, exchangeFolderPath, true, importSchema.Operation);
							return false;
						}
						if ((int)cmd.Parameters["return"].Value < 0)
						{
	                        _debugLog.Print("Execute, Import [Создание записей] - Ошибка: {0}", cmd.Parameters["@Сообщение"].Value);
							return false;
						}
					}
					break;
				}
			}

			return true;
		}

        /// <summary>
        /// Сообщения на этапе создания записей
        /// </summary>
        /// <param name="sqlCnn">Соединение по которому идет обработка & загрузка данных</param>
        /// <param name="spid"></param>
        /// <param name="exchangeFolderPath">Папка синхронизации, в которой создаем каталог !Ошибки</param>
        /// <param name="copyToServiceLog">Данные должны быть скопированы в Лог Обработки.</param>
        /// <param name="operation"></param>
        private void ImportСписокСообщенийЗаписьОшибок(SqlConnection sqlCnn, int spid, string exchangeFolderPath,
                                                    bool copyToServiceLog, string operation)
		{
			// Reads '##Список_сообщений_' plus spid, joining partners for 'Партнеры' or documents
			// otherwise to build a readable name, writes each message to the daily error file,
			// then drops the table.
			string tableName = "##Список_сообщений_"+spid;
			string наименование;
			string джойн;
			if(operation=="Партнеры")
			{
				наименование ="'Партнер '+п.[Наименование партнера]";
				джойн= "JOIN [Партнеры] п (NOLOCK) ON сбщ.[Код партнера]=п.[Код партнера]";
			}
            else 
			{
				// Document names read like 'Документ №N от dd.mm.yyyy'; style 104 of CONVERT is
				// the dd.mm.yyyy format.
				наименование ="'Документ №'+д.[Номер документа]+' от '+CONVERT(VARCHAR(12),д.[Дата],104)";
				джойн= "JOIN [Документы] д (NOLOCK) ON сбщ.[Код документа]=д.[Код документа]";
			}

			if(string.IsNullOrEmpty(наименование) || string.IsNullOrEmpty(джойн)) return;
			
			string query = string.Format(
				"SELECT {0} as Наименование, сбщ.[Вид сообщения], сбщ.[Сообщение] FROM [{1}] сбщ {2}",
				наименование, tableName, джойн);

			using (var rd = sqlCnn.ExecuteReader(query))
			{
				while (rd.Read())
				{
					WriteToBaseErrorLog(exchangeFolderPath, copyToServiceLog, string.Format("Импорт {0}. {1} : {2}", rd["Наименование"], rd["Вид сообщения"], rd["Сообщение"]));
				}
			}

			// Runs after the reader is disposed, because a connection cannot run another command
			// while a reader is open unless multiple active result sets are enabled.
			sqlCnn.ExecuteNonQueryFmt("exec Удаление_временной_таблицы '{0}'", tableName);
        }
		#endregion

		/// <summary>
		/// Записывает в лог информацию об исключении
		/// </summary>
		/// <param name="log">Лог, в который должно быть записано сообщение</param>
		/// <param name="message">Сообщение для записи в лог</param>
		/// <param name="exception">Исключение, информацию о котором необходимо записать в лог</param>
		public static void ReportException(ILog log, string message, Exception exception)
		{
			// Throws ArgumentNullException for a null log or exception and also for an empty
			// message, then writes the message, a header line and the exception inside one log
			// context.
			if (log == null) throw new ArgumentNullException("log");
			if (String.IsNullOrEmpty(message)) throw new ArgumentNullException("message");
			if (exception == null) throw new ArgumentNullException("exception");

			using (var context = log.BeginContext())
			{
				context.WriteLine(message);
				context.WriteLine("Исключение:");
				context.WriteLine(exception);
			}
		}

		private void WriteToBaseErrorLog(string exchangeFolderPath, bool copyToServiceLog, string message)
		{
			// Appends to '!Ошибки/Ошибки' plus the current date in yyyyMMdd plus '.txt' under the
			// exchange folder, so each day gets its own file; the folder is created on first use.
			string directoryName = string.Format("{0}/{1}", exchangeFolderPath, "!Ошибки");
			string errorFile = string.Format(@"{0}/Ошибки{1}.txt", directoryName, DateTime.Now.ToString("yyyyMMdd"));

			if (!Directory.Exists(directoryName)) Directory.CreateDirectory(directoryName);

			// Append mode keeps earlier messages of the same day; each call opens and closes the
			// file.
			using (StreamWriter sw = new StreamWriter(errorFile, true))
			{
				sw.WriteLine(message);
			}

			// With copyToServiceLog set, the message also goes to the job's debug log.
			if (copyToServiceLog)
			{
				_debugLog.Print(message);
			}
		}

		private static void DeleteSharedFile(string filePath, int tryCounter = 5)
		{
			// Missing files are ignored. Each failed File.Delete is retried at once while the
			// counter, checked before it is decremented, has not gone below zero: with tryCounter
			// 3 the fifth failure rethrows, so up to five attempts are made.
			if (!File.Exists(filePath)) return;

			bool deleted = false;
			while (!deleted)
			{
				try
				{
					File.Delete(filePath);
					deleted = true;
				}
				catch (Exception)
				{
					if (tryCounter-- < 0) throw;
				}
			}
		}

		private int RemoveOldFiles(string directory, int daysBeforeExpiration = 7, string pattern = "*", ICollection<string> excludedFiles = null)
		{
			// Deletes files matching pattern whose last write time is more than
			// daysBeforeExpiration days before now, skipping full paths listed in excludedFiles,
			// and returns how many were deleted.
			if (!Directory.Exists(directory)) return 0;

			int counter = 0;
			var files = Directory.GetFiles(directory, pattern);
            _debugLog.Print("  Всего файлов - {0}", files.Length);
			foreach (var file in files)
			{
				if (excludedFiles == null || !excludedFiles.Contains(file))
				{
					var lastModifyTime = File.GetLastWriteTime(file);
					var timeSpan = DateTime.Now - lastModifyTime;
                    _debugLog.Print("{0} {1}дней", file, timeSpan.TotalDays);
					// Fractional days count: with 180, a file 180.5 days old is deleted and one
					// exactly 180 days old is kept.
					if (timeSpan.TotalDays > daysBeforeExpiration)
					{
						// With 3, up to five delete attempts are made; an exception after that
						// propagates out of RemoveOldFiles to the constructor's catch.
						DeleteSharedFile(file, 3);
						counter++;
					}
				}
			}
            _debugLog.Print("  Удалено файлов - {0}",counter);
			return counter;
		}
	}
}
