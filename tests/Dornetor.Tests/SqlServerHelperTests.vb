Imports System.IO
Imports Dornetor.Exceptions
Imports Microsoft.Data.SqlClient
Imports Npgsql

''' <summary>
''' SqlServerHelper through the real SqlClient and the SQL Server stand-in of scripts/services.sh,
''' which hands everything on to PostgreSQL: schema ss_tests in PG_DATABASE, the database ss_db,
''' and the roles ss_user and "ss_user@SQLSERVER_HOST", all made here through the PG superuser.
''' </summary>
Public Class SqlServerHelperTests
    ''' <summary>
    ''' One password serves both ss_user and the user@server role.
    ''' </summary>
    Private Const Password = "ss-pass-1"
    ''' <summary>
    ''' Shared Lazy, so Setup runs once however many test instances are built.
    ''' </summary>
    Private Shared ReadOnly Ready As New Lazy(Of Boolean)(AddressOf Setup)

    ''' <summary>
    ''' Pooling is off, so each Pg call opens its own connection and nothing is kept between
    ''' statements.
    ''' </summary>
    Private Shared Function PgConnection(database As String) As NpgsqlConnection
        Return New NpgsqlConnection($"Host={TestSettings.Get("PG_HOST")};Port={TestSettings.Get("PG_PORT")};Username={TestSettings.Get("PG_USER")};Password={TestSettings.Get("PG_PASSWORD")};Database={database};Pooling=false")
    End Function

    Private Shared Function Pg(sql As String, ParamArray values() As Object) As Object
        Using connection = PgConnection(TestSettings.Get("PG_DATABASE")),
              command As New NpgsqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, values(i))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Setup() As Boolean
        ' The schema is rebuilt on each run so the three rows below are the only ones.
        Pg("DROP SCHEMA IF EXISTS ss_tests CASCADE; CREATE SCHEMA ss_tests;
            CREATE TABLE ss_tests.ss_items (id int PRIMARY KEY, name varchar(20), price numeric(10,2), made timestamp)")
        For i = 1 To 3
            ' Prices come out as 1.5, 3.0 and 4.5, and dates as 2024-01-01 to 2024-01-03.
            Pg("INSERT INTO ss_tests.ss_items VALUES (@p0, @p1, @p2, @p3)", i, "item " & i, i * 1.5D, New DateTime(2024, 1, i))
        Next
        Dim retryRole = "ss_user@" & TestSettings.Get("SQLSERVER_HOST")
        ' Each statement may already have taken effect on an earlier run or in a parallel session.
        ' 42710 (role exists), 42P04 (database exists) and 23505 are therefore ignored.
        For Each statement In {"CREATE ROLE ss_user", "CREATE DATABASE ss_db", CStr(Pg("SELECT format('CREATE ROLE %I', @p0)", retryRole))}
            Try
                Pg(statement)
            Catch ex As PostgresException When ex.SqlState = "42710" OrElse ex.SqlState = "42P04" OrElse ex.SqlState = "23505"
            End Try
        Next
        ' Only the user@server role may open ss_db: ss_user gets SQL Server's 4060 "The login failed.".
        Pg(CStr(Pg("SELECT format('ALTER ROLE ss_user LOGIN PASSWORD %L; ALTER ROLE %I LOGIN PASSWORD %L;
                    REVOKE CONNECT ON DATABASE ss_db FROM PUBLIC, ss_user; GRANT CONNECT ON DATABASE ss_db TO %I', @p0, @p1, @p0, @p1)", Password, retryRole)))
        Return True
    End Function

    ''' <summary>
    ''' Settings for SqlServerHelper that log in with the PostgreSQL superuser's credentials. The
    ''' optional query feeds GetDataTable.
    ''' </summary>
    Private Shared Function Info(Optional query As String = Nothing) As DataLoadInfo
        Return New DataLoadInfo With {.DataConnectionType = "sqlserver", .Server = TestSettings.Get("SQLSERVER_HOST"), .Port = CUShort(TestSettings.Get("SQLSERVER_PORT")),
            .AuthUser = TestSettings.Get("PG_USER"), .AuthPassword = TestSettings.Get("PG_PASSWORD"), .Database = TestSettings.Get("PG_DATABASE"),
            .Table = "ss_tests.ss_items", .Query = query, .CommandTimeout = 10, .ConnectionTimeout = 5, .PacketSize = 8000}
    End Function

    Public Sub New()
        Assert.True(Ready.Value)
    End Sub

    <Fact>
    Public Sub DatabasesTablesColumnsRowCountTestAndOpenConnection()
        ' TestConnection returns 1 on success.
        Assert.Equal(1, SqlServerHelper.TestConnection(Info()))
        Dim noCatalog = Info()
        ' A database that does not exist still allows the list of databases.
        noCatalog.Database = "ss_no_such_database"
        Assert.Contains(TestSettings.Get("PG_DATABASE"), SqlServerHelper.GetDatabases(noCatalog))
        Assert.Contains("ss_db", SqlServerHelper.GetDatabases(noCatalog))
        Assert.Contains("ss_tests.ss_items", SqlServerHelper.GetTables(Info()))
        Dim columns = SqlServerHelper.GetTableColumns(Info())
        Assert.Equal({"id", "name", "price", "made"}, columns.Select(Function(c) c.ColumnName))
        Assert.Equal({"int64", "text(20)", "decimalstrict(10,2)", "datetime"}, columns.Select(Function(c) c.InternalType))
        ' Source types come out in SQL Server terms: varchar as nvarchar(20), numeric as
        ' decimal(10,2), timestamp as datetime2(7).
        Assert.Equal({"int", "nvarchar(20)", "decimal(10,2)", "datetime2(7)"}, columns.Select(Function(c) c.SourceType))
        Assert.Equal({True, False, False, False}, columns.Select(Function(c) c.IsPrimaryKey))
        Assert.Equal(3L, SqlServerHelper.GetRowCount(Info()))
        ' The helper returns the connection already open on the configured database. The caller
        ' owns it and disposes of it here.
        Using connection = SqlServerHelper.GetOpenConnection(Info())
            Assert.Equal({"Open", TestSettings.Get("PG_DATABASE")}, {connection.State.ToString(), connection.Database})
        End Using
    End Sub

    <Fact>
    Public Sub GetTablesListsOnlyTheDatabaseOwnTablesAndViews()
        ' Resets ss_db's public schema to a single table and a single view, connecting to that
        ' database directly.
        Using connection = PgConnection("ss_db"),
              command As New NpgsqlCommand("DROP SCHEMA public CASCADE; CREATE SCHEMA public; CREATE TABLE ss_a (id int); CREATE VIEW ss_b AS SELECT 1 AS one", connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        Dim info = SqlServerHelperTests.Info()
        info.Database = "ss_db"
        ' Only ss_db's own two objects are listed, not ss_tests, which lives in the other
        ' database. The list is sorted before comparing.
        Assert.Equal({"public.ss_a", "public.ss_b"}, SqlServerHelper.GetTables(info).OrderBy(Function(name) name))
    End Sub

    <Fact>
    Public Sub DataTableWithZeroOneAndTwoOfThreeRowsAndTheLog()
        Dim query = "SELECT id, name, price, made FROM ss_tests.ss_items ORDER BY id"
        ' A limit of 0 gives the four columns and no rows.
        Dim schema = SqlServerHelper.GetDataTable(Info(query), 0, Nothing)
        Assert.Equal({4, 0}, {schema.Columns.Count, schema.Rows.Count})
        Assert.Equal({1}, SqlServerHelper.GetDataTable(Info(query), 1, Nothing).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))))
        Dim log As New LogBuilder()
        Dim two = SqlServerHelper.GetDataTable(Info(query), 2, log)
        Assert.Equal({1, 2}, two.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))))
        ' The second row traced: price 2 × 1.5 = 3.00 and date 2024-01-02.
        Assert.Equal({"item 2", "3.00", "2024-01-02"}, {CStr(two.Rows(1)("name")), CDec(two.Rows(1)("price")).ToString("0.00"), CDate(two.Rows(1)("made")).ToString("yyyy-MM-dd")})
        Assert.Contains("Execute query OK", log.ToString())
        Assert.Contains("Fill data: 2 rows", log.ToString())
    End Sub

    <Fact>
    Public Sub SqlErrorsComeOutAsDornetorExceptions()
        Dim missing = Info()
        missing.Table = "ss_tests.ss_missing"
        ' SQL errors come back as DornetorException, with the SqlException inside and the server's
        ' own text as the message.
        Dim ex = Assert.Throws(Of DornetorException)(Function() SqlServerHelper.GetRowCount(missing))
        Assert.IsType(Of SqlException)(ex.InnerException)
        Assert.Equal("relation ""ss_tests.ss_missing"" does not exist", ex.Message)
        ' A wrong password is "Login failed for user": no retry, the user stays as given.
        Dim wrongPassword = Info()
        wrongPassword.AuthPassword = "wrong"
        Assert.Equal($"Login failed for user '{wrongPassword.AuthUser}'.", Assert.Throws(Of DornetorException)(Function() SqlServerHelper.TestConnection(wrongPassword)).Message)
        ' A plain failed login leaves AuthUser unchanged.
        Assert.Equal(TestSettings.Get("PG_USER"), wrongPassword.AuthUser)
    End Sub

    <Fact>
    Public Sub RefusedLoginIsRetriedOnceAsUserAtServer()
        Dim info = SqlServerHelperTests.Info()
        ' Setup revoked ss_user's access to ss_db, so the first login fails. The retry as
        ' ss_user@server succeeds and writes that name back into AuthUser.
        info.AuthUser = "ss_user"
        info.AuthPassword = Password
        info.Database = "ss_db"
        Assert.Equal(1, SqlServerHelper.TestConnection(info))
        Assert.Equal("ss_user@" & info.Server, info.AuthUser)
        ' The retried user cannot open a missing database either: no third try.
        info.AuthUser = "ss_user"
        info.Database = "ss_missing"
        Dim ex = Assert.Throws(Of DornetorException)(Function() SqlServerHelper.TestConnection(info))
        Assert.StartsWith("Cannot open database ""ss_missing"" requested by the login. The login failed.", ex.Message)
        Assert.Equal("ss_user@" & info.Server, info.AuthUser)
    End Sub

    <Fact>
    Public Sub ThroughSshTunnelWithPasswordAndWithKeyText()
        Dim info = SqlServerHelperTests.Info()
        TestSettings.UseSsh(info, "password")
        info.Port = 1 ' the tunnel always goes to 1433
        ' Three rows back show the query went through the tunnel even though port 1 was
        ' configured.
        Assert.Equal(3L, SqlServerHelper.GetRowCount(info))
        ' The tunnel overload rewrites Server and Port to the local end of the tunnel.
        Assert.Equal("localhost", info.Server)
        ' Port now holds the local port of the tunnel.
        Assert.NotEqual(1US, info.Port)
        ' The same settings switch to key authentication, using the key text that needs a
        ' passphrase.
        info.SSHAuthenticationType = "publickey"
        info.SSHPassword = Nothing
        info.SSHPrivateKey = File.ReadAllText(TestSettings.Get("SSH_KEY_PASS"))
        info.SSHPassphrase = TestSettings.Get("SSH_KEY_PASSPHRASE")
        Assert.Contains("ss_tests.ss_items", SqlServerHelper.GetTables(info))
    End Sub

    <Fact>
    Public Sub SslExceptionOnlyForTheUntrustedCertificateWithEncrypt()
        Const untrusted = "The certificate chain was issued by an authority that is not trusted"
        ' The query raises a server error whose text is exactly the untrusted-certificate message,
        ' so HandleSSLException can be fed such an error.
        Dim info = SqlServerHelperTests.Info($"DO $$ BEGIN RAISE EXCEPTION '{untrusted}.'; END $$")
        Dim certificate = DirectCast(Assert.Throws(Of DornetorException)(Function() SqlServerHelper.GetDataTable(info, 1, Nothing)).InnerException, SqlException)
        ' With Encrypt off, the certificate error is let through without an exception.
        SqlServerHelper.HandleSSLException(certificate, info) ' Encrypt off: returns
        ' With Encrypt on, the stand-in refuses (it has no TLS): another message, so it returns.
        info.Encrypt = True
        ' With Encrypt on, the login fails with a different message, and that error is also let
        ' through.
        Dim other = DirectCast(Assert.Throws(Of DornetorException)(Function() SqlServerHelper.TestConnection(info)).InnerException, SqlException)
        SqlServerHelper.HandleSSLException(other, info)
        ' Only Encrypt on together with the certificate message throws code 10003. The original
        ' SqlException stays inside, and the settings are attached as JSON under DataLoadInfo.
        Dim ex = Assert.Throws(Of DornetorException)(Sub() SqlServerHelper.HandleSSLException(certificate, info))
        Assert.Equal({10003, "Missing SSL certificate on server."}, {CObj(ex.Code), ex.Message})
        Assert.Same(certificate, ex.InnerException)
        Assert.Contains("""Encrypt"":true", CStr(ex.Data("DataLoadInfo")))
    End Sub
End Class
