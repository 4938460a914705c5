' Turns the results of a database command or data reader into a DataTable whose columns carry type
' metadata, and maps each source's SQL type names onto one common set of type strings.
' GetDataTableFromCommand runs the command and passes the open reader to GetDataTableFromReader.
' That method builds one column per schema row, resolves its internal type through ConvertSqlType
' and FromSql, and stores details such as size, precision, scale, source type and key flags in
' each column's ExtendedProperties. It then copies the rows across, coercing values that the
' column type would reject. GetTableMetaData and GetDataTableColumnInfo read those extended
' properties back, so they only give full results for tables built by GetDataTableFromReader.
Imports System.Data.Common
Imports System.Data.Odbc
Imports Dornetor.Exceptions
Imports Dornetor.Types.InternalType
Imports System.Runtime.CompilerServices

''' <summary>
''' Load specific features about data.
''' </summary>
''' <remarks></remarks>
Public Module DataLoadHelper
#Region "Load field specific data"
    ''' <summary>
    ''' Get metadata from the given table.
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTableMetaData(pTable As DataTable) As TableMetaData
        ' Reads back the extended properties that GetDataTableFromReader writes. A missing type
        ' name becomes an empty string, a missing ColumnSize falls back to the column's MaxLength,
        ' and a missing precision or scale becomes 0. DirectCast needs each stored value to be a
        ' boxed Integer.
        Dim result As New List(Of TableColumnMetaData)
        For Each column As DataColumn In pTable.Columns
            result.Add(New TableColumnMetaData With {.ColumnName = column.ColumnName,
                                                     .DataTypeName = If(column.ExtendedProperties.Item("DataTypeName"), "").ToString,
                                                     .ColumnSize = DirectCast(If(column.ExtendedProperties.Item("ColumnSize"), column.MaxLength), Integer),
                                                     .NumericPrecision = DirectCast(If(column.ExtendedProperties.Item("NumericPrecision"), 0), Integer),
                                                     .NumericScale = DirectCast(If(column.ExtendedProperties.Item("NumericScale"), 0), Integer)})
        Next
        Return New TableMetaData With {.Columns = result}
    End Function

    ''' <summary>
    ''' A pMaxRows of 0 asks for the column layout only, and a value of 1 reads a single row.
    ''' Nothing means no row limit. When pCancelAfter is set, the command is cancelled in the
    ''' Finally block, after reading has stopped.
    ''' </summary>
    Public Function GetDataTableFromCommand(pCommand As IDbCommand,
                                            Optional pMaxRows As Integer? = Nothing,
                                            Optional outputLog As LogBuilder = Nothing,
                                            Optional pCancelAfter As Boolean = False,
                                            Optional pRenameDornetorId As Boolean = True,
                                            Optional migrateDeprecatedTypes As Boolean = False,
                                            Optional checkForbiddenTypes As Boolean = False,
                                            Optional connectorCode As String = Nothing,
                                            Optional columnNameRequired As Boolean = True,
                                            Optional withKeyInfo As Boolean = False) As DataTable
        Dim result As DataTable
        Dim lReader As IDataReader = Nothing
        Try
            outputLog?.NewLine("Execute query")
            ' Integer.Equals(Object) is given the boxed nullable, so a pMaxRows of Nothing boxes
            ' to null and compares False. Only an explicit 0 enters the schema-only branch.
            If 0.Equals(pMaxRows) Then
                Try
                    If withKeyInfo Then
                        ' KeyInfo asks the provider to add key columns to the schema, and
                        ' GetDataTableFromReader later turns these into the UniqueKey property.
                        lReader = pCommand.ExecuteReader(CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo)
                    Else
                        lReader = pCommand.ExecuteReader(CommandBehavior.SchemaOnly)
                    End If
                Catch ex As DbException
                    ' Some invokations throw a somewhat expected DbException.
                End Try
                ' A schema-only reader with no fields is treated as unusable and dropped. For a
                ' SqlClient connection, the column list is then requested from the server before
                ' falling back to a normal execute.
                If lReader IsNot Nothing AndAlso lReader.FieldCount = 0 Then
                    lReader.Dispose()
                    lReader = Nothing
                    If pCommand.Connection.GetType().Namespace.EndsWith("Data.SqlClient") Then
                        'Workaround to SQL Server 2008 issue with SchemaOnly flag.
                        Try
                            Using cmd = pCommand.Connection.CreateCommand
                                ' sp_describe_first_result_set returns one row per result column,
                                ' with name, system_type_name and is_nullable. These rows are read
                                ' below to rebuild the column list without running the query.
                                cmd.CommandText = "sp_describe_first_result_set @sql"
                                Dim cmdParam As IDbDataParameter = cmd.CreateParameter
                                cmdParam.ParameterName = "@sql"
                                cmdParam.Value = pCommand.CommandText
                                cmdParam.DbType = DbType.String
                                cmd.Parameters.Add(cmdParam)
                                Using lReader2 = cmd.ExecuteReader(CommandBehavior.SingleResult)
                                    Dim table As New DataTable
                                    While lReader2.Read
                                        ' Builds the table straight from the procedure's output
                                        ' instead of going through GetDataTableFromReader. Its
                                        ' columns therefore get none of the extended properties
                                        ' set there, such as ColumnSize, SourceType or UniqueKey.
                                        Dim column = table.Columns.Add(CStr(lReader2("name")), FromSql(CStr(lReader2("system_type_name"))))
                                        column.AllowDBNull = CBool(lReader2("is_nullable"))
                                    End While
                                    If table.Columns.Count > 0 Then
                                        ' The early return still passes through the Finally block.
                                        ' lReader is Nothing here, so that block only cancels the
                                        ' command when asked to.
                                        Return table
                                    End If
                                End Using
                            End Using
                        Catch ex As DbException
                            ' Do nothing. We will use standard behvior.
                        End Try
                    End If
                End If
            End If
            ' Reached on every path that has no usable reader yet: normal loads, a schema-only
            ' attempt that failed, and SQL Server describe attempts that returned no columns.
            If lReader Is Nothing Then
                If 0.Equals(pMaxRows) OrElse 1.Equals(pMaxRows) Then
                    ' SingleRow is also used for pMaxRows 0. GetDataTableFromReader reads no rows
                    ' in that case, so the reader is only needed for its schema.
                    lReader = pCommand.ExecuteReader(CommandBehavior.SingleRow)
                Else
                    lReader = pCommand.ExecuteReader()
                End If
            End If
            outputLog?.Write(" OK")
            ' The reader is still open here; it is disposed only after GetDataTableFromReader has
            ' copied everything it needs.
            result = GetDataTableFromReader(lReader, pMaxRows, outputLog, pRenameDornetorId, migrateDeprecatedTypes, checkForbiddenTypes, connectorCode, columnNameRequired)
        Finally
            If pCancelAfter Then
                ' Runs even when execution or loading throws, and before the reader is disposed.
                pCommand.Cancel()
            End If
            If lReader IsNot Nothing Then
                lReader.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds the result in two passes: first the columns from the reader's schema, then the rows.
    ''' With pMaxRows 0 it returns a table that has columns and no rows.
    ''' </summary>
    Public Function GetDataTableFromReader(pReader As IDataReader,
                                           Optional pMaxRows As Integer? = Nothing,
                                           Optional outputLog As LogBuilder = Nothing,
                                           Optional pRenameDornetorId As Boolean = True,
                                           Optional migrateDeprecatedTypes As Boolean = False,
                                           Optional checkForbiddenTypes As Boolean = False,
                                           Optional connectorCode As String = Nothing,
                                           Optional columnNameRequired As Boolean = True) As DataTable
        ' A reader with no fields cannot produce a table, so it fails here instead of returning an
        ' empty one.
        If pReader.FieldCount = 0 Then
            Throw New DornetorException("The response does not contain any column.")
        End If

        outputLog?.NewLine("Get schema", Enums.FormattingOptions.Indent)
        Dim lSchema As DataTable
        ' Any exception from GetSchemaTable is swallowed. The fallback below builds a minimal
        ' schema with only ColumnName and DataType, so none of the size, precision, key or
        ' type-name branches later on will fire.
        Try
            lSchema = pReader.GetSchemaTable
        Catch ex As Exception
            lSchema = Nothing
        End Try
        If lSchema Is Nothing Then
            lSchema = New DataTable
            lSchema.Columns.Add("ColumnName", GetType(String))
            lSchema.Columns.Add("DataType", GetType(Type))
            If TypeOf pReader Is OdbcDataReader Then
                For i = 0 To pReader.FieldCount - 1
                    Dim typeName As String = pReader.GetDataTypeName(i)
                    Dim fieldType As Type
                    ' The ODBC reader's reported field type for datetimeoffset is replaced by
                    ' DateTime. The row loop reads these values with GetDateTime to match.
                    If typeName = "datetimeoffset" Then
                        fieldType = GetType(DateTime)
                    Else
                        fieldType = pReader.GetFieldType(i)
                    End If
                    lSchema.Rows.Add(pReader.GetName(i), fieldType)
                Next
            Else
                For i = 0 To pReader.FieldCount - 1
                    lSchema.Rows.Add(pReader.GetName(i), pReader.GetFieldType(i))
                Next
            End If
        End If

        outputLog?.NewLine("Convert to table.", Enums.FormattingOptions.Indent)
        Dim lNewData As New DataTable
        Dim fieldNames As New List(Of String)
        ' Each schema row describes one result column, in ordinal order. The column index used in
        ' the fill loop relies on that order.
        For Each field As DataRow In lSchema.Rows
            Dim name As String = CStr(field("ColumnName"))

            ' When columnNameRequired is False, an empty name is passed on to BuildValidColumnName
            ' along with the other names.
            If columnNameRequired AndAlso String.IsNullOrEmpty(name) Then
                Throw New DataLoaderException("A column does not have a name.")
            End If

            SqlTools.BuildValidColumnName(name, fieldNames, pRenameDornetorId)
            ' fieldNames collects the names in column order, so each BuildValidColumnName call
            ' sees the names of all earlier columns.
            fieldNames.Add(name)
            Dim column As New DataColumn(name)
            Dim columnSize As Integer
            Dim numericPrecision As Integer
            Dim numericScale As Integer
            ' Each size value is stored only when the schema has that column and a non-null value.
            ' Otherwise the local stays 0, which ConvertSqlType treats as an unknown size; for
            ' example, varchar with size 0 becomes varchar(max).
            If lSchema.Columns.Contains("ColumnSize") AndAlso Not field.IsNull("ColumnSize") Then
                columnSize = CInt(field("ColumnSize"))
                column.ExtendedProperties.Add("ColumnSize", columnSize)
            End If
            If lSchema.Columns.Contains("NumericPrecision") AndAlso Not field.IsNull("NumericPrecision") Then
                numericPrecision = CInt(field("NumericPrecision"))
                column.ExtendedProperties.Add("NumericPrecision", numericPrecision)
            End If

            If lSchema.Columns.Contains("NumericScale") AndAlso Not field.IsNull("NumericScale") Then
                numericScale = CInt(field("NumericScale"))
                column.ExtendedProperties.Add("NumericScale", numericScale)
            End If

            Dim dataTypeName As String = Nothing
            Dim sqlFullType As String = Nothing
            ' True.Equals only matches a boxed True, so a DBNull or False flag falls through to
            ' the type-name checks. A row version column takes priority over whatever type name
            ' the provider reports.
            If lSchema.Columns.Contains("IsRowVersion") AndAlso True.Equals(field("IsRowVersion")) Then
                dataTypeName = "rowversion"
                sqlFullType = "rowversion"
            ElseIf lSchema.Columns.Contains("DataTypeName") AndAlso Not field.IsNull("DataTypeName") Then
                dataTypeName = CStr(field("DataTypeName"))
                ' With no connector code, a DataTypeName schema column is converted with the
                ' "sqlserver" rules. A TypeName column, on the next branch, uses the "oracle"
                ' rules, which differ in the generic converter only for date types, which become
                ' datetime.
                sqlFullType = ConvertSqlType(dataTypeName, columnSize, numericScale, numericPrecision, If(String.IsNullOrEmpty(connectorCode), "sqlserver", connectorCode))
            ElseIf lSchema.Columns.Contains("TypeName") AndAlso Not field.IsNull("TypeName") Then
                dataTypeName = CStr(field("TypeName"))
                sqlFullType = ConvertSqlType(dataTypeName, columnSize, numericScale, numericPrecision, If(String.IsNullOrEmpty(connectorCode), "oracle", connectorCode))
            End If
            ' SourceType records the type as the source describes it, for display by
            ' GetDataTableColumnInfo. For sqlserver it is the converted type, and for oracle and
            ' postgresql it is the native name with its size or precision. Other connectors get
            ' the raw type name, or nothing when none was found.
            If Not String.IsNullOrEmpty(connectorCode) Then
                Select Case connectorCode
                    Case "sqlserver"
                        column.ExtendedProperties.Add("SourceType", sqlFullType)

                    Case "oracle"
                        column.ExtendedProperties.Add("SourceType", GetOracleFullType(dataTypeName, columnSize, numericScale, numericPrecision))

                    Case "postgresql", "amazonredshift"
                        column.ExtendedProperties.Add("SourceType", GetPostgreSqlFullType(dataTypeName, columnSize, numericScale, numericPrecision))

                    Case Else
                        If dataTypeName IsNot Nothing Then column.ExtendedProperties.Add("SourceType", dataTypeName)

                End Select
            End If

            Dim lType As Types.InternalType
            ' When a SQL type name is known, the internal type comes from the converted SQL
            ' string. Otherwise it is derived from the .NET field type, and DataTypeName then
            ' holds the .NET full name, for example System.String.
            If dataTypeName IsNot Nothing Then
                lType = FromSql(sqlFullType)
                column.ExtendedProperties.Add("DataTypeName", dataTypeName)
                column.ExtendedProperties.Add("SqlFullType", sqlFullType)
            Else
                lType = FromDotNet(CType(field("DataType"), Type))
                ' A columnSize of 0 means no size was reported, so the text type keeps its default
                ' length.
                If columnSize <> 0 AndAlso lType.IsText() Then
                    lType = lType.WithLength(columnSize)
                End If
                column.ExtendedProperties.Add("DataTypeName", lType.ToDotNet.FullName)
            End If
            ' When migration is requested and ConvertDeprecated returns True, the forbidden-type
            ' check is skipped for that column. Otherwise a forbidden type raises error 271 with
            ' details of the column attached.
            If Not migrateDeprecatedTypes OrElse Not ConvertDeprecated(lType) Then
                If checkForbiddenTypes AndAlso lType.IsForbidden Then
                    Dim lDotNetType As Type = CType(field("DataType"), Type)
                    'throw error 271
                    Dim lException As New DornetorException(271)
                    lException.Add("ColumnName", name)
                    lException.Add("InternalType", lType.Enum)
                    lException.Add("SqlType", dataTypeName)
                    lException.Add("DotNetType", lDotNetType.ToString)
                    lException.Add("DataType", If(dataTypeName, lDotNetType.Name))
                    Throw lException
                End If
            End If


            ' The internal type is set before the column joins the table, and the fill loop reads
            ' it back through GetInternalType to decide on integer conversions.
            column.SetInternalType(lType)
            If lSchema.Columns.Contains("IsUnique") OrElse lSchema.Columns.Contains("IsKey") Then
                ' A column is marked as a unique key when either flag is True. DBNull, False and
                ' a flag the schema lacks leave it unmarked.
                If (lSchema.Columns.Contains("IsUnique") AndAlso True.Equals(field("IsUnique"))) OrElse (lSchema.Columns.Contains("IsKey") AndAlso True.Equals(field("IsKey"))) Then
                    column.ExtendedProperties.Add("UniqueKey", True)
                End If
            End If
            lNewData.Columns.Add(column)
        Next

        ' Rows are read only when pMaxRows is not exactly 0. A Nothing value reads until the
        ' reader is exhausted.
        If Not 0.Equals(pMaxRows) Then
            outputLog?.NewLine("Fill data:", Enums.FormattingOptions.None, True, False, True)
            ' A single buffer of one slot per column is reused for every row. Each row overwrites
            ' it before the values are copied into a new DataRow.
            Dim values(lNewData.Columns.Count - 1) As Object
            ' The row limit is checked before Read, so no extra row is pulled from the reader once
            ' the limit is reached.
            Do While (Not pMaxRows.HasValue OrElse lNewData.Rows.Count < pMaxRows) AndAlso pReader.Read
                Try
                    pReader.GetValues(values)
                Catch lSchemaEx As Exception
                    ' When the bulk GetValues fails, the buffer is resized to the reader's current
                    ' field count and filled one value at a time. This way a failing column can be
                    ' handled without losing the others.
                    ReDim values(pReader.FieldCount - 1)
                    If TypeOf pReader Is OdbcDataReader Then
                        For fieldIndex As Integer = 0 To pReader.FieldCount - 1
                            Dim typeName As String = pReader.GetDataTypeName(fieldIndex)
                            If typeName = "datetimeoffset" Then
                                ' Weird fix
                                Try
                                    values(fieldIndex) = pReader.GetDateTime(fieldIndex)
                                Catch ex2 As Exception
                                    ' A datetimeoffset that fails GetDateTime because it is null
                                    ' is stored as Nothing and later skipped. Any other failure is
                                    ' rethrown.
                                    If pReader.IsDBNull(fieldIndex) Then
                                        values(fieldIndex) = Nothing
                                    Else
                                        Throw
                                    End If
                                End Try
                            Else
                                values(fieldIndex) = pReader(fieldIndex)
                            End If
                        Next
                    Else
                        For fieldIndex As Integer = 0 To pReader.FieldCount - 1
                            values(fieldIndex) = pReader(fieldIndex)
                        Next
                    End If
                End Try

                ' The row is added to the table before its values are set. So Rows.Count is
                ' already 1 while the first row is being filled, which the overflow handler below
                ' relies on.
                Dim currentRow As DataRow = lNewData.Rows.Add
                ' Taking the smaller of the two widths keeps the index valid if the reader reports
                ' a different number of fields than the schema produced.
                For i = 0 To Math.Min(pReader.FieldCount, lNewData.Columns.Count) - 1
                    Dim value = values(i)
                    ' Nothing and DBNull are never assigned, so those cells keep the DataRow
                    ' default.
                    If value IsNot Nothing AndAlso Not IsDBNull(value) Then
                        Dim lColumn As DataColumn = lNewData.Columns(i)
                        If lColumn.DataType Is GetType(String) Then
                            If TypeOf value Is Byte() Then
                                ' A byte array for a text column becomes the decimal values of its
                                ' bytes joined with no separator; for example, bytes 1, 23 and 4
                                ' give "1234".
                                value = String.Join("", CType(value, Byte()))
                            End If
                            If Not TypeOf value Is String() Then
                                value = If(value Is Nothing, Nothing, value.ToString())
                            End If
                            ' Text longer than the column's MaxLength is cut to fit. With
                            ' MaxLength 10, a 12-character string keeps its first 10 characters.
                            If lColumn.MaxLength > 0 AndAlso CStr(value).Length > lColumn.MaxLength Then
                                value = CStr(value).Remove(lColumn.MaxLength)
                            End If
                        ElseIf lColumn.DataType Is GetType(DateTimeOffset) AndAlso TypeOf value Is DateTime Then
                            ' A plain DateTime for a DateTimeOffset column is treated as having a
                            ' zero offset. The offset-less ODBC datetimeoffset reads above end up
                            ' here.
                            value = New DateTimeOffset(CType(value, Date), TimeSpan.Zero)
                        ElseIf TypeOf value Is Byte() AndAlso lColumn.GetInternalType().IsInteger Then
                            Dim data As Byte() = CType(value, Byte())
                            Select Case data.Length
                                Case 8
                                    value = BitConverter.ToInt64(data.Reverse.ToArray, 0)
                                Case 4
                                    value = BitConverter.ToInt32(data.Reverse.ToArray, 0)
                                Case 2
                                    value = BitConverter.ToInt16(data.Reverse.ToArray, 0)
                                Case 1
                                    value = data(0)
                                Case 0
                                    value = 0
                            End Select
                        End If

                        Try
                            ' The catch only applies to an overflow on the first row from an ODBC
                            ' reader. Any other failed assignment propagates to the caller.
                            currentRow(lColumn) = value
                        Catch ex As ArgumentException When TypeOf ex.InnerException Is OverflowException AndAlso TypeOf pReader Is OdbcDataReader AndAlso lNewData.Rows.Count = 1
                            ' Overflow happend on the first row, we convert the type to Int64
                            ' Note: Only possible for ODBC. It has no possible schema information.
                            ' A column that holds a row keeps its type, so it leaves the table while
                            ' it is retyped, and then takes the value.
                            If lColumn.GetInternalType.IsInteger Then
                                lNewData.Columns.Remove(lColumn)
                                lColumn.SetInternalType(Types.InternalType.Int64)
                                lNewData.Columns.Add(lColumn)
                                ' Removing and re-adding the column moves it to the end of the
                                ' table. SetOrdinal puts it back at index i so that later columns
                                ' still line up with the values buffer.
                                lColumn.SetOrdinal(i)
                                currentRow(lColumn) = value
                            Else
                                Throw
                            End If
                        End Try
                    End If
                Next
            Loop
            ' Logs how many rows were copied, followed by the elapsed time.
            outputLog?.Write($" {lNewData.Rows.Count} rows").WriteElapsedTime()

        End If

        Return lNewData
    End Function


    ''' <summary>
    ''' Get a summary of the datatypes found in a table
    ''' </summary>
    ''' <param name="table"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataTableColumnInfo(table As DataTable) As List(Of DataTableColumnInfo)
        ' Produces one entry per column in table order. IsPrimaryKey is True only when the
        ' UniqueKey property holds True, and SourceType is Nothing for columns that never got one.
        Dim result As List(Of DataTableColumnInfo) = New List(Of DataTableColumnInfo)
        For Each column As DataColumn In table.Columns
            result.Add(New DataTableColumnInfo With {.ColumnName = column.ColumnName,
                                                     .InternalType = column.GetInternalType.ToString,
                                                     .IsPrimaryKey = True.Equals(column.ExtendedProperties.Item("UniqueKey")),
                                                     .SourceType = CStr(column.ExtendedProperties.Item("SourceType"))})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Only postgresql and amazonredshift have their own mapping. Every other connector code,
    ''' including an empty one, uses the generic converter, which also receives the code for its
    ''' date handling.
    ''' </summary>
    Public Function ConvertSqlType(pSqlType As String, pSize As Integer, pScale As Integer, pPrecision As Integer,
                                   connectorCode As String) As String
        If String.IsNullOrEmpty(connectorCode) Then
            Return ConvertGenericSqlType(pSqlType, pSize, pScale, pPrecision, connectorCode)
        End If

        Select Case connectorCode

            Case "postgresql", "amazonredshift"
                Return ConvertPostgreSqlType(pSqlType, pSize, pScale, pPrecision)

            Case Else
                Return ConvertGenericSqlType(pSqlType, pSize, pScale, pPrecision, connectorCode)

        End Select
    End Function

#Region "Sql convert function"
    Public Function ConvertGenericSqlType(pSqlType As String, pSize As Integer, pScale As Integer, pPrecision As Integer,
                                          connectorCode As String) As String
        ' The match ignores case, but pass-through types return the caller's original spelling, so
        ' "INT" stays "INT". Any type not listed falls to nvarchar(max).
        Select Case pSqlType.ToLower
            Case "uniqueidentifier", "float", "real", "tinyint", "integer", "smallint", "int", "bigint", "bit",
                 "boolean", "smallmoney", "money"
                Return pSqlType

            Case "numeric"
                'concat to numeric(precision scale)
                Return "numeric(" & pPrecision & "," & pScale & ")"

            Case "decimal"
                'concat to decimal(precision scale)
                Return "decimal(" & pPrecision & "," & pScale & ")"

            ' Precision 0 is read as a floating type. A scale of 0 maps to bigint whatever the
            ' precision, so number with precision 10 and scale 0 gives bigint, while precision 10
            ' and scale 2 gives numeric(10,2).
            Case "number", "double precision"
                If pPrecision = 0 Then
                    'float
                    Return "float"

                ElseIf pScale = 0 Then
                    Return "bigint"

                Else
                    Return "numeric(" & pPrecision & "," & pScale & ")"

                End If

            Case "text", "varcharmax"
                ' PostgreSQL does not have a maximum with for "text" fields
                Return "varchar(max)"

            Case "ntext", "nvarcharmax"
                Return "nvarchar(max)"

            Case "varchar", "varchar2"
                ' Sizes of 0 or less are treated as unknown. Varchar allows up to 8000 before
                ' switching to max, while the other sized text and binary types below switch above
                ' 4000; for example, varchar with size 50 gives varchar(50), and size 9000 gives
                ' varchar(max).
                If pSize <= 0 OrElse pSize > 8000 Then
                    Return "varchar(max)"
                End If
                Return "varchar(" & pSize & ")"

            Case "nvarchar", "nvarchar2"
                If pSize <= 0 OrElse pSize > 4000 Then
                    Return "nvarchar(max)"
                End If
                Return "nvarchar(" & pSize & ")"

            Case "char"
                If pSize <= 0 OrElse pSize > 4000 Then
                    Return "char(max)"
                End If
                Return "char(" & pSize & ")"

            Case "nchar"
                If pSize <= 0 OrElse pSize > 4000 Then
                    Return "nchar(max)"
                End If
                Return "nchar(" & pSize & ")"

            Case "date", "datetime", "smalldatetime"
                ' Oracle date types all become datetime. For other connectors the name is passed
                ' through unchanged.
                If "oracle".Equals(connectorCode, StringComparison.InvariantCultureIgnoreCase) Then
                    Return "datetime"
                End If
                Return pSqlType

            Case "datetime2", "timestamp without time zone", "timestamp with time zone"
                ' The scale is used as the fractional-seconds digit count, so a scale of 7 gives
                ' datetime2(7).
                Return "datetime2(" & pScale & ")"

            Case "datetimeoffset"
                Return "datetimeoffset(" & pScale & ")"

            Case "time", "time without time zone"
                Return "time(" & pScale & ")"

            Case "xml"
                Return "nvarchar(max)" ' XML parameters are hidden by the ODBC driver. We write an error if we meet a XML value.

            Case "varbinarymax"
                Return "varbinary(max)"

            Case "varbinary"
                If pSize <= 0 OrElse pSize > 4000 Then
                    Return "varbinary(max)"
                End If
                Return "varbinary(" & pSize & ")"

            Case "binary"
                If pSize <= 0 OrElse pSize > 4000 Then
                    Return "binary(max)"
                End If
                Return "binary(" & pSize & ")"

            Case Else
                Return "nvarchar(max)"
        End Select
    End Function

    Public Function ConvertPostgreSqlType(pSqlType As String, pSize As Integer, pScale As Integer,
                                          pPrecision As Integer) As String
        ' Maps PostgreSQL type names onto the same target names as the generic converter. The case
        ' match ignores case, and unknown types become nvarchar(max).
        Select Case pSqlType.ToLower
            Case "float", "real", "tinyint", "integer", "smallint", "int", "bigint", "bit", "boolean", "money"
                Return pSqlType

            ' Serial types are auto-incrementing integers, so each maps to the integer of the same
            ' width.
            Case "smallserial"
                Return "smallint"

            Case "serial"
                Return "int"

            Case "bigserial"
                Return "bigint"

            Case "numeric"
                'concat to numeric(precision scale)
                Return String.Format("numeric({0},{1})", pPrecision, pScale)

            Case "decimal"
                'concat to decimal(precision scale)
                Return String.Format("decimal({0},{1})", pPrecision, pScale)

            Case "double precision"
                If pPrecision = 0 Then
                    'float
                    Return "float"

                ElseIf pScale = 0 Then
                    Return "bigint"

                Else
                    Return "numeric(" & pPrecision & "," & pScale & ")"

                End If

            Case "text"
                Return "nvarchar(max)"

            Case "character", "char"
                ' Fixed-length char maps to varchar of the same size. An unknown size gives
                ' varchar(1), which matches char's default length of one in PostgreSQL.
                If pSize > 0 Then
                    Return String.Format("varchar({0})", pSize)
                Else
                    Return "varchar(1)"
                End If

            Case "varchar", "character varying"
                ' Unlike the generic converter, PostgreSQL varchar maps to the Unicode nvarchar,
                ' with a limit of 8000 before max.
                If pSize <= 0 OrElse pSize > 8000 Then
                    Return "nvarchar(max)"
                Else
                    Return String.Format("nvarchar({0})", pSize)
                End If

            Case "uuid"
                Return "uniqueidentifier"

            Case "date"
                Return "date"

            ' The scale carries the fractional-seconds precision. Timestamps with a time zone keep
            ' their offset as datetimeoffset, while those without one become datetime2.
            Case "timestamp without time zone", "timestamp"
                Return String.Format("datetime2({0})", pScale)

            Case "timestamp with time zone"
                Return String.Format("datetimeoffset({0})", pScale)

            Case "time", "time without time zone"
                Return String.Format("time({0})", pScale)

            Case "time with time zone", "interval"
                Return "nvarchar(max)"

            Case "xml", "json", "jsonb"
                Return "nvarchar(max)"

            Case "bytea", "bit varying"
                If pSize <= 0 OrElse pSize > 8000 Then
                    Return "varbinary(max)"
                Else
                    Return String.Format("varbinary({0})", pSize)
                End If

            Case Else
                Return "nvarchar(max)"
        End Select
    End Function

#End Region

#End Region


    ''' <summary>
    ''' Builds the source type text shown as SourceType, keeping the caller's spelling and putting a
    ''' space before the parentheses. For example, character varying with size 20 gives "character
    ''' varying (20)", and numeric with precision 10 and scale 2 gives "numeric (10,2)".
    ''' </summary>
    Public Function GetPostgreSqlFullType(type As String, size As Integer, scale As Integer, precision As Integer) As String
        Select Case type.ToLower
            Case "bit", "bit varying", "character", "character varying"
                ' A size or precision below 1 is taken as not reported, so only the bare type name
                ' is returned.
                If size < 1 Then
                    Return type
                Else
                    Return String.Format("{0} ({1})", type, size)
                End If
            Case "numeric", "decimal"
                If precision < 1 Then
                    Return type
                Else
                    Return String.Format("{0} ({1},{2})", type, precision, scale)
                End If
            Case Else
                Return type
        End Select
    End Function

    ''' <summary>
    ''' Same as the PostgreSQL version but for Oracle names, matched in upper case. NUMBER with
    ''' precision 10 and scale 0 gives "NUMBER (10,0)", and a precision of 0 gives plain "NUMBER".
    ''' </summary>
    Public Function GetOracleFullType(type As String, size As Integer, scale As Integer, precision As Integer) As String
        Select Case type.ToUpper
            Case "CHAR", "VARCHAR", "VARCHAR2", "NCHAR", "NVARCHAR2", "RAW"
                If size < 1 Then
                    Return type
                Else
                    Return String.Format("{0} ({1})", type, size)
                End If
            Case "NUMBER"
                If precision < 1 Then
                    Return type
                Else
                    Return String.Format("{0} ({1},{2})", type, precision, scale)
                End If
            Case Else
                Return type
        End Select
    End Function
End Module
