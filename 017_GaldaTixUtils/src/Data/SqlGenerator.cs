/*
 * Builds INSERT and UPDATE statement text for objects of one type by reflection. The constructor
 * reads the table name from the type's SqlTableAttribute. It turns each SqlColumn or
 * SqlMultiColumns attribute on the type's public properties into a mapping keyed by lowercased
 * column name. Both builders walk that mapping and skip auto-increment columns. They read each
 * column value through up to three nested property getters and turn it into a SQL literal with
 * Normalize, embedding values as literals rather than parameters.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Text;

namespace GaldaTix.Utils.Data
{
    public sealed class SqlGenerator
    {
        #region Fields

        /// <summary>
        /// Maps each lowercased column name to its mapping. Initialize fills it once, both builders
        /// read it, and AddColumnMapping rejects duplicate names.
        /// </summary>
        private readonly Dictionary<string, ColumnMappingInfo> _columns = new Dictionary<string, ColumnMappingInfo>();

        #endregion

        #region ConstructorsDestructors

        /// <summary>
        /// Throws ArgumentException if the type lacks SqlTableAttribute, and SqlGeneratorException
        /// if two properties map to the same column name.
        /// </summary>
        public SqlGenerator(Type type)
        {
            if (type == null)
                throw new ArgumentNullException("type");

            BaseType = type;
            Initialize(type);
        }

        #endregion

        #region Properties

        public Type BaseType { get; private set; }

        public string TableName { get; private set; }

        #endregion

        #region PublicMethods

        /// <summary>
        /// Requires value to be exactly BaseType, not a derived type. The column list and the
        /// VALUES list are built side by side in one pass, so each name and its literal stay at the
        /// same position. Example: table Notes with an auto-increment id and a text column holding
        /// it's gives INSERT INTO [Notes] ([text]) VALUES('it''s').
        /// </summary>
        public string BuildInsert(object value)
        {
            if (value == null)
                throw new ArgumentNullException("value");

            if (value.GetType() != BaseType)
                throw new ArgumentException(string.Format(
                    "Тип value ({0}) не соответствует BaseType ({1})",
                    value.GetType().FullName, BaseType.FullName));

            var sbInsertBegin = new StringBuilder("INSERT INTO ");
            var sbInsertEnd = new StringBuilder();
            var first = true;

            sbInsertBegin.AppendFormat("[{0}] ", TableName).Append('(');
            sbInsertEnd.Append("VALUES(");

            foreach (var columnInfo in _columns.Values)
            {
                if (columnInfo.Column.AutoIncrement)
                {
                    continue;
                }

                // A comma goes before every written column except the first. A flag tracks this
                // because skipped auto-increment columns make the loop position unreliable.
                if (!first)
                {
                    sbInsertBegin.Append(',');
                    sbInsertEnd.Append(',');
                }
                first = false;

                sbInsertBegin.AppendFormat("[{0}]", columnInfo.Column.Name);
                sbInsertEnd.Append(Normalize(value, columnInfo));
            }

            sbInsertBegin.Append(") ");
            sbInsertEnd.Append(')');
            sbInsertBegin.Append(sbInsertEnd);

            return sbInsertBegin.ToString();
        }

        /// <summary>
        /// Produces only the SET part, for columns whose value differs between the two objects;
        /// both objects must be exactly BaseType. When nothing changed, it returns an empty string
        /// rather than a statement. Example: if only Price moved from 5 to 7, the result is UPDATE
        /// [T] SET [price]=7.
        /// </summary>
        public string BuildUpdate(object oldValue, object newValue)
        {
            if (oldValue == null)
                throw new ArgumentNullException("oldValue");

            if (newValue == null)
                throw new ArgumentNullException("newValue");

            if (oldValue.GetType() != BaseType || newValue.GetType() != BaseType)
                throw new ArgumentException(string.Format(
                    "Тип oldValue ({0}) или newValue ({1}) не соответствует BaseType ({2})",
                    oldValue.GetType().FullName, newValue.GetType().FullName, BaseType.FullName));

            try
            {
                var sb = new StringBuilder();
                var first = true;

                foreach (var columnInfo in _columns.Values)
                {
                    if (columnInfo.Column.AutoIncrement)
                    {
                        continue;
                    }

                    // Unchanged columns are left out, so the statement touches only modified
                    // fields.
                    if (Equal(oldValue, newValue, columnInfo))
                    {
                        continue;
                    }

                    if (!first)
                    {
                        sb.Append(',');
                    }
                    first = false;

                    sb.AppendFormat("[{0}]={1}", columnInfo.Column.Name, Normalize(newValue, columnInfo));
                }

                return sb.Length == 0 ? string.Empty : string.Format("UPDATE [{0}] SET {1}", TableName, sb);
            }
            catch 
            {
                throw;
            }
        }

        #endregion

        #region PrivateMethods

        /// <summary>
        /// A null old value matches only a null new value. Non-strings compare with Equals, so a
        /// boxed int 5 equals a boxed int 5. Strings honour the column's IgnoreCase flag, so with
        /// it set, ABC and abc count as unchanged.
        /// </summary>
        private bool Equal(object oldValue, object newValue, ColumnMappingInfo mappingInfo)
        {
            var oldColumnValue = GetColumnValue(oldValue, mappingInfo);
            var newColumnValue = GetColumnValue(newValue, mappingInfo);
            
            if (oldColumnValue == null)
            {
                return newColumnValue == null;
            }

            if (!oldColumnValue.GetType().Name.Equals("String"))
            {
                return oldColumnValue.Equals(newColumnValue);
            }

            var r = oldColumnValue as string;
            var l = newColumnValue as string;
            return string.Compare(r, l, mappingInfo.Column.IgnoreCase) == 0;
        }

        /// <summary>
        /// Turns a column value into SQL literal text. Null becomes null, and strings are quoted
        /// with embedded quotes doubled. DateTime goes through Formater, and bool becomes 1 or 0.
        /// Enums become their underlying number, so a member with value 2 gives 2. Anything else
        /// uses the invariant culture, so 1.5 stays 1.5 rather than 1,5.
        /// </summary>
        private string Normalize(object value, ColumnMappingInfo mappingInfo)
        {
            var columnValue = GetColumnValue(value, mappingInfo);
            if (columnValue == null)
            {
                return "null";
            }
            var type = columnValue.GetType();

            switch (type.Name.ToLower())
            {
                case "string":
                    return string.Format("'{0}'", columnValue.ToString().Replace("'", "''"));

                case "datetime":
                case "DateTime":
                    return string.Format("'{0}'", Formater.ToString((DateTime) columnValue, DateTimeFormat.yyyyMMdd_HHmmssfff, "-"));

                case "boolean":
                    return ((bool) columnValue) ? "1" : "0";

                default:
                    break;
            }

            if (type.IsEnum)
            {
                // Converting to the underlying integral type makes ToString print the number
                // instead of the member name.
                var oValue = Convert.ChangeType(columnValue, Enum.GetUnderlyingType(type));
                return oValue != null ? oValue.ToString() : "null";
            }

            return Convert.ToString(columnValue, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reads the mapped property from the object. When set, it then reads SubProperty from that
        /// result and SubProperty2 from the next. Each intermediate value must be non-null for the
        /// next step. Example: a mapping of Address then City reads value.Address.City.
        /// </summary>
        private object GetColumnValue(object value, ColumnMappingInfo mappingInfo)
        {
            // Если колонка была связана с таким свойством
            var columnValue = BaseType.InvokeMember(mappingInfo.PropertyName, BindingFlags.GetProperty, null, value,
                                                    null);
            if (string.IsNullOrEmpty(mappingInfo.SubProperty))
            {
                return columnValue;
            }

            // Если колонка была связана с подсвойством
            columnValue = columnValue.GetType().InvokeMember(mappingInfo.SubProperty, BindingFlags.GetProperty, null,
                                                             columnValue, null);
            if (string.IsNullOrEmpty(mappingInfo.SubProperty2))
            {
                return columnValue;
            }

            // Если колонка была связана с подсвойством глубиной 2

            return columnValue.GetType().InvokeMember(mappingInfo.SubProperty2, BindingFlags.GetProperty, null,
                                                      columnValue, null);
        }

        /// <summary>
        /// Reads SqlTableAttribute for the table name, then scans the public instance properties. A
        /// property may carry several SqlMultiColumns attributes, each adding its own column. A
        /// plain SqlColumn with an empty name uses the property name. All column names are
        /// lowercased, so Name and NAME collide as duplicates.
        /// </summary>
        private void Initialize(Type type)
        {
            var tableAttributes = type.GetCustomAttributes(typeof(SqlTableAttribute), false);
            if (tableAttributes == null || tableAttributes.Length == 0)
            {
                throw new ArgumentException(string.Format("Тип {0} не помечен аттрибутом SqlTableAttribute", type.Name));
            }
            TableName = ((SqlTableAttribute)tableAttributes[0]).TableName;

            // Public члены класса.
            const BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.GetProperty;
            var propertyInfos = type.GetProperties(bindingFlags);

            foreach (var propertyInfo in propertyInfos)
            {
                // Получаем SqlColumn аттрибуты
                var attributes = propertyInfo.GetCustomAttributes(false);

                foreach (var attribute in attributes)
                {
                    var unsolidColumn = attribute as SqlColumnAttribute;
                    var multiColumn = attribute as SqlMultiColumnsAttribute;

                    if (multiColumn != null)
                    {
                        // The multi-column mapping starts at this property, then follows the
                        // attribute's PropertyName and optional SubPropertyName, giving up to
                        // three levels.
                        var columnInfo = new ColumnMappingInfo(propertyInfo.Name,
                                                               new SqlColumnAttribute(multiColumn.Name.ToLower())
                                                               {
                                                                   AutoIncrement = multiColumn.AutoIncrement,
                                                                   IgnoreCase = multiColumn.IgnoreCase
                                                               },
                                                               multiColumn.PropertyName, multiColumn.SubPropertyName);
                        AddColumnMapping(columnInfo);

                        continue;
                    }

                    if (unsolidColumn != null)
                    {
                        var columnName = (string.IsNullOrEmpty(unsolidColumn.Name) ? propertyInfo.Name : unsolidColumn.Name).ToLower();
                        var columnInfo = new ColumnMappingInfo(propertyInfo.Name,
                                                               new SqlColumnAttribute(columnName)
                                                               {
                                                                   AutoIncrement = unsolidColumn.AutoIncrement,
                                                                   IgnoreCase = unsolidColumn.IgnoreCase
                                                               }, null, null);

                        AddColumnMapping(columnInfo);

                        continue;
                    }
                }
            }
        }

        /// <summary>
        /// Throws SqlGeneratorException when the lowercased column name is already mapped, so each
        /// column appears once in the generated SQL.
        /// </summary>
        private void AddColumnMapping(ColumnMappingInfo newMappingInfo)
        {
            ColumnMappingInfo oldMappingInfo;

            if (_columns.TryGetValue(newMappingInfo.Column.Name, out oldMappingInfo))
            {
                throw new SqlGeneratorException(string.Format(
                    "Колонка '{0}' уже связана со свойством '{1}'", newMappingInfo.Column.Name,
                    newMappingInfo.PropertyName));
            }

            _columns.Add(newMappingInfo.Column.Name, newMappingInfo);
        }
        
        #endregion


        /// <summary>
        /// Pairs a column definition with the property chain used to read its value. SubProperty
        /// and SubProperty2 are null for single-level mappings.
        /// </summary>
        private sealed class ColumnMappingInfo
        {
            public ColumnMappingInfo(string propertyName, SqlColumnAttribute column, string subProperty = null, string subProperty2 = null)
            {
                PropertyName = propertyName;
                Column = column;
                SubProperty = subProperty;
                SubProperty2 = subProperty2;

            }

            public string PropertyName { get; private set; }

            public SqlColumnAttribute Column { get; private set; }
            
            public string SubProperty { get; private set; }

            public string SubProperty2 { get; private set; }
        }
    }
}
