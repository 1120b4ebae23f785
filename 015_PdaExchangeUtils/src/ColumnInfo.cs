/*
 * Describes one column of a MySQL table to be created. A column is either a finished definition
 * fragment that is inserted as-is (IsSpecial), or a name plus a provider-specific SQL type with
 * size, precision, scale, auto-increment and nullability. The schema creator turns the second kind
 * into DDL through the type mapping.
 */
using System;

namespace PdaExchangeUtils
{
    internal class ColumnInfo
    {
        /// <summary>
        /// The whole text is stored in Name and appended verbatim into the CREATE TABLE column
        /// list, so it must carry its own quoting, type and default. DateType stays null, which is
        /// harmless only because the generator checks IsSpecial before any mapping lookup.
        /// </summary>
        public ColumnInfo(string columnCreationText)
        {
            Name = columnCreationText;
            IsSpecial = true;
        }

        /// <summary>
        /// Shorthand for a plain column: not auto-increment and NOT NULL.
        /// </summary>
        public ColumnInfo(string name,
                          Type dateType,
                          int size,
                          int precision,
                          int scale)
            : this(name, dateType, size, precision, scale, false, false)
        {
        }

        public ColumnInfo(string name,
                          Type dateType,
                          int size,
                          int precision,
                          int scale,
                          bool autoIncrement,
                          bool allowDbNull)
        {
            // An empty name is rejected as well as a null one.
            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException("name");
            }
            if (dateType == null)
            {
                throw new ArgumentNullException("dateType");
            }
            Name = name;
            DateType = dateType;
            Size = size;
            Precision = precision;
            Scale = scale;
            AutoIncrement = autoIncrement;
            AllowDbNull = allowDbNull;
        }

        public string Name { get; private set; }
        public Type DateType { get; private set; }
        public int Size { get; private set; }
        public int Precision { get; private set; }
        public int Scale { get; private set; }
        public bool AutoIncrement { get; private set; }
        public bool AllowDbNull { get; private set; }
        public bool IsSpecial { get; private set; }
    }
}
