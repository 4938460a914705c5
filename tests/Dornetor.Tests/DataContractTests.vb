Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization

Public Class DataContractTests
    ' Fills every declared field with a value of its type, nested contracts and lists included.
    Private Shared Function Filled(type As Type) As Object
        ' Activator.CreateInstance needs a public parameterless constructor on each listed type
        ' and on each nested contract type it reaches.
        Dim value = Activator.CreateInstance(type)
        ' Only public instance fields are filled and later checked; properties take no part in the
        ' round trip.
        For Each field In type.GetFields(BindingFlags.Public Or BindingFlags.Instance)
            ' Nullable fields get a value of their underlying type, so an Integer? field receives
            ' 1 rather than Nothing.
            Dim t = If(Nullable.GetUnderlyingType(field.FieldType), field.FieldType)
            Dim sample As Object
            If t Is GetType(String) Then
                ' Using the field's own name makes every string value distinct in the written XML.
                sample = field.Name
            ElseIf t.IsGenericType Then
                ' Any generic field type is created and used as an IList holding one item: "s" for
                ' strings, otherwise a recursively filled instance.
                Dim list = CType(Activator.CreateInstance(t), IList)
                Dim item = t.GetGenericArguments()(0)
                list.Add(If(item Is GetType(String), "s", Filled(item)))
                sample = list
            ElseIf t.IsClass Then
                sample = Filled(t)
            ElseIf t Is GetType(Guid) Then
                sample = Guid.NewGuid()
            Else
                ' Remaining value types take 1 through Convert.ChangeType: numbers become 1 and
                ' Boolean becomes True.
                sample = Convert.ChangeType(1, t)
            End If
            field.SetValue(value, sample)
        Next
        Return value
    End Function

    Private Shared Function Xml(value As Object) As String
        Using stream As New MemoryStream
            ' The serializer is built for the runtime type, so the text matches what a serializer
            ' for that type itself reads.
            Call New DataContractSerializer(value.GetType()).WriteObject(stream, value)
            Return Text.Encoding.UTF8.GetString(stream.ToArray())
        End Using
    End Function

    <Theory>
    <InlineData(GetType(SingleSignOnInfo))>
    <InlineData(GetType(SingleSignOnResult))>
    <InlineData(GetType(ClientRequestInfo))>
    <InlineData(GetType(SSOUserParameterAttributeDefinition))>
    <InlineData(GetType(SSOUserParameterAttributeValue))>
    <InlineData(GetType(TableMetaData))>
    <InlineData(GetType(DataLoaderStartupInformation))>
    <InlineData(GetType(DataLoaderLogEntry))>
    <InlineData(GetType(DataLoaderSystemLogEntry))>
    <InlineData(GetType(DataTableColumnInfo))>
    <InlineData(GetType(DataSchema))>
    Public Sub ContractRoundTripsEveryDeclaredMember(type As Type)
        Dim value = Filled(type)
        Dim written = Xml(value)
        For Each field In type.GetFields(BindingFlags.Public Or BindingFlags.Instance)
            ' The element must be followed by a space or '>', so a field Name is not satisfied by
            ' an element such as NameX.
            Assert.Matches($"<{field.Name}[ >]", written)
        Next
        Using stream As New MemoryStream(Text.Encoding.UTF8.GetBytes(written))
            ' Reading the XML back and writing it again must give identical text, so no member is
            ' lost, altered or reordered.
            Assert.Equal(written, Xml(New DataContractSerializer(type).ReadObject(stream)))
        End Using
    End Sub

    <Fact>
    Public Sub DefaultValuesAreLeftOutWhereTheContractSaysSo()
        ' A Label left at its default is not written at all.
        Assert.DoesNotContain("<Label", Xml(New DataTableColumnInfo With {.ColumnName = "c"}))
        Dim column = Xml(New DataSchemaColumn With {.SourceName = "c"})
        Assert.DoesNotContain("<Identifier", column)
        ' IsHidden is written even when false, so skipping defaults applies only to chosen
        ' members.
        Assert.Contains("<IsHidden>false</IsHidden>", column)
    End Sub

    <Fact>
    Public Sub ResultKeepsOneLogAndExceptionCarriesItsCause()
        Dim result As New DataLoaderResult
        result.OutputLog.Write("copied")
        Assert.Contains("copied", result.OutputLog.ToString())
        ' A new result starts with exit code 0 before anything runs.
        Assert.Equal(0, result.ExitCode)
        Dim cause As New IOException("disk")
        Dim ex As New DataLoaderException("load failed", cause)
        ' Message and cause are kept as given, and the cause is the same instance.
        Assert.Equal(("load failed", cause), (ex.Message, CType(ex.InnerException, Exception)))
        Assert.Null(New DataLoaderException("load failed").InnerException)
    End Sub
End Class
