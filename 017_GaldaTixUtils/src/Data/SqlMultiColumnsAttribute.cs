/*
 * Maps a nested value of a property to a column. SqlGenerator reads the value through PropertyName
 * and the optional SubPropertyName on the marked property. AllowMultiple lets one property feed
 * several columns, for example one per field of a nested object.
 */
using System;

namespace GaldaTix.Utils.Data
{
    [CLSCompliant(false)]
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = true)]
    public sealed class SqlMultiColumnsAttribute : Attribute
    {
        public SqlMultiColumnsAttribute(string propertyName, string columnName)
            : this(propertyName, columnName, null)
        {
        }

        /// <summary>
        /// Rejects a null or empty property name or column name when the attribute is constructed.
        /// A null subPropertyName means only one nested level is followed.
        /// </summary>
        public SqlMultiColumnsAttribute(string propertyName, string columnName, string subPropertyName)
        {
            if (string.IsNullOrEmpty(propertyName))
            {
                throw new ArgumentException("Имя свойства не может равно null или быть пустой строкой");
            }
            if (string.IsNullOrEmpty(columnName))
            {
                throw new ArgumentException("Имя колонки не может равно null или быть пустой строкой");
            }

            PropertyName = propertyName;
            Name = columnName;
            SubPropertyName = subPropertyName;
        }

        public string PropertyName { get; private set; }

        public string SubPropertyName { get; private set; }

        public string Name { get; private set; }

        public bool AutoIncrement { get; set; }

        public bool IgnoreCase { get; set; }
    }
}
