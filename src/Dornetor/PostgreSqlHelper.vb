' Runs metadata and data queries against PostgreSQL-compatible servers through Npgsql. Each public
' operation is a lambda that takes a server and a port. ExecuteAction either calls that lambda
' with the configured server and port or hands it to the SSH tunnel helper. Inside the lambda,
' GetConnection builds a fresh connection with its SSL mode, a client certificate and a server
' certificate check, all built from PEM text with BouncyCastle; the lambda then opens it, runs one
' command and closes it in Finally. List results are gathered into variables the lambda captures,
' while scalar and table results come back as the lambda's Object return value.
Imports Devart.Data.Oracle
Imports Npgsql
Imports System.IO
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security

Public Module PostgreSqlHelper
    ''' <summary>
    ''' The redshiftDataBase flag is passed on to GetConnection, where it picks the compatibility
    ''' mode and, for this listing call, stops the switch to the postgres database.
    ''' </summary>
    Public Function GetDatabases(dataLoadInfo As DataLoadInfo, Optional redshiftDataBase As Boolean = False) As List(Of String)
        Dim databases As New List(Of String)
        ' The lambda itself returns Nothing. The names reach the caller through the captured
        ' databases list, which is filled while ExecuteAction runs.
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 ' Because pListDatabases is True, GetConnection
                                                                 ' connects to the postgres database instead of the
                                                                 ' configured one, unless redshiftDataBase is set.
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, True, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         Using command As NpgsqlCommand = connection.CreateCommand
                                                                             ' Template databases are always left out, and for
                                                                             ' this one connection type the rdsadmin database is
                                                                             ' excluded too.
                                                                             If dataLoadInfo.DataConnectionType = "amazonrdspostgresql1" Then
                                                                                 command.CommandText = "SELECT datname FROM pg_database WHERE datistemplate = false AND datname != 'rdsadmin'"
                                                                             Else
                                                                                 command.CommandText = "SELECT datname FROM pg_database WHERE datistemplate = false;"
                                                                             End If

                                                                             command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                             Using reader As NpgsqlDataReader = command.ExecuteReader(CommandBehavior.Default)
                                                                                 While reader.Read()
                                                                                     databases.Add(reader.GetString(0))
                                                                                 End While
                                                                             End Using
                                                                         End Using
                                                                     Finally
                                                                         ' Close runs even when the command throws, and it
                                                                         ' runs before the Using block disposes the
                                                                         ' connection.
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        ExecuteAction(dataLoadInfo, execAction)

        Return databases
    End Function

    Public Function GetTables(dataLoadInfo As DataLoadInfo, Optional redshiftDataBase As Boolean = False) As List(Of String)
        Dim outputTables As New List(Of String)
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, False, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         Using command As NpgsqlCommand = connection.CreateCommand
                                                                             ' information_schema.tables lists views as well as
                                                                             ' tables. Both system schemas are excluded, rows are
                                                                             ' sorted by schema then name, and each is returned
                                                                             ' as schema.name.
                                                                             command.CommandText = "SELECT table_schema, table_name FROM information_schema.tables WHERE table_schema <> 'information_schema' AND table_schema <> 'pg_catalog' ORDER BY table_schema,table_name;"
                                                                             command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                             Using reader As NpgsqlDataReader = command.ExecuteReader(CommandBehavior.Default)
                                                                                 While reader.Read()
                                                                                     outputTables.Add(reader.GetString(0) & "." & reader.GetString(1))
                                                                                 End While
                                                                             End Using
                                                                         End Using
                                                                     Finally
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        ExecuteAction(dataLoadInfo, execAction)

        Return outputTables
    End Function

    Public Function GetTableColumns(dataLoadInfo As DataLoadInfo, Optional redshiftDataBase As Boolean = False) As List(Of DataTableColumnInfo)
        Dim outputTableColumns As List(Of DataTableColumnInfo) = Nothing
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, False, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         Using command As NpgsqlCommand = connection.CreateCommand
                                                                             ' A Table of public.my"tab first has its inner quote
                                                                             ' doubled, then each dot becomes a closing quote, a
                                                                             ' dot and an opening quote, giving
                                                                             ' "public"."my""tab". A dot is always a separator,
                                                                             ' never part of a name. LIMIT 0 fetches no rows, so
                                                                             ' only the column layout is read.
                                                                             command.CommandText = "SELECT * FROM """ & dataLoadInfo.Table.Replace("""", """""").Replace(".", """.""") & """ LIMIT 0;"
                                                                             command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                             Dim schemaTable As DataTable = DataLoadHelper.GetDataTableFromCommand(command, 0, Nothing, False, False, True, False, "postgresql", True, True)
                                                                             ' The result goes into the captured variable. If
                                                                             ' anything above throws, the exception propagates
                                                                             ' and the function never returns.
                                                                             outputTableColumns = DataLoadHelper.GetDataTableColumnInfo(schemaTable)
                                                                         End Using
                                                                     Finally
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        ExecuteAction(dataLoadInfo, execAction)
        Return outputTableColumns
    End Function

    Public Function GetRowCount(dataLoadInfo As DataLoadInfo, Optional redshiftDataBase As Boolean = False) As Long
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, False, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         Using command As NpgsqlCommand = connection.CreateCommand
                                                                             ' The table name is quoted the same way as in
                                                                             ' GetTableColumns.
                                                                             command.CommandText = "SELECT COUNT(*) FROM """ & dataLoadInfo.Table.Replace("""", """""").Replace(".", """.""") & """;"
                                                                             command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                             ' The boxed COUNT(*) value becomes the lambda's
                                                                             ' return value, comes back as ExecuteAction's
                                                                             ' result, and is converted to Long when GetRowCount
                                                                             ' returns.
                                                                             Return command.ExecuteScalar()
                                                                         End Using
                                                                     Finally
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        Return ExecuteAction(dataLoadInfo, execAction)
    End Function

    Public Sub TestConnection(dataLoadInfo As DataLoadInfo, Optional redshiftDataBase As Boolean = False)
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, False, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         Using command As NpgsqlCommand = connection.CreateCommand
                                                                             ' SELECT 1 makes the test go past Open to a command
                                                                             ' round trip. Any failure is thrown to the caller.
                                                                             command.CommandText = "SELECT 1"
                                                                             command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                             command.ExecuteScalar()
                                                                         End Using
                                                                     Finally
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        ExecuteAction(dataLoadInfo, execAction)
    End Sub

    Public Function GetDataTable(dataLoadInfo As DataLoadInfo, rowCount As Integer, outputLog As LogBuilder, Optional redshiftDataBase As Boolean = False) As DataTable
        Dim execAction As Func(Of String, Integer, Object) = Function(server, boundPort)
                                                                 Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoadInfo, server, boundPort, False, redshiftDataBase)
                                                                     connection.Open()
                                                                     Try
                                                                         ' LimitQueryRows wraps the stored query so that the
                                                                         ' server caps the rows. With rowCount 0 the wrapper
                                                                         ' ends in LIMIT 0, so only the columns come back.
                                                                         Dim command As New NpgsqlCommand(LimitQueryRows(dataLoadInfo.Query, rowCount), connection)
                                                                         command.CommandTimeout = dataLoadInfo.CommandTimeout

                                                                         Using command
                                                                             command.CommandType = CommandType.Text
                                                                             ' The log line is written before execution and the
                                                                             ' elapsed time right after ExecuteReader returns, so
                                                                             ' the timing covers the execution call, not the
                                                                             ' reading of rows.
                                                                             outputLog?.NewLine("Execute request", Enums.FormattingOptions.None, True, False, True)

                                                                             Using reader As NpgsqlDataReader = command.ExecuteReader(CommandBehavior.Default)
                                                                                 outputLog?.WriteElapsedTime(True, True, Enums.FormattingOptions.None)
                                                                                 ' The DataTable leaves the lambda as Object and is
                                                                                 ' converted back to DataTable when GetDataTable
                                                                                 ' returns.
                                                                                 Return DataLoadHelper.GetDataTableFromReader(reader, rowCount, outputLog, True, True, True, "postgresql", True)
                                                                             End Using
                                                                         End Using
                                                                     Finally
                                                                         connection.Close()
                                                                     End Try
                                                                 End Using
                                                             End Function
        Return ExecuteAction(dataLoadInfo, execAction)
    End Function

    ''' <summary>
    ''' Wraps the query as a common table expression. For the query SELECT a FROM t and maxRows 5,
    ''' the result is WITH previewTable as (SELECT a FROM t) SELECT * FROM previewTable LIMIT 5. The
    ''' query is inserted as plain text, so it must be one statement that can stand inside
    ''' parentheses.
    ''' </summary>
    Public Function LimitQueryRows(query As String, maxRows As Integer) As String
        Return String.Format("WITH previewTable as ({0}) SELECT * FROM previewTable LIMIT {1}", query, maxRows)
    End Function

    ''' <summary>
    ''' Builds an unopened connection. The server and port come from the arguments, not from
    ''' DataLoadInfo, so whatever ExecuteAction passes to the lambda is used.
    ''' </summary>
    Public Function GetConnection(dataLoadInfo As DataLoadInfo, server As String, port As Integer, Optional pListDatabases As Boolean = False, Optional redshiftDataBase As Boolean = False) As NpgsqlConnection
        ' TrustServerCertificate is the inverse of SSLValidateServerCertificate. The compatibility
        ' mode starts as Redshift or None, depending on the flag.
        Dim connectionStringBuilder As New NpgsqlConnectionStringBuilder With {
            .Host = server,
            .Timeout = dataLoadInfo.ConnectionTimeout,
            .ApplicationName = "TalvoLio DataLoader",
            .Encoding = dataLoadInfo.CharSet,
            .ServerCompatibilityMode = If(redshiftDataBase, ServerCompatibilityMode.Redshift, ServerCompatibilityMode.None),
            .TrustServerCertificate = Not dataLoadInfo.SSLValidateServerCertificate
        }
        connectionStringBuilder.Port = port

        ' This replaces whatever mode was set above, including Redshift, whenever UseSchemaTables
        ' is false.
        If Not dataLoadInfo.UseSchemaTables Then
            connectionStringBuilder.ServerCompatibilityMode = ServerCompatibilityMode.NoTypeLoading
        End If

        ' User name and password are set together, and only when AuthUser is non-empty; otherwise
        ' the builder leaves both unset.
        If Not String.IsNullOrEmpty(dataLoadInfo.AuthUser) Then
            connectionStringBuilder.Username = dataLoadInfo.AuthUser
            connectionStringBuilder.Password = dataLoadInfo.AuthPassword
        End If

        ' Listing databases with the flag off connects to postgres. Listing with the flag on, and
        ' every other call, uses dataLoadInfo.Database.
        If pListDatabases AndAlso redshiftDataBase = False Then
            connectionStringBuilder.Database = "postgres"
        Else
            connectionStringBuilder.Database = dataLoadInfo.Database
        End If

        Dim cnx As New NpgsqlConnection
        If dataLoadInfo.UseSSL Then
            ' Enum.Parse reads the SSLMode text as a member name or a number, case-sensitively,
            ' and throws ArgumentException when nothing matches. Without UseSSL, the builder keeps
            ' its default SSL mode.
            connectionStringBuilder.SslMode = [Enum].Parse(GetType(SslMode), dataLoadInfo.SSLMode)
            cnx.ConnectionString = connectionStringBuilder.ConnectionString

            ' A client certificate is offered only when both the certificate text and the key text
            ' are present; either one alone is ignored.
            If Not String.IsNullOrEmpty(dataLoadInfo.SSLClientCert) AndAlso Not String.IsNullOrEmpty(dataLoadInfo.SSLClientKey) Then
                Dim x509 As System.Security.Cryptography.X509Certificates.X509Certificate2 = GenerateX509Certificate2WithPrivateKey(dataLoadInfo.SSLClientCert, dataLoadInfo.SSLClientKey, dataLoadInfo.SSLClientCertPassword)

                ' The certificate is built once, here, and the callback adds that same object
                ' every time it is invoked.
                cnx.ProvideClientCertificatesCallback = Sub(certCollection As System.Security.Cryptography.X509Certificates.X509CertificateCollection)
                                                            certCollection.Add(x509)
                                                        End Sub
            End If

            ' With an authority certificate, a chain whose only problem is an untrusted root is
            ' accepted when its last element is the supplied certificate, byte for byte. Any other
            ' combination of errors, such as a name mismatch, is rejected.
            If Not String.IsNullOrEmpty(dataLoadInfo.SSLAuthorityCert) Then
                ' The authority certificate is parsed once per connection, and its DER bytes are
                ' what the callback compares against.
                Dim rootX509 As System.Security.Cryptography.X509Certificates.X509Certificate2 = GenerateX509Certificate2(dataLoadInfo.SSLAuthorityCert, Nothing)
                cnx.UserCertificateValidationCallback = Function(sender As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, policyErrors As System.Net.Security.SslPolicyErrors)
                                                            If policyErrors = System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors AndAlso chain.ChainStatus.Length = 1 AndAlso chain.ChainStatus(0).Status = System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.UntrustedRoot Then
                                                                Return chain.ChainElements(chain.ChainElements.Count - 1).Certificate.RawData.SequenceEqual(rootX509.RawData)
                                                            End If

                                                            Return policyErrors = System.Net.Security.SslPolicyErrors.None
                                                        End Function
            End If
        Else
            cnx.ConnectionString = connectionStringBuilder.ConnectionString
        End If

        Return cnx
    End Function

    ''' <summary>
    ''' Without SSH, the action runs with dataloadInfo.Server and dataloadInfo.Port and its Object
    ''' result is returned. With SSH, the action and the tunnel options go to SSHTunnelHelper, and
    ''' whatever that helper returns is returned.
    ''' </summary>
    Public Function ExecuteAction(dataloadInfo As DataLoadInfo, action As Func(Of String, Integer, Object)) As Object
        If dataloadInfo.UseSSH Then
            ' The tunnel's local side is localhost with LocalPort 0, and its remote side is the
            ' configured database server and port.
            Dim sshOptions As New SSH.SSHTunnelOptions() With {
                .LocalHost = "localhost",
                .RemoteHost = dataloadInfo.Server,
                .LocalPort = 0,
                .RemotePort = dataloadInfo.Port,
                .SSHPort = dataloadInfo.SSHPort,
                .SSHServerHost = dataloadInfo.SSHHost,
                .User = dataloadInfo.SSHUser
            }

            ' Only the exact lowercase values password and publickey choose an authentication
            ' method. Any other value leaves AuthenticationMethod and the credential fields at the
            ' defaults of SSHTunnelOptions.
            If dataloadInfo.SSHAuthenticationType = "password" Then
                sshOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.Password
                sshOptions.Password = dataloadInfo.SSHPassword
            ElseIf dataloadInfo.SSHAuthenticationType = "publickey" Then
                sshOptions.AuthenticationMethod = SSH.Enums.SSHAuthenticationMethod.PrivateKey
                sshOptions.PrivateKey = dataloadInfo.SSHPrivateKey
                sshOptions.PrivateKeyPassPhrase = dataloadInfo.SSHPassphrase
            End If

            Return SSH.SSHTunnelHelper.ExecuteActionViaSSHTunnel(action, sshOptions)
        End If

        Return action.Invoke(dataloadInfo.Server, dataloadInfo.Port)
    End Function

    ''' <summary>
    ''' Joins a PEM certificate to a PEM RSA private key. The key text must read as RSA private CRT
    ''' key parameters, or DirectCast throws InvalidCastException. An empty password becomes
    ''' Nothing. CopyWithPrivateKey returns a new certificate that carries the key, and that
    ''' certificate is what the client-certificate callback supplies.
    ''' </summary>
    Private Function GenerateX509Certificate2WithPrivateKey(clientCertString As String, clientKeyString As String, clientCertPassword As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim reader As New PemReader(New StringReader(clientKeyString))
        Dim x509 As System.Security.Cryptography.X509Certificates.X509Certificate2 = GenerateX509Certificate2(clientCertString, If(Not String.IsNullOrEmpty(clientCertPassword), clientCertPassword, Nothing))
        Dim privateKey As System.Security.Cryptography.RSA = DotNetUtilities.ToRSA(DirectCast(reader.ReadObject(), Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters))

        Return System.Security.Cryptography.X509Certificates.RSACertificateExtensions.CopyWithPrivateKey(x509, privateKey)
    End Function

    Private Function GenerateX509Certificate2(clientCertString As String, Optional clientCertPassword As String = Nothing) As System.Security.Cryptography.X509Certificates.X509Certificate2
        ' Only the first PEM object in the text is read, and it must be a certificate or
        ' DirectCast throws.
        Dim bouncyCastle As Org.BouncyCastle.X509.X509Certificate = DirectCast(New PemReader(New StringReader(clientCertString)).ReadObject(), Org.BouncyCastle.X509.X509Certificate)
        Dim dotNetCert As System.Security.Cryptography.X509Certificates.X509Certificate = DotNetUtilities.ToX509Certificate(bouncyCastle)

        ' The converted certificate is rebuilt as an X509Certificate2 from its raw DER bytes, and
        ' the password is passed to that constructor.
        Return New System.Security.Cryptography.X509Certificates.X509Certificate2(dotNetCert.GetRawCertData(), clientCertPassword)
    End Function
End Module
