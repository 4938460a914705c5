''' <summary>
''' Reads Cassandra metadata and query results for a DataLoadInfo through two connection paths.
''' GetConnection builds an unopened CqlConnection from the server, port, credentials and keyspace,
''' and GetClusterConnection reuses that connection's string to build a driver Cluster. Keyspace
''' listing, table listing and the connection test each use a Cluster that is disposed at the end of
''' the call. Column discovery and data reads instead open a CqlConnection and run a CqlCommand.
''' GetDataTable converts Cassandra date and time values into .NET types, so the resulting DataTable
''' holds DateTimeOffset and TimeSpan values rather than driver types.
''' </summary>
Public Module CassandraHelper

    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Using CassandraClusterConnection = GetClusterConnection(pDataLoadInfo)
                ' Keyspace names come from cluster metadata, so every keyspace the driver reports
                ' is returned, whatever keyspace DataLoadInfo.Database names.
                Return CassandraClusterConnection.Metadata.GetKeyspaces().ToList()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when an UnauthorizedException is caught. Other errors
    ''' propagate.
    ''' </summary>
    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Using CassandraClusterConnection = GetClusterConnection(pDataLoadInfo)
                ' pDataLoadInfo.Database is the keyspace whose tables are listed.
                Return CassandraClusterConnection.Metadata.GetTables(pDataLoadInfo.Database).ToList()
            End Using
        Catch ex As Cassandra.UnauthorizedException
            'No big deal if the user may not list the tables for a given keyspace
        Catch ex As Cassandra.DriverException
            Throw
        End Try
    End Function

    Public Function GetTableColumns(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Using oConn = GetConnection(dataLoadInfo)
            oConn.Open()

            Using oCmd As New Cassandra.Data.CqlCommand With {
                .CommandTimeout = dataLoadInfo.CommandTimeout,
                .Connection = oConn
            }
                ' LIMIT 1 keeps the read to at most one row, because only the column shape of the
                ' result feeds the column list.
                oCmd.CommandText = $"SELECT * FROM {dataLoadInfo.Table} LIMIT 1"
                Return DataLoadHelper.GetDataTableColumnInfo(DataLoadHelper.GetDataTableFromCommand(oCmd, 0, Nothing, False, False, True, False, Nothing, True, True))
            End Using
        End Using
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            Using CassandraClusterConnection = GetClusterConnection(pDataLoadInfo)
                ' The listed tables are thrown away: success is signalled only by returning
                ' without an exception, and an authorization failure on the listing still counts
                ' as success.
                CassandraClusterConnection.Metadata.GetTables(pDataLoadInfo.Database).ToList()
            End Using
        Catch ex As Cassandra.UnauthorizedException
            'The database was connected just fine but the user does not have the permissions to list the tables for the given keyspace
            'In that case, at least the test connection is successful
        Catch ex As Cassandra.DriverException
            Throw
        End Try
    End Sub

    Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, outputLog As LogBuilder) As DataTable
        Using CassandraSession As Cassandra.Data.CqlConnection = GetConnection(pDataLoadInfo)
            Using CassandraCommand As New Cassandra.Data.CqlCommand With {
                .CommandTimeout = pDataLoadInfo.CommandTimeout,
                .Connection = CassandraSession
            }
                CassandraCommand.CommandText = pDataLoadInfo.Query
                CassandraSession.Open()

                Using dr = CassandraCommand.ExecuteReader()
                    Dim dt = DataLoadHelper.GetDataTableFromReader(dr, 0, outputLog, True, True, True, Nothing, True)

                    ' Columns holding Cassandra LocalDate or LocalTime are retagged by index so
                    ' their internal type matches the converted values written below: LocalDate
                    ' becomes DateTimeOffset and LocalTime becomes Time.
                    For i = 0 To dr.FieldCount - 1
                        If dr.GetFieldType(i) Is GetType(Cassandra.LocalDate) Then
                            dt.Columns(i).SetInternalType(Types.InternalType.DateTimeOffset)
                        ElseIf dr.GetFieldType(i) Is GetType(Cassandra.LocalTime) Then
                            dt.Columns(i).SetInternalType(Types.InternalType.Time)
                        End If
                    Next

                    ' Rows are read only when pRowCount is positive. Otherwise the table comes
                    ' back with columns and no rows.
                    If pRowCount > 0 Then
                        While dr.Read()
                            Dim NewRow = dt.NewRow()
                            For i = 0 To dr.FieldCount - 1
                                ' Null cells are skipped, which leaves the new DataRow's default
                                ' DBNull in that column.
                                If Not dr.IsDBNull(i) Then
                                    If dr.GetFieldType(i) Is GetType(Cassandra.LocalDate) Then
                                        NewRow(dt.Columns(i).ColumnName) = CType(dr(i), Cassandra.LocalDate).ToDateTimeOffset()
                                    ElseIf dr.GetFieldType(i) Is GetType(Cassandra.LocalTime) Then
                                        Dim CassandraTime = CType(dr(i), Cassandra.LocalTime)
                                        ' TimeSpan ticks are 100 ns each, so nanoseconds are
                                        ' integer-divided by 100. For example, 1,000,000,000 ns
                                        ' (one second) becomes 10,000,000 ticks, and any remainder
                                        ' below 100 ns is dropped.
                                        NewRow(dt.Columns(i).ColumnName) = TimeSpan.FromTicks(CassandraTime.TotalNanoseconds \ 100)
                                    Else
                                        NewRow(dt.Columns(i).ColumnName) = dr(i)
                                    End If
                                End If
                            Next
                            dt.Rows.Add(NewRow)
                            ' Stops once the table holds pRowCount rows, so with pRowCount = 5 the
                            ' fifth added row ends the loop. A result with fewer rows ends when
                            ' Read returns False.
                            If dt.Rows.Count >= pRowCount Then
                                Exit While
                            End If
                        End While
                    End If

                    Return dt
                End Using
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Returns the connection unopened; callers open it and own its disposal. The keyspace is
    ''' always set from Database here, unlike DataLoadInfo.GetConnectionString, which can leave it
    ''' out.
    ''' </summary>
    Public Function GetConnection(pDataLoadInfo As DataLoadInfo) As Cassandra.Data.CqlConnection

        Dim CassandraConnectionStringBuilder As New Cassandra.CassandraConnectionStringBuilder() With {
            .ContactPoints = New String() {pDataLoadInfo.Server},
            .Username = pDataLoadInfo.AuthUser,
            .Password = pDataLoadInfo.AuthPassword,
            .Port = pDataLoadInfo.Port,
            .DefaultKeyspace = pDataLoadInfo.Database
        }

        Return New Cassandra.Data.CqlConnection(CassandraConnectionStringBuilder.ToString())

    End Function

    ''' <summary>
    ''' Building the Cluster from the same connection string keeps metadata calls and CqlConnection
    ''' queries on the same contact point, port and credentials. The caller disposes the Cluster.
    ''' </summary>
    Public Function GetClusterConnection(pDataLoadInfo As DataLoadInfo) As Cassandra.Cluster
        Dim ConnectionString = GetConnection(pDataLoadInfo).ConnectionString
        Return Cassandra.Cluster.Builder().WithConnectionString(ConnectionString).Build()
    End Function

End Module
