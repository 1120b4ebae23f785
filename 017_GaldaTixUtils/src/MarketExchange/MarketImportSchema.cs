/*
 * Read-only mapping of import-schema rows. It mirrors MarketExportSchema: by-id and full-list
 * queries with connection-string overloads that manage their own connection, row-to-object
 * conversion through DataUtils.CreateObjectFromDataRecord and the SqlColumn attributes, and
 * equality by runtime type, import flag and Id. ImportGroup turns the stored group id into
 * MarketSchemaGroup and falls back to Unknown when that conversion throws.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    using GaldaTix.Utils.Data;
    using GaldaTix.Utils.Db;

    [SqlTable("Схемы импорта")]
    public class MarketImportSchema : IMarketSchema
    {
        /// <summary>
        /// Returns rows ordered by schema name.
        /// </summary>
        private const string CmdSelectAll = @"SELECT * FROM [Схемы импорта] ORDER BY [Наименование схемы импорта]";

        private const string CmdSelectById = @"SELECT * FROM [Схемы импорта] WHERE [Код схемы импорта]={0}";

        /// <summary>
        /// Sets every mapped property from the arguments. No other member here calls it.
        /// </summary>
        public MarketImportSchema(
            int id,
            string name,
            string templateFilePath,
            int headerRowNumber,
            string tovarSynchronisation,
            string operation,
            int priceId,
            bool isOnlyRecognizedImport,
            int storeId,
            string password,
            int typeId,
            int encoding,
            int reportId,
            string apiAdministrator,
            int groupId)
        {
            GroupId = groupId;
            ApiAdministrator = apiAdministrator;
            ReportId = reportId;
            Encoding = encoding;
            PriceId = priceId;
            TypeId = typeId;
            Password = password;
            StoreId = storeId;
            IsOnlyRecognizedImport = isOnlyRecognizedImport;
            Operation = operation;
            TovarSynchronisation = tovarSynchronisation;
            HeaderRowNumber = headerRowNumber;
            Id = id;
            Name = name;
            TemplateFilePath = templateFilePath;
        }

        /// <summary>
        /// Leaves every property at its default. The row mapping in CreateMarketImportSchema is
        /// given only the type.
        /// </summary>
        public MarketImportSchema()
        {
        }

        /// <summary>
        /// Always true. An import and an export schema with the same Id are never equal anyway,
        /// because Equals first requires the same runtime type.
        /// </summary>
        public bool IsImportSchema
        {
            get
            {
                return true;
            }
        }

        [SqlColumn("Код схемы импорта")]
        public int Id { get; private set; }

        [SqlColumn("Наименование схемы импорта")]
        public string Name { get; private set; }

        [SqlColumn("Наименование файла")]
        public string TemplateFilePath { get; private set; }

        [SqlColumn("Номер строки заголовков полей")]
        public int HeaderRowNumber { get; private set; }

        [SqlColumn("Синхронизация товара")]
        public string TovarSynchronisation { get; private set; }

        [SqlColumn("Операция")]
        public string Operation { get; private set; }

        [SqlColumn("Код прайса")]
        public int PriceId { get; private set; }

        [SqlColumn("Импортировать только узнанные")]
        public bool IsOnlyRecognizedImport { get; private set; }

        [SqlColumn("Код склада")]
        public int StoreId { get; private set; }

        [SqlColumn("Пароль")]
        public string Password { get; private set; }

        [SqlColumn("Код типа")]
        public int TypeId { get; private set; }

        [SqlColumn("Кодировка")]
        public int Encoding { get; private set; }

        [SqlColumn("Код_отчета")]
        public int ReportId { get; private set; }

        [SqlColumn("Имя_API_администратора")]
        public string ApiAdministrator { get; private set; }

        [SqlColumn("Код_группы_схем_импорта")]
        public int GroupId { get; private set; }

        /// <summary>
        /// Computed on each read. Any exception raised while converting GroupId is swallowed and
        /// yields MarketSchemaGroup.Unknown instead.
        /// </summary>
        public MarketSchemaGroup ImportGroup
        {
            get
            {
                try
                {
                    return (MarketSchemaGroup)GroupId;
                }
                catch
                {
                    return MarketSchemaGroup.Unknown;
                }
            }
        }

        public static MarketImportSchema SelectById(string connectionString, int id)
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
        /// Returns null when no row has this id. MarketExchangeSchedule.LoadLinkedSchema stores
        /// that null as a missing linked schema.
        /// </summary>
        public static MarketImportSchema SelectById(SqlConnection connection, int id)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            MarketImportSchema importSchema = null;

            string sql = string.Format(CmdSelectById, id);
            // CommandBehavior.SingleRow asks the provider for one row only, and only the first row
            // is read.
            using (SqlDataReader reader = connection.ExecuteReader(CommandBehavior.SingleRow, sql))
            {
                if (reader.Read())
                {
                    importSchema = CreateMarketImportSchema(reader);
                }

                reader.Close();
            }

            return importSchema;
        }

        public static List<MarketImportSchema> SelectAll(string connectionString)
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
        public static List<MarketImportSchema> SelectAll(SqlConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }

            List<MarketImportSchema> schemas = new List<MarketImportSchema>();

            string sql = CmdSelectAll;
            using (SqlDataReader reader = connection.ExecuteReader(sql))
            {
                while (reader.Read())
                {
                    schemas.Add(CreateMarketImportSchema(reader));
                }

                reader.Close();
            }

            return schemas;
        }

        private static MarketImportSchema CreateMarketImportSchema(IDataRecord reader)
        {
            return DataUtils.CreateObjectFromDataRecord<MarketImportSchema>(reader);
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

            MarketImportSchema item = (MarketImportSchema)obj;
            return IsImportSchema == item.IsImportSchema && this.Id == item.Id;
        }

        /// <summary>
        /// true hashes to 1 and an int hashes to itself, so this is Id + 1. For example, Id 5 gives
        /// 6, while an export schema with Id 5 hashes to 5. The addition runs unchecked, so
        /// int.MaxValue wraps to int.MinValue.
        /// </summary>
        public override int GetHashCode()
        {
            return this.IsImportSchema.GetHashCode() + this.Id.GetHashCode();
        }
    }
}
