/*
 * Reads table shapes from an MS SQL Server database and creates matching empty tables on a MySQL
 * server. Export tables come from a catalog of table names, stored procedures and parameters, and
 * each procedure is run with placeholder arguments only to read its result schema. Two fixed
 * import tables are read with SELECT * and get extra columns. Column descriptions flow as
 * ColumnInfo lists into GenerateCreateStatement, which renders CREATE TABLE text through
 * DefaultMapping, and CreateMySqlTable executes it. CreateSchema also creates and seeds a service
 * table, and the private IsLogginOn flag mutes per-table logging while it does.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Text;
using MySql.Data.MySqlClient;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using C = PdaExchangeUtils.ColumnMappingActionsCollection;
using ClmInfo = PdaExchangeUtils.ColumnInfo;

namespace PdaExchangeUtils
{
    /// <summary>
    /// Обмен с PDA: создает схему БД MySql на основе исходной схемы БД Маркета
    /// </summary>
    public class PdaExchangeMySqlSchemaCreator
    {
        #region Fields

        /// <summary>
        /// Receives progress messages; the two-argument constructor supplies a log that discards
        /// them.
        /// </summary>
        private readonly ISimpleLog log;

        #endregion

        #region Constructors

        /// <summary>
        /// Инициализирует новый экземпляр PdaExchangeMySqlSchemaCreator
        /// </summary>
        /// <param name="log">Лог для вывода сообщений</param>
        /// <param name="msSqlConnectionString">Строка подключения к БД Маркета в MS SQL Server</param>
        /// <param name="mySqlConnectionString">Строка подключения к БД на сервере MySql для обмена с КПК</param>
        public PdaExchangeMySqlSchemaCreator(ISimpleLog log, string msSqlConnectionString, string mySqlConnectionString)
        {
            if (log == null)
            {
                throw new ArgumentNullException("log");
            }
            if (string.IsNullOrEmpty(msSqlConnectionString))
            {
                throw new ArgumentNullException("msSqlConnectionString");
            }
            if (string.IsNullOrEmpty(mySqlConnectionString))
            {
                throw new ArgumentNullException("mySqlConnectionString");
            }
            this.log = log;
            // Table names are logged by default; only CreateSchema turns this off, around the
            // service table.
            IsLogginOn = true;
            MsSqlConnectionString = msSqlConnectionString;
            MySqlConnectionString = mySqlConnectionString;
        }

        /// <summary>
        /// Инициализирует новый экземпляр PdaExchangeMySqlSchemaCreator без вывода сообщений в лог
        /// </summary>
        /// <param name="msSqlConnectionString">Строка подключения к БД Маркета в MS SQL Server</param>
        /// <param name="mySqlConnectionString">Строка подключения к БД на сервере MySql для обмена с КПК</param>
        public PdaExchangeMySqlSchemaCreator(string msSqlConnectionString, string mySqlConnectionString)
            : this(NullSimpleLog.Null, msSqlConnectionString, mySqlConnectionString)
        {
        }

        #endregion

        #region Properties

        /// <summary>
        /// Возвращает/устанавливает строку подключения к БД Маркета в MS SQL Server
        /// </summary>
        public string MsSqlConnectionString { get; set; }

        /// <summary>
        /// Возвращает/устанавливает строку подключения к БД на сервере MySql
        /// </summary>
        public string MySqlConnectionString { get; set; }

        /// <summary>
        /// Read by GenerateCreateStatement to decide whether to log each table name.
        /// </summary>
        private bool IsLogginOn { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Удаляет таблицы из БД обмена с КПК на сервере MySql
        /// </summary>
        public void CleanMySqlBase()
        {
            log.WriteLine("Удаляю таблицы на MySql сервере");
            // Every table name is collected before any DROP runs, because the connection cannot
            // execute another command while the SHOW TABLES reader is still open.
            var tables = new List<string>();
            using (var cnn = new MySqlConnection(MySqlConnectionString))
            {
                cnn.Open();
                try
                {
                    using (var reader = cnn.ExecuteReader("SHOW TABLES"))
                    {
                        while (reader.Read())
                        {
                            tables.Add(reader.GetString(0));
                        }
                        reader.Close();
                    }
                    foreach (var table in tables)
                    {
                        // The name is placed inside backtick quotes, and any backtick in it is
                        // doubled so the identifier stays quoted.
                        cnn.ExecuteNonQuery("DROP TABLE `{0}`", table.Replace("`", "``"));
                    }
                }
                finally
                {
                    cnn.Close();
                }
            }
        }

        /// <summary>
        /// Создает схему БД на сервере MySql для обмена с КПК
        /// </summary>
        public void CreateSchema()
        {
            // The full statement list is built from MS SQL before any MySQL table is touched, so a
            // failure while reading the source schema creates nothing.
            var tablesCreateStatements = BuildMsSqlSchema();
            log.WriteLine("Создаю таблицы на MySql сервере...");
            CreateMySqlTable(tablesCreateStatements);
            // Muted so the service table's name does not appear in the logged table list.
            IsLogginOn = false;
            CreateServiceTable();
            IsLogginOn = true;

            log.WriteLine("Все таблицы успешно созданы на сервере MySql.");
        }

        /// <summary>
        /// Creates a table of two date and two flag columns, all nullable, with no agent column and
        /// no key, then inserts its single starting row.
        /// </summary>
        private void CreateServiceTable()
        {
            var result = new List<string>();

            // SqlDateTime maps to datetime and SqlBoolean to bool; allowDbNull true renders NULL,
            // with defaults of '0000-00-00 00:00:00' and '0'.
            var columns = new List<ClmInfo>
            {
                new ClmInfo("Дата полной выгрузки", typeof (SqlDateTime), 0, 0, 0, false, true),
                new ClmInfo("Полная выгрузка активна", typeof (SqlBoolean), 0, 0, 0, false, true),
                new ClmInfo("Дата выгрузки остатков", typeof (SqlDateTime), 0, 0, 0, false, true),
                new ClmInfo("Выгрузка остатков активна", typeof (SqlBoolean), 0, 0, 0, false, true)
            };

            result.Add(GenerateCreateStatement("Служебная", columns, false));

            CreateMySqlTable(result);

            using (var cnn = new MySqlConnection(MySqlConnectionString))
            {
                cnn.Open();
                try
                {
                    // Values are positional in column order: both dates NULL and both flags 0. The
                    // target name is lower case because GenerateCreateStatement lowercases table
                    // names.
                    cnn.ExecuteNonQuery("INSERT INTO `служебная` VALUES(NULL, 0, NULL, 0)");
                }
                finally
                {
                    cnn.Close();
                }
            }
        }
        
        /// <summary>
        /// One MS SQL connection serves both readers. Export statements come before import ones,
        /// and tables are created in that order.
        /// </summary>
        private IEnumerable<string> BuildMsSqlSchema()
        {
            log.WriteLine("Получаю схему таблиц из базы Маркета");

            var result = new List<string>();
            using (var cnn = new SqlConnection(MsSqlConnectionString))
            {
                cnn.Open();
                try
                {
                    result.AddRange(BuildMsSqlExportStatements(cnn));
                    result.AddRange(BuildMsSqlImportStatements(cnn));
                }
                finally
                {
                    cnn.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Each catalog entry's stored procedure is run to obtain the columns of its table.
        /// </summary>
        private IEnumerable<string> BuildMsSqlExportStatements(SqlConnection cnn)
        {
            log.WriteLine("Таблицы для экспорта:");

            var result = new List<string>();
            var tables = GetPdaExportTables(cnn);

            foreach (var table in tables)
            {
                var columns = GetColumnsFromProcCall(cnn, table);
                result.Add(GenerateCreateStatement(table.TableName, columns, table.UseIdAgent));
            }

            return result;
        }

        /// <summary>
        /// Overload for tables that need no extra indexes.
        /// </summary>
        private string GenerateCreateStatement(string tableName, IEnumerable<ClmInfo> columns, bool useIdAgent)
        {
            return GenerateCreateStatement(tableName, columns, useIdAgent, new string[0]);
        }

        /// <summary>
        /// Worked example: table "Goods", useIdAgent true, columns Id (SqlInt32, auto-increment)
        /// and Name (SqlString, size 50, not null) produce CREATE TABLE `goods` (`Код агента` int
        /// not null default '0',`Id` int NOT NULL auto_increment,`Name` varchar(50) NOT NULL
        /// default '', INDEX (`Код агента`), PRIMARY KEY (`Id`)) ENGINE=InnoDB DEFAULT
        /// CHARSET=utf8.
        /// </summary>
        private string GenerateCreateStatement
            (string tableName, IEnumerable<ClmInfo> columns, bool useIdAgent, IEnumerable<string> indexColumns)
        {
            if (IsLogginOn) log.WriteLine(tableName);
            var columnCreations = new StringBuilder();
            // Only the table name is lowercased; column names keep their case.
            columnCreations.AppendFormat("CREATE TABLE `{0}` (", tableName.ToLower());
            var columnList = new List<ClmInfo>(columns);
            if (useIdAgent)
            {
                // The agent column goes before the source columns, and its trailing comma
                // separates it from the first of them.
                columnCreations.Append("`Код агента` int not null default '0',");
            }
            // Holds the name of the auto-increment column, which becomes the PRIMARY KEY. With
            // several such columns, the last one wins.
            var column = string.Empty;
            // The indexer throws ColumnMappingActionsException for an unmapped type, and the
            // SqlBinary and SqlXml callbacks throw too, so one such column aborts the whole
            // statement.
            var mapping = C.DefaultMapping;
            for (int i = 0; i < columnList.Count; i++)
            {
                var col = columnList[i];
                // An auto-increment column is always NOT NULL and gets no default clause, whatever
                // AllowDbNull says.
                if (col.AutoIncrement)
                {
                    columnCreations.AppendFormat("`{0}` {1} NOT NULL auto_increment", col.Name,
                                                 mapping[col.DateType].TypeAction(col.Size, col.Precision, col.Scale));
                    column = col.Name;
                }
                else if (col.IsSpecial)
                {
                    // No mapping lookup happens here, so a special column's null DateType is never
                    // used.
                    columnCreations.Append(col.Name);
                }
                else
                {
                    // For example, a nullable SqlDecimal with precision 18 and scale 2 named Price
                    // renders `Price` decimal(18,2) NULL default '0.0'.
                    columnCreations.AppendFormat("`{0}` {1} {2} default {3}",
                                                 col.Name, mapping[col.DateType].TypeAction(col.Size, col.Precision, col.Scale),
                                                 col.AllowDbNull ? "NULL" : "NOT NULL",
                                                 mapping[col.DateType].DefaultValueAction());
                }
                // A comma follows every column except the last, so the index and key clauses that
                // follow begin with ", ".
                if (i != columnList.Count - 1)
                {
                    columnCreations.Append(',');
                }
            }

            // Each listed column gets its own single-column INDEX clause, which MySQL accepts only
            // if that column exists in the table.
            foreach (var indexCol in indexColumns)
            {
                columnCreations.AppendFormat(", INDEX (`{0}`)", indexCol);
            }

            if (useIdAgent)
            {
                columnCreations.Append(", INDEX (`Код агента`)");
            }

            if (!string.IsNullOrEmpty(column))
            {
                columnCreations.AppendFormat(", PRIMARY KEY (`{0}`)", column);
            }

            columnCreations.Append(")");

            // Every generated table uses InnoDB and utf8.
            columnCreations.Append(" ENGINE=InnoDB DEFAULT CHARSET=utf8");

            return columnCreations.ToString();
        }

        private static IEnumerable<ClmInfo> GetColumnsFromProcCall(SqlConnection cnn, TableInfo table)
        {
            IEnumerable<ClmInfo> retVal;
            using (var cmd = cnn.CreateCommand())
            {
                cmd.CommandText = table.ProcName;
                cmd.CommandType = CommandType.StoredProcedure;
                foreach (var param in table.Parameters)
                {
                    switch (param)
                    {
                        case "@Kod_agenta":
                        case "@Код_агента":
                            cmd.Parameters.AddWithValue(param, 0);
                            break;
                        case "@nach_data":
                            cmd.Parameters.AddWithValue(param, DateTime.Now.ToString("dd.MM.yy"));
                            break;
                        case "@kon_data":
                            cmd.Parameters.AddWithValue(param, DateTime.Now.ToString("dd.MM.yy"));
                            break;
                        case "@NOper":
                            cmd.Parameters.AddWithValue(param, 1);
                            break;
                        default:
                            throw new Exception(string.Format("Неизвестный параметер '{0}'", param));
                    }
                }
                using (var reader = cmd.ExecuteReader())
                {
                    // Auto-increment is ignored, so export tables get no primary key; nullability
                    // comes from the result schema.
                    retVal = GetColumnsFromDbReader(reader, false, true);
                    reader.Close();
                }
            }
            return retVal;
        }

        /// <summary>
        /// Works in two passes. All catalog rows are read and the reader is closed before the
        /// per-table parameter queries run, since the SqlConnection cannot open a second reader
        /// while one is active.
        /// </summary>
        private static IEnumerable<TableInfo> GetPdaExportTables(SqlConnection cnn)
        {
            var tables = new List<TableCallInfo>();
            using (var reader =
                cnn.ExecuteReader("SELECT [Код записи],[Наименование таблицы], [Хранимая процедура] FROM [mb_Таблицы_экспорта]"))
            {
                while (reader.Read())
                {
                    // The casts need non-null values of exactly these types; a DBNull in any of
                    // the three columns throws InvalidCastException.
                    tables.Add(new TableCallInfo
                        ((int)reader["Код записи"], (string)reader["Наименование таблицы"], (string)reader["Хранимая процедура"]));
                }
                reader.Close();
            }

            var result = new List<TableInfo>();
            foreach (var tbl in tables)
            {
                var parameters = new List<string>();
                using (var reader = cnn.ExecuteReaderFmt
                    ("SELECT [Имя параметра] FROM [mb_Параметры_экспорта] WHERE [Код таблицы]={0}", tbl.Id))
                {
                    while (reader.Read())
                    {
                        parameters.Add((string)reader["Имя параметра"]);
                    }
                    reader.Close();
                }
                // Either spelling of the agent parameter makes the MySQL table get the agent
                // column and its index.
                var useIdAgent = parameters.Contains("@Kod_agenta") || parameters.Contains("@Код_агента");
                result.Add(new TableInfo(tbl.TableName, tbl.StoredProcName, parameters, useIdAgent));
            }

            return result;
        }

        /// <summary>
        /// mbДокументы keeps its source auto-increment and nullability, gains six service columns,
        /// and is indexed by agent code. mbТоварооборот is copied as-is with an index on the
        /// document record code.
        /// </summary>
        private IEnumerable<string> BuildMsSqlImportStatements(SqlConnection cnn)
        {
            log.WriteLine("Таблицы для импорта:");

            var result = new List<string>();
            var columnList = GetTableColumns(cnn, "mbДокументы", true, true);
            // These columns use the five-argument constructor, so they are NOT NULL with mapped
            // defaults. Сообщение has size 300, which is over 255, so it becomes text(300).
            columnList.Add(new ClmInfo("Код агента", typeof (SqlInt32), 1, 0, 0));
            columnList.Add(new ClmInfo("Ошибка", typeof (SqlBoolean), 1, 0, 0));
            columnList.Add(new ClmInfo("Сообщение", typeof (SqlString), 300, 0, 0));
            columnList.Add(new ClmInfo("Блокировка", typeof (SqlBoolean), 1, 0, 0));
            columnList.Add(new ClmInfo("Обработка", typeof (SqlBoolean), 1, 0, 0));
            // A special column with its own DDL, so MySQL fills it with the insertion time.
            columnList.Add(new ClmInfo("`Дата вставки` timestamp NOT NULL default CURRENT_TIMESTAMP"));
            result.Add(GenerateCreateStatement("mbДокументы", columnList, false, new[] { "Код агента" }));

            columnList = GetTableColumns(cnn, "mbТоварооборот", true, true);
            var indexes = new[]
                             {
                                 "Код записи документа"
                             };
            result.Add(GenerateCreateStatement("mbТоварооборот", columnList, false, indexes));

            return result;
        }

        /// <summary>
        /// SELECT * is executed only for its schema; the rows are never read.
        /// </summary>
        private static IList<ClmInfo> GetTableColumns(SqlConnection cnn, string tableName, bool useAutoincrement, bool useAllowDBNull)
        {
            var result = new List<ClmInfo>();
            using (var reader = cnn.ExecuteReaderFmt("select * from [{0}]", tableName))
            {
                result.AddRange(GetColumnsFromDbReader(reader, useAutoincrement, useAllowDBNull));
                reader.Close();
            }
            return result;
        }

        /// <summary>
        /// All statements run in order on one connection. If one fails, the tables already created
        /// remain and the later ones are not created.
        /// </summary>
        private void CreateMySqlTable(IEnumerable<string> tablesCreateStatements)
        {
            using (var cnn = new MySqlConnection(MySqlConnectionString))
            {
                cnn.Open();
                try
                {
                    foreach (var createStatement in tablesCreateStatements)
                    {
                        cnn.ExecuteNonQuery(createStatement);
                    }
                }
                finally
                {
                    cnn.Close();
                }
            }
        }

        /// <summary>
        /// Each GetSchemaTable row becomes a ColumnInfo. ProviderSpecificDataType yields SqlTypes
        /// such as SqlInt32, which are the DefaultMapping keys. A NumericScale that is not a short
        /// becomes 0, and the two flags apply only when the caller enables them.
        /// </summary>
        private static IEnumerable<ClmInfo> GetColumnsFromDbReader(IDataReader reader, bool useAutoincrement, bool useAllowDBNull)
        {
            var result = new List<ClmInfo>();
            foreach (DataRow row in reader.GetSchemaTable().Rows)
            {
                var useAi = useAutoincrement && (bool)row["IsAutoIncrement"];
                var useAdbn = useAllowDBNull && (bool)row["AllowDBNull"];
                result.Add(new ClmInfo((string)row["ColumnName"], (Type)row["ProviderSpecificDataType"],
                                       (int)row["ColumnSize"], (short)row["NumericPrecision"],
                                       (short)(row["NumericScale"] as short? ?? 0), useAi, useAdbn));
            }
            return result;
        }

        #endregion
        
        #region Nested Classes

        /// <summary>
        /// One export catalog row before its parameters are loaded; Id selects that table's rows in
        /// the parameter catalog.
        /// </summary>
        private sealed class TableCallInfo
        {
            #region Constructors
            public TableCallInfo(int id, string tableName, string storedProcName)
            {
                if (string.IsNullOrEmpty(tableName))
                {
                    throw new ArgumentNullException("tableName");
                }
                if (string.IsNullOrEmpty(storedProcName))
                {
                    throw new ArgumentNullException("storedProcName");
                }
                Id = id;
                TableName = tableName;
                StoredProcName = storedProcName;
            }
            #endregion

            public int Id { get; private set; }
            public string TableName { get; private set; }
            public string StoredProcName { get; private set; }
        }

        #endregion
    }
}
