''' <summary>
''' Each method forwards its call to the PostgreSqlHelper method of the same name, passing the
''' DataLoadInfo and other arguments through unchanged and adding True as the last argument. The
''' module keeps no state and adds no logic, so all connection, query and error behaviour comes from
''' PostgreSqlHelper.
''' </summary>
Public Module AmazonRedshiftHelper

    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Return PostgreSqlHelper.GetDatabases(pDataLoadInfo, True)
    End Function

    Public Function GetTables(ByVal pDataLoadInfo As DataLoadInfo) As List(Of String)
        Return PostgreSqlHelper.GetTables(pDataLoadInfo, True)
    End Function

    Public Function GetTableColumns(ByVal pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Return PostgreSqlHelper.GetTableColumns(pDataLoadInfo, True)
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        PostgreSqlHelper.TestConnection(pDataLoadInfo, True)
    End Sub

    Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, outputLog As LogBuilder) As DataTable
        Return PostgreSqlHelper.GetDataTable(pDataLoadInfo, pRowCount, outputLog, True)
    End Function

End Module
