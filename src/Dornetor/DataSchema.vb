' Describes table columns in a serializable form and converts them to and from a DataTable or a
' ClicTable, so the same column list can travel between the two. ToDataTable and ToClicTable build
' a table from Columns, and FromDataTable and FromClicTable read one back. The Extensions module
' stores the InternalType object in a DataColumn's extended properties. GetInternalType then
' returns that object as it was set, and only falls back to the .NET type when the property is
' absent. Identifier, unique key and caption travel with each column so they survive a round trip.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<DataContract>
Public Class DataSchema

    <DataMember(EmitDefaultValue:=True)>
    Public Columns As List(Of DataSchemaColumn)

    Public Function ToDataTable() As DataTable
        ' Returns Nothing for a missing or empty column list, while ToClicTable returns a table
        ' with no columns in the same case.
        If Columns Is Nothing OrElse Not Columns.Any Then
            Return Nothing
        End If

        Dim dataTable As New DataTable
        For Each column In Columns
            Dim c As New DataColumn(column.SourceName)

            ' The type is set before the column joins the table, and SetInternalType also applies
            ' the string length limit.
            c.SetInternalType(column.InternalType)
            c.Caption = column.DisplayName
            dataTable.Columns.Add(c)

            ' A unique key is kept as an extended property rather than a primary key.
            ' FromDataTable reads it back alongside primary-key membership.
            If column.IsUniqueKey Then
                c.ExtendedProperties.Item("UniqueKey") = True
            End If

            ' An empty identifier is not stored, so FromDataTable later gives that column a fresh
            ' Guid.
            If column.Identifier <> Guid.Empty Then
                c.ExtendedProperties.Item("Identifier") = column.Identifier
            End If
        Next

        Return dataTable
    End Function

    Public Function ToClicTable() As ClicTable
        Dim cols As New List(Of ClicTable.Column)

        ' A schema without a column list gives a table without columns.
        For Each column In If(Columns, New List(Of DataSchemaColumn))
            Dim clicColumn As New ClicTable.Column(column.SourceName, column.InternalType)

            clicColumn.Header.Caption = column.DisplayName
            clicColumn.Header.IsUniqueKey = column.IsUniqueKey
            ' An empty identifier becomes Nothing. FromClicTable's TryParse then fails on it and
            ' yields Guid.Empty again, so the empty value survives the round trip.
            clicColumn.Header.Guid = If(column.Identifier = Guid.Empty, Nothing, column.Identifier.ToString())

            cols.Add(clicColumn)
        Next

        Return New ClicTable() With {.Columns = cols}
    End Function

    Public Shared Function FromDataTable(dataTable As DataTable) As DataSchema
        If dataTable Is Nothing Then Return Nothing

        Dim columns As New List(Of DataSchemaColumn)

        For Each column As DataColumn In dataTable.Columns
            ' The extended property collection returns Nothing for a missing key, which selects
            ' the new-Guid branch below. Two conversions of a table without identifiers therefore
            ' give columns with different identifiers, which Equals treats as different.
            Dim identifier As Object = column.ExtendedProperties.Item("Identifier")
            ' Index is 1-based, so the third column gets Index 3. FromClicTable leaves Index at 0.
            columns.Add(New DataSchemaColumn With {
                .Identifier = If(identifier IsNot Nothing, CType(identifier, Guid), Guid.NewGuid()),
                .DisplayName = column.Caption,
                .Index = dataTable.Columns.IndexOf(column) + 1,
                .InternalType = column.GetInternalType().ToString(),
                .IsUniqueKey = dataTable.PrimaryKey.Contains(column) OrElse True.Equals(column.ExtendedProperties.Item("UniqueKey")),
                .SourceName = column.ColumnName,
                .OriginalSourceName = column.ColumnName
            })
        Next

        Return New DataSchema() With {.Columns = columns}
    End Function

    Public Shared Function FromClicTable(clicTable As ClicTable) As DataSchema
        If clicTable Is Nothing Then Return Nothing

        Dim columns As New List(Of DataSchemaColumn)

        For i As Integer = 0 To clicTable.Columns.Count - 1
            Dim clicHeader As ClicTable.Header = clicTable.Columns(i).Header
            Dim parsedGuid As Guid
            ' On a Nothing or malformed header Guid, TryParse returns False and leaves parsedGuid
            ' as Guid.Empty.
            Guid.TryParse(clicHeader.Guid, parsedGuid)
            columns.Add(New DataSchemaColumn With {
                .Identifier = parsedGuid,
                .DisplayName = clicHeader.Caption,
                .InternalType = clicHeader.GetInternalType().ToString(),
                .IsUniqueKey = clicHeader.IsUniqueKey,
                .SourceName = clicHeader.Name,
                .OriginalSourceName = clicHeader.Name
            })
        Next

        Return New DataSchema() With {.Columns = columns}
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim otherDataschema As DataSchema = TryCast(obj, DataSchema)

        If otherDataschema Is Nothing Then Return False

        ' Compares in one direction only, using DataSchemaColumn.Equals and GetHashCode as a set.
        ' If this schema has columns A and other has A and B, the result is True, while the
        ' reverse call gives False. Duplicate columns count once.
        Return Not Me.Columns.Except(otherDataschema.Columns).Any
    End Function
End Class

<DataContract>
Public Class DataSchemaColumn

    <DataMember(EmitDefaultValue:=True)>
    Public DisplayName As String

    ''' <summary>
    ''' Guid.Empty is left out of DataContract output, and XML serialization skips the field
    ''' entirely.
    ''' </summary>
    <Log.ChangeLogSecurity(Log.ChangeLogSecurityMode.Remove)>
    <XmlIgnore()>
    <DataMember(EmitDefaultValue:=False)>
    Public Identifier As Guid

    <DataMember(EmitDefaultValue:=True)>
    Public Index As Integer

    <DataMember(EmitDefaultValue:=True)>
    Public InternalType As String

    <DataMember(EmitDefaultValue:=True)>
    Public IsHidden As Boolean

    <DataMember(EmitDefaultValue:=True)>
    Public IsUniqueKey As Boolean

    <DataMember(EmitDefaultValue:=True)>
    Public SourceName As String

    ''' <summary>
    ''' A Nothing value is left out of DataContract output. Equals and GetHashCode ignore this
    ''' field.
    ''' </summary>
    <Log.ChangeLogSecurity(Log.ChangeLogSecurityMode.Remove)>
    <XmlIgnore()>
    <DataMember(EmitDefaultValue:=False)>
    Public OriginalSourceName As String

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim otherCIS As DataSchemaColumn = TryCast(obj, DataSchemaColumn)

        If otherCIS Is Nothing Then Return False

        ' OriginalSourceName is not compared, so columns that differ only there are equal.
        Return Object.Equals(Me.DisplayName, otherCIS.DisplayName) AndAlso
            Object.Equals(Me.Identifier, otherCIS.Identifier) AndAlso
            Object.Equals(Me.Index, otherCIS.Index) AndAlso
            Object.Equals(Me.InternalType, otherCIS.InternalType) AndAlso
            Object.Equals(Me.IsHidden, otherCIS.IsHidden) AndAlso
            Object.Equals(Me.IsUniqueKey, otherCIS.IsUniqueKey) AndAlso
            Object.Equals(Me.SourceName, otherCIS.SourceName)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes exactly the fields Equals compares, which keeps Except in DataSchema.Equals
        ' consistent.
        Return HashCode.Combine(DisplayName, Identifier, Index, InternalType, IsHidden, IsUniqueKey, SourceName)
    End Function

    Function GetInternalType() As Types.InternalType
        ' Builds a new InternalType from the stored string on every call.
        Return New Types.InternalType(Me.InternalType)
    End Function
End Class

Public Module Extensions


    ''' <summary>
    ''' Returns the InternalType corresponding to the given .NET Type.
    ''' 
    ''' Examples:
    '''  <code>Date -> InternalType.Date</code>
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToInternalType(type As Type) As Types.InternalType
        If type Is Nothing Then Throw New ArgumentNullException("dataType")

        Return Types.InternalType.FromDotNet(type)
    End Function


    ''' <summary>
    ''' Sets an internal type to this DataColumn. The corresponding .NET Type gets set accordingly.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetInternalType(dataColumn As DataColumn, internalType As Types.InternalType)
        If dataColumn Is Nothing Then Throw New ArgumentNullException("dataColumn")
        If internalType Is Nothing Then Throw New ArgumentNullException("internalType")

        ' The InternalType object is stored next to the .NET type so GetInternalType can
        ' return it unchanged. The .NET type alone loses detail such as length.
        ' The -1 means no limit: it clears a limit left over from an earlier type before the new
        ' type is set, since a non-string type refuses one.
        dataColumn.MaxLength = -1
        dataColumn.DataType = internalType.ToDotNet()
        dataColumn.ExtendedProperties("InternalType") = internalType

        ' Only a string column with a positive length gets a limit.
        If dataColumn.DataType Is GetType(String) AndAlso internalType.Length > 0 Then
            dataColumn.MaxLength = internalType.Length
        End If
    End Sub


    ''' <summary>
    ''' Returns the InternalType of this DataColumn.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetInternalType(dataColumn As DataColumn) As Types.InternalType
        If dataColumn Is Nothing Then Throw New ArgumentNullException("dataColumn")

        ' TryCast gives Nothing both when the property is missing and when it holds another type,
        ' and both cases take the fallback.
        Dim result = TryCast(dataColumn.ExtendedProperties("InternalType"), Types.InternalType)

        If result Is Nothing Then
            ' Fall back to the .NET type if the InternalType was not saved in the extended properties.
            ' The .NET type may not provide enough information, but we try our best.
            result = Types.InternalType.FromDotNet(dataColumn.DataType)

            If dataColumn.DataType Is GetType(String) Then
                ' Carries the string limit back as the length, so MaxLength 50 gives length 50.
                result = result.WithLength(dataColumn.MaxLength)
            End If
        End If

        Return result
    End Function


    ''' <summary>
    ''' Removes "DornetorId" column from data table if exists
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveDornetorId(dataTable As DataTable)
        ' The collection indexer returns Nothing when no column has this name.
        Dim column As DataColumn = dataTable.Columns("DornetorId")

        If column IsNot Nothing Then
            If dataTable.PrimaryKey IsNot Nothing Then
                ' The column is dropped from the key first, because removing a column that belongs
                ' to the primary key constraint throws.
                dataTable.PrimaryKey = dataTable.PrimaryKey.Except({column}).ToArray()
            End If
            dataTable.Columns.Remove(column)
        End If
    End Sub

    ''' <summary>
    ''' Adds a range of values to the collection
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub AddRange(Of T)(collection As ICollection(Of T), values As IEnumerable(Of T))
        ' Adds values one at a time in enumeration order, so it works on any ICollection, not only
        ' List.
        For Each val As T In values
            collection.Add(val)
        Next
    End Sub

End Module
