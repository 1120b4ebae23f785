/*
 * Read-only mapping of export-schema rows. SelectById and SelectAll each have a connection-string
 * overload that opens and closes its own connection. Rows are turned into objects by
 * DataUtils.CreateObjectFromDataRecord, with properties linked to columns through their SqlColumn
 * attributes. The schema kind is stored as its display name and parsed into MarketExportSchemaType
 * each time ExportSchemaType is read. Equality uses the runtime type, the import flag and Id.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    using GaldaTix.Utils.Data;
    using GaldaTix.Utils.Db;

    [SqlTable("Схемы экспорта")]
    public class MarketExportSchema : IMarketSchema
    {
        /// <summary>
        /// Returns rows ordered by schema name.
        /// </summary>
        private const string CmdSelectAll = @"SELECT * FROM [Схемы экспорта] ORDER BY [Наименование схемы экспорта]";

        private const string CmdSelectById = @"SELECT * FROM [Схемы экспорта] WHERE [Код схемы экспорта]={0}";

        /// <summary>
        /// Leaves every property at its default. The row mapping in CreateMarketExportSchema is
        /// given only the type, not any arguments.
        /// </summary>
        public MarketExportSchema()
        {
        }

        /// <summary>
        /// Sets every mapped property from the arguments. exportSchemaType is the stored display
        /// name, not a Values number.
        /// </summary>
        public MarketExportSchema(
            int id,
            string name,
            string templateFilePath,
            int headerRowNumber,
            int dataRowNumber,
            string newFileNameFormat,
            string grouping,
            int reportId,
            string delimeter,
            string exportSchemaType,
            int encoding,
            string decimalSeparator,
            int structureId,
            int? actionType,
            int? actionItemId,
            bool? logging,
            string dateFormat,
            string exportedStatus,
            string badCharsReplacement,
            string exportPath)
        {
            StructureId = structureId;
            DecimalSeparator = decimalSeparator;
            Encoding = encoding;
            ExportSchemaTypeStr = exportSchemaType;
            Delimeter = delimeter;
            ReportId = reportId;
            Grouping = grouping;
            NewFileNameFormat = newFileNameFormat;
            DataRowNumber = dataRowNumber;
            HeaderRowNumber = headerRowNumber;
            TemplateFilePath = templateFilePath;
            Name = name;
            Id = id;
            ActionType = actionType;
            ActionItemId = actionItemId;
            Logging = logging;
            DateFormat = dateFormat;
            ExportedStatus = exportedStatus;
            BadCharsReplacement = badCharsReplacement;
            ExportPath = exportPath;
        }

        /// <summary>
        /// Always false. MarketExchangeSchedule keeps its own flag to decide which table to read a
        /// linked schema from.
        /// </summary>
        public bool IsImportSchema
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Parsed on each read with the explicit string cast. A name that matches none of the five
        /// registered names throws InvalidCastException, and a null name throws
        /// ArgumentNullException from the dictionary lookup.
        /// </summary>
        public MarketExportSchemaType ExportSchemaType
        {
            get
            {
                return (MarketExportSchemaType)ExportSchemaTypeStr;
            }
        }

        [SqlColumn("Код схемы экспорта")]
        public int Id { get; private set; }

        [SqlColumn("Наименование схемы экспорта")]
        public string Name { get; private set; }

        [SqlColumn("Наименование файла")]
        public string TemplateFilePath { get; set; }

        [SqlColumn("Номер строки заголовков полей")]
        public int HeaderRowNumber { get; private set; }

        [SqlColumn("Номер строки данных")]
        public int DataRowNumber { get; private set; }

        [SqlColumn("Формат для переименования имени файла")]
        public string NewFileNameFormat { get; private set; }

        [SqlColumn("Группировка")]
        public string Grouping { get; private set; }

        [SqlColumn("Код отчета")]
        public int ReportId { get; private set; }

        [SqlColumn("Разделитель")]
        public string Delimeter { get; private set; }

        [SqlColumn("Вид схемы экспорта")]
        public string ExportSchemaTypeStr { get; private set; }

        [SqlColumn("Кодировка")]
        public int Encoding { get; set; }

        [SqlColumn("Разделитель дроби")]
        public string DecimalSeparator { get; set; }

        [SqlColumn("Код cтруктуры XML")]
        public int StructureId { get; private set; }

        [SqlColumn("Действие_Тип")]
        public int? ActionType { get; set; }

        [SqlColumn("Действие_Код_записи")]
        public int? ActionItemId { get; set; }

        [SqlColumn("Протокол")]
        public bool? Logging { get; set; }

        [SqlColumn("Формат_даты")]
        public string DateFormat { get; set; }

        [SqlColumn("Проставить_статус")]
        public string ExportedStatus { get; set; }

        [SqlColumn("Замена_вредных_символов")]
        public string BadCharsReplacement { get; set; }

        [SqlColumn("Путь")]
        public string ExportPath { get; set; }

        public static MarketExportSchema SelectById(string connectionString, int id)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    return SelectById(connection, id);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// CommandBehavior.SingleRow asks the provider for one row only. Returns null when no
        /// schema has this id.
        /// </summary>
        public static MarketExportSchema SelectById(SqlConnection connection, int id)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            MarketExportSchema exportSchema = null;

            string sql = string.Format(CmdSelectById, id);
            using (SqlDataReader reader = connection.ExecuteReader(CommandBehavior.SingleRow, sql))
            {
                if (reader.Read())
                {
                    exportSchema = CreateMarketExportSchema(reader);
                }

                reader.Close();
            }

            return exportSchema;
        }

        public static List<MarketExportSchema> SelectAll(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                try
                {
                    return SelectAll(connection);
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Returns an empty list, not null, when the table has no rows.
        /// </summary>
        public static List<MarketExportSchema> SelectAll(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            List<MarketExportSchema> schemas = new List<MarketExportSchema>();

            string sql = CmdSelectAll;
            using (SqlDataReader reader = connection.ExecuteReader(sql))
            {
                while (reader.Read())
                {
                    schemas.Add(CreateMarketExportSchema(reader));
                }

                reader.Close();
            }

            return schemas;
        }

        private static MarketExportSchema CreateMarketExportSchema(IDataRecord reader)
        {
            return DataUtils.CreateObjectFromDataRecord<MarketExportSchema>(reader);
        }

        /// <summary>
        /// Returns Name, which is null if the column held no name.
        /// </summary>
        public override string ToString()
        {
            return this.Name;
        }

        public override bool Equals(object obj)
        {
            if ((obj == null) || (GetType() != obj.GetType()))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            MarketExportSchema item = (MarketExportSchema)obj;
            // IsImportSchema is always false here, so after the type check equality comes down to
            // Id.
            return IsImportSchema == item.IsImportSchema && this.Id == item.Id;
        }

        public override int GetHashCode()
        {
            // false hashes to 0 and an int hashes to itself, so this is just Id. For example, Id 5
            // gives 5. Equal objects share Id and flag, so they get the same hash.
            return this.IsImportSchema.GetHashCode() + this.Id.GetHashCode();
        }
    }
}
