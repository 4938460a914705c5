Imports Newtonsoft.Json

Public Module NestedJsonHelper

    ''' <summary>
    ''' Node levels start at 0 for the keys of the top dictionary. Levels 0 to 2 are expanded into
    ''' dotted keys, and a dictionary at level 3 is stored as one compact JSON string. For example,
    ''' {"a":{"b":{"c":{"d":{"e":1}}}}} gives "a.b.c.d" holding the text {"e":1}.
    ''' </summary>
    Public Const MAX_NODE_LEVEL = 3

    ''' <summary>
    ''' Flatten nested object to dictionary
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FlattenObject(data As IDictionary(Of String, Object), Optional parent As JsonNestedNode = Nothing, Optional datatable As DataTable = Nothing) As Dictionary(Of String, Object)
        ' Example: {"x":1,"a":{"b":2}} becomes {"x":1,"a.b":2}. A call for a level-3 node returns
        ' Nothing, which the caller turns into a JSON string.
        If data Is Nothing Then Return Nothing
        If parent IsNot Nothing AndAlso parent.NodeLevel = MAX_NODE_LEVEL Then Return Nothing

        Dim prefix As String = ""
        ' The node tree is built once at the top, and recursive calls walk parent.Children instead
        ' of rescanning their data.
        Dim nodes As List(Of JsonNestedNode) = If(parent Is Nothing, data.GetNestedNodes(), parent.Children)

        If parent IsNot Nothing Then
            prefix = parent.GetNodePath()

            If Not String.IsNullOrEmpty(prefix) Then
                prefix &= "."
            End If
        End If

        Dim mapped As New Dictionary(Of String, Object)
        Dim nestedNode As JsonNestedNode = Nothing

        For Each kvp In data
            ' Node names are matched exactly and case-sensitively.
            If nodes IsNot Nothing AndAlso nodes.Select(Function(node)
                                                            Return node.NodeName
                                                        End Function).ToList().Contains(kvp.Key) Then
                'Flatten nested object
                nestedNode = nodes.First(Function(node) node.NodeName.Equals(kvp.Key))

                Dim flattenObj As Dictionary(Of String, Object) = FlattenObject(kvp.Value, nestedNode)

                'Add flatten object to the current starting level
                If flattenObj Is Nothing Then
                    mapped.Add($"{prefix}{kvp.Key}", JsonConvert.SerializeObject(kvp.Value, Formatting.None))
                Else
                    ' A flattened key that is already mapped keeps its first value, as on the
                    ' plain-value path below. For example, a literal key "a.b" read before a
                    ' nested "a":{"b":...} keeps the literal's value.
                    mapped = mapped.Concat(flattenObj.Where(Function(x) Not mapped.ContainsKey(x.Key))).ToDictionary(Function(x) x.Key, Function(x) x.Value)
                End If

                'Remove column that create the new table which stall contains nested object
                If datatable IsNot Nothing AndAlso parent Is Nothing AndAlso datatable.Columns.Contains(nestedNode.NodeName) Then
                    datatable.Columns.Remove(nestedNode.NodeName)
                End If
            Else
                'Set value
                Dim value As Object = Nothing

                ' A null value produces no key at all and disappears from the flattened output.
                If kvp.Value IsNot Nothing Then
                    If TypeOf kvp.Value Is IDictionary(Of String, Object) AndAlso parent IsNot Nothing AndAlso parent.NodeLevel = MAX_NODE_LEVEL Then
                        value = JsonConvert.SerializeObject(kvp.Value, Formatting.None)
                    Else
                        value = kvp.Value
                    End If

                    'Create a composite key node path as the key-value-pair field name
                    Dim key As String = prefix & kvp.Key

                    If Not mapped.ContainsKey(key) Then
                        mapped.Add(key, value)
                    End If

                End If

            End If
        Next

        Return mapped
    End Function

    ''' <summary>
    ''' Extracts nested nodes from the given dictionary and returns them as a JsonNestedNode tree structure.
    ''' </summary>
    ''' <param name="nodes">A dictionary containing nodes to be processed.</param>
    ''' <param name="parentNode">An optional parent node to which the nested nodes belong.</param>
    ''' <returns>A list of JsonNestedNode objects representing the nested nodes, or Nothing if no nested nodes are found.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNestedNodes(nodes As IDictionary(Of String, Object), Optional parentNode As JsonNestedNode = Nothing, Optional ByRef rootNode As JsonNestedNode = Nothing) As List(Of JsonNestedNode)
        ' The tree holds levels 0 to 4, one level deeper than FlattenObject descends.
        If parentNode IsNot Nothing AndAlso parentNode.NodeLevel > MAX_NODE_LEVEL Then Return Nothing

        Dim treeNodes As New List(Of JsonNestedNode)
        Dim currentNode As JsonNestedNode = Nothing

        ' Only IDictionary(Of String, Object) values become nodes; lists and other values are
        ' mapped as they are.
        For Each kv In nodes.Where(Function(pair)
                                       Return TypeOf pair.Value Is IDictionary(Of String, Object)
                                   End Function).ToList()
            Dim newNode As New JsonNestedNode() With {.NodeLevel = If(parentNode IsNot Nothing, parentNode.NodeLevel + 1, 0),
                                                        .NodeName = kv.Key, .Parent = If(parentNode, rootNode)}
            treeNodes.Add(newNode)
            newNode.Children = GetNestedNodes(kv.Value, newNode)
            currentNode = newNode
        Next

        If rootNode IsNot Nothing Then
            If rootNode.Children Is Nothing Then
                If currentNode IsNot Nothing Then rootNode.Children = New List(Of JsonNestedNode) From {currentNode}
            End If
        End If

        ' Returns Nothing rather than an empty list when no value is a dictionary, and
        ' FlattenObject checks for this.
        Return If(treeNodes.Count = 0, Nothing, treeNodes)
    End Function

    Public Function GetArrayNodes(nodes As IDictionary(Of String, Object), Optional parentNode As JsonNestedNode = Nothing) As List(Of String)
        Dim arrayNodes As New List(Of String)

        For Each kv In nodes.Where(Function(pair)
                                       Return TypeOf pair.Value Is IList(Of Object)
                                   End Function).ToList()
            arrayNodes.Add(kv.Key)
        Next

        ' Returns Nothing rather than an empty list when no value is a list.
        Return If(arrayNodes.Count = 0, Nothing, arrayNodes)
    End Function

    Public Class JsonNestedNode
        Public Parent As JsonNestedNode
        Public Children As List(Of JsonNestedNode)
        Public NodeName As String
        Public NodeLevel As Integer
        Public Type As String

        Public Function GetNodePath() As String
            If Parent Is Nothing Then
                Return Me.NodeName
            End If

            Dim cur As JsonNestedNode = Parent
            Dim result As New Stack

            While cur IsNot Nothing
                result.Push(cur.NodeName)

                cur = cur.Parent
            End While

            ' Stack.ToArray returns the last pushed name first, so the root leads. A node "c"
            ' under "b" under "a" gives "a.b.c".
            Return $"{String.Join(".", result.ToArray())}.{Me.NodeName}"
        End Function

        Public Overrides Function ToString() As String
            Return GetNodePath()
        End Function
    End Class
End Module
