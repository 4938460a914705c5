/*
 * Exercises Table: adding and inserting columns, adding rows as values, as prepared rows or by
 * converting text, and reading rows back through its IDataReader. Each row holds its values in
 * column order, so inserting a column shifts the existing values and leaves null in the new slot.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Dornetor.Data;
using Dornetor.Enums;
using Dornetor.Exceptions;

namespace Dornetor.Core.Tests
{
    public class TableTests
    {
        [Fact]
        public void InsertedColumnsShiftValuesAndDuplicateNamesAreRejected()
        {
            var table = new Table();
            table.AddColumn("a", "int64");
            table.AddColumn("b", "text(10)");
            table.AddRow(1L, "x");

            // Inserting at position 1 places m between a and b, and the existing row gets null
            // there.
            table.InsertColumn(new Column("m", "bit"), 1);
            Assert.Equal(new object[] { 1L, null, "x" }, table[0].Values);
            // Position 0 inserts before every column, while AddColumn appends after the last.
            table.InsertColumn(new Column("first", "bit"), 0);
            table.AddColumn("last", "bit");
            Assert.Equal(new object[] { null, 1L, null, "x", null }, table[0].Values);
            Assert.Equal(new[] { "first", "a", "m", "b", "last" }, table.Columns.Select(c => c.Name));

            // Names clash without regard to case, so B is refused because b exists, and the failed
            // add leaves five columns.
            Assert.Throws<DornetorException>(() => table.AddColumn("B", "int64"));
            Assert.Equal(5, table.ColumnsCount);
        }

        [Fact]
        public void RowsAreAddedByValuesByRowAndByConversion()
        {
            var table = new Table();
            var id = table.AddColumn("id", "int64");
            var ok = table.AddColumn("ok", "bit");

            table.AddRow(1L, true);
            // NewRow gives a row that is filled through the column handles AddColumn returned;
            // AddRow stores that same instance, as Assert.Same checks below.
            var row = table.NewRow();
            row[id] = 2L;
            row[ok] = false;
            table.AddRow(row);
            // A value count that differs from the column count throws instead of adding a row.
            Assert.Throws<ArgumentException>(() => table.AddRow(3L));

            // TryAddRow converts each value to its column's type: the spaces around 3 are accepted
            // for int64, and "true" becomes a bit.
            Assert.True(table.TryAddRow(new object[] { " 3 ", "true" }, out var error));
            Assert.Null(error);
            Assert.Equal(new object[] { 3L, true }, table[2].Values);

            // A failed conversion returns false with an error code and adds nothing, so the count
            // stays at three.
            Assert.False(table.TryAddRow(new object[] { "4", "maybe" }, out error));
            Assert.Equal(ErrorCodes.Convert.ToBoolean, error.Code);
            Assert.Equal(3, table.RowsCount);
            Assert.Same(row, table[1]);
        }

        [Fact]
        public void ReaderIsReadThroughTheFrameworkRecordEnumerator()
        {
            var table = new Table();
            table.AddColumn("id", "int64");
            table.AddColumn("name", "text(20)");
            table.AddRow(1L, "one");
            // DBNull.Value is accepted as a cell and reads back as null through IsDBNull.
            table.AddRow(2L, DBNull.Value);

            // DbEnumerator reads names, field types and values through IDataReader only.
            var records = new DbEnumerator(table.GetReader());
            var seen = new List<string>();
            while (records.MoveNext())
            {
                // The record reports long for the int64 column, and the lookup by "NAME" finds the
                // column called name.
                var record = (IDataRecord)records.Current;
                Assert.Equal(typeof(long), record.GetFieldType(0));
                seen.Add(record.GetInt64(0) + ":" + (record.IsDBNull(1) ? "null" : record["NAME"]));
            }
            Assert.Equal(new[] { "1:one", "2:null" }, seen);
        }

        [Fact]
        public void ReaderGivesBytesAndCharsInChunks()
        {
            var table = new Table();
            table.AddColumn("bin", "varbinary");
            table.AddColumn("chars", "text");
            // A char array is accepted for the text column and is served through GetChars.
            table.AddRow(new byte[] { 1, 2, 3, 4, 5 }, "abcde".ToCharArray());
            var reader = table.GetReader();
            reader.Read();

            // Chunks of 2 from offsets 0, 2, 4 and 5: the last one is short, then nothing is left.
            var bytes = new byte[2];
            var chars = new char[2];
            // Each call copies at most two items from the given offset and returns how many it
            // copied: 2, 2, 1, then 0 at offset 5, where the data ends.
            Assert.Equal(new long[] { 2, 2, 1, 0 }, new long[] { 0, 2, 4, 5 }.Select(o => reader.GetBytes(0, o, bytes, 0, 2)));
            Assert.Equal(new long[] { 2, 2, 1, 0 }, new long[] { 0, 2, 4, 5 }.Select(o => reader.GetChars(1, o, chars, 0, 2)));
            // The offset-4 call left 5 and 'e' in the first slot, and the empty call after it did
            // not overwrite them.
            Assert.Equal((byte)5, bytes[0]);
            Assert.Equal('e', chars[0]);
        }
    }
}
