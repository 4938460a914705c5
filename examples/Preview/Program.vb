' Previews a PostgreSQL query: dotnet run -- host port user password database "query"
Module Program
    Sub Main(args As String())
        ' Six arguments are required in this order; fewer throw IndexOutOfRangeException, and
        ' CUShort throws when the port is not a number from 0 to 65535.
        Dim info As New DataLoadInfo With {.Server = args(0), .Port = CUShort(args(1)), .AuthUser = args(2), .AuthPassword = args(3),
                                           .Database = args(4), .Query = args(5), .UseSchemaTables = True, .ConnectionTimeout = 15}
        Dim log As New LogBuilder
        ' GetDataTable wraps the query with LIMIT 10 on the server, so at most ten rows are
        ' printed below.
        Dim table As DataTable = PostgreSqlHelper.GetDataTable(info, 10, log)

        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
        For Each column In DataLoadHelper.GetDataTableColumnInfo(table)
            Console.WriteLine($"{column.ColumnName}: {column.InternalType} ({column.SourceType})")
        Next
        Console.WriteLine(log.ToString())
    End Sub
End Module
