/*
 * Pins the exact SQL text that the SQL Server, PostgreSQL and MySQL helpers produce for quoted
 * names, string literals and other values, and the SQL Server row-size estimate. One test swaps
 * the current culture to show that date output does not depend on it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Dornetor.Data;

namespace Dornetor.Core.Tests
{
    public class SqlUtilsTests
    {
        [Fact]
        public void SqlServerQuotesNamesAndUnicodeLiterals()
        {
            // Each name part is bracketed on its own and the parts are joined with a dot; a
            // closing bracket inside a name is doubled.
            Assert.Equal("[dbo].[a]]b]", SqlServerUtils.QuoteNames("dbo", "a]b"));
            // An embedded single quote is doubled, and the N prefix marks the literal as Unicode.
            Assert.Equal("N'O''Neil'", SqlServerUtils.QuoteUnicodeString("O'Neil"));
        }

        [Fact]
        public void SqlServerSizeCountsTwoBytesForEveryVariableCellEvenWhenNull()
        {
            var table = new Table();
            table.AddColumn("bin", "varbinary");
            table.AddColumn("simple", "textsimple(10)");
            table.AddColumn("text", "text(10)");
            // A table with columns but no rows estimates to zero.
            Assert.Equal(0, SqlServerUtils.EstimateSize(table));

            table.AddRow(new byte[] { 1, 2, 3 }, "abc", "abc");
            table.AddRow(null, null, null);

            // Rows: (6 + 1 null-bitmap byte) * 2; varbinary 2+3 and 2; textsimple 2+3 and 2;
            // text 2+2*3 and 2.
            Assert.Equal(14 + 7 + 7 + 10, SqlServerUtils.EstimateSize(table));
        }

        [Fact]
        public void PostgreSqlQuotesUnquotesAndStringifies()
        {
            Assert.Equal("\"s\".\"a\"\"b\"", PostgreSqlUtils.QuoteNames("s", "a\"b"));
            // Unquoting accepts both bracket and double-quote styles and undoes the doubled
            // closing character; a name without quotes comes back unchanged.
            Assert.Equal("a]b", PostgreSqlUtils.FromQuotedname("[a]]b]"));
            Assert.Equal("a\"b", PostgreSqlUtils.FromQuotedname("\"a\"\"b\""));
            Assert.Equal("plain", PostgreSqlUtils.FromQuotedname("plain"));

            Assert.Equal("NULL", PostgreSqlUtils.Stringify(null));
            Assert.Equal("'O''Neil'", PostgreSqlUtils.Stringify("O'Neil"));
            Assert.Equal("1", PostgreSqlUtils.Stringify(true));
            // DateTime is written to whole seconds, so the 500 milliseconds are dropped.
            Assert.Equal("'2024-01-15 10:30:45'", PostgreSqlUtils.Stringify(new DateTime(2024, 1, 15, 10, 30, 45, 500)));
            // DateTimeOffset keeps seven fractional digits and its offset, in round-trip form.
            Assert.Equal("'2020-01-02T03:04:05.0000000+02:00'",
                PostgreSqlUtils.Stringify(new DateTimeOffset(2020, 1, 2, 3, 4, 5, TimeSpan.FromHours(2))));
            // A byte array becomes a bytea literal of uppercase hex digits.
            Assert.Equal("'\\x0AFF'::bytea", PostgreSqlUtils.Stringify(new byte[] { 0x0A, 0xFF }));
            // A list becomes a parenthesised, comma-separated list of its items, each stringified
            // by the same rules, null included.
            Assert.Equal("(1, 'a', NULL)", PostgreSqlUtils.Stringify(new List<object> { 1, "a", null }));
            Assert.Equal("'00000000-0000-0000-0000-000000000000'", PostgreSqlUtils.Stringify(Guid.Empty));
        }

        [Fact]
        public void PostgreSqlStringifiesDatesWhateverTheCulture()
        {
            // The culture is saved here and restored in finally, so the change cannot leak into
            // later tests on this thread, even when an assertion fails.
            var culture = CultureInfo.CurrentCulture;
            try
            {
                // th-TH counts years in the Buddhist calendar (2024 is 2567).
                CultureInfo.CurrentCulture = new CultureInfo("th-TH");
                // Both expected strings use Gregorian years, so the formatting must not follow the
                // current culture's calendar.
                Assert.Equal("'2024-01-15 10:30:45'", PostgreSqlUtils.Stringify(new DateTime(2024, 1, 15, 10, 30, 45)));
                Assert.Equal("'2024-01-15T10:30:45.0000000Z'", PostgreSqlUtils.Stringify(new DateTimeOffset(2024, 1, 15, 10, 30, 45, TimeSpan.Zero)));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void MySqlQuotesNamesWithBackticks()
        {
            // A space inside the name is kept within the backticks.
            Assert.Equal("`my table`", MySqlUtils.QuoteName("my table"));
        }
    }
}
