Imports System.IO
Imports Npgsql

''' <summary>
''' PostgreSqlHelper and AmazonRedshiftHelper against the PostgreSQL server of scripts/services.sh
''' (it also stands for Redshift), directly, through the SSH server and with SSL.
''' </summary>
Public Class PostgreSqlHelperTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the shared Lazy makes CreateTables run once
    ''' per process. Its default thread-safe mode also keeps tests that run in parallel from
    ''' building the tables twice.
    ''' </summary>
    Private Shared ReadOnly Setup As New Lazy(Of Boolean)(AddressOf CreateTables)

    ' Schema pgtests with one table of three rows, made once per run, and the rdsadmin database
    ' that amazonrdspostgresql1 leaves out of its list.
    Private Shared Function CreateTables() As Boolean
        ' Opens through the helper's own GetConnection, with the host and port taken straight from
        ' the settings.
        Using cnx = PostgreSqlHelper.GetConnection(NewInfo(), TestSettings.Get("PG_HOST"), CInt(TestSettings.Get("PG_PORT")))
            cnx.Open()
            ' Dropping with CASCADE before creating means each run starts from exactly the three
            ' rows inserted below.
            Using cmd As New NpgsqlCommand("DROP SCHEMA IF EXISTS pgtests CASCADE; CREATE SCHEMA pgtests; CREATE TABLE pgtests.items (id integer PRIMARY KEY, name varchar(20), price numeric(10,2), made timestamp)", cnx)
                cmd.ExecuteNonQuery()
            End Using
            ' Row i gets id i, name "item i", price i × 1.5 (1.5, 3.0, 4.5) and the date
            ' 2024-01-i.
            For i = 1 To 3
                Using cmd As New NpgsqlCommand("INSERT INTO pgtests.items VALUES (@id, @name, @price, @made)", cnx)
                    cmd.Parameters.AddWithValue("id", i)
                    cmd.Parameters.AddWithValue("name", "item " & i)
                    cmd.Parameters.AddWithValue("price", i * 1.5D)
                    cmd.Parameters.AddWithValue("made", New DateTime(2024, 1, i))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' PostgreSQL's CREATE DATABASE has no IF NOT EXISTS, so the catalog is checked first.
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", cnx)
                cmd.Parameters.AddWithValue("name", "rdsadmin")
                If CLng(cmd.ExecuteScalar()) = 0 Then
                    ' CREATE DATABASE runs as a command of its own, outside any transaction block.
                    ' A session that creates the same database between the count and this
                    ' statement raises 42P04 or 23505, and both are ignored.
                    Try
                        Using create As New NpgsqlCommand("CREATE DATABASE rdsadmin", cnx)
                            create.ExecuteNonQuery()
                        End Using
                    Catch ex As PostgresException When ex.SqlState = "42P04" OrElse ex.SqlState = "23505"
                    End Try
                End If
            End Using
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns a new object on every call, so each test can change fields without affecting the
    ''' others.
    ''' </summary>
    Private Shared Function NewInfo() As DataLoadInfo
        Return New DataLoadInfo With {.DataConnectionType = "postgresql", .Server = TestSettings.Get("PG_HOST"), .Port = CUShort(TestSettings.Get("PG_PORT")),
            .AuthUser = TestSettings.Get("PG_USER"), .AuthPassword = TestSettings.Get("PG_PASSWORD"), .Database = TestSettings.Get("PG_DATABASE"),
            .UseSchemaTables = True, .ConnectionTimeout = 10, .CommandTimeout = 10, .Table = "pgtests.items",
            .Query = "SELECT id, name FROM pgtests.items ORDER BY id"}
    End Function

    Public Sub New()
        ' Forces the one-time setup before any test runs, and fails the test if the setup did not
        ' return True.
        Assert.True(Setup.Value)
    End Sub

    <Fact>
    Public Sub GetDatabasesListsFromPostgresAndLeavesOutRdsadmin()
        Dim info = NewInfo()
        ' The database named here does not exist, yet the PostgreSQL listing below still works,
        ' while the Redshift helper fails on it.
        info.Database = "pgtests_none"
        Assert.Contains("dornetor_test", PostgreSqlHelper.GetDatabases(info))
        Assert.Contains("rdsadmin", PostgreSqlHelper.GetDatabases(info))
        ' With the amazonrdspostgresql1 type, the same listing leaves out rdsadmin.
        info.DataConnectionType = "amazonrdspostgresql1"
        Assert.DoesNotContain("rdsadmin", PostgreSqlHelper.GetDatabases(info))
        Assert.Contains("postgres", PostgreSqlHelper.GetDatabases(info))
        ' Redshift opens the configured database, so a missing one fails.
        Assert.Equal("3D000", Assert.Throws(Of PostgresException)(Function() AmazonRedshiftHelper.GetDatabases(info)).SqlState)
    End Sub

    <Fact>
    Public Sub GetTablesGivesSchemaDotTable()
        Assert.Contains("pgtests.items", PostgreSqlHelper.GetTables(NewInfo()))
    End Sub

    <Fact>
    Public Sub GetTableColumnsGivesTypesAndKey()
        ' Each column is flattened into one "name internal source key" string, so a single
        ' comparison checks all four fields.
        Dim columns = PostgreSqlHelper.GetTableColumns(NewInfo()).Select(Function(c) $"{c.ColumnName} {c.InternalType} {c.SourceType} {c.IsPrimaryKey}")
        ' varchar(20) maps to text(20), numeric(10,2) to decimalstrict(10,2), timestamp to
        ' datetime, and only id is the key.
        Assert.Equal({"id int64 integer True", "name text(20) character varying (20) False", "price decimalstrict(10,2) numeric (10,2) False",
                      "made datetime timestamp without time zone False"}, columns)
    End Sub

    <Fact>
    Public Sub GetRowCountCountsRows()
        Assert.Equal(3L, PostgreSqlHelper.GetRowCount(NewInfo()))
    End Sub

    <Fact>
    Public Sub TestConnectionPassesAndAWrongPasswordFails()
        PostgreSqlHelper.TestConnection(NewInfo())
        Dim info = NewInfo()
        info.AuthPassword = "wrong"
        ' 28P01 is PostgreSQL's invalid-password state, and it reaches the caller unwrapped.
        Assert.Equal("28P01", Assert.Throws(Of PostgresException)(Sub() PostgreSqlHelper.TestConnection(info)).SqlState)
    End Sub

    <Fact>
    Public Sub GetDataTableLimitsRowsAndWritesTheLog()
        Dim log As New LogBuilder
        ' A limit of 2 on the three-row query keeps the first two names.
        Dim table = PostgreSqlHelper.GetDataTable(NewInfo(), 2, log)
        Assert.Equal({"item 1", "item 2"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
        ' (?s) lets .* cross line breaks, so this checks that the four log steps appear in this
        ' order.
        Assert.Matches("(?s)Execute request \(.*Get schema.*Convert to table\..*Fill data: 2 rows", log.ToString())
        ' The query is wrapped in a CTE named previewTable and LIMIT is added outside it, so any
        ' SELECT text can be limited unchanged.
        Assert.Equal("WITH previewTable as (SELECT 1) SELECT * FROM previewTable LIMIT 2", PostgreSqlHelper.LimitQueryRows("SELECT 1", 2))
    End Sub

    <Fact>
    Public Sub RedshiftHelperRunsTheFiveJobs()
        ' The same postgresql-typed settings are handed to the Redshift helper, which runs all
        ' five jobs against the same server.
        Dim info = NewInfo()
        Assert.Contains("dornetor_test", AmazonRedshiftHelper.GetDatabases(info))
        Assert.Contains("pgtests.items", AmazonRedshiftHelper.GetTables(info))
        Assert.Equal({"id", "name", "price", "made"}, AmazonRedshiftHelper.GetTableColumns(info).Select(Function(c) c.ColumnName))
        AmazonRedshiftHelper.TestConnection(info)
        Assert.Equal(1, AmazonRedshiftHelper.GetDataTable(info, 1, New LogBuilder).Rows.Count)
    End Sub

    <Fact>
    Public Sub MissingTableAndUnknownSslModeFail()
        Dim info = NewInfo()
        info.Table = "pgtests.missing"
        ' 42P01 is the undefined-table state, raised both by the row count and by the column
        ' listing.
        Assert.Equal("42P01", Assert.Throws(Of PostgresException)(Function() PostgreSqlHelper.GetRowCount(info)).SqlState)
        Assert.Equal("42P01", Assert.Throws(Of PostgresException)(Function() PostgreSqlHelper.GetTableColumns(info)).SqlState)
        info.UseSSL = True
        ' "Sometimes" names no SSL mode, so the helper throws ArgumentException.
        info.SSLMode = "Sometimes"
        Assert.Throws(Of ArgumentException)(Sub() PostgreSqlHelper.TestConnection(info))
    End Sub

    ''' <summary>
    ''' Every job through an SSH tunnel (password, key text, key text with passphrase) and with
    ''' SSL checked against the test CA. SSL uses the host name: with an IP address Npgsql 7 sends
    ''' no target host, so the name check, which the helper keeps, fails.
    ''' </summary>
    <Theory>
    <InlineData("password", Nothing)>
    <InlineData("publickey", "SSH_KEY")>
    <InlineData("publickey", "SSH_KEY_PASS")>
    <InlineData("ssl", Nothing)>
    Public Sub JobsRunThroughSshAndSsl(mode As String, keyFile As String)
        Dim info = NewInfo()
        ' The SSL case connects to localhost by name and checks the server certificate against the
        ' test CA text.
        If mode = "ssl" Then
            info.Server = "localhost"
            info.UseSSL = True
            info.SSLMode = "Require"
            info.SSLValidateServerCertificate = True
            info.SSLAuthorityCert = File.ReadAllText(TestSettings.Get("PG_CA"))
        Else
            ' Points the settings at the SSH server and sets the authentication mode. Key cases
            ' then add the key text, and the passphrase where the key has one.
            TestSettings.UseSsh(info, mode)
            If keyFile IsNot Nothing Then info.SSHPrivateKey = File.ReadAllText(TestSettings.Get(keyFile))
            If keyFile = "SSH_KEY_PASS" Then info.SSHPassphrase = TestSettings.Get("SSH_KEY_PASSPHRASE")
            ' ExecuteAction hands its callback the endpoint the connection will really use.
            ' Through a tunnel that port differs from the configured one.
            Assert.NotEqual(CInt(info.Port), CInt(PostgreSqlHelper.ExecuteAction(info, Function(server, port) port)))
        End If
        ' Every job must work over the same route, whichever way it was chosen.
        Assert.Contains("dornetor_test", PostgreSqlHelper.GetDatabases(info))
        Assert.Contains("pgtests.items", PostgreSqlHelper.GetTables(info))
        Assert.True(PostgreSqlHelper.GetTableColumns(info)(0).IsPrimaryKey)
        Assert.Equal(3L, PostgreSqlHelper.GetRowCount(info))
        PostgreSqlHelper.TestConnection(info)
        Assert.Equal(2, PostgreSqlHelper.GetDataTable(info, 2, New LogBuilder).Rows.Count)
    End Sub

    <Fact>
    Public Sub WrongSshPasswordFailsWithTheSshError()
        Dim info = NewInfo()
        TestSettings.UseSsh(info, "password")
        info.SSHPassword = "wrong"
        ' A refused SSH login surfaces as SSH.NET's own authentication exception, not as a
        ' database error.
        Assert.Throws(Of Renci.SshNet.Common.SshAuthenticationException)(Sub() PostgreSqlHelper.TestConnection(info))
    End Sub

    ''' <summary>
    ''' Another authority, and one that copies the test CA's issuer name and serial number with
    ''' another key.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AnotherAuthorityIsRefused(sameNameAndSerial As Boolean)
        Dim info = NewInfo()
        info.Server = "localhost"
        info.UseSSL = True
        info.SSLMode = "Require"
        info.SSLValidateServerCertificate = True
        info.SSLAuthorityCert = File.ReadAllText(TestSettings.Get("OTHER_CA"))
        If sameNameAndSerial Then
            ' The copy gets the test CA's subject, issuer, validity and serial number but is
            ' signed with a new 2048-bit key. Because of that key the server's chain cannot verify
            ' against it, so matching names alone are not enough.
            Dim ca = System.Security.Cryptography.X509Certificates.X509Certificate2.CreateFromPem(File.ReadAllText(TestSettings.Get("PG_CA")))
            Using key = System.Security.Cryptography.RSA.Create(2048)
                Dim request As New System.Security.Cryptography.X509Certificates.CertificateRequest(ca.SubjectName, key, System.Security.Cryptography.HashAlgorithmName.SHA256, System.Security.Cryptography.RSASignaturePadding.Pkcs1)
                Dim signer = System.Security.Cryptography.X509Certificates.X509SignatureGenerator.CreateForRSA(key, System.Security.Cryptography.RSASignaturePadding.Pkcs1)
                info.SSLAuthorityCert = request.Create(ca.IssuerName, signer, ca.NotBefore, ca.NotAfter, ca.SerialNumberBytes.ToArray()).ExportCertificatePem()
            End Using
        End If
        ' Npgsql pools by connection string, not by callback: other timeouts keep each case off
        ' the pooled connections that another authority opened.
        info.ConnectionTimeout = If(sameNameAndSerial, 8, 9)
        ' Npgsql wraps the refused TLS handshake, and its inner exception is the
        ' AuthenticationException.
        Dim ex = Assert.Throws(Of NpgsqlException)(Sub() PostgreSqlHelper.TestConnection(info))
        Assert.IsType(Of System.Security.Authentication.AuthenticationException)(ex.InnerException)
    End Sub

    ''' <summary>
    ''' The key goes through BouncyCastle's DotNetUtilities.ToRSA, which builds a Windows CSP key:
    ''' elsewhere it throws PlatformNotSupportedException. The key must read back as an RSA private
    ''' CRT key, so it is given in PKCS#8 form.
    ''' </summary>
    <Fact>
    Public Sub ClientCertificateIsWindowsOnly()
        Dim info = NewInfo()
        info.Server = "localhost"
        info.UseSSL = True
        info.SSLMode = "Require"
        info.SSLValidateServerCertificate = True
        info.SSLAuthorityCert = File.ReadAllText(TestSettings.Get("PG_CA"))
        info.SSLClientCert = File.ReadAllText(TestSettings.Get("CLIENT_CERT"))
        ' The PEM key is read with .NET's RSA and exported again as PKCS#8.
        Using rsa = System.Security.Cryptography.RSA.Create()
            rsa.ImportFromPem(File.ReadAllText(TestSettings.Get("CLIENT_KEY")))
            info.SSLClientKey = rsa.ExportPkcs8PrivateKeyPem()
        End Using
        ' On Windows the full client-certificate login must succeed; elsewhere it must fail with
        ' PlatformNotSupportedException.
        If OperatingSystem.IsWindows() Then
            PostgreSqlHelper.TestConnection(info)
        Else
            Assert.Throws(Of PlatformNotSupportedException)(Sub() PostgreSqlHelper.TestConnection(info))
        End If
    End Sub

    <Fact>
    Public Sub SettingsReachTheConnection()
        Dim info = NewInfo()
        info.CharSet = "ISO-8859-1"
        info.ConnectionTimeout = 7
        ' CharSet reaches Encoding and ConnectionTimeout reaches Timeout. With these two flags and
        ' UseSchemaTables on, the compatibility mode is Redshift.
        Dim builder As New NpgsqlConnectionStringBuilder(PostgreSqlHelper.GetConnection(info, "localhost", 5432, False, True).ConnectionString)
        Assert.Equal(("ISO-8859-1", 7, ServerCompatibilityMode.Redshift), (builder.Encoding, builder.Timeout, builder.ServerCompatibilityMode))
        ' With UseSchemaTables off, the same call gives NoTypeLoading instead.
        info.UseSchemaTables = False
        builder = New NpgsqlConnectionStringBuilder(PostgreSqlHelper.GetConnection(info, "localhost", 5432, False, True).ConnectionString)
        Assert.Equal(ServerCompatibilityMode.NoTypeLoading, builder.ServerCompatibilityMode)
        ' A 1-second CommandTimeout against a 5-second sleep shows that the timeout reaches the
        ' command: Npgsql throws with a TimeoutException inside.
        info.CommandTimeout = 1
        info.Query = "SELECT pg_sleep(5)"
        Assert.IsType(Of TimeoutException)(Assert.Throws(Of NpgsqlException)(Function() PostgreSqlHelper.GetDataTable(info, 1, Nothing)).InnerException)
    End Sub
End Class
