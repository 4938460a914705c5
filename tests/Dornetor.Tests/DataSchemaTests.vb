Imports System.IO
Imports System.Runtime.Serialization
Imports Dornetor.Types

Public Class DataSchemaTests
    Private Shared Function Sample() As DataSchema
        Return New DataSchema With {.Columns = New List(Of DataSchemaColumn) From {
            New DataSchemaColumn With {.SourceName = "id", .OriginalSourceName = "id", .DisplayName = "Id", .Index = 1, .InternalType = "int64", .IsUniqueKey = True, .Identifier = Guid.NewGuid()},
            New DataSchemaColumn With {.SourceName = "name", .OriginalSourceName = "name", .DisplayName = "Name", .Index = 2, .InternalType = "text(50)", .Identifier = Guid.NewGuid()}}}
    End Function

    Private Shared Function RoundTrip(Of T)(value As T) As T
        Dim serializer As New DataContractSerializer(GetType(T))
        Using stream As New MemoryStream
            serializer.WriteObject(stream, value)
            stream.Position = 0
            Return CType(serializer.ReadObject(stream), T)
        End Using
    End Function

    <Fact>
    Public Sub SchemaEqualsItsSerializedCopy()
        Dim schema = Sample()
        Assert.True(schema.Equals(RoundTrip(schema)))
        Dim changed = RoundTrip(schema)
        changed.Columns(1).DisplayName = "Other"
        Assert.False(schema.Equals(changed))
        Assert.False(schema.Equals("not a schema"))
    End Sub

    <Fact>
    Public Sub DataTableRoundTripKeepsCaptionsKeysIdentifiersAndTypes()
        Dim schema = Sample()
        Dim table = schema.ToDataTable()
        Assert.Equal("Name", table.Columns("name").Caption)
        Assert.Equal(GetType(Long), table.Columns("id").DataType)
        Assert.Equal(50, table.Columns("name").MaxLength)
        Assert.Empty(table.PrimaryKey)
        Assert.Equal(schema, DataSchema.FromDataTable(table))

        table.PrimaryKey = {table.Columns("name")}
        table.Columns("id").ExtendedProperties.Remove("Identifier")
        Dim back = DataSchema.FromDataTable(table)
        Assert.True(back.Columns(1).IsUniqueKey)
        Assert.NotEqual(Guid.Empty, back.Columns(0).Identifier)
        Assert.NotEqual(schema.Columns(0).Identifier, back.Columns(0).Identifier)

        Assert.Null(New DataSchema With {.Columns = New List(Of DataSchemaColumn)}.ToDataTable())
        Assert.Null(DataSchema.FromDataTable(Nothing))
    End Sub

    <Fact>
    Public Sub ClicTableRoundTripKeepsCaptionsKeysIdentifiersAndTypes()
        Dim schema = Sample()
        schema.Columns.ForEach(Sub(c) c.Index = 0)
        schema.Columns(1).Identifier = Guid.Empty
        Dim clic = schema.ToClicTable()
        Assert.Null(clic.Columns(1).Header.Guid)
        Assert.Equal("Id", clic.Columns(0).Header.Caption)
        Assert.Equal(schema, DataSchema.FromClicTable(clic))
        Assert.Null(DataSchema.FromClicTable(Nothing))
        Assert.Empty(New DataSchema().ToClicTable().Columns)
    End Sub

    <Fact>
    Public Sub ColumnInternalTypeParsesTheStoredName()
        Assert.Equal(50, New DataSchemaColumn With {.InternalType = "text(50)"}.GetInternalType().Length)
        Assert.Throws(Of Dornetor.Exceptions.DornetorException)(Function() New DataSchemaColumn With {.InternalType = "text (50)"}.GetInternalType())
    End Sub

    <Fact>
    Public Sub ExtensionsMapAndStoreInternalTypes()
        Assert.Equal(InternalType.DateTime, GetType(Date).ToInternalType())
        Assert.Throws(Of ArgumentNullException)(Function() CType(Nothing, Type).ToInternalType())

        Dim column As New DataColumn("c")
        column.SetInternalType(New InternalType("text(20)"))
        Assert.Equal(20, column.MaxLength)
        column.SetInternalType(InternalType.TextMax)
        Assert.Equal(-1, column.MaxLength)
        Dim money As New InternalType("money(EUR)")
        column.SetInternalType(money)
        Assert.Equal(GetType(Decimal), column.DataType)
        Assert.Same(money, column.GetInternalType())
        Assert.Throws(Of ArgumentNullException)(Sub() column.SetInternalType(Nothing))

        Assert.Equal(New InternalType("int32"), New DataColumn("i", GetType(Integer)).GetInternalType())
        Assert.Equal(New InternalType("text(30)"), New DataColumn("s", GetType(String)) With {.MaxLength = 30}.GetInternalType())
        Assert.Equal(InternalType.TextMax, New DataColumn("s", GetType(String)).GetInternalType())
        Assert.Throws(Of ArgumentNullException)(Function() CType(Nothing, DataColumn).GetInternalType())
    End Sub

    <Fact>
    Public Sub SetInternalTypeRetypesASizedTextColumn()
        Dim column As New DataColumn("c")
        column.SetInternalType(New InternalType("textsimple(40)"))
        column.SetInternalType(InternalType.Int64)
        Assert.Equal(GetType(Long), column.DataType)
        Assert.Equal(-1, column.MaxLength)
    End Sub

    <Fact>
    Public Sub RemoveDornetorIdDropsTheColumnAlsoFromThePrimaryKey()
        Dim table As New DataTable
        table.Columns.Add("a")
        table.RemoveDornetorId()
        Assert.Equal(1, table.Columns.Count)
        table.Columns.Add("DornetorId", GetType(Long))
        table.PrimaryKey = {table.Columns("a"), table.Columns("DornetorId")}
        table.RemoveDornetorId()
        Assert.Null(table.Columns("DornetorId"))
        Assert.Equal({table.Columns("a")}, table.PrimaryKey)
    End Sub

    <Fact>
    Public Sub AddRangeAddsEveryValue()
        Dim list As New List(Of Integer) From {1}
        list.AddRange({2, 3})
        Assert.Equal({1, 2, 3}, list)
    End Sub
End Class
