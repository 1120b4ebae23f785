/*
 * Pairs a SQL type with two callbacks: one renders the MySQL column type from size, precision and
 * scale, the other renders the default-value literal. The mapping collection keys these entries by
 * DataType.
 */
using System;

namespace PdaExchangeUtils
{
    /// <summary>
    /// Receives the source column's size, precision and scale. An implementation may ignore any of
    /// them, as most of the default mappings do.
    /// </summary>
    internal delegate string ColumnTypeToMySqlTypeAction(int size, int precision, int scale);

    internal delegate string ColumnTypeToMySqlDefaultValueAction();

    internal class ColumnMappingActions
    {
        public ColumnMappingActions(Type dataType,
                                    ColumnTypeToMySqlTypeAction typeAction,
                                    ColumnTypeToMySqlDefaultValueAction defaultValueAction)
        {
            // All three arguments are required, and the setters are private, so a stored entry
            // always has both callbacks.
            if (dataType == null)
            {
                throw new ArgumentNullException("dataType");
            }
            if (typeAction == null)
            {
                throw new ArgumentNullException("typeAction");
            }
            if (defaultValueAction == null)
            {
                throw new ArgumentNullException("defaultValueAction");
            }
            DataType = dataType;
            TypeAction = typeAction;
            DefaultValueAction = defaultValueAction;
        }

        public Type DataType { get; private set; }
        public ColumnTypeToMySqlTypeAction TypeAction { get; private set; }
        public ColumnTypeToMySqlDefaultValueAction DefaultValueAction { get; private set; }
    }
}
