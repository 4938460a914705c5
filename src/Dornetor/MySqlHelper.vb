' Loads metadata and data from a MySQL server for the rest of the program: database and table
' lists, column schema, row counts, a connectivity check and query results. Each public query
' method wraps its work in a lambda passed to ExecuteAction. ExecuteAction decides whether to run
' the lambda through an SSH tunnel and hands it the host and port to connect to. Inside the
' lambda, GetConnection builds the connection and OpenAndSetConnection applies SSL settings before
' opening it, so that order must be kept. Key and certificate text are written to temporary files
' that are deleted afterwards, and any failure surfaces as a DornetorException with tag-like text
' stripped from its message.
Imports Devart.Data.MySql
Imports Devart.Common
Imports Dornetor.SSH
Imports System.Threading.Tasks
Imports Dornetor.Exceptions
Imports System.Text.RegularExpressions
Imports System.IO

Public Module MySqlHelper

    ''' <summary>
    ''' Runs the action either through an SSH tunnel or directly against Server and Port. The action
    ''' receives the host and port it should connect to. Any failure is rethrown as a
    ''' DornetorException with the original kept as the inner exception.
    ''' </summary>
    Function ExecuteAction(Of T)(dataLoadInfo As DataLoadInfo, action As Func(Of String, Integer, T)) As T
        ' The Try covers both the tunnel path and the direct path. Errors from the action, from
        ' tunnel setup and from writing the key file all reach the Catch below and are converted
        ' there.
        Try
            If dataLoadInfo.UseSSH Then
                Dim temporaryFile As String = Nothing
                ' The key text goes to a temp file because PrivateKey is given a file path here.
                ' The file is created whenever key text is present, whatever the authentication
                ' type, and is removed in the inner Finally.
                If Not String.IsNullOrWhiteSpace(dataLoadInfo.SSHPrivateKey) Then
                    temporaryFile = Path.GetTempFileName()
                    IO.File.AppendAllText(temporaryFile, dataLoadInfo.SSHPrivateKey)
                End If
                ' The tunnel helper hands host and port to the action instead of the action
                ' reading Server and Port. Every lambda in this module must therefore connect with
                ' its own parameters for a tunneled call to work.
                Dim tunnelOptions As New SSHTunnelOptions() With {
                    .LocalHost = "127.0.0.1",
                    .RemoteHost = dataLoadInfo.Server,
                    .LocalPort = 0,
                    .RemotePort = dataLoadInfo.Port,
                    .SSHPort = dataLoadInfo.SSHPort,
                    .SSHServerHost = dataLoadInfo.SSHHost,
                    .User = dataLoadInfo.SSHUser
                }
                ' The authentication type is matched as exact lowercase strings. Any other value
                ' leaves AuthenticationMethod at its default and sets neither password nor key.
                If dataLoadInfo.SSHAuthenticationType = "password" Then
                    tunnelOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.Password
                    tunnelOptions.Password = dataLoadInfo.SSHPassword
                ElseIf dataLoadInfo.SSHAuthenticationType = "publickey" Then
                    tunnelOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.PrivateKey
                    tunnelOptions.PrivateKey = temporaryFile
                    tunnelOptions.PrivateKeyPassPhrase = dataLoadInfo.SSHPassphrase
                End If
                ' The key file is deleted only after the tunneled call returns or throws. It
                ' therefore exists for the whole tunneled action and is still removed when that
                ' action fails.
                Try
                    Return SSHTunnelHelper.ExecuteActionViaSSHTunnel(action, tunnelOptions)
                Finally
                    If Not String.IsNullOrWhiteSpace(temporaryFile) Then IO.File.Delete(temporaryFile)
                End Try
            End If

            ' This line is reached only when UseSSH is false, because the SSH branch either
            ' returns or throws.
            Return action(dataLoadInfo.Server, dataLoadInfo.Port)
        Catch ex As Exception
            Dim message As String = ex.Message
            ' The regex removes anything shaped like a tag, so "Access <b>denied</b>" becomes
            ' "Access denied". The unmodified exception stays available as the inner exception.
            If Not String.IsNullOrEmpty(message) Then message = Regex.Replace(message, "<[^>]+>", String.Empty)
            Throw New DornetorException(message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection built by GetConnection, first switching it to SSL when UseSSL is set.
    ''' SslOptions takes file paths, so the certificate and key text are written to temp files.
    ''' Those files are deleted right after Open, so the provider must have read them by then.
    ''' </summary>
    Sub OpenAndSetConnection(connection As MySqlConnection, dataLoadInfo As DataLoadInfo)
        ' Temp paths are allocated before the Try, and only for fields that have text; a Nothing
        ' path means no file exists. GetTempFileName creates an empty file even when UseSSL is
        ' false, and the Finally deletes it in that case too.
        Dim temporaryFileKey As String = If(String.IsNullOrWhiteSpace(dataLoadInfo.SSLClientKey), Nothing, Path.GetTempFileName())
        Dim temporaryFileCert As String = If(String.IsNullOrWhiteSpace(dataLoadInfo.SSLClientCert), Nothing, Path.GetTempFileName())
        Dim temporaryFileAuthorityCert As String = If(String.IsNullOrWhiteSpace(dataLoadInfo.SSLAuthorityCert), Nothing, Path.GetTempFileName())
        Try
            If dataLoadInfo.UseSSL Then

                If Not String.IsNullOrWhiteSpace(dataLoadInfo.SSLClientKey) Then
                    IO.File.AppendAllText(temporaryFileKey, dataLoadInfo.SSLClientKey)
                End If
                If Not String.IsNullOrWhiteSpace(dataLoadInfo.SSLClientCert) Then
                    IO.File.AppendAllText(temporaryFileCert, dataLoadInfo.SSLClientCert)
                End If
                If Not String.IsNullOrWhiteSpace(dataLoadInfo.SSLAuthorityCert) Then
                    IO.File.AppendAllText(temporaryFileAuthorityCert, dataLoadInfo.SSLAuthorityCert)
                End If
                ' A field with no text keeps a Nothing path, so its SslOptions entry is left unset
                ' rather than pointing at an empty file.
                connection.Protocol = MySqlProtocol.Ssl
                connection.SslOptions = New SslOptions With {
                    .CipherList = dataLoadInfo.SSLCipherList,
                    .CACert = temporaryFileAuthorityCert,
                    .Cert = temporaryFileCert,
                    .Key = temporaryFileKey,
                    .TlsProtocol = dataLoadInfo.SSLTlsVersion
                }
            End If
            ' Open runs inside the Try so the temp files are removed whether the open succeeds or
            ' throws.
            connection.Open()
        Finally
            If Not String.IsNullOrWhiteSpace(temporaryFileKey) Then IO.File.Delete(temporaryFileKey)
            If Not String.IsNullOrWhiteSpace(temporaryFileCert) Then IO.File.Delete(temporaryFileCert)
            If Not String.IsNullOrWhiteSpace(temporaryFileAuthorityCert) Then IO.File.Delete(temporaryFileAuthorityCert)
        End Try
    End Sub


    Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        ' The lambda uses the tunneled or direct host and port supplied by ExecuteAction. By the
        ' nested Using order, the reader is disposed before the command and the connection.
        Return ExecuteAction(pDataLoadInfo, Function(server, boundPort)
                                                ' Passing True for listDatabases leaves the
                                                ' connection unbound to dataLoadInfo.Database.
                                                Using connection As MySqlConnection = GetConnection(pDataLoadInfo, server, boundPort, True),
                                                    command As MySqlCommand = New MySqlCommand("show databases", connection) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
                                                    OpenAndSetConnection(connection, pDataLoadInfo)
                                                    ' ExecuteReaderWithTimeout enforces CommandTimeout
                                                    ' by waiting on an asynchronous read. A server that
                                                    ' never answers therefore surfaces as a
                                                    ' DornetorException after the timeout.
                                                    Using dataReader = ExecuteReaderWithTimeout(command)
                                                        Dim databases = New List(Of String)
                                                        While dataReader.Read()
                                                            ' The first column of each row is taken as a name,
                                                            ' and the list keeps the order the server returned.
                                                            databases.Add(dataReader.GetString(0))
                                                        End While
                                                        Return databases
                                                    End Using
                                                End Using
                                            End Function)
    End Function

    ''' <summary>
    ''' Lists the tables of dataLoadInfo.Database, because listDatabases is False and GetConnection
    ''' then binds the connection to that database.
    ''' </summary>
    Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Return ExecuteAction(pDataLoadInfo, Function(server, boundPort)
                                                Using connection As MySqlConnection = GetConnection(pDataLoadInfo, server, boundPort, False),
                                                        command As MySqlCommand = New MySqlCommand("SHOW TABLES", connection) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
                                                    OpenAndSetConnection(connection, pDataLoadInfo)
                                                    Using dataReader = ExecuteReaderWithTimeout(command)
                                                        Dim tables = New List(Of String)
                                                        While dataReader.Read()
                                                            tables.Add(dataReader.GetString(0))
                                                        End While
                                                        Return tables
                                                    End Using
                                                End Using
                                            End Function)
    End Function

    ''' <summary>
    ''' Derives column info without fetching rows: LIMIT 0 returns only the result schema. The table
    ''' name is quoted by MySqlUtils.QuoteName before it is interpolated into the SQL.
    ''' </summary>
    Function GetTableColumns(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Return ExecuteAction(dataLoadInfo, Function(server, boundPort)
                                               Using connection As MySqlConnection = GetConnection(dataLoadInfo, server, boundPort, False),
                                                        command As New MySqlCommand($"SELECT * FROM {Data.MySqlUtils.QuoteName(dataLoadInfo.Table)} LIMIT 0", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
                                                   OpenAndSetConnection(connection, dataLoadInfo)
                                                   Dim dataTable = DataLoadHelper.GetDataTableFromCommand(command, 0, Nothing, False, False, True, False, Nothing, True, True)
                                                   Return DataLoadHelper.GetDataTableColumnInfo(dataTable)
                                               End Using
                                           End Function)
    End Function

    ''' <summary>
    ''' The COUNT(*) scalar is converted with CLng. This runs through ExecuteScalar, not
    ''' ExecuteReaderWithTimeout, so the time limit is whatever the provider applies for
    ''' CommandTimeout.
    ''' </summary>
    Function GetRowCount(dataLoadInfo As DataLoadInfo) As Long
        Return ExecuteAction(dataLoadInfo, Function(server, boundPort)
                                               Using connection As MySqlConnection = GetConnection(dataLoadInfo, server, boundPort, False),
                                                        command As New MySqlCommand($"SELECT COUNT(*) FROM {Data.MySqlUtils.QuoteName(dataLoadInfo.Table)}", connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
                                                   OpenAndSetConnection(connection, dataLoadInfo)
                                                   Return CLng(command.ExecuteScalar())
                                               End Using
                                           End Function)
    End Function

    ''' <summary>
    ''' Succeeds only if the connection opens and "SELECT 1" executes. The scalar is discarded, and
    ''' any failure comes out as the DornetorException thrown by ExecuteAction.
    ''' </summary>
    Sub TestConnection(dataloadInfo As DataLoadInfo)
        ExecuteAction(dataloadInfo, Function(server, boundPort)
                                        Using connection As MySqlConnection = GetConnection(dataloadInfo, server, boundPort, False),
                                                command As New MySqlCommand("SELECT 1", connection) With {.CommandTimeout = dataloadInfo.CommandTimeout}
                                            OpenAndSetConnection(connection, dataloadInfo)
                                            Return command.ExecuteScalar()
                                        End Using
                                    End Function)
    End Sub

    ''' <summary>
    ''' Runs dataLoadInfo.Query and returns its rows as a DataTable, with rowCount passed on to the
    ''' reader conversion. A rowCount of 0 requests only the schema on the paged path.
    ''' </summary>
    Function GetDataTable(dataLoadInfo As DataLoadInfo, rowCount As Integer, outputLog As LogBuilder) As DataTable
        Return ExecuteAction(dataLoadInfo, Function(server, boundPort)
                                               Using connection As MySqlConnection = GetConnection(dataLoadInfo, server, boundPort, False),
                                                    command As MySqlCommand = New MySqlCommand(dataLoadInfo.Query, connection) With {.CommandTimeout = dataLoadInfo.CommandTimeout}
                                                   OpenAndSetConnection(connection, dataLoadInfo)
                                                   outputLog?.NewLine("Execute request", Enums.FormattingOptions.None, True, False, True)
                                                   Dim dataReader As IDataReader = Nothing
                                                   Try
                                                       ' should always be at the head of the rows
                                                       If command.CommandText.Trim.StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) Then
                                                           Try
                                                               ' Paged execution starts at record 0 with a count of
                                                               ' Math.Max(1, rowCount). For example, rowCount 0
                                                               ' gives SchemaOnly with count 1, and rowCount 50
                                                               ' gives Default with count 50.
                                                               dataReader = command.ExecutePageReader(If(rowCount = 0, CommandBehavior.SchemaOnly, CommandBehavior.Default), 0, Math.Max(1, rowCount))
                                                           Catch ex As InvalidOperationException
                                                               ' When the provider refuses paging with exactly this
                                                               ' message, the exception is swallowed and dataReader
                                                               ' stays Nothing, so the plain reader below runs. Any
                                                               ' other InvalidOperationException is rethrown.
                                                               If ex.Message <> "Paging execute allowed only for select statements." Then Throw
                                                           End Try
                                                       End If
                                                       ' Text that does not start with SELECT, and SELECT
                                                       ' text the provider would not page, both fall
                                                       ' through to the full reader. That reader is given
                                                       ' the same rowCount.
                                                       If dataReader Is Nothing Then
                                                           dataReader = ExecuteReaderWithTimeout(command)
                                                       End If
                                                       outputLog?.WriteElapsedTime(True, True, Enums.FormattingOptions.None)
                                                       Return DataLoadHelper.GetDataTableFromReader(dataReader, rowCount, outputLog, True, True, True, Nothing, True)
                                                   Finally
                                                       ' The reader is disposed explicitly because it is
                                                       ' declared outside a Using so that either branch can
                                                       ' assign it.
                                                       If dataReader IsNot Nothing Then dataReader.Dispose()
                                                   End Try
                                               End Using
                                           End Function)
    End Function

    Private Sub ConnectionLostEvent(sender As Object, e As Devart.Common.ConnectionLostEventArgs)
        ' Retries only runtime errors that occur during command execution, and only while
        ' AttemptNumber is below 10. For example, an execute-time runtime error on attempt 3 gets
        ' RetryAll; any other cause or context, or attempt 10, throws.
        e.RetryMode = If(e.Cause = ConnectionLostCause.RuntimeError AndAlso e.Context = ConnectionLostContext.Execute AndAlso e.AttemptNumber < 10, RetryMode.RetryAll, RetryMode.ThrowException)
    End Sub

    ''' <summary>
    ''' listDatabases = True leaves Database unset. Only GetDatabases passes True.
    ''' </summary>
    Function GetConnection(dataLoadInfo As DataLoadInfo, server As String, port As Integer, Optional listDatabases As Boolean = False) As MySqlConnection
        ' Host and Port come from the parameters, not from dataLoadInfo, so a tunneled call
        ' connects to the tunnel endpoint. KeepAlive and ConnectionTimeout go through CInt, which
        ' rounds fractional values and throws when a value exceeds the Integer range.
        Dim connectionStringBuilder As New MySqlConnectionStringBuilder With {.Host = server, .Port = port, .UserId = dataLoadInfo.AuthUser, .Password = dataLoadInfo.AuthPassword, .KeepAlive = CInt(dataLoadInfo.ConnectionKeepAlive), .LicenseKey = "<devart-mysql-license-key>"}
        If Not listDatabases Then connectionStringBuilder.Database = dataLoadInfo.Database
        ' Each connection gets LocalFailover together with the ConnectionLost handler below, and
        ' ConnectionLostEvent sets the retry policy for a dropped connection.
        Dim connection As New MySqlConnection(connectionStringBuilder.ConnectionString) With {.ConnectionTimeout = CInt(dataLoadInfo.ConnectionTimeout), .Charset = dataLoadInfo.CharSet, .Compress = dataLoadInfo.Compress, .LocalFailover = True}
        AddHandler connection.ConnectionLost, AddressOf ConnectionLostEvent
        Return connection
    End Function

    ''' <summary>
    ''' Maps the authentication type string onto SshAuthenticationType by comparing it against the
    ''' Enums members. A value matching none of them returns the Nothing default, which is the
    ''' enum's zero value.
    ''' </summary>
    Private Function FromEnumsToSSHAuthentitcationType(pEnumsAuthenticationType As String) As SshAuthenticationType
        Dim sshAuthenticationtype As SshAuthenticationType = Nothing
        Select Case pEnumsAuthenticationType
            Case Dornetor.Enums.SSHAuthenticationTypeEnum.password
                sshAuthenticationtype = SshAuthenticationType.Password
            Case Dornetor.Enums.SSHAuthenticationTypeEnum.publickey
                sshAuthenticationtype = SshAuthenticationType.PublicKey
            Case Dornetor.Enums.SSHAuthenticationTypeEnum.keyboardinteraction
                sshAuthenticationtype = SshAuthenticationType.KeyboardInteractive
        End Select
        Return sshAuthenticationtype
    End Function

    Function ExecuteReaderWithTimeout(pCommand As MySqlCommand) As Common.DbDataReader
        ' A CommandTimeout of zero or less means no limit, so the reader is opened synchronously.
        If pCommand.CommandTimeout <= 0 Then Return pCommand.ExecuteReader()
        Dim readerTask As Task(Of Common.DbDataReader) = pCommand.ExecuteReaderAsync()
        ' Seconds are converted to milliseconds for Wait, so 30 becomes 30000. If the async read
        ' fails, Wait throws an AggregateException rather than the provider's own exception. If
        ' the wait expires, the task is left running and a DornetorException with no inner
        ' exception is thrown.
        If readerTask.Wait(pCommand.CommandTimeout * 1000) Then
            Return readerTask.Result
        Else
            Throw New DornetorException("Timeout expired waiting MySql reader.", Nothing)
        End If
    End Function

End Module
