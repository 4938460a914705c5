Public Class DataLoadInfoTests
    <Fact>
    Public Sub SqlServerConnectionStringCarriesTheSettings()
        Dim info As New DataLoadInfo With {.DataConnectionType = "sqlserver", .Server = "127.0.0.1", .AuthUser = "u", .AuthPassword = "p", .Database = "d", .PacketSize = 8000}
        Dim builder As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(info.GetConnectionString(False))
        Assert.StartsWith("127.0.0.1", builder.DataSource)
        Assert.Equal("d", builder.InitialCatalog)
    End Sub
End Class
