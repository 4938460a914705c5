''' <summary>
''' Pins the exact text produced by the shared SQL helpers, called unqualified, mostly by looping
''' over tuples of input and expected output. Conditions come from lowercase operator names;
''' duplicate values are dropped, a list parameter switches to STRING_SPLIT, and an unknown or
''' capitalised name throws NotImplementedException. Values turn into text with Nothing for null and
''' DBNull, offset times are converted to UTC with a Z, and a TimeSpan keeps only its time of day,
''' so 26 hours gives 02:00:00. Column names are rewritten in place to at most 128 characters, with
''' a " (n)" suffix for case-insensitive duplicates, and parameter declarations come out as one
''' typed DECLARE line each.
''' </summary>
Public Class SqlToolsTests
    <Fact>
    Public Sub QuotesNamesAndBuildsEveryCondition()
        Assert.Equal("[a]]b]", QuoteName("a]b"))
        For Each c In {("equals", "c = @p"), ("notequal", "c <> @p"), ("greaterthan", "c > @p"), ("greaterthanorequal", "c >= @p"),
                       ("lessthan", "c < @p"), ("lessthanorequal", "c <= @p"), ("contains", "c LIKE '%'+@p+'%'"),
                       ("notcontain", "c NOT LIKE '%'+@p+'%'"), ("startswith", "c LIKE @p+'%'"), ("notstartwith", "c NOT LIKE @p+'%'"),
                       ("endswith", "c LIKE '%'+@p"), ("notendwith", "c NOT LIKE '%'+@p"), ("oneof", "c IN (@p)"), ("notoneof", "c NOT IN (@p)")}
            Assert.Equal(c.Item2, GenerateCondition("c", c.Item1, "@p"))
        Next
        For Each c In {("isnull", "c IS NULL"), ("isnotnull", "c IS NOT NULL"), ("isempty", "c = ''"), ("isnotempty", "c <> ''")}
            Assert.Equal(c.Item2, GenerateCondition("c", c.Item1))
        Next
        Assert.Equal("c BETWEEN @a AND @b", GenerateCondition("c", "between", {"@a", "@b"}))
        Assert.Equal("c IN (@a,@b)", GenerateCondition("c", "oneof", {"@a", "@a", "@b"}))
        Assert.Equal("c IN (SELECT value FROM STRING_SPLIT(@l,','))", GenerateCondition("c", "oneof", {"@l"}, True))
        Assert.Equal("c NOT IN (SELECT value FROM STRING_SPLIT(@l,','))", GenerateCondition("c", "notoneof", {"@l"}, True))
        Assert.Throws(Of NotImplementedException)(Function() GenerateCondition("c", "Equals", "@p"))
    End Sub

    <Fact>
    Public Sub StringifiesValuesAsJavaScriptText()
        Dim utc As New Date(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc)
        Assert.Null(Stringify(DBNull.Value))
        Assert.Null(Stringify(Nothing))
        Assert.Equal("[1,]", Stringify(New Object() {1, Nothing}))
        Assert.Equal("[1,ab,[2]]", Stringify(New Object() {1, "ab", New List(Of Integer) From {2}}))
        Assert.Equal("2024-01-02T03:04:05.0000000Z", Stringify(utc))
        Assert.Equal("2024-01-02 03:04:05.0000000", Stringify(New Date(2024, 1, 2, 3, 4, 5)))
        Assert.Equal("2024-01-02T03:04:05.0000000Z", Stringify(New DateTimeOffset(2024, 1, 2, 5, 4, 5, TimeSpan.FromHours(2))))
        Assert.Equal("02:00:00.0000000", Stringify(TimeSpan.FromHours(26)))
        Assert.Equal(New Object() {"2024-01-02T03:04:05.0000000Z", Nothing, 1}, ToSafeJSValue(New Object() {New Date?(utc), DBNull.Value, 1}))
    End Sub

    <Fact>
    Public Sub BuildsValidColumnNames()
        For Each c In {(" a" & vbCrLf & "b ", New String() {}, "a  b", True), (New String("x"c, 130), New String() {}, New String("x"c, 128), True),
                       ("Name", {"name", "NAME (1)"}, "Name (2)", True), (New String("y"c, 128), {New String("Y"c, 128)}, New String("y"c, 124) & " (1)", True),
                       ("dornetorId", New String() {}, "dornetorId (1)", True), ("dornetorId", New String() {}, "dornetorId", False)}
            Dim name = c.Item1
            BuildValidColumnName(name, c.Item2, c.Item4)
            Assert.Equal(c.Item3, name)
        Next
    End Sub

    <Fact>
    Public Sub DeclaresParametersWithTheirTypes()
        Assert.Equal(String.Join(Environment.NewLine, "DECLARE @s AS NVarChar(4) = 'it''s';", "DECLARE @n AS Int = 5;", "DECLARE @x AS NVarChar = NULL;"),
                     GenerateParametersDeclaration(New Dictionary(Of String, Object) From {{"@s", "it's"}, {"@n", 5}, {"@x", Nothing}}))
        Assert.Equal(String.Join(Environment.NewLine, "DECLARE @b AS Bit = 'True';", "DECLARE @g AS UniqueIdentifier = '00000000-0000-0000-0000-000000000000';", "DECLARE @d AS NVarChar = NULL;"),
                     GenerateParametersDeclaration(New Dictionary(Of String, Object) From {{"@b", True}, {"@g", Guid.Empty}, {"@d", DBNull.Value}}))
        Dim p As New Microsoft.Data.SqlClient.SqlParameter("@m", SqlDbType.Decimal) With {.Precision = 10, .Scale = 2, .Value = 3D}
        Dim t As New Microsoft.Data.SqlClient.SqlParameter("@t", SqlDbType.Time) With {.Precision = 3, .Value = TimeSpan.Zero}
        Assert.Equal("DECLARE @m AS Decimal(10,2) = 3;" & Environment.NewLine & "DECLARE @t AS Time(3) = '00:00:00';", GenerateParametersDeclaration({p, t}))
    End Sub
End Class
