/*
 * Checks a few fixed answers from the enum helpers: which connector codes have a data table or can
 * be rebuilt, the full list of one item enumeration, and the text of one decimal type.
 */
using Dornetor.Enums;

namespace Dornetor.Core.Tests
{
    public class EnumsTests
    {
        [Fact]
        public void ConnectorCodesTellTablesAndRebuilds()
        {
            Assert.True(ConnectorCode.HasDataTable(ConnectorCode.MySQL));
            Assert.False(ConnectorCode.HasDataTable(ConnectorCode.View));
            Assert.True(ConnectorCode.CanRebuild(ConnectorCode.PostgreSQL));
            Assert.False(ConnectorCode.CanRebuild(ConnectorCode.Table));
        }

        [Fact]
        public void SnowflakeItemsAndOracleDecimal()
        {
            Assert.Equal(new[] { "WAREHOUSES", "ROLES" }, SnowflakeItem.All());
            Assert.Equal("number(18,2)", new SQLTypes.Oracle().Decimal(18, 2));
        }
    }
}
