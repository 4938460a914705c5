' Reads metadata and data from SQL Server: database and table lists, column schema, row counts, a
' connectivity check and query results. Each public method hands a private action to
' ExecuteAction. ExecuteAction runs the action directly or through an SSH tunnel and passes it a
' DataLoadInfo from which it builds its connection string. On a first login failure it appends
' "@server" to AuthUser and retries once with the same tunnel options. SqlException messages are
' rethrown as DornetorException, and HandleSSLException turns an untrusted-certificate error into
' a coded DornetorException carrying the serialized settings.
Imports Dornetor.Exceptions
Imports Newtonsoft.Json

Public Module SqlServerHelper

    ''' <summary>
    ''' tryCount counts attempts: the first call raises it from 0 to 1, and the retry passes 1 in,
    ''' so it becomes 2 and no further retry happens. tunnelOptions is passed back in on the retry
    ''' so the tunnel settings are built only once.
    ''' </summary>
    Function ExecuteAction(Of T)(dataLoadInfo As DataLoadInfo, action As Func(Of DataLoadInfo, T),
                                   Optional tryCount As Integer = 0, Optional tunnelOptions As SSH.SSHTunnelOptions = Nothing) As T
        tryCount += 1
        Try
            If dataLoadInfo.UseSSH Then
                If (tunnelOptions Is Nothing) Then
                    ' When the options are built here, RemotePort is fixed at 1433 rather than
                    ' read from dataLoadInfo, so the tunnel forwards to that port on Server.
                    tunnelOptions = New SSH.SSHTunnelOptions() With {
                        .LocalHost = "localhost",
                        .RemoteHost = dataLoadInfo.Server,
                        .LocalPort = 0,
                        .RemotePort = 1433,
                        .SSHPort = dataLoadInfo.SSHPort,
                        .SSHServerHost = dataLoadInfo.SSHHost,
                        .User = dataLoadInfo.SSHUser
                    }
                    If dataLoadInfo.SSHAuthenticationType = "password" Then
                        tunnelOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.Password
                        tunnelOptions.Password = dataLoadInfo.SSHPassword
                    ElseIf dataLoadInfo.SSHAuthenticationType = "publickey" Then
                        tunnelOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.PrivateKey
                        ' Here the key text itself is assigned to PrivateKey, not a temp file path
                        ' as in the MySQL module.
                        tunnelOptions.PrivateKey = dataLoadInfo.SSHPrivateKey
                        tunnelOptions.PrivateKeyPassPhrase = dataLoadInfo.SSHPassphrase
                    End If
                End If
                ' This tunnel helper overload takes dataLoadInfo, and it is what supplies the
                ' action's argument on the SSH path.
                Return SSH.SSHTunnelHelper.ExecuteActionViaSSHTunnel(action, dataLoadInfo, tunnelOptions)
            End If

            Return action(dataLoadInfo)
        Catch ex As Microsoft.Data.SqlClient.SqlException
            ' The check is a substring match on the message. For example, user "reader" on server
            ' "db1" becomes "reader@db1" and the action reruns. A second login failure is wrapped
            ' and thrown, and the changed AuthUser stays on dataLoadInfo afterwards.
            If tryCount = 1 AndAlso ex.Message.Contains("The login failed.") Then
                Dim usedServer = If(dataLoadInfo.UseSSH, tunnelOptions.RemoteHost, dataLoadInfo.Server)
                dataLoadInfo.AuthUser = $"{dataLoadInfo.AuthUser}@{usedServer}"
                Return ExecuteAction(dataLoadInfo, action, tryCount, tunnelOptions)
            End If
            Throw New DornetorException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an already open connection that the caller must dispose. It does not go through
    ''' ExecuteAction, so no tunnel, login retry or exception wrapping applies.
    ''' </summary>
    Function GetOpenConnection(dataLoadInfo As DataLoadInfo) As Microsoft.Data.SqlClient.SqlConnection
        Dim result = New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False))
        result.Open()
        Return result
    End Function

    Function GetDatabases(dataLoadInfo As DataLoadInfo) As List(Of String)
        Return ExecuteAction(dataLoadInfo, AddressOf GetDataBasesAction)
    End Function

    Private Function GetDataBasesAction(dataLoadInfo As DataLoadInfo) As List(Of String)
        ' Only this action calls GetConnectionString with True; the other actions pass False.
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(True)),
                    command As New Microsoft.Data.SqlClient.SqlCommand("SELECT name FROM sys.databases", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            Using dataReader = command.ExecuteReader()
                Dim databases = New List(Of String)
                While dataReader.Read()
                    databases.Add(dataReader.GetString(0))
                End While
                Return databases
            End Using
        End Using
    End Function

    Function GetTables(dataLoadInfo As DataLoadInfo) As List(Of String)
        Return ExecuteAction(dataLoadInfo, AddressOf GetTablesAction)
    End Function

    Private Function GetTablesAction(dataLoadInfo As DataLoadInfo) As List(Of String)
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False)),
                    command As New Microsoft.Data.SqlClient.SqlCommand("SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.TABLES", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            Using dataReader = command.ExecuteReader()
                Dim tables = New List(Of String)
                While dataReader.Read()
                    ' Each name is returned as schema.table, for example "dbo.Orders".
                    ' GetTableColumnsAction and GetRowCountAction split that form back on the dot.
                    tables.Add(dataReader.GetString(0) & "." & dataReader.GetString(1))
                End While
                Return tables
            End Using
        End Using
    End Function

    Function GetTableColumns(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Return ExecuteAction(dataLoadInfo, AddressOf GetTableColumnsAction)
    End Function

    Private Function GetTableColumnsAction(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False)),
                    command As New Microsoft.Data.SqlClient.SqlCommand("SELECT TOP 0 * FROM " & String.Join(".", dataLoadInfo.Table.Split("."c).Select(Function(part) Dornetor.Data.SqlServerUtils.QuoteName(part))), connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromCommand(command, 0, Nothing, False, False, True, False, "sqlserver", True, True)
            Return DataLoadHelper.GetDataTableColumnInfo(dataTable)
        End Using
    End Function

    Function TestConnection(dataLoadInfo As DataLoadInfo) As Integer
        Return ExecuteAction(dataLoadInfo, AddressOf TestConnectionAction)
    End Function

    Private Function TestConnectionAction(dataLoadInfo As DataLoadInfo) As Integer
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False)),
                    command As New Microsoft.Data.SqlClient.SqlCommand("SELECT 1", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            ' The CInt result is 1 whenever the query runs; any failure surfaces through
            ' ExecuteAction instead.
            Return CInt(command.ExecuteScalar())
        End Using
    End Function

    Function GetDataTable(dataLoadInfo As DataLoadInfo, rowCount As Integer, outputLog As LogBuilder) As DataTable
        ' The lambda captures rowCount and outputLog so that the single-argument action signature
        ' can carry them.
        Return ExecuteAction(dataLoadInfo, Function(newDataLoadInfo) GetDataTableAction(newDataLoadInfo, rowCount, outputLog))
    End Function

    Private Function GetDataTableAction(dataLoadInfo As DataLoadInfo, rowCount As Integer, outputLog As LogBuilder) As DataTable
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False)),
                    command As New Microsoft.Data.SqlClient.SqlCommand(dataLoadInfo.Query, connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            Return DataLoadHelper.GetDataTableFromCommand(command, rowCount, outputLog, True, True, True, True, "sqlserver", True, False)
        End Using
    End Function

    Function GetRowCount(dataLoadInfo As DataLoadInfo) As Long
        Return ExecuteAction(dataLoadInfo, AddressOf GetRowCountAction)
    End Function

    Private Function GetRowCountAction(dataLoadInfo As DataLoadInfo) As Long
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(dataLoadInfo.GetConnectionString(False)),
                    command As New Microsoft.Data.SqlClient.SqlCommand($"SELECT COUNT_BIG(*) FROM {String.Join(".", dataLoadInfo.Table.Split("."c).Select(Function(part) Dornetor.Data.SqlServerUtils.QuoteName(part)))}", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
            connection.Open()
            Return CLng(command.ExecuteScalar())
        End Using
    End Function

    Public Sub HandleSSLException(ex As Microsoft.Data.SqlClient.SqlException, dataLoadInfo As DataLoadInfo)
        ' Acts only when Encrypt is set and the message contains the untrusted-authority text;
        ' otherwise it returns without throwing, and the caller must still handle ex. The thrown
        ' exception carries code 10003 and the whole DataLoadInfo serialized to JSON under the key
        ' "DataLoadInfo".
        If dataLoadInfo.Encrypt AndAlso ex.Message.Contains("The certificate chain was issued by an authority that is not trusted") Then
            Dim dornetorException As New DornetorException(10003, ex)
            dornetorException.Add("DataLoadInfo", JsonConvert.SerializeObject(dataLoadInfo))
            Throw dornetorException
        End If
    End Sub

End Module
