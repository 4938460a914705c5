Imports System.IO
Imports System.Threading.Tasks
Imports Devart.Data.MySql
Imports Dornetor.Exceptions

''' <summary>
''' MySqlHelper against the MariaDB of scripts/services.sh, through the Devart stand-in. Everything
''' lives in the database my_tests.
''' </summary>
Public Class MySqlHelperTests
    Private Shared ReadOnly Ready As New Lazy(Of Boolean)(Function()
                                                              Run("CREATE DATABASE IF NOT EXISTS my_tests;
                                                                   DROP TABLE IF EXISTS my_tests.my_items, my_tests.`my``odd`, my_tests.my_unsigned;
                                                                   CREATE TABLE my_tests.my_items (id INT PRIMARY KEY, name VARCHAR(20));
                                                                   INSERT INTO my_tests.my_items VALUES (1, 'a'), (2, 'b'), (3, 'c');
                                                                   CREATE TABLE my_tests.`my``odd` (id INT);
                                                                   INSERT INTO my_tests.`my``odd` VALUES (1);
                                                                   CREATE TABLE my_tests.my_unsigned (id INT UNSIGNED PRIMARY KEY, big BIGINT UNSIGNED, flags BIT(8));
                                                                   INSERT INTO my_tests.my_unsigned VALUES (4294967295, 18446744073709551615, b'10000001');
                                                                   CREATE OR REPLACE VIEW my_tests.my_slow AS SELECT SLEEP(2) AS s;
                                                                   CREATE USER IF NOT EXISTS 'my_x509'@'%' REQUIRE SUBJECT '/CN=dornetor';
                                                                   GRANT SELECT ON my_tests.* TO 'my_x509'@'%';")
                                                              Return True
                                                          End Function)

    Private Shared Function Run(sql As String) As Object
        Using connection As New MySqlConnection(Info().GetConnectionString(True)),
              command As New MySqlCommand(sql, connection)
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Info(Optional table As String = "my_items", Optional query As String = Nothing) As DataLoadInfo
        Return New DataLoadInfo With {.DataConnectionType = "mysql", .Server = TestSettings.Get("MYSQL_HOST"), .Port = CUShort(TestSettings.Get("MYSQL_PORT")),
            .AuthUser = TestSettings.Get("MYSQL_USER"), .AuthPassword = TestSettings.Get("MYSQL_PASSWORD"), .Database = "my_tests",
            .Table = table, .Query = query, .CommandTimeout = 10, .ConnectionTimeout = 5}
    End Function

    Public Sub New()
        Assert.True(Ready.Value)
    End Sub

    <Fact>
    Public Sub ConnectionStringForMySqlAndAmazonRds()
        For Each type In {"mysql", "amazonrdsmysql1"}
            Dim info = MySqlHelperTests.Info()
            info.DataConnectionType = type
            info.ConnectionKeepAlive = 7
            Dim builder As New MySqlConnectionStringBuilder(info.GetConnectionString())
            Assert.Equal({TestSettings.Get("MYSQL_HOST"), "my_tests", "7", "YOUR_MYSQL_LICENSE_KEY"}, {builder.Host, builder.Database, CStr(builder.KeepAlive), builder.LicenseKey})
            Assert.Null(New MySqlConnectionStringBuilder(info.GetConnectionString(True)).Database)
            Using connection As New MySqlConnection(builder.ConnectionString)
                connection.Open()
                Assert.Equal("my_tests", connection.Database)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DatabasesTablesColumnsRowCountAndTest()
        Assert.Contains("my_tests", MySqlHelper.GetDatabases(Info()))
        ' Listing databases does not open the configured one, which need not exist.
        Dim missingDatabase = Info()
        missingDatabase.Database = "my_none"
        Assert.Contains("my_tests", MySqlHelper.GetDatabases(missingDatabase))
        Assert.Contains("my_items", MySqlHelper.GetTables(Info()))
        Dim columns = MySqlHelper.GetTableColumns(Info())
        Assert.Equal({"id", "name"}, columns.Select(Function(c) c.ColumnName))
        Assert.Equal({True, False}, columns.Select(Function(c) c.IsPrimaryKey))
        Assert.Equal(3L, MySqlHelper.GetRowCount(Info()))
        MySqlHelper.TestConnection(Info())
    End Sub

    <Fact>
    Public Sub RowCountOfATableNamedWithABacktick()
        Assert.Equal(1L, MySqlHelper.GetRowCount(Info("my`odd")))
    End Sub

    <Fact>
    Public Sub DataTableLoadsUnsignedAndBitColumns()
        Dim table = MySqlHelper.GetDataTable(Info(query:="SELECT id, big, flags FROM my_unsigned"), 1, Nothing)
        Assert.Equal(New Object() {4294967295L, 18446744073709551615D, 129L}, table.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub DataTablePagesSelectsAndReadsOtherStatementsPlainly()
        Dim log As New LogBuilder()
        Dim page = MySqlHelper.GetDataTable(Info(query:="SELECT id, name FROM my_items ORDER BY id DESC"), 2, log)
        Assert.Equal({3, 2}, page.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))))
        Assert.Contains("Execute request", log.ToString())
        Assert.Contains("Fill data:", log.ToString())
        Dim schema = MySqlHelper.GetDataTable(Info(query:="SELECT id, name FROM my_items"), 0, Nothing)
        Assert.Equal({2, 0}, {schema.Columns.Count, schema.Rows.Count})
        ' A SELECT with its own LIMIT cannot be paged: it falls back to the plain reader.
        Assert.Equal(2, MySqlHelper.GetDataTable(Info(query:="SELECT id FROM my_items LIMIT 3"), 2, Nothing).Rows.Count)
        Assert.Contains("my_items", MySqlHelper.GetDataTable(Info(query:="SHOW TABLES"), 10, Nothing).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub ReaderTimeoutAndErrorsComeOutAsDornetorExceptions()
        Dim slow = Info(query:="(SELECT SLEEP(3))")
        slow.CommandTimeout = 1
        Assert.Equal("Timeout expired waiting MySql reader.", Assert.Throws(Of DornetorException)(Function() MySqlHelper.GetDataTable(slow, 1, Nothing)).Message)
        Dim wrongPassword = Info()
        wrongPassword.AuthPassword = "wrong"
        Assert.StartsWith("Access denied for user", Assert.Throws(Of DornetorException)(Sub() MySqlHelper.TestConnection(wrongPassword)).Message)
        Dim missing = Assert.Throws(Of DornetorException)(Function() MySqlHelper.GetRowCount(Info("my<b>missing</b>")))
        Assert.Equal("Table 'my_tests.my<b>missing</b>' doesn't exist", missing.InnerException.Message)
        Assert.Equal("Table 'my_tests.mymissing' doesn't exist", missing.Message)
    End Sub

    ''' <summary>True when a temp file that GetTempFileName could have made holds the marker.</summary>
    Private Shared Function TempFileHolds(marker As String) As Boolean
        Return Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Any(Function(f)
                                                                          Try
                                                                              Return File.ReadAllText(f).Contains(marker)
                                                                          Catch ex As IOException
                                                                              Return False
                                                                          End Try
                                                                      End Function)
    End Function

    <Fact>
    Public Sub ThroughSshTunnelWithPasswordAndWithKeyText()
        Dim info = MySqlHelperTests.Info()
        TestSettings.UseSsh(info, "password")
        Assert.Equal(3L, MySqlHelper.GetRowCount(info))
        Dim marker = "my-ssh-" & Guid.NewGuid().ToString("N")
        info.SSHAuthenticationType = "publickey"
        info.SSHPassword = Nothing
        info.SSHPrivateKey = File.ReadAllText(TestSettings.Get("SSH_KEY")) & marker & vbLf
        Assert.Equal(3L, MySqlHelper.GetRowCount(info))
        Assert.False(TempFileHolds(marker))
    End Sub

    <Fact>
    Public Sub SslWithAuthorityAndClientCertificateFromTempFiles()
        Dim marker = "my-ssl-" & Guid.NewGuid().ToString("N")
        Dim info = MySqlHelperTests.Info(query:="SHOW SESSION STATUS LIKE 'Ssl_version'")
        info.AuthUser = "my_x509"
        info.AuthPassword = Nothing
        info.UseSSL = True
        info.SSLAuthorityCert = File.ReadAllText(TestSettings.Get("PG_CA")) & marker & vbLf
        info.SSLClientCert = File.ReadAllText(TestSettings.Get("CLIENT_CERT"))
        info.SSLClientKey = File.ReadAllText(TestSettings.Get("CLIENT_KEY"))
        Assert.StartsWith("TLS", CStr(MySqlHelper.GetDataTable(info, 1, Nothing).Rows(0)(1)))
        Assert.False(TempFileHolds(marker))
        ' The authority certificate is checked: another CA refuses the server.
        info.SSLAuthorityCert = File.ReadAllText(TestSettings.Get("OTHER_CA"))
        Assert.Throws(Of DornetorException)(Sub() MySqlHelper.TestConnection(info))
    End Sub

    <Fact>
    Public Sub ConnectionKilledDuringAQueryIsRetried()
        Dim killed As Long = 0
        Dim killer = Task.Run(Sub()
                                  Dim deadline = DateTime.UtcNow.AddSeconds(10)
                                  While killed = 0 AndAlso DateTime.UtcNow < deadline
                                      killed = CLng(If(Run("SELECT ID FROM information_schema.PROCESSLIST WHERE DB = 'my_tests' AND INFO LIKE 'SELECT COUNT(*) FROM `my_slow`%'"), 0L))
                                      Threading.Thread.Sleep(50)
                                  End While
                                  Run($"KILL {killed}")
                              End Sub)
        Assert.Equal(1L, MySqlHelper.GetRowCount(Info("my_slow")))
        killer.Wait()
        Assert.NotEqual(0L, killed)
    End Sub
End Class
