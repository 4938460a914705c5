''' <summary>
''' Checks how DataLoadInfo turns its settings into provider connection strings, mostly reading the
''' result back through SqlClient's, ODBC's or the generic connection string builder, so tests
''' compare parsed keys rather than exact text. It covers the SQL Server family (ports, SQL, Windows
''' and Active Directory logins, and the listing flag that drops the database), Dataverse, Access
''' files, ODBC with and without a DSN, and extra parameters appended to the string. Access strings
''' are compared as exact text against a real temporary file. GetImpersonator is checked by the
''' exception its logon raises for a user that does not exist.
''' </summary>
Public Class DataLoadInfoTests
    <Fact>
    Public Sub SqlServerConnectionStringCarriesTheSettings()
        Dim info As New DataLoadInfo With {.DataConnectionType = "sqlserver", .Server = "127.0.0.1", .AuthUser = "u", .AuthPassword = "p", .Database = "d", .PacketSize = 8000}
        Dim builder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(info.GetConnectionString(False))
        ' Only the start of DataSource is pinned.
        Assert.StartsWith("127.0.0.1", builder.DataSource)
        Assert.Equal("d", builder.InitialCatalog)
    End Sub

    <Fact>
    Public Sub DataverseUsesActiveDirectoryPasswordAndDropsTheDatabaseWhenListing()
        Dim info As New DataLoadInfo With {.DataConnectionType = "dataverse1", .Server = "org.example", .AuthUser = "u", .AuthPassword = "p", .Database = "d"}
        Dim builder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(info.GetConnectionString())
        Assert.Equal(Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryPassword, builder.Authentication)
        Assert.Equal("u", builder.UserID)
        Assert.Equal("d", builder.InitialCatalog)
        ' The listing form, GetConnectionString(True), empties the database so catalogs can be
        ' listed.
        Assert.Equal("", New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(info.GetConnectionString(True)).InitialCatalog)
    End Sub

    <Theory>
    <InlineData("sqlserver")>
    <InlineData("azuresynapse1")>
    <InlineData("amazonrdssqlserver1")>
    Public Sub SqlServerFamilyPortsLoginsAndListing(type As String)
        Dim build = Function(port As UInt16, isWindows As Boolean, mode As String, list As Boolean)
                        Dim info As New DataLoadInfo With {.DataConnectionType = type, .Server = "db", .PacketSize = 8000, .Port = port, .AuthIsWindows = isWindows, .AuthMode = mode, .AuthUser = "u", .AuthPassword = "p", .Database = "d"}
                        Return New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(info.GetConnectionString(list))
                    End Function
        Assert.Equal("db", build(0, False, Nothing, False).DataSource)
        Assert.Equal("db", build(1433, False, Nothing, False).DataSource)
        ' Ports 0 and 1433 both leave the server bare; any other port is appended after a comma,
        ' as in "db,1500".
        Assert.Equal("db,1500", build(1500, False, Nothing, False).DataSource)

        Dim sqlLogin = build(0, False, Nothing, False)
        Assert.Equal(("u", "p", False, "d"), (sqlLogin.UserID, sqlLogin.Password, sqlLogin.IntegratedSecurity, sqlLogin.InitialCatalog))
        Dim windows = build(0, True, Nothing, True)
        ' Windows login with listing: no user id, integrated security on and no database.
        Assert.Equal(("", True, ""), (windows.UserID, windows.IntegratedSecurity, windows.InitialCatalog))

        Dim adPassword = build(0, False, "activedirectorypassword", False)
        Assert.Equal(Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryPassword, adPassword.Authentication)
        Assert.Equal("u", adPassword.UserID)
        Dim adIntegrated = build(0, True, "activedirectoryintegrated", False)
        Assert.Equal(Microsoft.Data.SqlClient.SqlAuthenticationMethod.ActiveDirectoryIntegrated, adIntegrated.Authentication)
        ' Active Directory integrated mode is set through Authentication, and IntegratedSecurity
        ' stays off even with AuthIsWindows.
        Assert.False(adIntegrated.IntegratedSecurity)
    End Sub

    <Fact>
    Public Sub AccessNeedsAnExistingFileAndAddsAPasswordWhenGiven()
        ' GetTempFileName creates a real empty file, so the existence check passes; Finally
        ' deletes it.
        Dim file = IO.Path.GetTempFileName()
        Try
            Dim info As New DataLoadInfo With {.DataConnectionType = "access", .FilePath = file}
            Assert.Equal($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={file};", info.GetConnectionString())
            info.AuthPassword = "pw"
            Assert.Equal($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={file};Jet OLEDB:Database Password=pw;", info.GetConnectionString())
        Finally
            IO.File.Delete(file)
        End Try

        Dim unc = Assert.Throws(Of IO.FileNotFoundException)(Function() New DataLoadInfo With {.DataConnectionType = "access", .FilePath = "\\nohost\share\db.accdb"}.GetConnectionString())
        ' A missing UNC path reports this message and the path as FileName.
        Assert.Equal(("The file has not been found.", "\\nohost\share\db.accdb"), (unc.Message, unc.FileName))
        ' A fresh GUID folder makes sure the path does not exist.
        Dim missing = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "db.accdb")
        Dim local = Assert.Throws(Of IO.FileNotFoundException)(Function() New DataLoadInfo With {.DataConnectionType = "access", .FilePath = missing}.GetConnectionString())
        ' On non-Windows systems a missing local path gets the mapped-drive message instead.
        Assert.Equal(If(OperatingSystem.IsWindows(), "The file has not been found.", "Mapped drives are not accessible by this application. Prefer UNC format."), local.Message)
    End Sub

    <Fact>
    Public Sub OdbcBuildsOnADsnOrReturnsThePlainString()
        Dim info As New DataLoadInfo With {.DataConnectionType = "odbc", .OdbcUseDsn = True, .OdbcDsn = "mydsn", .OdbcConnectionString = "Timeout=5", .AuthUser = "u", .AuthPassword = "p", .Database = "d", .ConnectionStringParameters = "X=1"}
        Dim builder As New System.Data.Odbc.OdbcConnectionStringBuilder(info.GetConnectionString())
        ' In DSN mode the OdbcConnectionString entries are kept, and user and password become Uid
        ' and Pwd. ConnectionStringParameters are not added.
        Assert.Equal(("mydsn", "5", "u", "p", False), (builder.Dsn, builder("Timeout"), builder("Uid"), builder("Pwd"), builder.ContainsKey("X")))
        info.AuthUser = Nothing
        Assert.False(New System.Data.Odbc.OdbcConnectionStringBuilder(info.GetConnectionString()).ContainsKey("Uid"))
        info.OdbcUseDsn = False
        ' Without a DSN, the ODBC string is returned unchanged.
        Assert.Equal("Timeout=5", info.GetConnectionString())
    End Sub

    <Fact>
    Public Sub ParametersAreAppendedWithOneSeparator()
        For Each type In {"postgresql", "amazonrdspostgresql1", "amazonredshift"}
            Dim info As New DataLoadInfo With {.DataConnectionType = type, .Server = "db", .Database = "d"}
            ' For these types the server and database alone produce an empty string; the appended
            ' parameters make up the whole result.
            Assert.Equal("", info.GetConnectionString())
            info.ConnectionStringParameters = "Host=h;Port=5433"
            Dim parsed As New Common.DbConnectionStringBuilder With {.ConnectionString = info.GetConnectionString()}
            Assert.Equal(("h", "5433"), (parsed("Host"), parsed("Port")))
        Next

        Dim sql As New DataLoadInfo With {.DataConnectionType = "sqlserver", .Server = "db", .PacketSize = 8000, .AuthUser = "u", .AuthPassword = "p", .Database = "d", .ConnectionStringParameters = "Workstation ID=w"}
        Dim joined = sql.GetConnectionString()
        Assert.EndsWith(";Workstation ID=w", joined)
        Assert.DoesNotContain(";;", joined)
        sql.ConnectionStringParameters = ";Workstation ID=w"
        ' A leading semicolon in the parameters is not doubled, so both forms give the same
        ' string.
        Assert.Equal(joined, sql.GetConnectionString())
        Dim file = IO.Path.GetTempFileName()
        Try
            Dim access As New DataLoadInfo With {.DataConnectionType = "access", .FilePath = file, .ConnectionStringParameters = "Mode=Read"}
            Assert.EndsWith($"{file};Mode=Read", access.GetConnectionString())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ImpersonatorIsNothingUnlessAskedAndOtherwiseTheLogonRuns()
        ' Without Impersonate no impersonator is made and no logon runs.
        Assert.Null(New DataLoadInfo With {.DataConnectionType = "sqlserver"}.GetImpersonator())
        Dim info As New DataLoadInfo With {.DataConnectionType = "sqlserver", .Impersonate = True, .ImpersonateUser = "nobody", .ImpersonateDomain = "nowhere", .ImpersonatePassword = "x"}
        ' The exception depends on the platform: on Windows the logon fails for the unknown user
        ' with Win32Exception, and elsewhere the native library is missing. Either way the logon
        ' is attempted.
        If OperatingSystem.IsWindows() Then
            Assert.Throws(Of ComponentModel.Win32Exception)(Function() info.GetImpersonator())
        Else
            Assert.Throws(Of DllNotFoundException)(Function() info.GetImpersonator())
        End If
    End Sub
End Class
