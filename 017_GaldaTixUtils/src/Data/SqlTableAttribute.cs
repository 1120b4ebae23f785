/*
 * Names the table a class maps to; SqlGenerator requires it and uses the name in generated
 * statements.
 */
using System;

namespace GaldaTix.Utils.Data
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SqlTableAttribute : Attribute
    {
        public SqlTableAttribute(string tableName)
        {
            TableName = tableName;
        }

        public string TableName { get; private set; }
    }
}
