/*
 * Copies data from the MS SQL market database into the MySQL web shop database for one web shop.
 * DoWork first reads MySQL's max_allowed_packet, the list of export tables with their stored
 * procedures, and the MySQL schemas. It then runs a fixed sequence: settings, client actions, a
 * bulk copy of the listed tables, then the product tree, partners, individuals, files, documents,
 * dead-partner removal, reports and contract assignment. Each copy runs a stored procedure with
 * the shop code, loads the result into a LightDataTable and writes it as chunked multi-row
 * INSERTs. Several steps fill a staging table first, then merge it into the target with UPDATE,
 * INSERT and DELETE.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Transactions;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Data;

namespace GaldaTix.WebMagazinSync.Export
{
    /// <summary>
    /// One instance serves one market base and one web shop. It shares maxAllowedPacket, the loaded
    /// schemas and the loaded market tables between the steps of DoWork, so those steps depend on
    /// running in the order DoWork gives.
    /// </summary>
    public sealed class ExportWorker : Worker
    {
        private const string LogPrefixStartStop = ">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>";

        /// <summary>
        /// Names of MySQL tables that are not in the configured export list. FillTable gives its
        /// results these names, and LoadMySqlTablesSchema adds their schemas by name so that
        /// FindMySqlTableSchema can find them later.
        /// </summary>
        private const string TempDocumentsTableName = "временные_документы";
        private const string TempFilesTableName = "временные_файлы";
        private const string TempClientsTableName = "временные_партнеры";
        private const string IndividualsTableName = "физлица";
        private const string ReportTableName = "отчеты";
        private const string TovarTreeTableName = "дерево_ссылки";
        private const string GroupsTovarovTableName = "группы_товаров";
        private const string GroupsTipovTableName = "группы_типов";

        /// <summary>
        /// Used when the server value can't be read as a number or reads as zero.
        /// GenerateInsertByTable keeps each statement under a third of the packet size, so with
        /// this default a statement holds fewer than 65536 / 3 = 21845 characters.
        /// </summary>
        private const int DefaultMaxAllowedPacket = 64 * 1024;

        /// <summary>
        /// Stays null unless SetForceParams is called. Every check tests for null first, so null
        /// means neither AllImages nor ResetDocuments applies.
        /// </summary>
        private ForceExportParams exportParams;
        /// <summary>
        /// Set by GetMySqlSysVars and read only by GenerateInsertByTable to size INSERT chunks.
        /// </summary>
        private long maxAllowedPacket;

        /// <summary>
        /// Read-only list in the row order of the configuration table. Position i here matches
        /// position i in marketTablesSchema.
        /// </summary>
        private IList<ExportTableInfo> exportTablesInfo;
        /// <summary>
        /// Filled once per DoWork by LoadMySqlTablesSchema. Every later lookup goes through
        /// FindMySqlTableSchema.
        /// </summary>
        private List<TableSchema> mySqlTablesSchema;
        /// <summary>
        /// Sized to exportTablesInfo. A slot stays null when its MySQL table has no schema, and
        /// UpdateMySqlTable and Dispose both skip null slots.
        /// </summary>
        private LightDataTable[] marketTablesSchema;

        public ExportWorker(SqlConnection marketConnection, WebMagazin webMagazin, string marketBaseName, string workerName, DebugLog debugLog)
            : base(marketConnection, webMagazin, marketBaseName, workerName, debugLog, LogPrefixStartStop)
        {
        }

        /// <summary>
        /// A null argument leaves exportParams null. A non-null argument of another type makes the
        /// cast throw InvalidCastException.
        /// </summary>
        public override void SetForceParams(object @params)
        {
            exportParams = (ForceExportParams)@params;
        }

        /// <summary>
        /// The order matters: the packet size and the schemas must be known before any export, and
        /// marketTablesSchema must be allocated before LoadMarketTables fills it by index.
        /// </summary>
        public override void DoWork()
        {
            // Read in the finally block to choose the wording of the summary message.
            var exception = false;

            try
            {
                // Runs first because every later ExportTable call builds its chunks from
                // maxAllowedPacket.
                GetMySqlSysVars();
                // Must precede LoadMySqlTablesSchema, which walks exportTablesInfo to pick the
                // schemas it needs.
                LoadExportTables();
                // Stops only when schema loading threw and nothing had been loaded yet. The
                // finally block still runs and logs the run as completed without error.
                if (!LoadMySqlTablesSchema())
                {
                    return;
                }

                marketTablesSchema = new LightDataTable[exportTablesInfo.Count];

                ExportSettings();

                // Runs before any market data is read, with a context that carries the log, the
                // base name and both connections.
                ClientActions.DoWork(new WorkerContext(Log, MarketBaseName, MarketConnection, MySqlConnection, WebMagazin));

                // Exceptions from these two calls, and from the FillTable calls in UploadClients
                // and UpdoadIndividuals, reach the catch below and skip the remaining steps. The
                // other steps log their own errors and let the sequence go on.
                LoadMarketTables();
                UploadToMySql();
                UploadTovarTree();
                UploadClients();
                UpdoadIndividuals();
                UploadFiles();
                UploadDocumentsForClients();

                // Runs after UploadClients, so GetNonActiveWebClients reads the `Активный` values
                // that RefreshMySqlClients has just written.
                RemoveDeadClients();
                UploadReportsSoldTovar();
                // Runs last so that documents inserted by UploadDocumentsForClients in this run
                // can also receive a contract.
                UpdateDocsContract();
            }
            catch (Exception ex)
            {
                exception = true;
                Log.WriteException(ex, "Ошибка экспорта");
                ServiceEventLog.Error(string.Format("Ошибка экспорта, база '{0}', веб магазин '{1}'", MarketBaseName, WebMagazin.Name), ex);
            }
            finally
            {
                // Written on every exit path, including the early return when schemas could not be
                // loaded.
                var strbForLog = new StringBuilder()
                    .AppendFormat("База '{0}', веб магазин '{1}'.", MarketBaseName, WebMagazin.Name).AppendLine()
                    .AppendFormat("Экспорт выполнен{0}.", exception ? " с ошибкой" : string.Empty).AppendLine();
                ServiceEventLog.Information(strbForLog.ToString());
            }
        }

        /// <summary>
        /// Disposes the loaded market tables and skips slots that were never filled. Setting the
        /// field to null makes a second Dispose call skip the loop.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if(disposing && marketTablesSchema != null)
            {
                foreach(var table in marketTablesSchema)
                {
                    if(table != null)
                        table.Dispose();
                }
                marketTablesSchema = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Выгружает отчеты по проданным товарам для таблицы bp_Проданный_для_выплат_партнеру
        /// </summary>
        private void UploadReportsSoldTovar()
        {
            // An empty result returns before ClearTable, so the previous rows in the MySQL table
            // stay in place. Otherwise the table is fully replaced. The clear and the insert run
            // without a TransactionScope, and errors are only logged.
            Log.WriteLine("Выгрузка отчетов");
            try
            {
                using (var table = FillTable("wm_Отчет_о_проданных_товарах_для_оплаты_поставщику", ReportTableName))
                {
                    if (table.Rows.Count == 0)
                    {
                        Log.WriteLine("Нет отчетов для выгрузки.");
                        return;
                    }

                    var schema = FindMySqlTableSchema(ReportTableName);
                    ClearTable(ReportTableName);
                    ExportTable(table, schema);

                    Log.WriteLine("Отчеты выгружены, строк = {0}", table.Rows.Count);
                }
            }
            catch(Exception ex)
            {
                Log.WriteException(ex, "Ошибка выгрузки отчетов.");
            }
        }

        /// <summary>
        /// Sets a contract only on documents with `Код_договора` 0 and `Код_статуса` 4. It takes
        /// the partner's contract where `Текущий_договор` is 1 and `Договор_закрыт` is 0. Documents
        /// with no such contract keep 0 and are tried again on the next run.
        /// </summary>
        private void UpdateDocsContract()
        {
            Log.WriteLine("Простановка договоров для документов");
            try
            {
                MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                UPDATE  `документы`,
                        `договора`
                SET     `документы`.`Код_договора`      =   `договора`.`Код_договора`
                WHERE   `документы`.`Код_договора`      =   0                           AND
                        `документы`.`Код_статуса`       =   4                           AND
                        `документы`.`Код_партнера`      =   `договора`.`код_партнера`   AND
                        `договора`.`Текущий_договор`    =   1                           AND
                        `договора`.`Договор_закрыт`     =   0");
            }
            catch(Exception ex)
            {
                Log.WriteException(ex, "Ошибка простановки договоров.");
            }
        }


        /// <summary>
        /// Works in three phases. It rebuilds the market's wm_Партенры_для_удаления queue for this
        /// shop from partners that are inactive on the web side. It asks the stored procedure which
        /// partner codes to remove. It then deletes those partners and their data from MySQL.
        /// </summary>
        private void RemoveDeadClients()
        {
            try
            {
                // Only this shop's queue rows are removed, so queues of other shops sharing the
                // market base stay intact.
                MsSqlExtension.ExecuteNonQuery(MarketConnection, @"
                    DELETE FROM wm_Партенры_для_удаления
                    WHERE       [Код веб магазина]  =   @wmId", new SqlParameter("@wmId", WebMagazin.Cod));

                // Inserts one row per inactive partner code. Each row is a separate statement, so
                // a failure partway leaves part of the queue written.
                foreach (var clientId in GetNonActiveWebClients())
                {
                    MsSqlExtension.ExecuteNonQuery(MarketConnection, @"
                    INSERT INTO [wm_Партенры_для_удаления]
                                ([Код партнера],
                                 [Код веб магазина])
                    VALUES      (@clientId,
                                 @wmId)", new SqlParameter("@clientId", clientId), new SqlParameter("@wmId", WebMagazin.Cod));
                }

                var clientIds = new List<int>();

                // The codes are read into a list before any MySQL work starts, so this reader is
                // closed before the delete loop runs.
                using (var reader = MsSqlExtension.ExecuteReader(MarketConnection, CommandType.StoredProcedure, "wm_Список_удаленых_партнеров", new SqlParameter("@Kod_mag", WebMagazin.Cod)))
                {
                    while(reader.Read())
                    {
                        clientIds.Add(reader.GetInt32(0));
                    }
                    reader.Close();
                }

                // The per-partner deletes and the orphan cleanup are completed together by
                // tran.Complete. An exception before Complete leaves the scope uncompleted when it
                // is disposed.
                using(var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                {
                    foreach (var clientId in clientIds)
                    {
                        // Bank accounts are matched through `партнеры`.`Внутренний_код`, so they
                        // must be deleted while the partner row still exists.
                        MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `расчетные счета`
                    WHERE       `расчетные счета`.`Внутренний_код_партнера` IN
                                    (SELECT `партнеры`.`Внутренний_код`
                                     FROM   `партнеры`
                                     WHERE  `партнеры`.`код_партнера`   =   {0})", clientId);

                        MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `документы`
                    WHERE       `Код_партнера`  =   {0}", clientId);

                        MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `партнеры`
                    WHERE       `код_партнера`  =   {0}", clientId);
                    }

                    // Deletes turnover rows whose document no longer exists, including documents
                    // just deleted above. It runs even when no partner codes came back.
                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `товарооборот`
                    WHERE       NOT (`товарооборот`.`Код_документа` IN
                                        (SELECT  `документы`.`Код_документа`
                                            FROM    `документы`))");

                    tran.Complete();
                }

                // Counts the codes returned by the stored procedure, not the rows actually deleted
                // in MySQL.
                Log.WriteLine("RemoveDeadClients: Удалено {0} клиентов.", clientIds.Count);
            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка удаления клиентов из Веб магазина '{0}' удаленых в базе Маркета '{1}'", WebMagazin.Name, MarketBaseName);
            }
        }

        /// <summary>
        /// Перечитывает из базы Webmagazine активных пользователей, находит тех которые не активные и возвращает их коды
        /// </summary>
        /// <returns></returns>
        private IEnumerable<int> GetNonActiveWebClients()
        {
            // Partner code 0 is excluded, so a row with that code is never queued for deletion.
            var nonActiveWebClients = new List<int>();

            using (var reader = MySqlExtension.ExecuteReader(MySqlConnection, @"
                SELECT  `код_партнера`
                FROM    `партнеры`
                WHERE   `код_партнера`  <>  0 AND
                        `Активный`      =   0"))
            {
                while (reader.Read())
                {
                    nonActiveWebClients.Add(reader.GetInt32(0));
                }
                reader.Close();
            }

            return nonActiveWebClients;
        }

        /// <summary>
        /// Each setting is a separate UPDATE. The first failure logs and skips the settings after
        /// it. Flags are written as 1 or 0, and the SMTP key goes through Utils.ToMySqlBinaryString
        /// before it is written.
        /// </summary>
        private void ExportSettings()
        {
            try
            {
                ExportSetting("код_гостевого_прайса", WebMagazin.GuestPrice);
                ExportSetting("Разделение_по_складам", WebMagazin.SplitByStores ? 1 : 0);
                ExportSetting("дерево_из_типов", WebMagazin.ForTovarTreeUse);
                ExportSetting("Автоимпорт_документа_гостевого", WebMagazin.GetOrderNewClient ? 1 : 0);
                ExportSetting("mail_host", WebMagazin.SmtpServer);
                ExportSetting("mail_port", WebMagazin.SmtpPort);
                ExportSetting("mail_user", WebMagazin.SmtpFrom);
                ExportSetting("mail_pass", Utils.ToMySqlBinaryString(WebMagazin.SmtpKey));                

            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка экспорта настроек");
            }
        }

        /// <summary>
        /// Only updates existing parameter rows. A parameter missing from `общие_настройки` is not
        /// created, and the call changes nothing for it.
        /// </summary>
        private void ExportSetting(string paramName, object value)
        {
            MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                UPDATE  `общие_настройки`
                SET     `значение`  =   '{0}'
                WHERE   `параметр`  =   '{1}'", value, paramName);
        }

        /// <summary>
        /// Unlike UploadClients, an empty result does not return early. The MySQL table is still
        /// cleared and ends up empty, and both log lines are written.
        /// </summary>
        private void UpdoadIndividuals()
        {
            Log.WriteLine("Выгрузка физических лиц.");
            using (var table = FillTable("wm_Физические_лица", IndividualsTableName))
            {
                if (table.Rows.Count == 0)
                    Log.WriteLine("Физических лиц для выгрузки нет.");
                
                Log.WriteLine("Физических лиц для выгрузки: {0}", table.Rows.Count);

                try
                {
                    var schema = FindMySqlTableSchema(IndividualsTableName);
                    using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                    {
                        // table.TableName equals IndividualsTableName because FillTable assigned
                        // it, so this clears the physical table that the schema describes.
                        ClearTable(table.TableName);
                        // The mapping writes the source column `Пароль` to the MySQL column `bp`,
                        // passing the value through EncodeString and then ToMySqlBinaryString. A
                        // mapped column is included even if the schema has no column with its
                        // source name.
                        ExportTable(table, schema, new List<ColumnMappingInfo>
                        {
                            new ColumnMappingInfo("Пароль", "bp",
                                objValue => Utils.ToMySqlBinaryString(Utils.EncodeString((string) objValue))),
                        });
                        tran.Complete();
                    }
                }
                catch(Exception ex)
                {
                    Log.WriteException(ex, "Ошибка выгрузки физических лиц.");
                }
            }
        }

        /// <summary>
        /// An empty result returns before anything changes in MySQL, so `партнеры` keeps its
        /// current `Активный` flags. In that case RemoveDeadClients later works from the previous
        /// run's flags.
        /// </summary>
        private void UploadClients()
        {
            Log.WriteLine("Выгрузка партенров");

            using (var table = FillTable("wm_Партнеры", TempClientsTableName))
            {
                if (table.Rows.Count == 0)
                {
                    Log.WriteLine("Партнеров для выгрузки нет");
                    return;
                }

                Log.WriteLine("Партнеров для выгрузки: {0}", table.Rows.Count);

                // Declared outside the try so the catch can log whatever statements were generated
                // before the failure. They are null if generation itself failed.
                string updateStatement = null;
                string insertStatement = null;

                try
                {
                    var schema = FindMySqlTableSchema(TempClientsTableName);

                    // The statements use the staging table's schema, so every staging column
                    // except `Дата_обновления` must also exist in `партнеры`. The extra condition
                    // makes the UPDATE skip partners with `Изменен` equal to 1. New partners are
                    // still inserted regardless of that condition.
                    GenerateUpdateInsert(schema, "партнеры", TempClientsTableName, "код_партнера",
                        new[] { "Дата_обновления" },
                        "AND (`партнеры`.`Изменен` <> 1)", out updateStatement, out insertStatement);

                    ClearTable(table.TableName);
                    ExportTable(table, schema, new List<ColumnMappingInfo>
                    {
                        new ColumnMappingInfo("Пароль", "bp",
                            objValue => Utils.ToMySqlBinaryString(Utils.EncodeString((string) objValue))),
                    });

                    // Runs only after the staging table is filled, because both generated
                    // statements read from it.
                    RefreshMySqlClients(updateStatement, insertStatement);

                }
                catch (Exception ex)
                {
                    Log.WriteException(ex, "Ошибка выгрузки партнеров");
                    Log.WriteLine("UPDATE DEBUG:\n{0}", updateStatement);
                    Log.WriteLine("INSERT DEBUG:\n{0}", insertStatement);
                }
            }
        }

        /// <summary>
        /// Проставляем таблице клиентов изменения. Предполагается (но проверки относительно Маркета не делается) что данный метод в транзакции.
        /// </summary>
        /// <param name="updateStatement"></param>
        /// <param name="insertStatement"></param>
        private void RefreshMySqlClients(string updateStatement, string insertStatement)
        {
            // First marks every partner inactive. Then it copies staged values onto matching
            // partners and inserts partners not yet present. Partners that are absent from
            // staging, or skipped by the `Изменен` condition, keep `Активный` = 0.
            // RemoveDeadClients will then see them as inactive.
            using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                UPDATE  `партнеры`
                SET     `Активный`  =   0");


                int updateCount = MySqlExtension.ExecuteNonQuery(MySqlConnection, updateStatement);
                int insertCount = MySqlExtension.ExecuteNonQuery(MySqlConnection, insertStatement);

                Log.WriteLine("Обновлено строк: {0}", updateCount);
                Log.WriteLine("Добавлено строк: {0}", insertCount);

                tran.Complete();
            }
        }

        /// <summary>
        /// Generate two statements, one for update exists and one for insert not exists
        /// </summary>
        /// <param name="schema"></param>
        /// <param name="tableName">destination mysql table name</param>
        /// <param name="tempTableName">temp table names</param>
        /// <param name="uniqueColumnName">unique columnm</param>
        /// <param name="excludeColumns">exclude from UPDATE and INSERT statement</param>
        /// <param name="whereUpdate">use after where in update statement</param>
        /// <param name="updateStatement"></param>
        /// <param name="insertStatement"></param>
        private void GenerateUpdateInsert(TableSchema schema, string tableName, string tempTableName, string uniqueColumnName, ICollection<string> excludeColumns, string whereUpdate, out string updateStatement, out string insertStatement)
        {
            // Columns are dropped by exact name match against excludeColumns. The key column is
            // not excluded automatically, so it also appears in SET, assigned its own value.
            // Example: columns a,b,c, exclude b, target t, staging tt, key a, whereUpdate "AND x"
            // gives UPDATE `t`, `tt` SET `t`.`a`=`tt`.`a`,`t`.`c`=`tt`.`c` WHERE
            // (`t`.`a`=`tt`.`a`) AND x and INSERT INTO `t` (`a`,`c`) SELECT `a`,`c` FROM `tt`
            // WHERE NOT (`tt`.`a` IN (SELECT `t`.`a` FROM `t`)).
            var columnNames = new List<IDbField>();
            for (int colIndex = 0; colIndex < schema.Fields.Count; colIndex++)
            {
                if(!excludeColumns.Contains(schema.Fields[colIndex].ColumnName))
                    columnNames.Add(schema.Fields[colIndex]);
            }

            var sbUpdate = new StringBuilder();
            var sbInsert = new StringBuilder();
            var sbCols = new StringBuilder();

            // Сконструируем SQL запрос на обновление, имеем:
            // tableName - имя целевой таблицы
            // tempTableName - имя временной таблицы
            // columnNames - список имен колонок, которые нужно обновить данными из временной таблицы
            // uniqueColumnName - имя ключевого поля для join'а 
            sbUpdate.AppendFormat("UPDATE `{0}`, `{1}` SET ", tableName, tempTableName);
            sbInsert.AppendFormat("INSERT INTO `{0}` ", tableName);

            // Builds the SET list and the shared column list in one pass. A comma goes between
            // entries but not after the last one.
            for (int colIndex = 0; colIndex < columnNames.Count; colIndex++)
            {
                sbUpdate.AppendFormat("`{1}`.`{0}`=`{2}`.`{0}`", columnNames[colIndex].ColumnName, tableName, tempTableName);
                sbCols.AppendFormat("`{0}`", columnNames[colIndex].ColumnName);
                if (colIndex != columnNames.Count - 1)
                {
                    sbUpdate.Append(',');
                    sbCols.Append(',');
                }
            }

            sbUpdate.AppendFormat(" WHERE (`{1}`.`{0}`=`{2}`.`{0}`) ", uniqueColumnName, tableName, tempTableName);
            // whereUpdate is appended after a space, so it must begin with its own connective such
            // as AND.
            sbUpdate.Append(whereUpdate);


            sbInsert.AppendFormat("({0})", sbCols);
            sbInsert.AppendFormat(" SELECT {0} ", sbCols);
            // Inserts only staging rows whose key is not in the target yet. Together with the
            // UPDATE this gives an upsert keyed on uniqueColumnName.
            sbInsert.AppendFormat("FROM `{2}` WHERE NOT (`{2}`.`{0}` IN (SELECT `{1}`.`{0}` FROM `{1}`))", uniqueColumnName, tableName, tempTableName);

            updateStatement = sbUpdate.ToString();
            insertStatement = sbInsert.ToString();
        }

        /// <summary>
        /// When the stored procedure returns no rows, neither staging nor `файлы` is touched, so no
        /// files are deleted in MySQL.
        /// </summary>
        private void UploadFiles()
        {
            try
            {
                Log.WriteLine("Выгрузка файлов");

                using (var files = FillTable("wm_Файлы", TempFilesTableName))
                {
                    if (files.Rows.Count != 0)
                    {
                        Log.WriteLine("Файлов строк = {0}", files.Rows.Count);
                        UploadToTempFiles(files);
                        RefreshMySqlFiles();
                    }
                    else
                    {
                        Log.WriteLine("Файлы пустая");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка выгрузки файлов");
            }
        }

        /// <summary>
        /// сводит таблицу "файлы" с таблицей "временные_файлы" по полю "guid_файла"
        /// </summary>
        /// <param name="files"></param>
        private void UploadToTempFiles(ILightDataTable files)
        {
            // The clear and the refill share one scope, so staging is completed as a whole before
            // RefreshMySqlFiles reads it.
            using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                ClearTable(TempFilesTableName);
                var schema = FindMySqlTableSchema(TempFilesTableName);
                ExportTable(files, schema);
                tran.Complete();
            }
        }

        /// <summary>
        /// Rows with `тип_файла` 8 are left out of the update, the delete, and the existence check
        /// before the insert. A staged guid that matches only a type-8 row is therefore inserted as
        /// a new row. With AllImages set, all type-1 files are deleted first, so they come back
        /// only if staging holds them.
        /// </summary>
        private void RefreshMySqlFiles()
        {
            using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                if (exportParams != null && exportParams.AllImages)
                {
                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `файлы`
                    WHERE       `тип_файла` =   1");
                }

                MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    UPDATE  `файлы`,
                            `временные_файлы`
                    SET     `файлы`.`имя_на_фтп`    =   `временные_файлы`.`имя_на_фтп`,
                            `файлы`.`примечание`    =   `временные_файлы`.`примечание`,
                            `файлы`.`код_товара`    =   `временные_файлы`.`код_товара`,
                            `файлы`.`реальное_имя`  =   `временные_файлы`.`реальное_имя`,
                            `файлы`.`размер_файла`  =   `временные_файлы`.`размер_файла`,
                            `файлы`.`тип_файла`     =   `временные_файлы`.`тип_файла`
                    WHERE   `файлы`.`guid_файла`    =   `временные_файлы`.`guid_файла`  AND
                            `файлы`.`тип_файла`     <>  8");

                MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    INSERT INTO `файлы`
                                (`имя_на_фтп`,
                                 `guid_в_таблице`,
                                 `примечание`,
                                 `тип_файла`,
                                 `guid_файла`,
                                 `код_товара`,
                                 `реальное_имя`,
                                 `размер_файла`)
                    SELECT       `имя_на_фтп`,
                                 `guid_в_таблице`,
                                 `примечание`,
                                 `тип_файла`,
                                 `guid_файла`,
                                 `код_товара`,
                                 `реальное_имя`,
                                 `размер_файла`
                    FROM         `временные_файлы`
                    WHERE        NOT (`временные_файлы`.`guid_файла`    IN
                                        (SELECT `файлы`.`guid_файла`
                                         FROM   `файлы`
                                         WHERE  `тип_файла` <>  8))");

                // Removes non-type-8 files whose guid is no longer staged, so `файлы` mirrors the
                // current market result apart from type 8.
                MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                    DELETE FROM `файлы` 
                    WHERE       NOT (`файлы`.`guid_файла` IN 
                                        (SELECT `временные_файлы`.`guid_файла`
                                         FROM   `временные_файлы`)) AND 
                                `файлы`.`тип_файла` <>  8");

                tran.Complete();

                // Errors are ignored because UploadToTempFiles clears the staging table again
                // before its next fill.
                SilentClearTable(TempFilesTableName);
            }
        }

        /// <summary>
        /// Выгружает первичные документы
        /// </summary>
        private void UploadDocumentsForClients()
        {
            // With ResetDocuments, this shop's wm_Экспорт rows are deleted before the stored
            // procedure runs, so the procedure reads the emptied table.
            try
            {
                Log.WriteLine("Выгрузка первичных документов");

                if (exportParams != null && exportParams.ResetDocuments)
                {
                    MsSqlExtension.ExecuteNonQueryFmt(MarketConnection, @"
                        DELETE FROM [wm_Экспорт] 
                        WHERE       [Код магазина]  =   {0}", WebMagazin.Cod);
                }

                using (var documents = FillTable("wm_Документы_партнеров", TempDocumentsTableName))
                {
                    if (documents.Rows.Count != 0)
                    {
                        Log.WriteLine("Документы строк = {0}", documents.Rows.Count);

                        UploadToTempDoc(documents);
                        RefreshMySqlDocument(documents);
                    }
                    else
                    {
                        Log.WriteLine("Документы пустая");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка выгрузки документов");
            }
        }

        /// <summary>
        /// Merges staged documents into `документы` and then records the outcome in the market's
        /// wm_Экспорт. Rows with `удален` true drop their wm_Экспорт entry, joined through
        /// Документы.GUID. All other rows get a new (shop code, document code) row. The inserts go
        /// as one batch and the deletes as another.
        /// </summary>
        private void RefreshMySqlDocument(ILightDataTable documents)
        {
            using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                // The reset branch deletes every document except `Код_типа_операции` 5 and inserts
                // all staged rows. It does not filter on `удален`, unlike the normal branch.
                if (exportParams != null && exportParams.ResetDocuments)
                {
                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                        DELETE FROM `документы`
                        WHERE       `Код_типа_операции` <>  5");

                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                        INSERT INTO `документы`
                                    (`Дата`, 
                                     `Номер_документа`, 
                                     `Код_типа_операции`, 
                                     `Код_партнера`, 
                                     `Код_договора`, 
                                     `Сумма`, 
                                     `guid`, 
                                     `Код_формы_оплаты`)
                        SELECT      `Дата`, 
                                    `Номер_документа`, 
                                    `Код_типа_операции`, 
                                    `Код_партнера`, 
                                    `Код_договора`, 
                                    `Сумма`, 
                                    `GUID`,
                                    `Код_формы_оплаты`
                        FROM        `временные_документы`");
                }
                else
                {
                    // Normal mode updates documents whose guid is staged and not marked deleted.
                    // It inserts staged guids that are missing, then deletes documents whose
                    // staged row has `удален` = 1.
                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                        UPDATE  `документы`,
                                `временные_документы`
                        SET     `документы`.`Дата`              =   `временные_документы`.`Дата`,
                                `документы`.`Номер_документа`   =   `временные_документы`.`Номер_документа`,
                                `документы`.`Код_типа_операции` =   `временные_документы`.`Код_типа_операции`,
                                `документы`.`Код_партнера`      =   `временные_документы`.`Код_партнера`,
                                `документы`.`Код_договора`      =   `временные_документы`.`Код_договора`,
                                `документы`.`Сумма`             =   `временные_документы`.`Сумма`,
                                `документы`.`Код_формы_оплаты`  =   `временные_документы`.`Код_формы_оплаты`
                        WHERE   `документы`.`guid`              =   `временные_документы`.`GUID`    AND
                                `временные_документы`.`удален`  =   0");

                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                        INSERT INTO `документы`
                                    (`Дата`,
                                     `Номер_документа`,
                                     `Код_типа_операции`,
                                     `Код_партнера`,
                                     `Код_договора`,
                                     `Сумма`,
                                     `guid`,
                                     `Код_формы_оплаты`)
                        SELECT       `Дата`,
                                     `Номер_документа`,
                                     `Код_типа_операции`,
                                     `Код_партнера`,
                                     `Код_договора`,
                                     `Сумма`,
                                     `GUID`,
                                     `Код_формы_оплаты`
                        FROM         `временные_документы`
                        WHERE        (NOT (`временные_документы`.`GUID` IN (
                                                SELECT `документы`.`guid`
                                                FROM `документы`)))             AND
                                     (`временные_документы`.`удален`    =   0)");

                    MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                        DELETE FROM `документы`
                        WHERE       `документы`.`GUID` IN 
                                        (SELECT `временные_документы`.`GUID`
                                         FROM   `временные_документы`
                                         WHERE  `временные_документы`.`удален`  =   1)");
                }

                // The market-side statements are batched into two strings so each set goes to MS
                // SQL in one call.
                var sbDocsToDelete = new StringBuilder();
                var sbDocsToAdd = new StringBuilder();

                var docCol = documents.Columns.IndexOf("Код_документа");
                var delCol = documents.Columns.IndexOf("удален");
                var guidCol = documents.Columns.IndexOf("GUID");

                for (int rowIndex = 0; rowIndex < documents.Rows.Count; rowIndex++)
                {
                    // The cast needs `удален` to hold a boolean in every row. A DBNull value makes
                    // it throw and abandons the scope.
                    if ((bool)documents.Rows[rowIndex][delCol])
                    {
                        sbDocsToDelete.AppendFormat(@"
                    DELETE FROM wm_Экспорт
                    FROM        wm_Экспорт
                    INNER JOIN  Документы
                            ON  wm_Экспорт.[Код документа]  =   Документы.[Код документа]
                    WHERE       (wm_Экспорт.[Код магазина]  =   {0})    AND 
                                (Документы.GUID             =   '{1}');", WebMagazin.Cod, documents.Rows[rowIndex][guidCol]);
                        continue;
                    }

                    sbDocsToAdd.AppendFormat(@"
                    INSERT INTO wm_Экспорт
                    VALUES      ({0},
                                 {1})", WebMagazin.Cod, documents.Rows[rowIndex][docCol]);
                }

                if (sbDocsToAdd.Length != 0)
                {
                    MsSqlExtension.ExecuteNonQuery(MarketConnection, sbDocsToAdd.ToString());
                }

                if (sbDocsToDelete.Length != 0)
                {
                    MsSqlExtension.ExecuteNonQuery(MarketConnection, sbDocsToDelete.ToString());
                }

                tran.Complete();

                // Errors are ignored because UploadToTempDoc clears the staging table before each
                // fill.
                SilentClearTable(TempDocumentsTableName);
            }
        }

        /// <summary>
        /// The clear and the fill share one scope, like UploadToTempFiles.
        /// </summary>
        private void UploadToTempDoc(ILightDataTable documents)
        {
            using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
            {
                ClearTable(TempDocumentsTableName);
                var schema = FindMySqlTableSchema(TempDocumentsTableName);
                ExportTable(documents, schema);
                tran.Complete();
            }
        }

        /// <summary>
        /// Returns false only when an exception occurred before any schema was stored. Configured
        /// tables missing from MySQL are warned about and skipped. The fixed staging and helper
        /// tables are added by name in every case. mySqlTablesSchema is created before any MySQL
        /// call, so the catch can count it.
        /// </summary>
        private bool LoadMySqlTablesSchema()
        {
            try
            {
                mySqlTablesSchema = new List<TableSchema>();
                var tablesSchemaCollection = MySqlExtension.GetAllTablesSchema(MySqlConnection);

                foreach (var tableInfo in exportTablesInfo)
                {
                    var itemSchema = tablesSchemaCollection[tableInfo.MySqlTableName];
                    if (itemSchema == null)
                    {
                        var str = string.Format("Таблица '{0}' не найдена в MySql.", tableInfo.MySqlTableName);
                        ServiceEventLog.Warrning(str);
                        Log.WriteLine(str);
                        continue;
                    }

                    mySqlTablesSchema.Add(itemSchema);
                }

                var schemaTempDocuments = tablesSchemaCollection[TempDocumentsTableName];
                mySqlTablesSchema.Add(schemaTempDocuments);

                var schemaTempFiles = tablesSchemaCollection[TempFilesTableName];
                mySqlTablesSchema.Add(schemaTempFiles);

                var schemeTempClients = tablesSchemaCollection[TempClientsTableName];
                mySqlTablesSchema.Add(schemeTempClients);

                var schemaReport = tablesSchemaCollection[ReportTableName];
                mySqlTablesSchema.Add(schemaReport);

                var schemaTovarTree = tablesSchemaCollection[TovarTreeTableName];
                mySqlTablesSchema.Add(schemaTovarTree);

                var schemaGroupsTovarov = tablesSchemaCollection[GroupsTovarovTableName];
                mySqlTablesSchema.Add(schemaGroupsTovarov);

                var schemaGroupsTipov = tablesSchemaCollection[GroupsTipovTableName];
                mySqlTablesSchema.Add(schemaGroupsTipov);

                var schemaIndividual = tablesSchemaCollection[IndividualsTableName];
                mySqlTablesSchema.Add(schemaIndividual);
            }
            catch (Exception ex)
            {
                var str = "Не могу получить информацию о таблицах MySql.";
                ServiceEventLog.Error(str, ex);
                Log.WriteException(ex, str);

                return mySqlTablesSchema.Count != 0;
            }

            return true;
        }

        /// <summary>
        /// Reads every row of the configuration table without locking. A DBNull in either name
        /// column makes the string cast throw, and that exception reaches DoWork.
        /// </summary>
        private void LoadExportTables()
        {
            var exportTables = new List<ExportTableInfo>();

            using (var reader = MsSqlExtension.ExecuteReader(MarketConnection, @"
                SELECT  *
                FROM    [wm_Таблицы_экспорта_Веб_магазина]  WITH(NOLOCK)"))
            {
                while(reader.Read())
                {
                    exportTables.Add(new ExportTableInfo((string)reader["Наименование таблицы в MySql"], (string)reader["Хранимая процедура"]));
                }
                reader.Close();
            }
            exportTablesInfo = exportTables.AsReadOnly();
        }

        /// <summary>
        /// Выгружает дерево товаров
        /// </summary>
        private void UploadTovarTree()
        {
            try
            {
                if (!IsNeedUploadTovarTree())
                    return;

                string spNameTypes, spNameLinks;
                string tableType;

                if (WebMagazin.ForTovarTreeUse == 0)
                {
                    spNameTypes = "wm_Группы_товаров";
                    spNameLinks = "wm_Группы_товаров_ссылки";
                    
                    tableType = GroupsTovarovTableName;
                }
                else
                {
                    spNameTypes = "wm_Группы_типов";
                    spNameLinks = "wm_Группы_типов_ссылки";
                    
                    tableType = GroupsTipovTableName;
                }

                using (var tran = new TransactionScope(TransactionScopeOption.Required, TimeSpan.MaxValue))
                {
                    ExportTable(spNameTypes, tableType);
                    ExportTable(spNameLinks, TovarTreeTableName);
                    tran.Complete();
                }
            }
            catch (Exception ex)
            {
                Log.WriteException(ex, "Ошибка выгрузки дерева товаров.");
            }
        }

        /// <summary>
        /// Replaces the whole MySQL table with the procedure result. An empty result still clears
        /// the table.
        /// </summary>
        private void ExportTable(string spName, string tableName)
        {
            using (var types = FillTable(spName, tableName))
            {
                var schema = FindMySqlTableSchema(tableName);
                ClearTable(tableName);
                ExportTable(types, schema);
                Log.WriteLine("Таблица '{0}' выгружена, строк = {1}", tableName, types.Rows.Count);
            }
        }

        /// <summary>
        /// Returns false when `режимы_работы` has no row with `Код_режима` 1 or its value is NULL.
        /// Otherwise Convert.ToBoolean decides, so 1 gives true and 0 gives false.
        /// </summary>
        private bool IsNeedUploadTovarTree()
        {
            var tableWorkingMode = MySqlExtension.ExecuteScalar(MySqlConnection, "SELECT Разрешенный FROM режимы_работы WHERE Код_режима=1");
            return !(tableWorkingMode == null || Convert.IsDBNull(tableWorkingMode)) && Convert.ToBoolean(tableWorkingMode);
        }

        private void UploadToMySql()
        {
            // Declared outside the delegate, so a later attempt resumes at the table that failed.
            // Tables already committed are not exported again.
            int index = 0;

            int retryCount = ServiceConfig.Instance.ExportRetryPerJobExecute;
            Exception exception = null;
            bool ok = Utils.RetryExecute<LightDataTable[]>(retryCount, (iteration, t) =>
            {
                try
                {
                    Log.WriteLine("Загружаю данные в MySql, попытка = {0}", iteration + 1);

                    // Sets the update-lock flag in MySQL for the duration of the bulk copy. The
                    // success path clears it, and the failure path tries to clear it and ignores
                    // errors.
                    LockMySqlDb();
                    while (index < marketTablesSchema.Length)
                    {
                        UpdateMySqlTable(marketTablesSchema[index]);
                        index++;
                    }
                    UnlockMySqlDb();
                    return true;
                }
                catch (Exception ex)
                {
                    exception = ex;
                    try
                    {
                        UnlockMySqlDb();
                    }
                    catch
                    {
                    }
                    // Every failed attempt except the last is logged here. After the last one, the
                    // exception is rethrown below and DoWork logs it.
                    if (iteration != (retryCount - 1))
                    {
                        Utils.ReportException(Log, string.Format("Ошибка обновления таблицы {0}",marketTablesSchema[index].TableName), ex);
                    }
                    return false;
                }
            }, null);
            if (!ok && exception != null)
                throw exception;

            Log.WriteLine("Данные загружены в MySql");
        }

        /// <summary>
        /// Null slots belong to tables without a MySQL schema and are skipped. Each table is
        /// cleared and refilled inside a MySQL transaction that is rolled back and rethrown on
        /// failure. An empty source still leaves the target cleared.
        /// </summary>
        private void UpdateMySqlTable(ILightDataTable table)
        {
            if (table == null)
                return;


            using (var tran = MySqlConnection.BeginTransaction())
            {
                try
                {
                    var schema = FindMySqlTableSchema(table.TableName);
                    ClearTable(table.TableName);
                    Log.WriteLine("{0} Очищена", table.TableName);
                    if (table.Rows.Count != 0)
                    {
                        ExportTable(table, schema);
                        Log.WriteLine("{0} Загружена", table.TableName);
                    }
                    else
                        Log.WriteLine("{0} Пустая", table.TableName);

                    tran.Commit();
                }
                catch
                {
                    tran.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Only tables whose MySQL schema was found are read. The others keep a null slot at the
        /// same index.
        /// </summary>
        private void LoadMarketTables()
        {
            Log.WriteLine("Загружаю данные из MsSql:");
            for (int i = 0; i < exportTablesInfo.Count; i++)
            {
                var tableName = exportTablesInfo[i].MySqlTableName;
                // Если есть схема таблице в MySql то читаем данные её
                if (FindMySqlTableSchema(tableName) != null)
                {
                    Log.WriteLine("{0} = {1}", tableName, exportTablesInfo[i].StoreProcName);
                    marketTablesSchema[i] = FillTable(exportTablesInfo[i].StoreProcName, exportTablesInfo[i].MySqlTableName);
                    Log.WriteLine("Строк: {0}", marketTablesSchema[i].Rows.Count);
                }
            }
        }

        /// <summary>
        /// Получает нужные системные переменные из MySql, вначале try.. только больно MySql.NET к размерам относится уважительно
        /// </summary>
        private void GetMySqlSysVars()
        {
            using (var reader = MySqlExtension.ExecuteReader(MySqlConnection, CommandBehavior.SingleRow, @"show variables like 'max_allowed_packet'"))
            {
                if (reader.Read())
                {
                    maxAllowedPacket = SafeConvertToLong(reader[1], DefaultMaxAllowedPacket);
                }
                reader.Close();
            }
            Log.WriteLine("maxAllowedPacket = {0}", maxAllowedPacket);
        }

        /// <summary>
        /// Strings are parsed directly, and byte arrays are decoded as ASCII and then parsed. Any
        /// other type is logged and gives the default. A zero result also gives the default, so
        /// "4194304" returns 4194304, while "0" or "abc" return defaultValue. The value must not be
        /// null, because GetType is called on it.
        /// </summary>
        private static long SafeConvertToLong(object value, long defaultValue)
        {
            var res = defaultValue;

            switch (value.GetType().Name)
            {
                case "String":
                    long l;
                    if (long.TryParse((string)value, out l))
                        res = l;
                    break;
                case "Byte[]":
                    try
                    {
                        if (long.TryParse(Encoding.ASCII.GetString((byte[])value), out l))
                            res = l;
                    }
                    catch
                    {
                        res = defaultValue;
                    }
                    break;
                default:
                    Service.Log.WriteLine("SafeConvertToLong, default case, type name = {0}", value.GetType().FullName);
                    break;
            }

            return res == 0 ? defaultValue : res;
        }

        /// <summary>
        /// Removes all rows of the named MySQL table. The name is placed inside backticks.
        /// </summary>
        private void ClearTable(string tableName)
        {
            MySqlExtension.ExecuteNonQuery(MySqlConnection, @"DELETE FROM `{0}`", tableName);
        }

        /// <summary>
        /// Any failure is ignored, so a leftover staging table is not reported.
        /// </summary>
        private void SilentClearTable(string tableName)
        {
            try
            {
                ClearTable(tableName);
            }
            catch
            {
            }
        }

        private void LockMySqlDb()
        {
            LockUnlockMySqlDb(true);
        }    

        private void UnlockMySqlDb()
        {
            LockUnlockMySqlDb(false);
        }

        /// <summary>
        /// Writes 1 or 0 to `блокировка_обновления` in every row of `настройки`.
        /// </summary>
        private void LockUnlockMySqlDb(bool doLock)
        {
            MySqlExtension.ExecuteNonQuery(MySqlConnection, @"
                UPDATE  `настройки`
                SET     `блокировка_обновления` =   {0}", doLock ? 1 : 0);
        }

        private LightDataTable FillTable(string storedProcName, string tableName)
        {
            DebugLog.Print("FillTable: sp='{0}' table='{1}' WebMagazinId='{2}'", storedProcName, tableName, WebMagazin.Cod);
            using (var cmd = MsSqlExtension.CreateMsSqlCommand(MarketConnection, storedProcName))
            {
                cmd.CommandType = CommandType.StoredProcedure;
                var p = cmd.Parameters.Add("@Kod_mag", SqlDbType.Int);
                p.Direction = ParameterDirection.Input;
                p.Value = WebMagazin.Cod;

                using (var reader = cmd.ExecuteReader())
                {
                    var result = LightDataTable.FromReader(reader);
                    result.TableName = tableName;
                    reader.Close();
                    return result;
                }
            }
        }

        private void ExportTable(ILightDataTable table, TableSchema dstTableSchema)
        {
            ExportTable(table, dstTableSchema, new List<ColumnMappingInfo>());
        }

        /// <summary>
        /// Runs the chunks in order, outside any transaction of its own. A failure partway leaves
        /// the earlier chunks written unless a surrounding transaction discards them.
        /// </summary>
        private void ExportTable(ILightDataTable table, TableSchema dstTableSchema, List<ColumnMappingInfo> columnsMapping)
        {
            var statements = GenerateInsertByTable(table, dstTableSchema, columnsMapping);

            foreach (var sqls in statements)
            {
                try
                {
                    MySqlExtension.ExecuteNonQuery(MySqlConnection, sqls);
                }
                catch (SqlException)
                {
                    if (Service.ServiceUtils.IsAdvancedLogging)
                    {
                        Log.WriteLine("Выполнение: {0}", sqls);
                    }

                    throw;
                }
            }
        }

        /// <summary>
        /// Turns one cell value into the SQL text placed in a VALUES list.
        /// </summary>
        private delegate string MappingValueConverter(object value);

        /// <summary>
        /// Routes the source column InName to the MySQL column OutName, with ValueConverter
        /// producing the value text. A mapped column skips the type check in FindMySqlColumn.
        /// </summary>
        private sealed class ColumnMappingInfo
        {
            private readonly string inName;
            private readonly string outName;
            private readonly MappingValueConverter valueConverter;

            public ColumnMappingInfo(string inName, string outName, MappingValueConverter valueConverter)
            {
                this.inName = inName;
                this.outName = outName;
                this.valueConverter = valueConverter;
            }

            public string InName 
            {
                get { return inName; }
            }

            public string OutName
            {
                get { return outName; }
            }

            public MappingValueConverter ValueConverter
            {
                get { return valueConverter; }
            }
        }

        /// <summary>
        /// Keeps a source column if it has a mapping, or if FindMySqlColumn finds it with a
        /// compatible type. Other columns are logged and left out. Rows are rendered as value
        /// tuples and packed into INSERT statements, each kept under maxAllowedPacket / 3
        /// characters. An empty table gives an empty list.
        /// </summary>
        private IEnumerable<string> GenerateInsertByTable(ILightDataTable table, TableSchema dstTableSchema, List<ColumnMappingInfo> columnsMapping)
        {
            // индексы колонок по которым будем передавать информацию
            var usedIndexColumns = new List<int>(table.Columns.Count);

            for (int colIndex = 0; colIndex < table.Columns.Count; colIndex++)
            {
                int column = colIndex;
                if (columnsMapping.Find(cmi => cmi.InName == table.Columns[column].ColumnName) != null)
                {
                    usedIndexColumns.Add(colIndex);
                }
                else if (!FindMySqlColumn(table.Columns[colIndex], dstTableSchema))
                {
                    LogMismatchColumns(table, colIndex, dstTableSchema);
                }
                else
                {
                    usedIndexColumns.Add(colIndex);
                }
            }

            // The target is the source table's own name, so callers depend on FillTable having
            // named it after the MySQL table.
            var sqlTemp = string.Format("INSERT INTO `{0}` ", table.TableName);

            var sql = new StringBuilder();
            sql.Append('(');
            for (int i = 0; i < usedIndexColumns.Count; i++)
            {
                int column = i;
                var columnMappingInfo = columnsMapping.Find(cmi => cmi.InName == table.Columns[usedIndexColumns[column]].ColumnName);
                sql.AppendFormat("`{0}`", columnMappingInfo != null
                    ? columnMappingInfo.OutName
                    : table.Columns[usedIndexColumns[i]].ColumnName);
                if (i != usedIndexColumns.Count-1) sql.Append(',');
            }
            sql.Append(')');

            Log.WriteLine("Колонки: {0}", sql.ToString());


            sql.Append(" VALUES ");
            var sqlColumns = sql.ToString();

            var sqlFinal = new StringBuilder();
            bool b = false;
            var result = new List<string>();

            sqlFinal.Append(sqlTemp).Append(sqlColumns);
            for (int rowIndex = 0; rowIndex < table.Rows.Count; rowIndex++)
            {
                sql = new StringBuilder();
                sql.Append('(');
                for (int i = 0; i < usedIndexColumns.Count; i++)
                {
                    int column = i;
                    var columnMappingInfo = columnsMapping.Find(cmi => cmi.InName == table.Columns[usedIndexColumns[column]].ColumnName);
                    sql.Append(columnMappingInfo != null
                        ? columnMappingInfo.ValueConverter(table.Rows[rowIndex][usedIndexColumns[i]])
                        : Utils.ConvertToString(table.Rows[rowIndex][usedIndexColumns[i]]));
                    if (i != usedIndexColumns.Count - 1) sql.Append(',');
                }
                sql.Append(')');

                // Lengths are counted in characters. Example with limit 21845, a 40-character
                // header and 10000-character rows: row 1 makes 10040 and row 2 makes 20051. Row 3
                // would exceed the limit, so the statement holding rows 1 and 2 is saved and row 3
                // starts a new one.
                if (sqlFinal.Length + sql.Length < maxAllowedPacket/3)
                {
                    // b stays true after a flush, but a flushed row goes through the else branch,
                    // so no comma follows a fresh header.
                    if (b)
                        sqlFinal.Append(',');
                    b = true;
                }
                else
                {
                    result.Add(sqlFinal.ToString());
                    sqlFinal = new StringBuilder();
                    sqlFinal.Append(sqlTemp).Append(sqlColumns);
                }
                sqlFinal.Append(sql);
            }

            // The last open statement is saved here, because the loop saves only when a row
            // overflows.
            if (table.Rows.Count != 0)
                result.Add(sqlFinal.ToString());
            return result;
        }

        /// <summary>
        /// Writes the MS SQL name and type of the dropped column. It then writes the MySQL name in
        /// lower case and its type when a column of that name exists, or "Не найдено" when none
        /// does.
        /// </summary>
        private void LogMismatchColumns(ILightDataTable table, int col, TableSchema dstTableSchema)
        {
            Log.WriteLine("Соответсвие колонок не найдено (значения для них не будут выгружены):");
            Log.WriteLine("MsSql column name : {0}", table.Columns[col].ColumnName);
            Log.WriteLine("MsSql data type   : {0}", table.Columns[col].DataType.Name);

            string mySqlTypeName = string.Empty;
            var mySqlCol = dstTableSchema.Fields[table.Columns[col].ColumnName];
            if (mySqlCol != null)
            {
                mySqlTypeName = mySqlCol.DataTypeName;
            }

            Log.WriteLine("MySql column name : {0}", mySqlCol == null ? "Не найдено" : table.Columns[col].ColumnName.ToLower());
            Log.WriteLine("MySql data type   : {0}", mySqlCol == null ? "Не найдено" : mySqlTypeName);
        }

        /// <summary>
        /// A column matches only if the schema has a field with its name and the types agree. Int32
        /// matches "int" or "tinyint" prefixes but not "bigint". DateTime matches "date" and
        /// "datetime". Boolean needs the whole name "tinyint". Types with no case, such as Int64 or
        /// Guid, are logged and rejected.
        /// </summary>
        private bool FindMySqlColumn(LightDataColumn column, TableSchema schema)
        {
            var tableCol = schema.Fields[column.ColumnName];
            if (tableCol == null)
                return false;

            var mySqlTypeName = tableCol.DataTypeName;
            var mySqlTypeCheck = column.DataType.Name;
            switch (mySqlTypeCheck)
            {
                case "Boolean":
                    return String.Compare(mySqlTypeName, "tinyint", true) == 0;
                case "Byte":
                case "Int16":
                case "Int32":
                case "SByte":
                case "UInt16":
                case "Uint32":
                    return mySqlTypeName.StartsWith("int", StringComparison.OrdinalIgnoreCase) || mySqlTypeName.StartsWith("tinyint", StringComparison.OrdinalIgnoreCase);
                case "String":
                    return mySqlTypeName.StartsWith("varchar", StringComparison.OrdinalIgnoreCase);
                case "DateTime":
                    return mySqlTypeName.StartsWith("date", StringComparison.OrdinalIgnoreCase);
                case "Decimal":
                    return mySqlTypeName.StartsWith("decimal", StringComparison.OrdinalIgnoreCase);
                case "Double":
                    return mySqlTypeName.StartsWith("double", StringComparison.OrdinalIgnoreCase);
                case "Float":
                    return mySqlTypeName.StartsWith("double", StringComparison.OrdinalIgnoreCase) ||
                           mySqlTypeName.StartsWith("float", StringComparison.OrdinalIgnoreCase);
                default:
                    Log.WriteLine("Не известный тип '{0}' (MySql тип '{1}')", column.DataType.Name, mySqlTypeName);
                    break;
            }
            return false;
        }

        /// <summary>
        /// Compares names ignoring case and returns the first match, or null when no schema has
        /// that name.
        /// </summary>
        private TableSchema FindMySqlTableSchema(string tableName)
        {
            return mySqlTablesSchema.Find(t => string.Compare(t.TableName, tableName, true) == 0);
        }

        /// <summary>
        /// Pairs a MySQL target table with the MS SQL stored procedure that fills it, as read from
        /// the configuration table.
        /// </summary>
        private sealed class ExportTableInfo
        {
            public ExportTableInfo(string mySqlTableName, string storeProcName)
            {
                MySqlTableName = mySqlTableName;
                StoreProcName = storeProcName;
            }

            public string MySqlTableName { get; private set; }
            public string StoreProcName { get; private set; }
        }
    }
}
