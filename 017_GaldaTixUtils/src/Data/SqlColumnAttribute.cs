/*
 * Marks a property as a mapped column; SqlGenerator uses its name, auto-increment and
 * case-sensitivity settings.
 */
using System;

namespace GaldaTix.Utils.Data
{
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class SqlColumnAttribute : Attribute
    {
        /// <summary>
        /// An empty name makes SqlGenerator use the property name.
        /// </summary>
        public SqlColumnAttribute()
            : this(string.Empty)
        {
        }

        public SqlColumnAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }

        public bool AutoIncrement { get; set; }

        public bool IgnoreCase { get; set; }
    }
}
