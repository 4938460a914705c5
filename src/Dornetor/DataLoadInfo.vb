''' <summary>
''' Holds every setting one data load needs as public fields: connection type, server and
''' credentials, SSL, SSH and proxy options, the query or object to read, and load tuning. It also
''' turns those settings into a provider connection string. GetConnectionString switches on
''' DataConnectionType to pick a builder (SqlClient, Devart Oracle or MySQL, Cassandra, ACE OLEDB
''' for Access, or ODBC) and then appends ConnectionStringParameters, except for ODBC, which returns
''' early. Its pListDatabases flag leaves out the database, catalog, keyspace or Oracle service, so
''' the resulting connection is not tied to one database. GetImpersonator maps the Impersonate
''' fields to a Windows logon type. Fields tagged MacroField carry the attribute class defined at
''' the end of this class.
''' </summary>
Public Class DataLoadInfo

    Public DataCloneRecId As Integer
    Public DataCloneName As String
    Public DataConnectionRecId As Integer
    Public DataConnectionType As String
    Public ProcessMode As String
    Public JobWorkerTaskRecId As Int64
    Public DataLoadTable As String
    <MacroField()>
    Public FilePath As String
    <MacroField()>
    Public Server As String
    ''' <summary>
    ''' The SQL Server branch treats zero as its default port; the other branches pass the value to
    ''' their builder unchanged.
    ''' </summary>
    Public Port As UInt16
    Public AuthIsWindows As Boolean
    Public AuthMode As String
    <MacroField()>
    Public AuthUser As String
    <MacroField()>
    Public AuthPassword As String
    Public AuthMechanism As String
    <MacroField()>
    Public AuthDatabase As String
    <MacroField()>
    Public Database As String
    <MacroField()>
    Public OracleConnectAs As String
    <MacroField()>
    Public OracleService As String
    Public OracleUseServiceName As Boolean
    <MacroField()>
    Public OdbcConnectionString As String
    <MacroField()>
    Public OdbcDsn As String
    Public OdbcUseDsn As Boolean
    Public CharSet As String
    Public Compress As Boolean
    ''' <summary>
    ''' CassandraHelper copies this into CqlCommand.CommandTimeout.
    ''' </summary>
    Public CommandTimeout As UInt16
    Public ConnectionLifeTime As String = "0"
    Public ConnectionTimeout As UInt16
    ''' <summary>
    ''' Extra key=value pairs that GetConnectionString appends after the built connection string. A
    ''' single ';' is inserted only when neither side already supplies one at the join.
    ''' </summary>
    Public ConnectionStringParameters As String
    Public ConnectionKeepAlive As UInt16
    Public UseSchemaTables As Boolean
    Public Encrypt As Boolean
    Public TrustServerCertificate As Boolean
    Public PacketSize As UInt16
    Public MultipleActiveResultSets As Boolean
    Public AsynchronousProcessing As Boolean
    Public TrimFixedChar As Boolean
    Public Unicode As Boolean
    Public UseSSL As Boolean
    Public UseSSH As Boolean
    Public UseSlaveServers As Boolean
    Public FlattenArrays As Boolean
    Public ArrayColumnToFlatten As String
    Public FlattenObjects As Boolean
    Public UseProxy As Boolean
    <MacroField()>
    Public ProxyHost As String
    <MacroField()>
    Public ProxyUser As String
    <MacroField()>
    Public ProxyPassword As String
    Public ProxyPort As UInt16
    Public SimpleQueryMode As Boolean
    Public SupportEnhancedSQL As Boolean
    Public NoCursorTimeout As Boolean
    Public ReadPreferences As String
    Public ConnectionPooling As Boolean

    Public SSHAuthenticationType As String
    Public SSHCipherList As String
    Public SSHHost As String
    Public SSHHostKey As String
    Public SSHPassphrase As String
    Public SSHPassword As String
    Public SSHPort As Integer
    Public SSHPrivateKey As String
    Public SSHUser As String
    Public SSLCipherList As String
    Public SSLClientKey As String
    Public SSLClientCert As String
    Public SSLValidateServerCertificate As Boolean
    Public SSLAuthorityCert As String
    Public SSLTlsVersion As String
    Public SSLMode As String
    Public SSLClientCertPassword As String
    Public SSLClientCertSubject As String
    Public SSLClientCertType As String
    Public SSLServerCert As String
    Public SSLCertSelector As String
    Public TransportMode As String
    ''' <summary>
    ''' GetImpersonator returns Nothing unless this is True.
    ''' </summary>
    Public Impersonate As Boolean = False
    <MacroField()>
    Public ImpersonateUser As String
    <MacroField()>
    Public ImpersonateDomain As String
    <MacroField()>
    Public ImpersonatePassword As String
    <MacroField()>
    Public Query As String
    <MacroField()>
    Public Table As String
    <MacroField()>
    Public View As String
    <MacroField()>
    Public StoredProcedure As String
    Public MaxRows As Integer? = Nothing
    <MacroField()>
    Public LDAPColumns As String
    <MacroField()>
    Public LDAPFilter As String
    Public TalvoLioHubRequestId As String
    Public TalvoLioSessionKey As String
    Public SignalRConnectionId As String
    Public CustomProperties As Dictionary(Of String, String)
    Public UpdateDataConnectionState As Boolean = False
    Public DataLoadParallelism As Integer = 1
    Public UploadBatchSize As Integer = 500

    ''' <summary>
    ''' For any DataConnectionType that builds no string, the result is whatever
    ''' ConnectionStringParameters adds to an empty string.
    ''' </summary>
    Public Function GetConnectionString(Optional pListDatabases As Boolean = False) As String

        Dim ConnectionString As String = String.Empty
        Select Case DataConnectionType
            Case "dataverse1"
                ' Dataverse always authenticates with ActiveDirectoryPassword using AuthUser and
                ' AuthPassword, and ignores Port.
                Dim DataverseConnectionStringBuilder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {
                    .DataSource = Server,
                    .ConnectTimeout = ConnectionTimeout,
                    .Encrypt = Encrypt,
                    .TrustServerCertificate = TrustServerCertificate,
                    .MultipleActiveResultSets = MultipleActiveResultSets,
                    .UserID = AuthUser,
                    .Password = AuthPassword,
                    .Authentication = Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryPassword
                }
                If pListDatabases = False Then
                    DataverseConnectionStringBuilder.InitialCatalog = Database
                End If
                ConnectionString = DataverseConnectionStringBuilder.ConnectionString

            Case "sqlserver", "azuresynapse1", "amazonrdssqlserver1"
                Dim oSqlConnectionStringBuilder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {
                    .DataSource = Server,
                    .ConnectTimeout = ConnectionTimeout,
                    .Encrypt = Encrypt,
                    .TrustServerCertificate = TrustServerCertificate,
                    .PacketSize = PacketSize,
                    .MultipleActiveResultSets = MultipleActiveResultSets,
                    .ApplicationName = "TalvoLio DataLoader"
                }

                ' Ports 0 and 1433 leave DataSource as the bare server name; any other port is
                ' appended after a comma. For example, Server "db1" with Port 1444 gives
                ' DataSource "db1,1444".
                If Port <> 0 AndAlso Port <> 1433 Then
                    oSqlConnectionStringBuilder.DataSource = String.Format("{0},{1}", Server, Port)
                End If

                If AuthIsWindows Then
                    ' IntegratedSecurity stays unset for activedirectoryintegrated because that
                    ' mode is set through Authentication below. SqlClient rejects a connection
                    ' string that combines Integrated Security with Authentication.
                    If AuthMode <> "activedirectoryintegrated" Then
                        oSqlConnectionStringBuilder.IntegratedSecurity = True
                    End If
                Else
                    oSqlConnectionStringBuilder.UserID = AuthUser
                    oSqlConnectionStringBuilder.Password = AuthPassword
                    oSqlConnectionStringBuilder.IntegratedSecurity = False
                End If

                ' Authentication changes only for the two Active Directory modes. Any other
                ' AuthMode keeps the builder's default along with the Windows or SQL credentials
                ' chosen above.
                If "activedirectorypassword".Equals(AuthMode) Then
                    oSqlConnectionStringBuilder.Authentication = Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryPassword
                ElseIf "activedirectoryintegrated".Equals(AuthMode) Then
                    oSqlConnectionStringBuilder.Authentication = Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryIntegrated
                End If

                If pListDatabases = False Then
                    oSqlConnectionStringBuilder.InitialCatalog = Database
                End If
                ConnectionString = oSqlConnectionStringBuilder.ConnectionString

            Case "oracle", "amazonrdsoracle1"
                Dim OracleConnectionStringBuilder As New Devart.Data.Oracle.OracleConnectionStringBuilder With {
                    .Server = Server,
                    .Port = Port,
                    .UserId = AuthUser,
                    .Password = AuthPassword,
                    .ConnectionTimeout = ConnectionTimeout,
                    .Direct = True,
                    .Pooling = ConnectionPooling,
                    .LicenseKey = "YOUR_ORACLE_LICENSE_KEY"
                }
                ' Both the service name and the SID are skipped entirely when listing databases.
                If pListDatabases = False Then
                    If OracleUseServiceName Then
                        OracleConnectionStringBuilder.ServiceName = OracleService
                    Else
                        OracleConnectionStringBuilder.Sid = OracleService
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(OracleConnectAs) Then
                    ' Only the exact values SYSDBA and SYSOPER change ConnectMode; any other
                    ' non-blank value keeps the builder's default mode.
                    Select Case OracleConnectAs
                        Case "SYSDBA"
                            OracleConnectionStringBuilder.ConnectMode = Devart.Data.Oracle.OracleConnectMode.SysDba
                        Case "SYSOPER"
                            OracleConnectionStringBuilder.ConnectMode = Devart.Data.Oracle.OracleConnectMode.SysOper
                    End Select
                End If

                ConnectionString = OracleConnectionStringBuilder.ConnectionString

            Case "cassandra"
                Dim CassandraConnectionStringBuilder = New Cassandra.CassandraConnectionStringBuilder() With {
                .ContactPoints = New String() {Server},
                .Username = AuthUser,
                .Password = AuthPassword,
                .Port = Port
            }
                If pListDatabases = False Then
                    CassandraConnectionStringBuilder.DefaultKeyspace = Database
                End If
                ConnectionString = CassandraConnectionStringBuilder.ConnectionString

            Case "mysql", "amazonrdsmysql1"
                Dim MySqlConStrBuilder As New Devart.Data.MySql.MySqlConnectionStringBuilder With {
                    .Host = Server,
                    .Port = Port,
                    .UserId = AuthUser,
                    .Password = AuthPassword,
                    .KeepAlive = ConnectionKeepAlive,
                    .LicenseKey = "YOUR_MYSQL_LICENSE_KEY"
                }
                If pListDatabases = False Then
                    MySqlConStrBuilder.Database = Database
                End If
                ConnectionString = MySqlConStrBuilder.ConnectionString

            Case "access"
                ' When the file is missing, this branch always throws; the checks below only
                ' choose which message is used.
                If IO.File.Exists(FilePath) Then
                    ConnectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};", FilePath)
                    If Not String.IsNullOrEmpty(AuthPassword) Then
                        ConnectionString = ConnectionString & String.Format("Jet OLEDB:Database Password={0};", AuthPassword)
                    End If
                Else
                    'If it is not a UNC path, tries to check if the drive is mapped, therefore network drive
                    If Not FilePath.StartsWith("\\") Then
                        ' For a path such as "Z:\data\db.accdb", driveName is "Z:\" and is matched
                        ' against the local drive list. Some paths leave matchingDrive Nothing:
                        ' those not starting with a letter, colon and backslash, such as relative
                        ' "data\db.accdb", whose second and third characters are "at". Those
                        ' paths, and paths on a network drive, raise the mapped-drive message.
                        Dim driveName As String = FilePath.Substring(0, 3)
                        Dim driveLetter As Char = FilePath.First()

                        Dim matchingDrive As IO.DriveInfo = Nothing
                        If (driveLetter >= "a" AndAlso driveLetter <= "z") OrElse (driveLetter >= "A" AndAlso driveLetter <= "Z") Then
                            If driveName.Substring(1, 2) = ":\" Then
                                matchingDrive = IO.DriveInfo.GetDrives().FirstOrDefault(Function(DriveInfo) String.Equals(DriveInfo.Name, driveName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(DriveInfo.Name, driveLetter, StringComparison.OrdinalIgnoreCase))
                            End If
                        End If

                        ' An existing local drive falls through to the generic not-found error, so
                        ' a missing file on a local disk gets that message rather than the
                        ' mapped-drive one.
                        If matchingDrive Is Nothing OrElse matchingDrive.DriveType = IO.DriveType.Network Then
                            Throw New IO.FileNotFoundException("Mapped drives are not accessible by this application. Prefer UNC format.", FilePath)
                        End If
                    End If
                    Throw New IO.FileNotFoundException("The file has not been found.", FilePath)
                End If

            Case "odbc"
                Dim OdbcConnStrBuilder As System.Data.Odbc.OdbcConnectionStringBuilder

                ' With a DSN, OdbcConnectionString is parsed as the base, Dsn is set, and Uid and
                ' Pwd are added only when non-empty. Without a DSN, OdbcConnectionString is
                ' returned as is.
                If OdbcUseDsn Then
                    OdbcConnStrBuilder = New System.Data.Odbc.OdbcConnectionStringBuilder(OdbcConnectionString) With {
                    .Dsn = OdbcDsn
                    }
                    If Not String.IsNullOrEmpty(AuthUser) Then OdbcConnStrBuilder.Add("Uid", AuthUser)
                    If Not String.IsNullOrEmpty(AuthPassword) Then OdbcConnStrBuilder.Add("Pwd", AuthPassword)
                    ' Both ODBC paths return here, so ConnectionStringParameters is never appended
                    ' for ODBC.
                    Return OdbcConnStrBuilder.ConnectionString
                Else
                    Return OdbcConnectionString
                End If

            Case "postgresql", "amazonrdspostgresql1", "amazonredshift"
        End Select

        If Not String.IsNullOrWhiteSpace(ConnectionStringParameters) Then
            ' For example, "Data Source=db1;Initial Catalog=x" plus "Pooling=False" gives "Data
            ' Source=db1;Initial Catalog=x;Pooling=False". A base ending in ';' or parameters
            ' starting with ';' are joined directly.
            If Not ConnectionString.EndsWith(";") AndAlso Not ConnectionStringParameters.StartsWith(";") Then
                ConnectionString = ConnectionString & ";"
            End If
            ConnectionString = ConnectionString & ConnectionStringParameters
        End If

        Return ConnectionString
    End Function

    ''' <summary>
    ''' Returns Nothing when Impersonate is False, so callers must check for it. SQL Server uses an
    ''' interactive logon. Every other type uses a new-credentials logon, which in Windows applies
    ''' the supplied credentials only to outbound network access while local access keeps the
    ''' current identity.
    ''' </summary>
    Public Function GetImpersonator() As Impersonator

        If Impersonate Then
            If DataConnectionType = "sqlserver" Then
                Return New Impersonator(ImpersonateUser, ImpersonateDomain, ImpersonatePassword, Impersonator.LogonType.LOGON32_LOGON_INTERACTIVE)
            Else
                Return New Impersonator(ImpersonateUser, ImpersonateDomain, ImpersonatePassword, Impersonator.LogonType.LOGON32_LOGON_NEW_CREDENTIALS)
            End If
        End If

        Return Nothing
    End Function

#Region "Internal Attributes"

    ''' <summary>
    ''' Restricted to fields by AttributeUsage and carrying no data, so its only effect is to mark
    ''' which DataLoadInfo fields have it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class MacroField
        Inherits Attribute
    End Class

#End Region

End Class
