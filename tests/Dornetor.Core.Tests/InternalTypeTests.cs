/*
 * Exercises InternalType, a portable column-type descriptor. The tests cover parsing and printing
 * its normalized names, mapping to and from database dialects, .NET types and DataColumns,
 * converting and parsing raw values, inferring a type from sample values, merging types, and
 * reporting labels, literal SQL and storage sizes. Each test builds a type with the constructor,
 * Parse or a static instance such as InternalType.Text, then checks the printed form or the
 * returned value. Show turns converted values into comparable strings, so an expectation names
 * both the CLR type and the content.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using Dornetor.Exceptions;
using Dornetor.Types;
using ErrorCodes = Dornetor.Enums.ErrorCodes;

namespace Dornetor.Core.Tests
{
    public class InternalTypeTests
    {
        // Renders a converted or parsed value as "TypeName:value" in the invariant culture.
        private static string Show(object v) =>
            v == null ? "null" : string.Format(CultureInfo.InvariantCulture, "{0}:{1}", v.GetType().Name, v);

        /// <summary>
        /// Parse normalizes as it reads. Names are lowercased except their arguments, and
        /// decimalstrict precision and scale are clamped to 28, so 40,50 becomes 28,28. A lone
        /// decimal argument yields 28,9, a text length of 5000 collapses to max, and omitted
        /// arguments take defaults such as USD, seconds and 8000.
        /// </summary>
        [Theory]
        [InlineData("decimalstrict(19,4)", "decimalstrict(19,4)")]
        [InlineData("decimalstrict(40,50)", "decimalstrict(28,28)")]
        [InlineData("decimalstrict(10)", "decimalstrict(28,9)")]
        [InlineData("textsimple(max)", "textsimple(max)")]
        [InlineData("text(5000)", "text(max)")]
        [InlineData("Money(EUR)", "money(EUR)")]
        [InlineData("money", "money(USD)")]
        [InlineData("duration(minutes)", "duration(minutes)")]
        [InlineData("duration", "duration(seconds)")]
        [InlineData("binary", "binary(8000)")]
        [InlineData("System.Int32", "int32")]
        public void ParseAndPrint(string name, string printed)
        {
            Assert.Equal(printed, InternalType.Parse(name).ToString());
            // Parsing the printed form and constructing from it must give equal values with equal
            // hash codes, so a normalized name works as a key in dictionaries and comparisons.
            Assert.Equal(InternalType.Parse(printed), new InternalType(printed));
            Assert.Equal(InternalType.Parse(printed).GetHashCode(), new InternalType(printed).GetHashCode());
        }

        [Fact]
        public void WithLengthAndBadNames()
        {
            // WithLength keeps small lengths and turns a large one such as 5000 into max, matching
            // what Parse does with text(5000).
            Assert.Equal("text(100)", InternalType.Text.WithLength(100).ToString());
            Assert.Equal("text(max)", InternalType.Text.WithLength(5000).ToString());
            Assert.Equal("decimalstrict(10,2)", InternalType.Decimal.WithLength(10, 2).ToString());
            // Parse returns null for a null input or an unknown .NET type name. The constructor
            // throws on a malformed name such as one with a space before the parenthesis, and
            // Parse throws when handed a non-string such as an int.
            Assert.Null(InternalType.Parse(null));
            Assert.Null(InternalType.Parse("System.NoSuchType"));
            Assert.Throws<DornetorException>(() => new InternalType("text (5)"));
            Assert.Throws<DornetorException>(() => InternalType.Parse(42));
        }

        /// <summary>
        /// FromSql and ToSql are not inverse for every type. Rowversion reads as int64 but writes
        /// back as bigint, geography reads as text(max) and writes nvarchar(max), and datetime
        /// reads as datetime_old.
        /// </summary>
        [Theory]
        [InlineData("decimal(18,2)", "decimalstrict(18,2)", "decimal(18,2)")]
        [InlineData("varchar(max)", "textsimple(max)", "varchar(max)")]
        [InlineData("nvarchar(100)", "text(100)", "nvarchar(100)")]
        [InlineData("datetime", "datetime_old", "datetime")]
        [InlineData("rowversion", "int64", "bigint")]
        [InlineData("uniqueidentifier", "guid", "uniqueidentifier")]
        [InlineData("geography", "text(max)", "nvarchar(max)")]
        public void SqlServerBothWays(string sql, string internalType, string back)
        {
            InternalType t = InternalType.FromSql(sql);
            Assert.Equal(internalType, t.ToString());
            Assert.Equal(back, t.ToSql());
        }

        /// <summary>
        /// FromPostgres keeps the kind but not always the precision. Timestamp(3) with time zone
        /// writes back with 7, interval becomes a microsecond duration stored as bigint, and bytea
        /// gets the default binary length of 8000.
        /// </summary>
        [Theory]
        [InlineData("timestamp(3) with time zone", "datetimeoffset", "timestamp(7) with time zone")]
        [InlineData("timestamp without time zone", "datetime", "timestamp(3)")]
        [InlineData("character varying(100)", "text(100)", "varchar(100)")]
        [InlineData("interval", "duration(microseconds)", "bigint")]
        [InlineData("double precision", "double", "float")]
        [InlineData("numeric(10,2)", "decimalstrict(10,2)", "decimal(10,2)")]
        [InlineData("bytea", "binary(8000)", "bytea")]
        public void PostgresBothWays(string pg, string internalType, string back)
        {
            InternalType t = InternalType.FromPostgres(pg);
            Assert.Equal(internalType, t.ToString());
            Assert.Equal(back, t.ToPostgres());
        }

        /// <summary>
        /// Each row lists one type's output from ToMySql, ToOracle, ToDatabricks and ToSnowflake in
        /// that order. The dialects differ even in spacing and scale: money becomes decimal(19,4)
        /// in one and decimal(19, 2) in another.
        /// </summary>
        [Theory]
        [InlineData("bit", "tinyint(1)", "number(1)", "boolean", "boolean")]
        [InlineData("money", "decimal(19,4)", "number(19,4)", "decimal(19, 2)", "number")]
        [InlineData("text(100)", "text", "nvarchar2(100)", "varchar(100)", "varchar(100)")]
        [InlineData("textsimple(max)", "text", "clob", "string", "varchar")]
        [InlineData("datetimeoffset", "datetime", "timestamp(7) with time zone", "timestamp", "timestamp_ltz")]
        [InlineData("guid", "varchar(36)", "char(36)", "string", "varchar(36)")]
        public void OtherDialects(string name, string mySql, string oracle, string databricks, string snowflake)
        {
            InternalType t = new InternalType(name);
            Assert.Equal(new[] { mySql, oracle, databricks, snowflake },
                new[] { t.ToMySql(), t.ToOracle(), t.ToDatabricks(), t.ToSnowflake() });
        }

        /// <summary>
        /// The constructor accepts an unrecognized name such as nope without complaint; the error
        /// only surfaces when a dialect mapping is requested.
        /// </summary>
        [Fact]
        public void UnknownTypeHasNoSqlType()
        {
            var ex = Assert.Throws<DornetorException>(() => new InternalType("nope").ToSql());
            Assert.Equal(Errors.UnknownInternalDataType, ex.Code);
        }

        [Fact]
        public void DotNetAndDataColumn()
        {
            Assert.Equal("int32", InternalType.FromDotNet(typeof(int)).ToString());
            Assert.Equal("guid", InternalType.FromDotNet("System.Guid").ToString());
            Assert.Equal("varbinary(max)", InternalType.FromDotNet(typeof(byte[])).ToString());
            Assert.Null(InternalType.FromDotNet(typeof(Uri)));
            Assert.Equal(typeof(decimal), InternalType.ToDotNet("money"));
            Assert.Equal(typeof(TimeSpan), InternalType.Time.ToDotNet());

            // UpdateDataColumn sets only decimal as DataType for money(EUR), yet FromDataColumn
            // recovers the currency, so the column carries the full type beyond its DataType.
            var column = new DataColumn("c");
            InternalType.Parse("money(EUR)").UpdateDataColumn(column);
            Assert.Equal(typeof(decimal), column.DataType);
            Assert.Equal("money(EUR)", InternalType.FromDataColumn(column).ToString());

            // A column without that extra information falls back to its DataType and MaxLength,
            // giving text(50) for a string of length 50 and int64 for long.
            Assert.Equal("text(50)", InternalType.FromDataColumn(new DataColumn("s", typeof(string)) { MaxLength = 50 }).ToString());
            Assert.Equal("int64", InternalType.FromDataColumn(new DataColumn("l", typeof(long))).ToString());
        }

        /// <summary>
        /// TryConvertValue is lenient. Bit takes 1, trimmed case-insensitive words and any nonzero
        /// number such as 2, and integers drop a trailing percent sign. Whitespace-only input
        /// succeeds as null, eight bytes become an Int64 and four become an Int32, and doubles
        /// accept a thousands separator. Date drops the time of day while time keeps only it, and
        /// datetime with an offset keeps the written clock time. Json turns any value, even a
        /// number, into a string, and text(5) truncates rather than fails.
        /// </summary>
        [Theory]
        [InlineData("bit", "1", "Boolean:True")]
        [InlineData("bit", " FALSE ", "Boolean:False")]
        [InlineData("bit", 2, "Boolean:True")]
        [InlineData("int16", "42%", "Int16:42")]
        [InlineData("int32", 7L, "Int32:7")]
        [InlineData("int64", "  ", "null")]
        [InlineData("int64", new byte[] { 0, 0, 0, 0, 0, 0, 1, 0 }, "Int64:256")]
        [InlineData("int64", new byte[] { 0, 0, 1, 0 }, "Int32:256")]
        [InlineData("double", "1,234.5", "Double:1234.5")]
        [InlineData("decimalstrict(5,2)", "999.99", "Decimal:999.99")]
        [InlineData("date", "2024-01-15 10:30", "DateTime:01/15/2024 00:00:00")]
        [InlineData("datetime", "2024-01-15T10:30:00+02:00", "DateTime:01/15/2024 10:30:00")]
        [InlineData("time", "10:30", "TimeSpan:10:30:00")]
        [InlineData("time", "2024-01-15 08:15", "TimeSpan:08:15:00")]
        [InlineData("guid", "0f8fad5b-d9cb-469f-a165-70867728950e", "Guid:0f8fad5b-d9cb-469f-a165-70867728950e")]
        [InlineData("json", "{\"a\":1}", "String:{\"a\":1}")]
        [InlineData("json", 5, "String:5")]
        [InlineData("text(5)", "abcdefgh", "String:abcde")]
        public void TryConvertValueSucceeds(string type, object value, string expected)
        {
            // A successful conversion must leave the error out parameter null.
            Assert.True(new InternalType(type).TryConvertValue(value, out object converted, out DornetorException error));
            Assert.Null(error);
            Assert.Equal(expected, Show(converted));
        }

        /// <summary>
        /// Non-string inputs are reshaped before conversion. A dictionary is written as compact
        /// JSON and a list is joined with commas for text. A DateTimeOffset keeps its clock time
        /// and drops the offset, and DateTime.MinValue counts as no value, returning true with
        /// null.
        /// </summary>
        [Fact]
        public void TryConvertValueFromObjects()
        {
            InternalType.Json.TryConvertValue(new Dictionary<string, object> { ["a"] = 1 }, out object json, out _);
            Assert.Equal("{\"a\":1}", json);
            InternalType.Text.TryConvertValue(new List<string> { "a", "b" }, out object joined, out _);
            Assert.Equal("a,b", joined);
            var offset = new DateTimeOffset(2024, 1, 15, 10, 30, 0, TimeSpan.FromHours(2));
            InternalType.DateTime.TryConvertValue(offset, out object dt, out _);
            Assert.Equal(new DateTime(2024, 1, 15, 10, 30, 0), dt);
            Assert.True(InternalType.DateTime.TryConvertValue(DateTime.MinValue, out object min, out _));
            Assert.Null(min);
        }

        /// <summary>
        /// A trailing zone abbreviation is accepted in the form without seconds. The expected value
        /// is the same clock time read as UTC and shifted to the running machine's local zone, so
        /// the expectation varies with where the test runs. Adding seconds makes the parse fail
        /// with ValueNotDateTime.
        /// </summary>
        [Fact]
        public void DateTimeWithZoneAbbreviation()
        {
            Assert.True(InternalType.DateTime.TryConvertValue("Mon, 15 Jan 2024 10:30 PST", out object v, out _));
            Assert.Equal(new DateTime(2024, 1, 15, 10, 30, 0, DateTimeKind.Utc).ToLocalTime(), v);
            Assert.False(InternalType.DateTime.TryConvertValue("Mon, 15 Jan 2024 10:30:45 PST", out v, out var error));
            Assert.Equal(Errors.ValueNotDateTime, error.Code);
        }

        /// <summary>
        /// Each failing case reports a code per target kind. Int16 overflow at 40000 and a
        /// three-byte array both give ToInteger, and NaN is rejected as a number.
        /// Decimalstrict(5,2) leaves three integer digits, so 1000 and -1000 fail while 999.99
        /// passes. Datetimeoffset shares the ToDate code, and time rejects 25:00 and negative
        /// values.
        /// </summary>
        [Theory]
        [InlineData("bit", "yes", ErrorCodes.Convert.ToBoolean)]
        [InlineData("int32", "abc", ErrorCodes.Convert.ToInteger)]
        [InlineData("int16", 40000, ErrorCodes.Convert.ToInteger)]
        [InlineData("int64", new byte[] { 1, 2, 3 }, ErrorCodes.Convert.ToInteger)]
        [InlineData("double", "x", ErrorCodes.Convert.ToNumber)]
        [InlineData("double", double.NaN, ErrorCodes.Convert.ToNumber)]
        [InlineData("decimalstrict(5,2)", "1000", ErrorCodes.Convert.ToNumber)]
        [InlineData("decimalstrict(5,2)", "-1000", ErrorCodes.Convert.ToNumber)]
        [InlineData("date", "not a date", ErrorCodes.Convert.ToDate)]
        [InlineData("datetime", "not a date", ErrorCodes.Convert.ToDateTime)]
        [InlineData("datetimeoffset", "x", ErrorCodes.Convert.ToDate)]
        [InlineData("time", "25:00", ErrorCodes.Convert.ToTime)]
        [InlineData("time", "-01:00", ErrorCodes.Convert.ToTime)]
        [InlineData("guid", "nope", ErrorCodes.Convert.ToGuid)]
        public void TryConvertValueFails(string type, object value, int code)
        {
            // On failure the converted value must be null and the error must carry the expected
            // code.
            Assert.False(new InternalType(type).TryConvertValue(value, out object converted, out DornetorException error));
            Assert.Null(converted);
            Assert.Equal(code, error.Code);
        }

        /// <summary>
        /// A list that contains itself cannot be written as JSON; the failure comes back through
        /// the error out parameter with UnableToConvertValue rather than as a thrown exception.
        /// </summary>
        [Fact]
        public void TryConvertValueFailsOnJsonLoop()
        {
            var loop = new List<object>();
            loop.Add(loop);
            Assert.False(InternalType.Json.TryConvertValue(loop, out _, out var error));
            Assert.Equal(Errors.UnableToConvertValue, error.Code);
        }

        /// <summary>
        /// TryParse is stricter than TryConvertValue for bit, rejecting the 1 that TryConvertValue
        /// accepts. It still strips percent and currency symbols and separators, keeps text
        /// unchanged including spaces, and returns true with null for an empty string. For time it
        /// returns a TimeSpan in some rows but a DateTime for a full date and time, so callers must
        /// check the result type.
        /// </summary>
        [Theory]
        [InlineData("bit", "true", "Boolean:True")]
        [InlineData("bit", "1", null)]
        [InlineData("int32", "50%", "Int32:50")]
        [InlineData("money", "$1,234.50", "Decimal:1234.50")]
        [InlineData("time", "10:30", "TimeSpan:10:30:00")]
        [InlineData("time", "1899-12-30 10:30:00", "TimeSpan:10:30:00")]
        [InlineData("time", "2024-01-15 10:30", "DateTime:01/15/2024 10:30:00")]
        [InlineData("datetimeoffset", "2024-01-15T10:30:00+02:00", "DateTimeOffset:01/15/2024 10:30:00 +02:00")]
        [InlineData("text", " a ", "String: a ")]
        [InlineData("int64", "", "null")]
        public void TryParse(string type, string str, string expected)
        {
            bool ok = new InternalType(type).TryParse(str, out object value);
            // A null expectation marks a row where parsing must fail and leave the value null.
            Assert.Equal(expected != null, ok);
            Assert.Equal(expected ?? "null", Show(value));
        }

        /// <summary>
        /// DetectFromValue maps whole numbers to int64, and currency, percent and decimal text to
        /// decimalstrict(28,9). Exponent notation gives double; time, date and datetime strings
        /// give those types, and a trailing Z gives datetimeoffset. Bracketed JSON gives json, the
        /// Japanese sample gives text(250) rather than textsimple, and a non-string value maps by
        /// its CLR type, so an int gives int32.
        /// </summary>
        [Theory]
        [InlineData("42", "int64")]
        [InlineData("$1,234.50", "decimalstrict(28,9)")]
        [InlineData("15%", "decimalstrict(28,9)")]
        [InlineData("1e5", "double")]
        [InlineData("10:30", "time")]
        [InlineData("2024-01-15", "date")]
        [InlineData("2024-01-15 10:30", "datetime")]
        [InlineData("2024-01-15T10:30:00Z", "datetimeoffset")]
        [InlineData("[1,2]", "json")]
        [InlineData("日本", "text(250)")]
        [InlineData(5, "int32")]
        public void DetectFromValue(object value, string expected)
        {
            Assert.Equal(expected, InternalType.DetectFromValue(value).ToString());
        }

        /// <summary>
        /// With ignoreDate, a date string stays textsimple(250), and so does a zero-padded number.
        /// A string of 300 characters, longer than 250, becomes text(max). DetectFromValues skips
        /// nulls, widens 1 and 2.5 to decimalstrict(28,9), and falls back to textsimple(250) once a
        /// value is not numeric. It returns null when every value is null.
        /// </summary>
        [Fact]
        public void DetectFromValuesAndIgnoreDate()
        {
            Assert.Equal("textsimple(250)", InternalType.DetectFromValue("2024-01-15", ignoreDate: true).ToString());
            Assert.Equal("textsimple(250)", InternalType.DetectFromValue("0042", ignoreDate: true).ToString());
            Assert.Equal("text(max)", InternalType.DetectFromValue(new string('a', 300)).ToString());
            Assert.Equal("decimalstrict(28,9)", InternalType.DetectFromValues(new object[] { "1", null, "2.5" }).ToString());
            Assert.Equal("textsimple(250)", InternalType.DetectFromValues(new object[] { "1", "x" }).ToString());
            Assert.Null(InternalType.DetectFromValues(new object[] { null }));
        }

        /// <summary>
        /// GetCommon picks a type that holds both inputs. For text the larger length and the
        /// non-simple kind win, integers widen to double, and money with decimalstrict(10,2) meets
        /// at money's 19,4. Date widens to datetime, a number joined with text becomes that text,
        /// and unrelated kinds such as bit and date fall back to textsimple(250).
        /// </summary>
        [Theory]
        [InlineData("text(100)", "textsimple(300)", "text(300)")]
        [InlineData("textsimple(100)", "text(max)", "text(max)")]
        [InlineData("int32", "double", "double")]
        [InlineData("money", "decimalstrict(10,2)", "decimalstrict(19,4)")]
        [InlineData("date", "datetime", "datetime")]
        [InlineData("int64", "text(50)", "text(50)")]
        [InlineData("bit", "date", "textsimple(250)")]
        public void GetCommonOfTypes(string a, string b, string expected)
        {
            Assert.Equal(expected, InternalType.GetCommon(new InternalType(a), new InternalType(b)).ToString());
        }

        /// <summary>
        /// The value overloads detect the value's type before merging, so 12 keeps int64, a word
        /// forces textsimple(250), and a date-time string widens time to datetime. The params
        /// overload skips nulls and passes ignoreDate on to detection.
        /// </summary>
        [Fact]
        public void GetCommonWithValuesAndCompatibility()
        {
            Assert.Equal("int64", InternalType.GetCommon(InternalType.Int64, (object)"12").ToString());
            Assert.Equal("textsimple(250)", InternalType.GetCommon(InternalType.Int64, (object)"abc").ToString());
            Assert.Equal("datetime", InternalType.GetCommon(InternalType.Time, (object)"2024-01-15 10:30").ToString());
            Assert.Equal("textsimple(250)", InternalType.GetCommon(null, "2024-01-15", null, ignoreDate: true).ToString());

            // IsCompatible accepts integer widths, money with percentage, and text max with text,
            // but not integers with booleans, and it returns false when the first type is null.
            Assert.True(InternalType.IsCompatible(new InternalType("int32"), InternalType.Int64));
            Assert.False(InternalType.IsCompatible(InternalType.Int64, InternalType.Boolean));
            Assert.True(InternalType.IsCompatible(InternalType.Money, InternalType.Percentage));
            Assert.True(InternalType.IsCompatible(InternalType.TextMax, InternalType.Text));
            Assert.False(InternalType.IsCompatible(null, InternalType.Text));
        }

        /// <summary>
        /// In every row the label is the group followed by the name in parentheses, for example
        /// Number (BIGINT). The name's case comes from resources and varies, and only the user
        /// label distinguishes max and simple text.
        /// </summary>
        [Theory]
        [InlineData("int64", "BIGINT", "Number", "Number (BIGINT)", "Integer")]
        [InlineData("bit", "bit", "Boolean", "Boolean (bit)", "bit")]
        [InlineData("duration(minutes)", "duration", "Datetime", "Datetime (duration)", "Duration")]
        [InlineData("text(100)", "TEXT", "Text", "Text (TEXT)", "Text")]
        [InlineData("text(max)", "TEXT", "Text", "Text (TEXT)", "Text (long)")]
        [InlineData("textsimple(max)", "textsimple", "Text", "Text (textsimple)", "Text (long + simple)")]
        public void LabelsFromResources(string type, string name, string group, string label, string userLabel)
        {
            InternalType t = new InternalType(type);
            Assert.Equal(new[] { name, group, label, userLabel }, new[] { t.GetName(), t.GetGroup(), t.GetLabel(), t.GetUserLabel() });
        }

        /// <summary>
        /// Descriptions come from resources; for text types only their opening words are checked,
        /// so the rest of the wording can change.
        /// </summary>
        [Fact]
        public void DescriptionsFromResources()
        {
            Assert.Equal("MONEY", InternalType.Money.GetDescription());
            Assert.StartsWith("TEXT is the default", InternalType.Text.GetDescription());
            Assert.StartsWith("TEXT(max) is TEXT without", InternalType.TextMax.GetDescription());
            Assert.StartsWith("TEXTSIMPLE(MAX) is", InternalType.TextSimpleMax.GetDescription());
        }

        /// <summary>
        /// ToSafeSql renders a literal: bit true becomes 1, and decimalstrict reads 1,5 with the
        /// comma as decimal separator and prints 1.5. Text gets an N prefix and doubled single
        /// quotes, textsimple gets only the doubling, and null becomes NULL.
        /// </summary>
        [Theory]
        [InlineData("bit", true, "1")]
        [InlineData("int32", "42", "42")]
        [InlineData("decimalstrict", "1,5", "1.5")]
        [InlineData("text", "it's", "N'it''s'")]
        [InlineData("textsimple", "a'b", "'a''b'")]
        [InlineData("guid", null, "NULL")]
        public void ToSafeSql(string type, object value, string expected)
        {
            Assert.Equal(expected, new InternalType(type).ToSafeSql(value));
        }

        /// <summary>
        /// The length overload gives storage bytes. Textsimple adds two to the length, while text
        /// doubles it and adds two, so 100 gives 202. Decimalstrict(18,2) takes 9, the default
        /// decimalstrict with precision 28 takes 17, and fixed types return their width.
        /// </summary>
        [Theory]
        [InlineData("textsimple", 100, 102)]
        [InlineData("text", 100, 202)]
        [InlineData("decimalstrict(18,2)", 0, 9)]
        [InlineData("decimalstrict", 0, 17)]
        [InlineData("datetime", 0, 6)]
        [InlineData("guid", 0, 16)]
        public void GetSqlServerSizeOfLength(string type, int actualSize, long expected)
        {
            Assert.Equal(expected, new InternalType(type).GetSqlServerSize(actualSize));
        }

        /// <summary>
        /// The value overload measures the value itself: three characters count three bytes with no
        /// added overhead, a byte array counts its length, null counts zero, and int64 counts
        /// eight.
        /// </summary>
        [Theory]
        [InlineData("textsimple(250)", "abc", 3)]
        [InlineData("varbinary", new byte[] { 1, 2, 3, 4 }, 4)]
        [InlineData("json", null, 0)]
        [InlineData("int64", 5L, 8)]
        public void GetSqlServerSizeOfValue(string type, object value, long expected)
        {
            Assert.Equal(expected, new InternalType(type).GetSqlServerSize(value));
        }

        /// <summary>
        /// ConvertDeprecated rewrites the name through ref and returns whether it changed. Int32
        /// becomes int64, moneysmall becomes money(USD), datetime_old becomes datetime, and single
        /// becomes double, while a name with no replacement such as text(5) stays as it is.
        /// </summary>
        [Theory]
        [InlineData("int32", "int64", true)]
        [InlineData("moneysmall", "money(USD)", true)]
        [InlineData("datetime_old", "datetime", true)]
        [InlineData("single", "double", true)]
        [InlineData("text(5)", "text(5)", false)]
        public void ConvertDeprecated(string type, string expected, bool converted)
        {
            Assert.Equal(converted, InternalType.ConvertDeprecated(ref type));
            Assert.Equal(expected, type);
        }
    }
}
