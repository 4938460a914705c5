Imports System.Reflection
Imports Dornetor.Exceptions

Public Class DataLoadHelperTests
    ''' <summary>
    ''' Stands in for a provider's command and reader: a reader hands every call on to a DataTable's
    ''' own reader, except GetSchemaTable when a schema is given; a command opens such a reader.
    ''' </summary>
    Public Class FakeData
        Inherits DispatchProxy
        ''' <summary>
        ''' Source is the table a command proxy reads. Schema, when set, replaces the inner reader's
        ''' schema table. Inner is the real DataTable reader; it is Nothing on a command proxy.
        ''' </summary>
        Public Source As DataTable, Schema As DataTable, Inner As IDataReader
        ''' <summary>
        ''' Every interface call is logged by name in order, including property accessors. The
        ''' command and each reader log separately.
        ''' </summary>
        Public Calls As New List(Of String)

        Public Shared Function Reader(source As DataTable, Optional editSchema As Action(Of DataTable) = Nothing) As IDataReader
            ' DispatchProxy.Create returns an object that is itself a FakeData and implements
            ' IDataReader, hence the cast through Object.
            Dim r = DispatchProxy.Create(Of IDataReader, FakeData)()
            Dim f = DirectCast(CObj(r), FakeData)
            f.Inner = source.CreateDataReader()
            If editSchema IsNot Nothing Then
                ' The schema is fetched once and edited in place, so every later GetSchemaTable
                ' returns the same edited table.
                f.Schema = f.Inner.GetSchemaTable()
                editSchema(f.Schema)
            End If
            Return r
        End Function

        ''' <summary>
        ''' ExecuteReader is tested first because a command proxy has no Inner. Each other call on a
        ''' command, such as Cancel, is only logged and returns Nothing.
        ''' </summary>
        Protected Overrides Function Invoke(m As MethodInfo, args As Object()) As Object
            Calls.Add(m.Name)
            If m.Name = "ExecuteReader" Then Return Reader(Source)
            If Inner Is Nothing Then Return Nothing
            If m.Name = "GetSchemaTable" AndAlso Schema IsNot Nothing Then Return Schema
            ' Forwards through reflection: the interface's MethodInfo is invoked on the
            ' DataTableReader, which implements it.
            Return m.Invoke(Inner, args)
        End Function
    End Class

    ''' <summary>
    ''' Three rows (i, "n" &amp; i, i * 1.5): amounts 1.5, 3.0 and 4.5.
    ''' </summary>
    Private Shared Function Source() As DataTable
        Dim t As New DataTable
        t.Columns.Add("Id", GetType(Integer))
        ' MaxLength 10 shows up as the schema's ColumnSize for Name. The other columns report -1.
        t.Columns.Add("Name", GetType(String)).MaxLength = 10
        t.Columns.Add("Amount", GetType(Decimal))
        ' Making Id the primary key is what marks it as key in the schema rows.
        t.PrimaryKey = {t.Columns(0)}
        For i = 1 To 3 : t.Rows.Add(i, "n" & i, i * 1.5D) : Next
        Return t
    End Function

    Private Shared Function Names(t As DataTable) As String()
        Return t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
    End Function

    ''' <summary>
    ''' Builds an edit that sets schema row i, which describes source column i, to values(i).
    ''' Nothing entries leave a row untouched, so Schema("DataTypeName", Nothing, "varbinary")
    ''' changes only the second column.
    ''' </summary>
    Private Shared Function Schema(column As String, ParamArray values As String()) As Action(Of DataTable)
        Return Sub(s)
                   ' A column added by name alone is typed String.
                   If Not s.Columns.Contains(column) Then s.Columns.Add(column)
                   For i = 0 To values.Length - 1
                       If values(i) IsNot Nothing Then s.Rows(i)(column) = values(i)
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub CommandAndReaderKeepTheRowLimit()
        ' Pairs of (row limit, expected rows). Nothing reads all three rows, while 0 reads none,
        ' so 0 is not treated as unlimited.
        For Each c In {(New Integer?(), 3), (0, 0), (1, 1), (2, 2)}
            Dim command = DispatchProxy.Create(Of IDbCommand, FakeData)()
            Dim fake = DirectCast(CObj(command), FakeData)
            fake.Source = Source()
            ' With pCancelAfter the command must be cancelled, and Calls.Last checks that Cancel
            ' came after every other call on the command.
            Dim table = GetDataTableFromCommand(command, c.Item1, pCancelAfter:=True)
            Assert.Equal((c.Item2, "Cancel"), (table.Rows.Count, fake.Calls.Last))
            Assert.Equal({"Id", "Name", "Amount"}, Names(table))
            ' Reading straight from a reader applies the same limits.
            Assert.Equal(c.Item2, GetDataTableFromReader(FakeData.Reader(Source()), c.Item1).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub RecordsSchemaPropertiesMetadataAndColumnInfo()
        Dim plain = GetDataTableFromReader(FakeData.Reader(Source()))
        ' With no provider type in the schema, the recorded type name is the .NET full name.
        Assert.Equal({"System.Int32", "System.String", "System.Decimal"}, GetTableMetaData(plain).Columns.Select(Function(c) c.DataTypeName))
        Dim info = GetDataTableColumnInfo(plain)
        Assert.Equal({True, False, False}, info.Select(Function(c) c.IsPrimaryKey))
        ' A schema with only one of the two key flags gives the same key.
        For Each flag In {"IsUnique", "IsKey"}
            ' Removing a schema column models a provider that reports only one of the flags.
            Dim oneFlag = GetDataTableFromReader(FakeData.Reader(Source(), Sub(s) s.Columns.Remove(flag)))
            Assert.Equal({True, False, False}, GetDataTableColumnInfo(oneFlag).Select(Function(c) c.IsPrimaryKey))
        Next
        ' A plain reader with no connector gives no source type.
        Assert.Null(info(0).SourceType)
        Assert.Equal(10, plain.Columns("Name").MaxLength)

        ' Each case is (connector code, schema column holding the provider type, names for
        ' Id/Name/Amount, expected source types). Oracle reads TypeName, while the others read
        ' DataTypeName.
        For Each c In {("sqlserver", "DataTypeName", {"int", "varchar", "decimal"}, {"int", "varchar(10)", "decimal(10,2)"}),
                       ("postgresql", "DataTypeName", {"integer", "character varying", "numeric"}, {"integer", "character varying (10)", "numeric (10,2)"}),
                       ("oracle", "TypeName", {"NUMBER", "VARCHAR2", "NUMBER"}, {"NUMBER", "VARCHAR2 (10)", "NUMBER (10,2)"})}
            Dim reader = FakeData.Reader(Source(), Sub(s)
                                                       Schema(c.Item2, c.Item3)(s)
                                                       ' Row 2 is Amount. Precision 10 and scale 2 make its
                                                       ' full type e.g. "decimal(10,2)", while Name gets
                                                       ' "(10)" from its ColumnSize and Id keeps its bare
                                                       ' name.
                                                       s.Rows(2)("NumericPrecision") = 10 : s.Rows(2)("NumericScale") = 2
                                                   End Sub)
            Dim table = GetDataTableFromReader(reader, connectorCode:=c.Item1)
            Dim meta = GetTableMetaData(table).Columns
            ' Metadata keeps the bare provider name; the sized form appears only in SourceType.
            Assert.Equal(c.Item3, meta.Select(Function(m) m.DataTypeName))
            Assert.Equal({-1, 10, -1}, meta.Select(Function(m) m.ColumnSize))
            Assert.Equal((10, 2), (meta(2).NumericPrecision, meta(2).NumericScale))
            Assert.Equal(c.Item4, GetDataTableColumnInfo(table).Select(Function(x) x.SourceType))
            Assert.Equal(3, table.Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub RefusesForbiddenTypesAndMigratesDeprecatedOnes()
        Dim t As New DataTable
        t.Columns.Add("N", GetType(Integer))
        t.Columns.Add("Blob", GetType(Byte()))
        ' Byte() is refused when checking is on, with code 271. With no provider type,
        ' InternalType is derived from the .NET type and SqlType stays Nothing.
        Dim ex = Assert.Throws(Of DornetorException)(Function() GetDataTableFromReader(FakeData.Reader(t), checkForbiddenTypes:=True))
        Assert.Equal(271, ex.Code)
        Assert.Equal({"Blob", "varbinary", Nothing, "System.Byte[]", "Byte[]"},
                     {"ColumnName", "InternalType", "SqlType", "DotNetType", "DataType"}.Select(Function(k) ex.Data(k)?.ToString()))
        ' Naming the Blob column's provider type fills SqlType, and DataType then reports that
        ' name instead of "Byte[]".
        ex = Assert.Throws(Of DornetorException)(Function() GetDataTableFromReader(FakeData.Reader(t, Schema("DataTypeName", Nothing, "varbinary")), checkForbiddenTypes:=True))
        Assert.Equal(("varbinary", "varbinary"), (ex.Data("SqlType"), ex.Data("DataType")))

        Assert.Equal(GetType(Integer), GetDataTableFromReader(FakeData.Reader(t)).Columns("N").DataType)
        Dim migrated = GetDataTableFromReader(FakeData.Reader(t), migrateDeprecatedTypes:=True)
        ' Migration widens Integer to Long and leaves Byte() as it is.
        Assert.Equal({GetType(Long), GetType(Byte())}, migrated.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
    End Sub

    <Fact>
    Public Sub RenamesClashingAndReservedColumnNames()
        Dim rename = Function(names As String()) FakeData.Reader(Source(), Schema("ColumnName", names))
        ' Names clash regardless of case, so "A" becomes "A (1)". DornetorId is renamed even with
        ' no clash, unless pRenameDornetorId is False.
        Assert.Equal({"a", "A (1)", "DornetorId (1)"}, Names(GetDataTableFromReader(rename({"a", "A", "DornetorId"}))))
        Assert.Equal({"a", "A (1)", "DornetorId"}, Names(GetDataTableFromReader(rename({"a", "A", "DornetorId"}), pRenameDornetorId:=False)))
        Assert.Throws(Of DataLoaderException)(Function() GetDataTableFromReader(rename({"a", "", "b"})))
        ' When names are optional, the empty name becomes "Column1" even though it is the second
        ' column.
        Assert.Equal({"a", "Column1", "b"}, Names(GetDataTableFromReader(rename({"a", "", "b"}), columnNameRequired:=False)))
    End Sub

    <Fact>
    Public Sub ConvertsBytesTruncatesTextAndAddsAZeroOffset()
        Dim t As New DataTable
        Dim types = {"bigint", "int", "smallint", "tinyint", "int", "varchar", "varchar", "datetimeoffset"}
        For i = 0 To 5 : t.Columns.Add("B" & i, GetType(Byte())) : Next
        t.Columns.Add("T", GetType(String)) : t.Columns.Add("D", GetType(Date))
        ' The bytes are read most significant first: {0,0,0,0,0,0,1,0} is 1 × 256 = 256 as bigint,
        ' and {0,0,1,0} and {1,0} give 256 as int and smallint. An empty array gives 0, and
        ' varchar joins the byte values' digits, {1,2,255} giving "12255".
        t.Rows.Add(New Byte() {0, 0, 0, 0, 0, 0, 1, 0}, New Byte() {0, 0, 1, 0}, New Byte() {1, 0}, New Byte() {7}, New Byte() {}, New Byte() {1, 2, 255}, "abcdefg", New Date(2024, 1, 2, 3, 4, 5))
        Dim table = GetDataTableFromReader(FakeData.Reader(t, Sub(s)
                                                                  Schema("DataTypeName", types)(s)
                                                                  ' Schema row 6 is column T, so a size of 3 cuts
                                                                  ' "abcdefg" to "abc".
                                                                  s.Rows(6)("ColumnSize") = 3
                                                              End Sub))
        ' A Date typed datetimeoffset becomes a DateTimeOffset with the same clock time and zero
        ' offset.
        Assert.Equal(New Object() {256L, 256, 256S, CByte(7), 0, "12255", "abc", New DateTimeOffset(2024, 1, 2, 3, 4, 5, TimeSpan.Zero)}, table.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub MapsSqlTypesPerConnector()
        ' Each tuple is (type, size, scale, precision, connector, expected). Sizes over the limit
        ' (9000 varchar, 4001 nvarchar, 5000 binary) or of 0 become max. Oracle number becomes
        ' float with no precision, bigint with scale 0 and numeric otherwise. An empty connector
        ' maps timestamp with time zone to datetime2, while postgresql maps it to datetimeoffset.
        For Each c In {("INT", 0, 0, 0, "", "INT"), ("numeric", 0, 2, 18, "sqlserver", "numeric(18,2)"), ("decimal", 0, 3, 10, "mysql", "decimal(10,3)"),
                       ("number", 0, 0, 0, "oracle", "float"), ("number", 0, 0, 10, "oracle", "bigint"), ("number", 0, 2, 10, "oracle", "numeric(10,2)"),
                       ("text", 0, 0, 0, "", "varchar(max)"), ("ntext", 0, 0, 0, "", "nvarchar(max)"), ("varchar2", 50, 0, 0, "oracle", "varchar(50)"),
                       ("varchar", 9000, 0, 0, "", "varchar(max)"), ("nvarchar", 4001, 0, 0, "", "nvarchar(max)"), ("nvarchar", 100, 0, 0, "", "nvarchar(100)"),
                       ("char", 0, 0, 0, "", "char(max)"), ("nchar", 5, 0, 0, "", "nchar(5)"), ("date", 0, 0, 0, "oracle", "datetime"),
                       ("date", 0, 0, 0, "sqlserver", "date"), ("timestamp with time zone", 0, 3, 0, "", "datetime2(3)"), ("datetimeoffset", 0, 7, 0, "", "datetimeoffset(7)"),
                       ("time", 0, 3, 0, "", "time(3)"), ("xml", 0, 0, 0, "", "nvarchar(max)"), ("varbinarymax", 0, 0, 0, "", "varbinary(max)"),
                       ("varbinary", 100, 0, 0, "", "varbinary(100)"), ("binary", 5000, 0, 0, "", "binary(max)"), ("geography", 0, 0, 0, "", "nvarchar(max)"),
                       ("integer", 0, 0, 0, "postgresql", "integer"), ("bigserial", 0, 0, 0, "postgresql", "bigint"), ("serial", 0, 0, 0, "amazonredshift", "int"),
                       ("numeric", 0, 2, 12, "postgresql", "numeric(12,2)"), ("double precision", 0, 0, 0, "postgresql", "float"), ("text", 0, 0, 0, "postgresql", "nvarchar(max)"),
                       ("character", 0, 0, 0, "postgresql", "varchar(1)"), ("char", 5, 0, 0, "postgresql", "varchar(5)"), ("character varying", 50, 0, 0, "postgresql", "nvarchar(50)"),
                       ("varchar", 0, 0, 0, "postgresql", "nvarchar(max)"), ("uuid", 0, 0, 0, "postgresql", "uniqueidentifier"), ("timestamp", 0, 6, 0, "postgresql", "datetime2(6)"),
                       ("timestamp with time zone", 0, 6, 0, "postgresql", "datetimeoffset(6)"), ("interval", 0, 0, 0, "postgresql", "nvarchar(max)"),
                       ("jsonb", 0, 0, 0, "postgresql", "nvarchar(max)"), ("bytea", 0, 0, 0, "postgresql", "varbinary(max)"), ("bit varying", 10, 0, 0, "postgresql", "varbinary(10)")}
            Assert.Equal(c.Item6, ConvertSqlType(c.Item1, c.Item2, c.Item3, c.Item4, c.Item5))
        Next
        ' Arguments are (name, size, scale, precision). The size or "(precision,scale)" follows a
        ' space, numeric without precision stays bare, and text ignores all three numbers.
        Assert.Equal({"character varying (50)", "numeric (10,2)", "bit", "numeric", "text"},
                     {GetPostgreSqlFullType("character varying", 50, 0, 0), GetPostgreSqlFullType("numeric", 0, 2, 10), GetPostgreSqlFullType("bit", 0, 0, 0),
                      GetPostgreSqlFullType("numeric", 0, 0, 0), GetPostgreSqlFullType("text", 9, 9, 9)})
        ' Oracle keeps the name's case and writes ",0" for a zero scale; DATE ignores the numbers.
        Assert.Equal({"varchar2 (20)", "NUMBER (10,0)", "NUMBER", "DATE"},
                     {GetOracleFullType("varchar2", 20, 0, 0), GetOracleFullType("NUMBER", 0, 0, 10), GetOracleFullType("NUMBER", 0, 0, 0), GetOracleFullType("DATE", 7, 7, 7)})
    End Sub
End Class
