Imports Npgsql

''' <summary>
''' CassandraHelper through the stub Cassandra driver, whose cluster is the PostgreSQL database of
''' scripts/services.sh: the keyspace cass_ks is a schema there, made afresh before each test.
''' </summary>
Public Class CassandraHelperTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor reruns the whole script and
    ''' each test starts from the same eight rows whatever earlier tests did.
    ''' </summary>
    Public Sub New()
        ' Connects to PostgreSQL directly with Npgsql rather than through CassandraHelper, so
        ' seeding does not depend on the code under test.
        Using connection As New NpgsqlConnection($"Host={TestSettings.Get("PG_HOST")};Port={TestSettings.Get("PG_PORT")};Username={TestSettings.Get("PG_USER")};Password={TestSettings.Get("PG_PASSWORD")};Database={TestSettings.Get("PG_DATABASE")}")
            connection.Open()
            ' DROP ... CASCADE also removes the table, so the INSERT never meets ids from a
            ' previous run. Row i gets day = base date + (i - 1) days, at = 01:00 + (i - 1)
            ' minutes and name 'e' || i; for i = 5 that is base + 4 days, 01:04 and e5.
            Using command As New NpgsqlCommand("DROP SCHEMA IF EXISTS cass_ks CASCADE; CREATE SCHEMA cass_ks;
                CREATE TABLE cass_ks.events (id int PRIMARY KEY, day date, at time, name text);
                INSERT INTO cass_ks.events SELECT i, DATE '2024-01-01' + i - 1, TIME '01:00' + (i - 1) * INTERVAL '1 minute', 'e' || i FROM generate_series(1, 8) i", connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A Nothing password falls back to the configured one, so Info("wrong") changes only the
    ''' password. A port of 0 means the configured PG_PORT, so any nonzero port overrides it.
    ''' </summary>
    Private Shared Function Info(Optional password As String = Nothing, Optional port As UInt16 = 0) As DataLoadInfo
        Return New DataLoadInfo With {.DataConnectionType = "cassandra", .Server = TestSettings.Get("PG_HOST"),
            .Port = If(port = 0, CUShort(TestSettings.Get("PG_PORT")), port), .AuthUser = TestSettings.Get("PG_USER"),
            .AuthPassword = If(password, TestSettings.Get("PG_PASSWORD")), .Database = "cass_ks", .Table = "events", .CommandTimeout = 10}
    End Function

    <Fact>
    Public Sub ConnectionStringNamesTheKeyspaceUnlessListing()
        ' Reads the string back through the stub driver's builder, so the test checks parsed
        ' values rather than exact text.
        Dim withKeyspace As New Cassandra.CassandraConnectionStringBuilder(Info().GetConnectionString())
        Assert.Equal({TestSettings.Get("PG_HOST")}, withKeyspace.ContactPoints)
        Assert.Equal(CInt(TestSettings.Get("PG_PORT")), withKeyspace.Port)
        Assert.Equal("cass_ks", withKeyspace.DefaultKeyspace)
        ' The listing form, GetConnectionString(True), leaves the default keyspace unset.
        Assert.Null(New Cassandra.CassandraConnectionStringBuilder(Info().GetConnectionString(True)).DefaultKeyspace)
    End Sub

    <Fact>
    Public Sub GetDatabasesListsKeyspaces()
        Assert.Contains("cass_ks", CassandraHelper.GetDatabases(Info()))
    End Sub

    <Fact>
    Public Sub GetTablesListsTheKeyspaceTablesAndFailsWhenTheLoginIsRefused()
        Assert.Equal({"events"}, CassandraHelper.GetTables(Info()))
        ' xUnit's Assert.Throws needs the exact type, so a refused login must surface as
        ' AuthenticationException itself, not a subclass.
        Assert.Throws(Of Cassandra.AuthenticationException)(Function() CassandraHelper.GetTables(Info("wrong")))
    End Sub

    <Fact>
    Public Sub GetTableColumnsGivesTheColumnsAndTheKey()
        Dim columns = CassandraHelper.GetTableColumns(Info())
        Assert.Equal({"id", "day", "at", "name"}, columns.Select(Function(c) c.ColumnName))
        ' Columns come back in table order, and only id, the PRIMARY KEY of the seeded table, is
        ' flagged as key.
        Assert.Equal({True, False, False, False}, columns.Select(Function(c) c.IsPrimaryKey))
    End Sub

    <Fact>
    Public Sub TestConnectionFailsOnARefusedLoginOrAnUnreachableServer()
        CassandraHelper.TestConnection(Info())
        Assert.Throws(Of Cassandra.AuthenticationException)(Sub() CassandraHelper.TestConnection(Info("wrong")))
        ' Port 1 leaves the helper with no server to reach. The failure must be exactly
        ' DriverException, a different type from the refused-login case.
        Assert.Throws(Of Cassandra.DriverException)(Sub() CassandraHelper.TestConnection(Info(port:=1)))
    End Sub

    <Fact>
    Public Sub GetDataTableReadsUpToTheRowCountWithDatesAndTimes()
        Dim query = Info()
        query.Query = "SELECT day, at, name FROM events ORDER BY id"
        ' The row count of 5 stops reading after five of the eight ordered rows, so Rows(4) is id
        ' 5.
        Dim table = CassandraHelper.GetDataTable(query, 5, Nothing)
        Assert.Equal(5, table.Rows.Count)
        ' A date column comes back as a DateTimeOffset at midnight with zero offset, not as a
        ' Date.
        Assert.Equal(New DateTimeOffset(2024, 1, 5, 0, 0, 0, TimeSpan.Zero), table.Rows(4)("day"))
        ' A time column comes back as a TimeSpan: 01:00 plus 4 minutes for id 5.
        Assert.Equal(New TimeSpan(1, 4, 0), table.Rows(4)("at"))
        Assert.Equal("e5", CStr(table.Rows(4)("name")))
    End Sub

    <Fact>
    Public Sub GetDataTableKeepsTimesExact()
        Dim query = Info()
        query.Query = "SELECT TIME '01:33:35.999935' AS at"
        ' TimeSpan holds 100 ns ticks, so six fractional digits fit exactly. A value rounded to
        ' milliseconds on the way (…35.999935 becoming …36.000) would fail this equality.
        Assert.Equal(TimeSpan.Parse("01:33:35.999935"), CassandraHelper.GetDataTable(query, 1, Nothing).Rows(0)("at"))
    End Sub
End Class
