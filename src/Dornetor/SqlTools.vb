' Builds T-SQL fragments and value text. It bracket-quotes identifiers, turns comparator keywords
' into conditions over given right-hand expressions, converts values into JSON-friendly forms,
' produces unique column names and scripts DECLARE statements from parameters. Stringify and
' ToSafeJSValue both recurse through non-string enumerables, and Stringify hands scalar formatting
' to ToSafeJSValue. The single-parameter GenerateCondition wraps its argument into an array for
' the array overload, and the dictionary GenerateParametersDeclaration turns pairs into
' SqlParameter objects for the other overload.
Imports System.Reflection
Public Module SqlTools
    ''' <summary>
    ''' Doubles each closing bracket before wrapping, so a]b becomes [a]]b].
    ''' </summary>
    Public Function QuoteName(name As String) As String
        Return $"[{name.Replace("]", "]]")}]"
    End Function


    Public Function GenerateCondition(leftPart As String, comparator As String, Optional rightPartParameter As String = Nothing, Optional parameterLength As Short? = Nothing) As String
        ' A missing parameter stays a Nothing array, which only isnull, isnotnull, isempty and
        ' isnotempty can use, since the other comparators index it.
        Return GenerateCondition(leftPart, comparator, If(rightPartParameter Is Nothing, Nothing, {rightPartParameter}), parameterLength:=parameterLength)
    End Function

    ''' <summary>
    ''' Right-hand entries are inserted as given, without quoting, and comparator keywords must
    ''' match exactly in lowercase. Every comparator except between reads only the first entry,
    ''' apart from the non-split list forms.
    ''' </summary>
    Public Function GenerateCondition(leftPart As String, comparator As String, rightPartParameters As String(), Optional stringSplit As Boolean = False, Optional parameterLength As Short? = Nothing) As String
        Select Case comparator
            Case "equals" : Return $"{leftPart} = {rightPartParameters(0)}"
            Case "notequal" : Return $"{leftPart} <> {rightPartParameters(0)}"
            Case "greaterthan" : Return $"{leftPart} > {rightPartParameters(0)}"
            Case "greaterthanorequal" : Return $"{leftPart} >= {rightPartParameters(0)}"
            Case "lessthan" : Return $"{leftPart} < {rightPartParameters(0)}"
            Case "lessthanorequal" : Return $"{leftPart} <= {rightPartParameters(0)}"

            Case "isnull" : Return $"{leftPart} IS NULL"
            Case "isnotnull" : Return $"{leftPart} IS NOT NULL"

            ' With col and @p this gives col LIKE '%'+@p+'%', so the wildcards are joined to the
            ' value on the server.
            Case "contains" : Return $"{leftPart} LIKE '%'+{rightPartParameters(0)}+'%'"
            Case "notcontain" : Return $"{leftPart} NOT LIKE '%'+{rightPartParameters(0)}+'%'"
            Case "startswith" : Return $"{leftPart} LIKE {rightPartParameters(0)}+'%'"
            Case "notstartwith" : Return $"{leftPart} NOT LIKE {rightPartParameters(0)}+'%'"
            Case "endswith" : Return $"{leftPart} LIKE '%'+{rightPartParameters(0)}"
            Case "notendwith" : Return $"{leftPart} NOT LIKE '%'+{rightPartParameters(0)}"
            ' Needs at least two entries, used as the lower and upper bounds in that order.
            Case "between" : Return $"{leftPart} BETWEEN {rightPartParameters(0)} AND {rightPartParameters(1)}"

            Case "oneof"
                ' With stringSplit, the first entry must hold one comma-separated list that
                ' STRING_SPLIT expands on the server. Otherwise the entries are joined after
                ' Distinct, so {"@a","@b","@a"} gives col IN (@a,@b).
                If stringSplit Then
                    Return $"{leftPart} IN (SELECT value FROM STRING_SPLIT({rightPartParameters(0)},','))"
                Else
                    Return $"{leftPart} IN ({String.Join(",", rightPartParameters.Distinct)})"
                End If
            Case "notoneof"
                If stringSplit Then
                    Return $"{leftPart} NOT IN (SELECT value FROM STRING_SPLIT({rightPartParameters(0)},','))"
                Else
                    Return $"{leftPart} NOT IN ({String.Join(",", rightPartParameters.Distinct)})"
                End If

            Case "isempty" : Return $"{leftPart} = ''"
            Case "isnotempty" : Return $"{leftPart} <> ''"
        End Select
        ' Any comparator not listed above ends here.
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns json escaped string for <paramref name="obj"/>
    ''' </summary>
    ''' <param name="obj">Object to stringify</param>
    Public Function Stringify(obj As Object) As String
        ' Nothing and DBNull give Nothing. Enumerables other than strings become bracketed lists
        ' whose elements are not quoted, so {"a","b"} gives [a,b] and {1, Nothing} gives [1,].
        If obj Is Nothing OrElse IsDBNull(obj) Then
            Return Nothing
        Else
            If Not TypeOf obj Is String AndAlso TypeOf obj Is IEnumerable Then
                Dim elements As New List(Of Object)
                For Each item In DirectCast(obj, IEnumerable)
                    elements.Add(Stringify(item))
                Next
                Return $"[{String.Join(",", elements)}]"
            Else
                Return ToSafeJSValue(obj).ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' Enumerables other than strings become Object arrays, converted element by element. Dates,
    ''' offsets and TimeSpans become text, and every other value is returned unchanged.
    ''' </summary>
    Public Function ToSafeJSValue(obj As Object) As Object
        If obj Is Nothing OrElse IsDBNull(obj) Then
            Return Nothing
        Else
            If Not TypeOf obj Is String AndAlso TypeOf obj Is IEnumerable Then
                Dim elements As New List(Of Object)
                For Each item In DirectCast(obj, IEnumerable)
                    elements.Add(ToSafeJSValue(item))
                Next

                Return elements.ToArray()
            End If

            If TypeOf obj Is Date? Then
                obj = DirectCast(obj, Date?).Value
            End If

            If TypeOf obj Is Date Then
                Dim dateValue As Date = DirectCast(obj, Date)
                ' Only UTC dates get the T separator and a trailing Z. Local and unspecified dates
                ' are written with a space separator and no zone.
                If dateValue.Kind = DateTimeKind.Utc Then
                    Return dateValue.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
                End If
                Return dateValue.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
            ElseIf TypeOf obj Is DateTimeOffset? Then
                obj = DirectCast(obj, DateTimeOffset?).Value
            End If

            If TypeOf obj Is DateTimeOffset Then
                Dim offsetValue As DateTimeOffset = DirectCast(obj, DateTimeOffset)
                ' Offsets are shifted to UTC first, so 10:00 at +02:00 is written as 08:00 with a
                ' Z suffix.
                offsetValue = offsetValue.ToUniversalTime()

                Return offsetValue.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")

            ElseIf TypeOf obj Is TimeSpan Then
                Dim duration As TimeSpan = DirectCast(obj, TimeSpan)

                ' Formatted as a time of day, so whole days are dropped: one day and two hours
                ' gives 02:00:00.0000000. A negative TimeSpan makes the Date constructor throw
                ' ArgumentOutOfRangeException.
                Return New Date(duration.Ticks).ToString("HH:mm:ss.fffffff")
            Else
                Return obj
            End If

        End If
    End Function

    ''' <summary>
    ''' Truncates to 128 characters, turns CR and LF into spaces and trims. Then it appends " (n)"
    ''' until the name clashes with no previous name, ignoring case. With Name and Name (1) already
    ''' taken, Name becomes Name (2). DornetorId is reserved unless pRenameDornetorId is False.
    ''' </summary>
    Public Sub BuildValidColumnName(ByRef pColumnName As String, pPreviousColumnNames As IEnumerable(Of String), Optional pRenameDornetorId As Boolean = True)
        If pRenameDornetorId Then
            ' Putting the reserved name first makes it clash like any earlier column.
            pPreviousColumnNames = {"DornetorId"}.Concat(pPreviousColumnNames)
        End If

        'Limite de longueur
        If pColumnName.Length > 128 Then
            ' Truncation happens before trimming, so the final name can end up shorter than 128
            ' characters.
            pColumnName = pColumnName.Substring(0, 128)
        End If

        'Trim
        pColumnName = pColumnName.Replace(vbCr, " ").Replace(vbLf, " ").Trim()

        'Rename en cas de doublon
        Dim suffixNumber As Integer = 0
        Dim candidateName As String = pColumnName
        ' The previous names are enumerated again on every pass, with suffixes counting up from 1
        ' until no clash remains.
        While pPreviousColumnNames.Any(Function(OtherColumnName) String.Equals(OtherColumnName, candidateName, StringComparison.OrdinalIgnoreCase))
            suffixNumber += 1
            Dim suffix As String = $" ({suffixNumber.ToString()})"
            ' The base is cut to leave room for the suffix, so a 128-character name with " (1)"
            ' keeps its first 124 characters.
            candidateName = pColumnName.Substring(0, Math.Min(pColumnName.Length, 128 - suffix.Length)) + suffix
        End While

        pColumnName = candidateName
    End Sub

    ''' <summary>
    ''' SqlParameter infers each parameter's type from its value, and the dictionary's keys are used
    ''' as the parameter names.
    ''' </summary>
    Public Function GenerateParametersDeclaration(parameters As Dictionary(Of String, Object)) As String
        Return GenerateParametersDeclaration((From parameter In parameters
                                              Select New Microsoft.Data.SqlClient.SqlParameter(parameter.Key, parameter.Value)).ToList())
    End Function

    ''' <summary>
    ''' Writes one DECLARE per parameter, each ending in a semicolon, separated by line breaks. The
    ''' type is the SqlDbType member name, such as NVarChar.
    ''' </summary>
    Public Function GenerateParametersDeclaration(sqlParameters As IEnumerable(Of Microsoft.Data.SqlClient.SqlParameter)) As String
        Dim output As New Text.StringBuilder

        For Each parameter In sqlParameters
            If output.Length > 0 Then
                output.AppendLine()
            End If
            output.Append("DECLARE ").Append(parameter.ParameterName)
            output.Append(" AS ").Append(parameter.SqlDbType.ToString())

            ' Size takes priority over precision. Decimal parameters get precision and scale, as
            ' in Decimal(18,2), while other types get precision alone.
            If parameter.Size > 0 Then
                output.Append("(").Append(parameter.Size).Append(")")
            ElseIf parameter.Precision > 0 Then
                If parameter.SqlDbType = SqlDbType.Decimal Then
                    output.Append("(").Append(parameter.Precision).Append(",").Append(parameter.Scale).Append(")")
                Else
                    output.Append("(").Append(parameter.Precision).Append(")")
                End If
            End If

            output.Append(" = ")

            ' Nothing and DBNull are both scripted as the NULL literal.
            If parameter.Value Is Nothing OrElse IsDBNull(parameter.Value) Then
                output.Append("NULL")
            ElseIf TypeOf parameter.Value Is String OrElse TypeOf parameter.Value Is Date OrElse TypeOf parameter.Value Is DateTimeOffset OrElse TypeOf parameter.Value Is Boolean OrElse TypeOf parameter.Value Is Guid OrElse TypeOf parameter.Value Is TimeSpan Then
                ' Strings, dates, offsets, booleans, Guids and times are written as quoted text,
                ' and other values are written with ToString.
                output.Append(StringUtils.Quote(parameter.SqlValue.ToString()))
            Else
                ' Numbers go through ToString, so their text follows the current culture.
                output.Append(parameter.Value.ToString())
            End If
            output.Append(";")
        Next

        Return output.ToString()
    End Function

End Module
