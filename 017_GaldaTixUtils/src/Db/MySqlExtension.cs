/*
 * Lets SQL run straight from a MySqlConnection and reads information_schema into per-table
 * schemas. Every public method goes through CreateCommand, which formats the text only when
 * arguments are given. Commands are disposed after execution, while readers are returned open.
 * GetAllTablesSchema groups consecutive column rows into TableSchema objects, with ToInt and
 * ToClrType filling each DbField.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data.MySqlClient;

namespace GaldaTix.Utils.Db
{
    /// <summary>
    /// Команды MySQL как методы соединения.
    /// Текст форматируется string.Format только когда переданы аргументы (они не экранируются).
    /// </summary>
    public static class MySqlExtension
    {
        /// <summary>
        /// Ordering by table and then by column position lets GetAllTablesSchema see each table's
        /// columns as one unbroken run. DATABASE() limits the query to the connection's current
        /// database, and the join adds TABLE_TYPE so views can be told apart.
        /// </summary>
        private const string SelectColumns =
            @"SELECT c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH,
                     c.NUMERIC_PRECISION, c.NUMERIC_SCALE, c.IS_NULLABLE, c.COLUMN_KEY, t.TABLE_TYPE
                FROM information_schema.COLUMNS c
                JOIN information_schema.TABLES t ON t.TABLE_SCHEMA = c.TABLE_SCHEMA AND t.TABLE_NAME = c.TABLE_NAME
                WHERE c.TABLE_SCHEMA = DATABASE()
                ORDER BY c.TABLE_NAME, c.ORDINAL_POSITION";

        public static int ExecuteNonQuery(this MySqlConnection connection, string format, params object[] args)
        {
            using (var cmd = CreateCommand(connection, format, args))
                return cmd.ExecuteNonQuery();
        }

        public static object ExecuteScalar(this MySqlConnection connection, string format, params object[] args)
        {
            using (var cmd = CreateCommand(connection, format, args))
                return cmd.ExecuteScalar();
        }

        public static MySqlDataReader ExecuteReader(this MySqlConnection connection, string format, params object[] args)
        {
            return ExecuteReader(connection, CommandBehavior.Default, format, args);
        }

        /// <summary>
        /// The reader is returned open and the caller must dispose it; with
        /// CommandBehavior.CloseConnection, closing the reader also closes the connection.
        /// </summary>
        public static MySqlDataReader ExecuteReader(this MySqlConnection connection, CommandBehavior behavior, string format, params object[] args)
        {
            using (var cmd = CreateCommand(connection, format, args))
                return cmd.ExecuteReader(behavior);
        }

        /// <summary>
        /// Схемы всех таблиц текущей базы (с представлениями, если <paramref name="includeViews"/>).
        /// </summary>
        public static TableSchemaCollection GetAllTablesSchema(this MySqlConnection connection, bool includeViews = false)
        {
            var result = new TableSchemaCollection();
            string tableName = null;
            var fields = new List<IDbField>();
            using (var reader = ExecuteReader(connection, SelectColumns))
            {
                while (reader.Read())
                {
                    // Skipped view rows never reach the grouping below, so a view leaves no empty
                    // schema behind.
                    if (!includeViews && (string)reader["TABLE_TYPE"] == "VIEW")
                        continue;
                    var name = (string)reader["TABLE_NAME"];
                    // A new name closes the previous group: for rows a.x, a.y, b.z, the switch to
                    // b adds TableSchema a with two fields and starts a fresh list.
                    if (name != tableName)
                    {
                        if (tableName != null)
                            result.Add(new TableSchema(tableName, fields));
                        tableName = name;
                        fields = new List<IDbField>();
                    }
                    var dataType = ((string)reader["DATA_TYPE"]).ToLowerInvariant();
                    var key = Convert.ToString(reader["COLUMN_KEY"]);
                    // ORDINAL_POSITION starts at 1, so the first column gets ordinal 0. IsKey
                    // needs PRI, while IsUnique also accepts UNI.
                    fields.Add(new DbField
                        {
                            ColumnName = (string)reader["COLUMN_NAME"],
                            ColumnOrdinal = Convert.ToInt32(reader["ORDINAL_POSITION"]) - 1,
                            ColumnSize = ToInt(reader["CHARACTER_MAXIMUM_LENGTH"]),
                            NumericPrecision = ToInt(reader["NUMERIC_PRECISION"]),
                            NumericScale = ToInt(reader["NUMERIC_SCALE"]),
                            IsKey = key == "PRI",
                            IsUnique = key == "PRI" || key == "UNI",
                            BaseTableName = name,
                            DataType = ToClrType(dataType),
                            AllowDBNull = (string)reader["IS_NULLABLE"] == "YES",
                            DataTypeName = dataType
                        });
                }
            }
            // The last group has no following name change, so it is added here; an empty result
            // leaves tableName null and returns an empty collection.
            if (tableName != null)
                result.Add(new TableSchema(tableName, fields));
            return result;
        }

        private static MySqlCommand CreateCommand(MySqlConnection connection, string format, object[] args)
        {
            if (format == null)
                throw new ArgumentNullException("format");
            var cmd = connection.CreateCommand();
            // With no args the text is used unformatted, so braces in the SQL need doubling only
            // when args are passed.
            cmd.CommandText = args == null || args.Length == 0 ? format : string.Format(format, args);
            return cmd;
        }

        private static int ToInt(object value)
        {
            // Columns lacking an attribute report NULL, e.g. CHARACTER_MAXIMUM_LENGTH for int
            // columns, and get 0.
            if (value == null || Convert.IsDBNull(value))
                return 0;
            // Values go through long and are clipped: a longtext length of 4294967295 becomes
            // int.MaxValue.
            return (int)Math.Min(int.MaxValue, Convert.ToInt64(value));
        }

        private static Type ToClrType(string dataType)
        {
            switch (dataType)
            {
                case "tinyint": return typeof(sbyte);
                case "smallint": return typeof(short);
                case "mediumint":
                case "int": return typeof(int);
                case "bigint": return typeof(long);
                case "decimal": return typeof(decimal);
                case "float": return typeof(float);
                case "double": return typeof(double);
                case "date":
                case "datetime":
                case "timestamp": return typeof(DateTime);
                case "time": return typeof(TimeSpan);
                case "binary":
                case "varbinary":
                case "blob":
                case "longblob":
                case "mediumblob":
                case "tinyblob": return typeof(byte[]);
                // Any name not listed, such as varchar, text, char or enum, maps to string.
                default: return typeof(string);
            }
        }
    }
}
