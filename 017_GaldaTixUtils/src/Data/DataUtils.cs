/*
 * Turns ADO.NET results into objects and readable text. CreateObjectFromDataRecord maps record
 * columns onto attributed properties through ConvertValue. CommandToString renders a SqlCommand
 * with its parameter values via ValueToString. Field reads a DataRow value and turns DBNull into
 * null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Reflection;
using System.Text;

namespace GaldaTix.Utils.Data
{
    /// <summary>
    /// Вспомогательные методы для работы с данными.
    /// </summary>
    public static class DataUtils
    {
        /// <summary>
        /// Создает объект и заполняет его свойства, отмеченные <see cref="SqlColumnAttribute"/>,
        /// значениями одноименных колонок записи (DBNull - значение по умолчанию).
        /// </summary>
        public static T CreateObjectFromDataRecord<T>(IDataRecord record)
        {
            if (record == null)
                throw new ArgumentNullException("record");

            // Column lookup ignores case, and when a record has two columns with the same name
            // only the first one is used.
            var ordinals = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            for (var i = 0; i < record.FieldCount; i++)
            {
                if (!ordinals.ContainsKey(record.GetName(i)))
                    ordinals.Add(record.GetName(i), i);
            }

            // The true flag lets types that have only a non-public parameterless constructor be
            // created.
            var result = (T)Activator.CreateInstance(typeof(T), true);
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            foreach (var property in typeof(T).GetProperties(flags))
            {
                var column = (SqlColumnAttribute)Attribute.GetCustomAttribute(property, typeof(SqlColumnAttribute));
                // GetSetMethod(true) also finds private setters; a read-only property has none and
                // is skipped.
                var setter = property.GetSetMethod(true);
                if (column == null || setter == null)
                    continue;

                int ordinal;
                // An attribute without a name maps the property to the column of the same name.
                var name = string.IsNullOrEmpty(column.Name) ? property.Name : column.Name;
                // A missing column or a DBNull value leaves the property at whatever the
                // constructor set.
                if (!ordinals.TryGetValue(name, out ordinal) || record.IsDBNull(ordinal))
                    continue;

                setter.Invoke(result, new[] { ConvertValue(record.GetValue(ordinal), property.PropertyType) });
            }
            return result;
        }

        /// <summary>
        /// Текст команды с параметрами для сообщений об ошибках:
        /// "exec процедура @p1=значение, ..." или текст запроса и список параметров.
        /// </summary>
        public static string CommandToString(SqlCommand command)
        {
            if (command == null)
                return string.Empty;

            var sb = new StringBuilder();
            if (command.CommandType == CommandType.StoredProcedure)
                sb.Append("exec ");
            sb.Append(command.CommandText);
            var first = true;
            foreach (SqlParameter parameter in command.Parameters)
            {
                if (parameter.Direction == ParameterDirection.ReturnValue)
                    continue;
                // The first parameter follows a stored procedure name after a space, but starts a
                // new line after query text; later ones are joined by commas, e.g. exec dbo.P
                // @a=1, @b='x'.
                sb.Append(first ? (command.CommandType == CommandType.StoredProcedure ? " " : Environment.NewLine) : ", ");
                first = false;
                sb.AppendFormat("{0}={1}", parameter.ParameterName, ValueToString(parameter.Value));
                // Output and InputOutput parameters get an output mark; the return value parameter
                // was skipped above.
                if (parameter.Direction != ParameterDirection.Input)
                    sb.Append(" output");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Значение колонки строки; для DBNull - null.
        /// </summary>
        public static object Field(this DataRow row, string columnName)
        {
            if (row == null)
                throw new ArgumentNullException("row");
            return row.IsNull(columnName) ? null : row[columnName];
        }

        private static object ConvertValue(object value, Type type)
        {
            // Nullable targets are unwrapped, so an int value fits an int? property directly.
            var target = Nullable.GetUnderlyingType(type) ?? type;
            if (target.IsInstanceOfType(value))
                return value;
            if (target.IsEnum)
                return Enum.ToObject(target, value);
            // Other mismatches, such as a long value for an int property, go through
            // Convert.ChangeType with the invariant culture.
            return Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
        }

        private static string ValueToString(object value)
        {
            if (value == null || Convert.IsDBNull(value))
                return "NULL";
            // Quotes are doubled as in T-SQL literals: O'Neil becomes 'O''Neil'.
            if (value is string)
                return string.Format("'{0}'", ((string)value).Replace("'", "''"));
            if (value is DateTime)
                return string.Format("'{0:yyyy-MM-dd HH:mm:ss.fff}'", value);
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }
    }
}
