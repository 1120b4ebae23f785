/*
 * Checks the default mapping from SQL Server value types to MySQL column types and default values.
 */
using System;
using System.Data.SqlTypes;
using PdaExchangeUtils;
using Xunit;

namespace GaldaTix.Tests
{
    public class PdaExchangeUtilsTests
    {
        [Fact]
        public void SqlTypesMapToMySqlColumnTypes()
        {
            var mapping = ColumnMappingActionsCollection.DefaultMapping;

            // A string of length 255 maps to varchar and one of 300 to text, so the switch lies
            // between them. A binary type throws when its type is asked for, and an unmapped type
            // such as Guid throws on lookup.
            Assert.Equal("varchar(255)", mapping[typeof(SqlString)].TypeAction(255, 0, 0));
            Assert.Equal("text(300)", mapping[typeof(SqlString)].TypeAction(300, 0, 0));
            Assert.Equal("decimal(18,4)", mapping[typeof(SqlDecimal)].TypeAction(0, 18, 4));
            Assert.Equal("datetime", mapping[typeof(SqlDateTime)].TypeAction(0, 0, 0));
            Assert.Equal("'0'", mapping[typeof(SqlInt32)].DefaultValueAction());
            Assert.Throws<ColumnMappingActionsException>(() => mapping[typeof(SqlBinary)].TypeAction(16, 0, 0));
            Assert.Throws<ColumnMappingActionsException>(() => mapping[typeof(Guid)]);
        }
    }
}
