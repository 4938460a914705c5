Imports Devart.Data.Oracle
Imports Npgsql

''' <summary>
''' Makes the Oracle user ORA_TESTER (a PostgreSQL login role that owns the schema "ORA_TESTER" with a
''' table and a view) through the PostgreSQL superuser. The Devart.Data.Oracle stand-in serves it.
''' </summary>
Public Class OracleTesterFixture
    ''' <summary>
    ''' A fresh password for each fixture instance. xUnit builds the fixture once for the class, so
    ''' every test in it logs in with the same value through Info.
    ''' </summary>
    Public ReadOnly Password As String = "Ora" & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' Connects as the PostgreSQL superuser from the settings with pooling off, so the session
    ''' setting ora.password ends with this connection and is not kept on a pooled one.
    ''' </summary>
    Public Sub New()
        Dim builder As New NpgsqlConnectionStringBuilder With {.Host = TestSettings.Get("PG_HOST"), .Port = CInt(TestSettings.Get("PG_PORT")),
            .Username = TestSettings.Get("PG_USER"), .Password = TestSettings.Get("PG_PASSWORD"), .Database = TestSettings.Get("PG_DATABASE"),
            .SslMode = SslMode.Disable, .Pooling = False}
        Using connection As New NpgsqlConnection(builder.ConnectionString)
            connection.Open()
            ' The password is bound as a parameter and copied into the session setting
            ' ora.password, because ALTER ROLE cannot take a bind parameter; format with %L then
            ' writes it as a quoted literal. The schema is dropped and rebuilt, and SET ROLE makes
            ' ORA_TESTER own the table and view, so each run starts from the same three rows.
            Using command As New NpgsqlCommand("DO $$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'ORA_TESTER') THEN CREATE ROLE ""ORA_TESTER"" LOGIN; END IF; END$$;
                SELECT set_config('ora.password', @password, false);
                DO $$BEGIN EXECUTE format('ALTER ROLE ""ORA_TESTER"" PASSWORD %L', current_setting('ora.password')); END$$;
                GRANT pg_monitor TO ""ORA_TESTER"";
                DROP SCHEMA IF EXISTS ""ORA_TESTER"" CASCADE;
                CREATE SCHEMA ""ORA_TESTER"" AUTHORIZATION ""ORA_TESTER"";
                SET ROLE ""ORA_TESTER"";
                CREATE TABLE ""ORA_TESTER"".""ORA_ITEMS"" (""ID"" integer PRIMARY KEY, ""PRICE"" numeric(10,2), ""NAME"" varchar(20), ""CODE"" char(4), ""MADE"" date);
                INSERT INTO ""ORA_TESTER"".""ORA_ITEMS"" VALUES (1, 2.50, 'one', 'AB', '2024-01-31'), (2, 10, 'two', 'CD', NULL), (3, NULL, 'three', NULL, NULL);
                CREATE VIEW ""ORA_TESTER"".""ORA_ITEM_NAMES"" AS SELECT ""ID"", ""NAME"" FROM ""ORA_TESTER"".""ORA_ITEMS"";
                RESET ROLE;", connection)
                command.Parameters.AddWithValue("password", Password)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Settings for the Oracle helpers, aimed at the PostgreSQL host and port with the test
    ''' database as the service name. Passing a password replaces the fixture's own, as the
    ''' wrong-login test does with "wrong"; Nothing keeps the fixture's password.
    ''' </summary>
    Public Function Info(Optional password As String = Nothing) As DataLoadInfo
        Return New DataLoadInfo With {.DataConnectionType = "oracle", .Server = TestSettings.Get("PG_HOST"), .Port = CUShort(TestSettings.Get("PG_PORT")),
            .AuthUser = "ORA_TESTER", .AuthPassword = If(password, Me.Password), .OracleService = TestSettings.Get("PG_DATABASE"),
            .OracleUseServiceName = True, .ConnectionTimeout = 5, .CommandTimeout = 10}
    End Function
End Class

Public Class OracleHelperTests
    Implements IClassFixture(Of OracleTesterFixture)

    Private ReadOnly _db As OracleTesterFixture

    Public Sub New(db As OracleTesterFixture)
        _db = db
    End Sub

    <Fact>
    Public Sub ConnectionStringTakesServiceOrSidAndConnectMode()
        ' Both connection types must give the same connection string.
        For Each type In {"oracle", "amazonrdsoracle1"}
            Dim info As New DataLoadInfo With {.DataConnectionType = type, .Server = "db", .Port = 1521, .AuthUser = "u", .AuthPassword = "p",
                .OracleService = "ORCL", .OracleUseServiceName = True, .ConnectionPooling = True}
            ' The generated string is parsed back with Devart's builder so each field can be
            ' compared on its own.
            Dim byName As New OracleConnectionStringBuilder(info.GetConnectionString())
            ' With OracleUseServiceName on, OracleService becomes the service name, no SID is set,
            ' and an unset OracleConnectAs gives the default connect mode.
            Assert.Equal(("ORCL", Nothing, OracleConnectMode.Default), (byName.ServiceName, byName.Sid, byName.ConnectMode))
            ' Server, port and credentials pass through unchanged, Direct is on, ConnectionPooling
            ' becomes Pooling, and the builder also carries the license key the helper sets.
            Assert.Equal(("db", 1521, "u", "p", True, True, "YOUR_ORACLE_LICENSE_KEY"), (byName.Server, byName.Port, byName.UserId, byName.Password, byName.Direct, byName.Pooling, byName.LicenseKey))
            ' Turning the service-name flag off moves the same ORCL value into the SID instead.
            info.OracleUseServiceName = False
            info.OracleConnectAs = "SYSDBA"
            Dim bySid As New OracleConnectionStringBuilder(info.GetConnectionString())
            Assert.Equal((Nothing, "ORCL", OracleConnectMode.SysDba), (bySid.ServiceName, bySid.Sid, bySid.ConnectMode))
            info.OracleConnectAs = "SYSOPER"
            ' Passing True leaves out both the service name and the SID, while the connect mode
            ' still follows OracleConnectAs.
            Dim listing As New OracleConnectionStringBuilder(info.GetConnectionString(True))
            Assert.Equal((Nothing, Nothing, OracleConnectMode.SysOper), (listing.ServiceName, listing.Sid, listing.ConnectMode))
            ' OracleConnectAs is matched case-sensitively: lowercase sysdba falls back to the
            ' default mode.
            info.OracleConnectAs = "sysdba"
            Assert.Equal(OracleConnectMode.Default, New OracleConnectionStringBuilder(info.GetConnectionString()).ConnectMode)
        Next
    End Sub

    <Fact>
    Public Sub GetServicesListsTheDatabases()
        Dim services = OracleHelper.GetServices(_db.Info())
        ' The server's database names come back as the list of services.
        Assert.Contains(TestSettings.Get("PG_DATABASE"), services)
        Assert.Contains("postgres", services)
    End Sub

    <Fact>
    Public Sub GetTablesListsTheUsersTablesAndViews()
        Dim tables = OracleHelper.GetTables(_db.Info())
        ' The list is sorted here, so only its content counts. The view is listed along with the
        ' table, and each name is qualified with its owner.
        Assert.Equal({"ORA_TESTER.ORA_ITEMS", "ORA_TESTER.ORA_ITEM_NAMES"}, tables.OrderBy(Function(t) t, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub GetTableColumnsGivesNamesAndTypes()
        Dim info = _db.Info()
        info.Table = "ORA_TESTER.ORA_ITEMS"
        Dim columns = OracleHelper.GetTableColumns(info)
        Assert.Equal({"ID", "PRICE", "NAME", "CODE", "MADE"}, columns.Select(Function(c) c.ColumnName))
        ' Source types come out in Oracle terms. For example, integer reads as NUMBER (10,0) and
        ' maps to int64, and varchar(20) reads as VARCHAR2 (20); both character types map to
        ' textsimple.
        Assert.Equal({"NUMBER (10,0)", "NUMBER (10,2)", "VARCHAR2 (20)", "CHAR (4)", "DATE"}, columns.Select(Function(c) c.SourceType))
        Assert.Equal({"int64", "decimalstrict(10,2)", "textsimple(20)", "textsimple(4)", "datetime"}, columns.Select(Function(c) c.InternalType))
        Assert.True(columns(0).IsPrimaryKey)
    End Sub

    <Fact>
    Public Sub GetRowCountAndTestConnection()
        Dim info = _db.Info()
        info.Table = "ORA_TESTER.ORA_ITEMS"
        ' The fixture inserts exactly three rows.
        Assert.Equal(3L, OracleHelper.GetRowCount(info))
        ' TestConnection passes simply by not throwing.
        OracleHelper.TestConnection(info)
    End Sub

    <Fact>
    Public Sub GetDataTablePagesSelectsAndReadsOtherQueries()
        Dim info = _db.Info()
        info.TrimFixedChar = True
        ' The table name is unqualified and is still found, through the schema named after the
        ' login user.
        info.Query = "SELECT * FROM ""ORA_ITEMS"" ORDER BY ""ID"""
        Dim log As New LogBuilder()
        ' A limit of 2 on the three ordered rows keeps only IDs 1 and 2, and the log receives the
        ' execution steps.
        Dim page = OracleHelper.GetDataTable(info, 2, log)
        Assert.Equal({1, 2}, page.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        ' CODE is char(4), so 'AB' is stored as 'AB  '; with TrimFixedChar on, the padding is
        ' removed.
        Assert.Equal("AB", CStr(page.Rows(0)("CODE")))
        Assert.Contains("Execute request", log.ToString())

        ' A limit of 0 returns the five columns with no rows, and the log may be Nothing.
        Dim schemaOnly = OracleHelper.GetDataTable(info, 0, Nothing)
        Assert.Equal((5, 0), (schemaOnly.Columns.Count, schemaOnly.Rows.Count))

        info.TrimFixedChar = False
        ' A WITH query is read as well. Its two rows fit under the limit of 5, and with trimming
        ' off the char padding stays.
        info.Query = "WITH t AS (SELECT ""CODE"" FROM ""ORA_TESTER"".""ORA_ITEMS"" WHERE ""ID"" < 3 ORDER BY ""ID"") SELECT * FROM t"
        Dim withQuery = OracleHelper.GetDataTable(info, 5, Nothing)
        Assert.Equal({"AB  ", "CD  "}, withQuery.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CODE"))))
    End Sub

    <Fact>
    Public Sub WrongPasswordAndMissingTableFail()
        ' Any DbException subtype is accepted. The message only has to mention the password.
        Dim login = Assert.ThrowsAny(Of System.Data.Common.DbException)(Sub() OracleHelper.TestConnection(_db.Info("wrong")))
        Assert.Contains("password", login.Message)
        Dim info = _db.Info()
        info.Table = "ORA_TESTER.NO_SUCH_TABLE"
        ' The error for an unknown table must name that table.
        Dim missing = Assert.ThrowsAny(Of System.Data.Common.DbException)(Function() OracleHelper.GetRowCount(info))
        Assert.Contains("NO_SUCH_TABLE", missing.Message)
    End Sub
End Class
