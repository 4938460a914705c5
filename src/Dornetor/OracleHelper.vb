' Runs metadata and data queries against Oracle through Devart's OracleConnection. Each public
' function builds its own connection with GetConnection, opens it, runs one command, and disposes
' both before returning. Every command takes its timeout from DataLoadInfo. Table-based functions
' split Table on dots and quote each part before putting it in the SQL text. GetDataTable runs the
' stored Query as given and uses paged execution to cap the rows fetched, and DataLoadHelper reads
' rows and schema.
Imports Devart.Data.Oracle
Imports System.Data
Imports Devart.Common
Imports Dornetor.SSH
Imports Dornetor.SSH.Enums

Public Module OracleHelper
    Public Function GetServices(pDataLoadInfo As DataLoadInfo) As List(Of String)
        ' Passing True as pListDatabases selects the listing variant of the connection string;
        ' this is the only call in the module that does so.
        Using connection As OracleConnection = OracleHelper.GetConnection(pDataLoadInfo, True)
            Dim command As New OracleCommand("SELECT NAME FROM DBA_SERVICES", connection)
            command.CommandTimeout = pDataLoadInfo.CommandTimeout

            Using command
                connection.Open()

                Using reader As OracleDataReader = command.ExecuteReader()
                    Dim outputResult As New List(Of String)
                    While reader.Read
                        outputResult.Add(reader.GetString(0))
                    End While
                    Return outputResult
                End Using
            End Using
        End Using
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Using connection As OracleConnection = OracleHelper.GetConnection(pDataLoadInfo)
            ' The UNION merges tables with views and drops duplicate owner/name pairs. The filter
            ' keeps only objects owned by the session's current user, so the OWNER part of every
            ' result is that user.
            Dim command As New OracleCommand("SELECT * FROM (SELECT OWNER,table_name FROM all_tables UNION SELECT OWNER,view_name FROM all_views) WHERE OWNER = (SELECT sys_context('USERENV', 'CURRENT_USER') FROM dual)", connection)
            command.CommandTimeout = pDataLoadInfo.CommandTimeout

            Using command
                connection.Open()
                Using reader As OracleDataReader = command.ExecuteReader()
                    Dim outputResult As New List(Of String)
                    While reader.Read
                        ' Each entry has the form OWNER.NAME, for example HR.EMPLOYEES, which is
                        ' the dotted form the other functions split on.
                        outputResult.Add($"{reader.GetString(0)}.{reader.GetString(1)}")
                    End While
                    Return outputResult
                End Using
            End Using
        End Using
    End Function

    Public Function GetTableColumns(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        ' A Table of HR.EMP becomes the parts HR and EMP, each quoted on its own and joined again
        ' with a dot. A dot inside a name is therefore always taken as a separator.
        Dim splitTable() As String = dataLoadInfo.Table.Split("."c)
        Dim quotedTableNames As String = String.Join(".", splitTable.Select(Function(part) StringUtils.DoubleQuote(part)))
        Using connection As OracleConnection = OracleHelper.GetConnection(dataLoadInfo)
            Dim command As New OracleCommand($"SELECT * FROM {quotedTableNames}", connection)
            command.CommandTimeout = dataLoadInfo.CommandTimeout

            Using command
                connection.Open()
                Dim dt As DataTable = DataLoadHelper.GetDataTableFromCommand(command, 0, Nothing, False, False, True, False, "oracle", True, True)
                Return DataLoadHelper.GetDataTableColumnInfo(dt)
            End Using
        End Using
    End Function

    Public Function GetRowCount(dataLoadInfo As DataLoadInfo) As Long
        Dim quotedTableNames As String = String.Join(".", dataLoadInfo.Table.Split("."c).Select(Function(part) StringUtils.DoubleQuote(part)))
        Using connection As OracleConnection = OracleHelper.GetConnection(dataLoadInfo)
            Dim command As New OracleCommand($"SELECT COUNT(*) FROM {quotedTableNames}", connection)
            command.CommandTimeout = dataLoadInfo.CommandTimeout

            Using command
                connection.Open()
                ' COUNT(*) always returns exactly one row, and CLng converts that boxed value to
                ' Long.
                Return CLng(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Success only means Open did not throw. Any connection error reaches the caller, and the
    ''' connection is still disposed.
    ''' </summary>
    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Using connection As OracleConnection = OracleHelper.GetConnection(pDataLoadInfo)
            connection.Open()
        End Using
    End Sub

    Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, outputLog As LogBuilder) As DataTable
        Using connection As OracleConnection = OracleHelper.GetConnection(pDataLoadInfo)
            Dim command As New OracleCommand(pDataLoadInfo.Query, connection)
            command.CommandTimeout = pDataLoadInfo.CommandTimeout

            Using command
                connection.Open()
                outputLog?.NewLine("Execute request", Enums.FormattingOptions.None, True, False, True)

                Dim reader As IDataReader = Nothing
                Try
                    ' Only text that starts with SELECT after trimming, in any letter case, tries
                    ' paged execution. A query starting with WITH, or anything else, goes straight
                    ' to ExecuteReader below.
                    If command.CommandText.Trim.StartsWith("SELECT", StringComparison.InvariantCultureIgnoreCase) Then
                        Try
                            ' The arguments are behavior, start record 0 and a maximum record
                            ' count. With pRowCount 0 this asks for SchemaOnly with a maximum of
                            ' 1; with pRowCount 100 it asks for the first 100 rows with Default
                            ' behavior.
                            reader = command.ExecutePageReader(If(pRowCount = 0, CommandBehavior.SchemaOnly, CommandBehavior.Default), 0, Math.Max(1, pRowCount))
                        Catch ex As InvalidOperationException
                            ' Only this exact message, which refuses paging for a non-select
                            ' statement, is swallowed. The reader then stays Nothing and the plain
                            ' reader is used instead.
                            If ex.Message <> "Paging execute allowed only for select statements." Then
                                Throw
                            End If
                        End Try
                    End If

                    If reader Is Nothing Then
                        reader = command.ExecuteReader()
                    End If

                    outputLog?.WriteElapsedTime(True, True, Enums.FormattingOptions.None)
                    Return DataLoadHelper.GetDataTableFromReader(reader, pRowCount, outputLog, True, True, True, "oracle", True)
                Finally
                    If reader IsNot Nothing Then
                        reader.Dispose()
                    End If
                End Try
            End Using
        End Using
    End Function

    Private Sub ConnectionLostEvent(ByVal sender As Object, ByVal e As ConnectionLostEventArgs)
        ' A retry is requested only for a runtime error while a command executes and while
        ' AttemptNumber is below 10; every other case throws.
        e.RetryMode = If(e.Cause = ConnectionLostCause.RuntimeError AndAlso e.Context = ConnectionLostContext.Execute AndAlso e.AttemptNumber < 10, RetryMode.RetryAll, RetryMode.ThrowException)
    End Sub

    ''' <summary>
    ''' Returns an unopened connection, which callers open and dispose. Unicode and TrimFixedChar
    ''' are copied from DataLoadInfo onto it.
    ''' </summary>
    Public Function GetConnection(pDataLoadInfo As DataLoadInfo, Optional pListDatabases As Boolean = False) As OracleConnection
        Return New OracleConnection(pDataLoadInfo.GetConnectionString(pListDatabases)) With {
            .Unicode = pDataLoadInfo.Unicode,
            .TrimFixedChar = pDataLoadInfo.TrimFixedChar
        }
    End Function
End Module
