''' <summary>
''' Tests run a nested dictionary sample through the extension methods that flatten nested objects
''' and report nested and array keys. Flattening joins keys with dots down to three levels, keeps
''' deeper objects as JSON text, and drops table columns for keys that became nested. Node queries
''' return Nothing when there is nothing to report.
''' </summary>
Public Class NestedJsonHelperTests
    Private Shared Function Obj(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        ' Arguments alternate key and value, so an odd count fails at pairs(i + 1).
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(CStr(pairs(i)), pairs(i + 1))
        Next
        Return d
    End Function

    ' {"x":1,"n":null,"list":[1,2],"a":{"b":2,"c":{"d":{"e":{"f":1},"g":3}}}}
    Private Shared Function Sample() As Dictionary(Of String, Object)
        Return Obj("x", 1, "n", Nothing, "list", New List(Of Object) From {1, 2},
                   "a", Obj("b", 2, "c", Obj("d", Obj("e", Obj("f", 1), "g", 3))))
    End Function

    <Fact>
    Public Sub FlattensThreeLevelsKeepsTheFourthAsJsonAndDropsNestedColumns()
        Dim table As New DataTable
        table.Columns.Add("x") : table.Columns.Add("a") : table.Columns.Add("list")
        Dim flat = Sample().FlattenObject(datatable:=table)
        ' The null "n" is left out, and "list" stays unflattened.
        Assert.Equal({"x", "list", "a.b", "a.c.d.e", "a.c.d.g"}, flat.Keys)
        Assert.Equal("{""f"":1}", CStr(flat("a.c.d.e")))
        Assert.Equal(3, CInt(flat("a.c.d.g")))
        Assert.Equal({"x", "list"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub FindsNestedAndArrayNodes()
        Dim nodes = Sample().GetNestedNodes()
        Dim a = Assert.Single(nodes)
        ' First picks "e" because "d" holds both "e" and "g".
        Dim e = a.Children.Single.Children.Single.Children.First
        Assert.Equal(("a.c.d.e", 3), (e.ToString(), e.NodeLevel))
        Assert.Null(e.Children)
        Assert.Equal({"list"}, GetArrayNodes(Sample()))
        Assert.Null(GetArrayNodes(Obj("x", 1)))
        Assert.Null(Obj("x", 1).GetNestedNodes())
    End Sub
End Class
