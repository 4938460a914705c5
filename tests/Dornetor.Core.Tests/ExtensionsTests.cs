/*
 * Tests the string, date, DataTable, task, column and compression helpers, one area per test, each
 * against fixed inputs with known results. Several cases pin down null and empty input: null
 * strings and null dates come back as null, and empty byte arrays give empty results rather than
 * throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dornetor.Tools;
using Dornetor.Types;

namespace Dornetor.Core.Tests
{
    public class ExtensionsTests
    {
        [Fact]
        public void StringsAreRecasedAndTruncated()
        {
            Assert.Equal("Order Id", StringUtils.ScreamingSnakeCaseToTitleCase("ORDER_ID"));
            // The list names words to keep in upper case; without it, ID turns into Id, as the
            // line above shows.
            Assert.Equal("Order ID", StringUtils.ScreamingSnakeCaseToTitleCase("ORDER_ID", new List<string> { "ID" }));
            Assert.True(StringUtils.EqualsIgnoreCase("Name", "NAME"));
            Assert.Null(StringUtils.Quote(null));

            Assert.Equal("abc", "abcdef".Truncate(3));
            Assert.Equal("ab", "ab".Truncate(3));
            Assert.Null(((string)null).Truncate(3));
            // Each word gets an upper first character and a lower rest, so (ab, whose first
            // character is a bracket, stays (ab.
            Assert.Equal("Hello World (ab", "hELLO wORLD (ab".ToProperCase());
        }

        [Fact]
        public void DatesArePrintedAsIsoText()
        {
            // AddTicks(1234567) adds 0.1234567 seconds, so the text carries all seven fractional
            // digits after the 45 seconds.
            var dateTime = new DateTime(2024, 1, 15, 10, 30, 45).AddTicks(1234567);
            Assert.Equal("2024-01-15 10:30:45.1234567", dateTime.ToISOString());
            Assert.Null(((DateTime?)null).ToISOString());

            var offset = new DateTimeOffset(2024, 1, 15, 10, 30, 45, TimeSpan.FromHours(-5));
            // The ISO form keeps the -5 hour offset in the text, while ToUTCString shifts 10:30
            // forward 5 hours to 15:30 and writes Z.
            Assert.Equal("2024-01-15T10:30:45.0000000-05:00", offset.ToISOString());
            Assert.Equal("2024-01-15T15:30:45.0000000Z", offset.ToUTCString());
            Assert.Equal("2024-01-15T15:30:45.0000000Z", offset.ToUniversalTime().ToISOString());
            Assert.Null(((DateTimeOffset?)null).ToUTCString());
        }

        [Fact]
        public void DataTableDatesAreMovedIntoTheZone()
        {
            var plusTwo = TimeZoneInfo.CreateCustomTimeZone("plus2", TimeSpan.FromHours(2), "plus2", "plus2");
            var table = new DataTable();
            table.Columns.Add("offset", typeof(DateTimeOffset));
            // Only a Utc-mode column keeps the Utc kind that the conversion looks for.
            table.Columns.Add("utc", typeof(DateTime)).DateTimeMode = DataSetDateTime.Utc;
            table.Columns.Add("plain", typeof(DateTime));
            table.Rows.Add(new DateTimeOffset(2024, 1, 15, 10, 0, 0, TimeSpan.Zero),
                new DateTime(2024, 1, 15, 10, 0, 0, DateTimeKind.Utc), new DateTime(2024, 1, 15, 10, 0, 0));
            table.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value);

            // With a +2 hour zone, 10:00 UTC becomes 12:00 in both the offset column and the
            // Utc-mode DateTime column; the column of unspecified kind stays at 10, and DBNull
            // cells stay null.
            table.ConvertDateTimeOffets(plusTwo);

            var converted = (DateTimeOffset)table.Rows[0]["offset"];
            Assert.Equal(TimeSpan.FromHours(2), converted.Offset);
            Assert.Equal(12, converted.Hour);
            Assert.Equal(12, ((DateTime)table.Rows[0]["utc"]).Hour);
            Assert.Equal(10, ((DateTime)table.Rows[0]["plain"]).Hour);
            Assert.True(table.Rows[1].IsNull("offset"));
        }

        [Fact]
        public void TasksAreWaitedWithTheirOwnException()
        {
            // The helper returns the task's result and rethrows the task's own exception;
            // Assert.Throws matches the exact type, so a wrapping exception would fail these
            // checks.
            Assert.Equal(5, Task.Run(async () => { await Task.Yield(); return 5; }).WaitAndUnwrapException());
            Assert.Throws<InvalidOperationException>(() => Task.Run(() => throw new InvalidOperationException()).WaitAndUnwrapException());
            Assert.Throws<TimeoutException>(() => Task.FromException<int>(new TimeoutException()).WaitAndUnwrapException());
        }

        [Fact]
        public void TypedColumnIsAddedToADataTable()
        {
            var table = new DataTable();
            // The type text picks the column's .NET type; for text(20) the number also becomes
            // MaxLength, and the true argument adds the UniqueKey extended property that the
            // decimal column lacks.
            var amount = table.Columns.Add("amount", "decimalstrict(10,2)");
            var name = table.Columns.Add("name", new InternalType("text(20)"), true);

            Assert.Equal(typeof(decimal), amount.DataType);
            Assert.Equal(typeof(string), name.DataType);
            Assert.Equal(20, name.MaxLength);
            Assert.Equal(true, name.ExtendedProperties["UniqueKey"]);
            Assert.False(amount.ExtendedProperties.ContainsKey("UniqueKey"));
            Assert.Same(table.Columns["name"], name);
        }

        [Fact]
        public void StringsAreZippedAndUnzipped()
        {
            const string text = "héllo wörld, héllo wörld";
            byte[] utf8 = StringHelper.ZipStringUTF8(text);
            // 0x1F 0x8B are the gzip magic bytes, so the UTF-8 variant writes a gzip stream.
            Assert.Equal(new byte[] { 0x1F, 0x8B }, utf8[..2]);
            Assert.Equal(text, StringHelper.UnzipStringUTF8(utf8));
            Assert.Equal(text, StringHelper.UnzipStringUnicode(StringHelper.ZipStringUnicode(text)));
            // Empty input zips to an empty array and unzips to an empty string, while null unzips
            // to null.
            Assert.Empty(StringHelper.ZipStringUTF8(""));
            Assert.Equal("", StringHelper.UnzipStringUTF8(new byte[0]));
            Assert.Null(StringHelper.UnzipStringUTF8(null));
        }
    }
}
