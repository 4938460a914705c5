' GetTables, GetDatabases and TestConnection all run through ExecuteScript. ExecuteScript puts a
' batch-size line and an optional database switch in front of the script, builds the mongo.exe
' command line with BuildArguments, and reads stdout and stderr asynchronously while the calling
' thread waits against a deadline that can be pushed back. WriteRows follows the same pattern for
' mongoimport.exe: it uses BuildMongoUri and MongoImportArrayCommand and parses summary lines from
' stderr into a MongoImportResult. The only shared state is local to each call: flags and buffers
' written by the event handlers and read by the waiting thread. On any failure, context and a
' password-masked command line from ProtectArguments are attached to the exception before it is
' rethrown.
Imports Dornetor.Exceptions
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Runs mongo.exe and mongoimport.exe as child processes and turns their console output into
''' results or DornetorException errors.
''' </summary>
Public Module MongoDBShellHelper

#Region "Properties & Variables"

    ''' <summary>
    ''' WriteRows fills this from mongoimport stderr lines while holding a lock on the object. The
    ''' two counts keep the value from the last summary line seen and stay 0 if no such line
    ''' appears.
    ''' </summary>
    Public Class MongoImportResult
        Public Logs As String
        Public HasFailed As Boolean
        Public FailedReason As String
        Public ImportedDocuments As Integer
        Public FailedDocuments As Integer
    End Class
#End Region

#Region " Shell commands "

    ''' <summary>
    ''' The whole stdout of db.getCollectionNames() must be a single JSON array of strings. The
    ''' collected lines are joined with line breaks, which JSON treats as whitespace. Any extra
    ''' non-JSON line makes Deserialize throw.
    ''' </summary>
    Public Function GetTables(ByVal pDataLoadInfo As DataLoadInfo, Optional pRootPath As String = Nothing) As List(Of String)
        Dim serializedResult As String = ExecuteScript("db.getCollectionNames()", pDataLoadInfo, pRootPath, Nothing, Nothing)
        Using sr As IO.MemoryStream = New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(serializedResult))
            sr.Position = 0
            Using textReader As IO.StreamReader = New IO.StreamReader(sr)
                ' CloseInput False leaves the StreamReader open for the JSON reader; the enclosing
                ' Using blocks dispose the StreamReader and then the MemoryStream.
                Using reader = New Newtonsoft.Json.JsonTextReader(textReader) With {.CloseInput = False}
                    Return JsonSerializer.CreateDefault.Deserialize(Of List(Of String))(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs getDBNames and parses the result the same way GetTables does, so it has the same
    ''' requirement that the whole output is one JSON string array.
    ''' </summary>
    Public Function GetDatabases(dataLoadInfo As DataLoadInfo, Optional rootPath As String = Nothing) As List(Of String)
        Dim serializedResult As String = ExecuteScript("db.getMongo().getDBNames()", dataLoadInfo, rootPath, Nothing, Nothing)
        Using sr As IO.MemoryStream = New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(serializedResult))
            sr.Position = 0
            Using textReader As IO.StreamReader = New IO.StreamReader(sr)
                Using reader = New Newtonsoft.Json.JsonTextReader(textReader) With {.CloseInput = False}
                    Return JsonSerializer.CreateDefault.Deserialize(Of List(Of String))(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The trivial script "1" only proves that the shell started, connected and authenticated. Any
    ''' failure surfaces as an Error: line, stderr text, a timeout or a non-zero exit, and
    ''' ExecuteScript turns each of these into a DornetorException. The printed value is discarded.
    ''' </summary>
    Public Sub TestConnection(ByVal pDataLoadInfo As DataLoadInfo, Optional pRootPath As String = Nothing)
        ExecuteScript("1", pDataLoadInfo, pRootPath, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Without pOutputHandler, stdout lines are collected and returned. With one, each line goes to
    ''' the handler, the returned string is empty, and a False result stops the shell. Timeouts,
    ''' "Error:" lines and a non-zero exit code throw DornetorException.
    ''' </summary>
    Public Function ExecuteScript(ByVal pScript As String, ByVal pDataLoadInfo As DataLoadInfo, Optional pRootPath As String = Nothing,
                                  Optional pOutputHandler As Func(Of String, Boolean) = Nothing, Optional processAction As Action(Of Process) = Nothing) As String

        ' Holds processed stdout lines only when no pOutputHandler is given. It is locked because
        ' the output event runs on another thread while the calling thread reads the buffer at the
        ' end.
        Dim sbOutput As Text.StringBuilder = New Text.StringBuilder
        ' Set when the output handler returns False or parsing throws. It stops the waiting loop,
        ' and every output line after it is dropped. It is set again once the process has ended so
        ' that late events are ignored.
        Dim endOnError As Boolean = False
        Dim result As String

        Dim commandLine As String = Nothing
        Dim sbError As Text.StringBuilder = New Text.StringBuilder
        Dim isError As Boolean = False
        Dim exitCode As Integer = 0
        Dim parseException As Exception = Nothing
        ' The deadline starts at ConnectionTimeout seconds from now. Each line that the handler
        ' accepts moves it to CommandTimeout seconds after that line. Without a handler it never
        ' moves. For example, with ConnectionTimeout 15 the whole script must finish within 15
        ' seconds.
        Dim readOutputExpireDate As DateTimeOffset = DateTimeOffset.Now.AddSeconds(pDataLoadInfo.ConnectionTimeout)
        Dim isTimeout As Boolean = False
        ' If pRootPath is Nothing, the concatenation yields "DataLoad\MongoShell\", and mongo.exe
        ' is then resolved relative to the working directory because the fallback below is
        ' skipped.
        Dim directoryPath As String = pRootPath + "DataLoad\MongoShell\"
        ' The If() picks MaxRows when it has a value, otherwise Long.MaxValue. For example,
        ' MaxRows 500 gives "DBQuery.shellBatchSize = 500;". When a cursor has more documents than
        ' that, the shell prints its paging prompt, and the output handler answers it with exit,
        ' so MaxRows caps the printed documents.
        Dim argument As String = "DBQuery.shellBatchSize = " & (If(pDataLoadInfo.MaxRows, Long.MaxValue)) & ";" & Environment.NewLine
        ' When Database is Nothing no switch line is added, and the script runs against the
        ' shell's default database.
        If pDataLoadInfo.Database IsNot Nothing Then argument += "db = db.getSiblingDB(" & MongoShellConnectionHelper.DoubleQuotedString(pDataLoadInfo.Database) & ");" & Environment.NewLine

        argument += pScript
        Try
            exitCode = 0
            isError = False
            ' If the DataLoad\MongoShell subfolder is missing, mongo.exe is expected directly in
            ' the root folder.
            If pRootPath IsNot Nothing AndAlso Not IO.Directory.Exists(directoryPath) Then
                directoryPath = pRootPath
            End If
            Using argumentBuilder As New MongoShellConnectionHelper.MongoShellArgumentBuilder()
                ' The full command line, password included. It is kept so the catch block can
                ' attach a masked copy.
                commandLine = BuildArguments(argumentBuilder, pDataLoadInfo, argument)
                ' Stdin is redirected so that "exit" can be written to end the shell instead of
                ' killing it. Both output streams are decoded as UTF8, matching the UTF8 bytes
                ' GetTables later parses.
                Using shellProcess = New Process With {.StartInfo = New ProcessStartInfo With {
                     .FileName = directoryPath + "mongo.exe",
                     .CreateNoWindow = True,
                     .StandardOutputEncoding = Text.Encoding.UTF8,
                     .StandardErrorEncoding = Text.Encoding.UTF8,
                     .UseShellExecute = False,
                     .RedirectStandardOutput = True,
                     .RedirectStandardError = True,
                     .RedirectStandardInput = True,
                     .Arguments = commandLine
                }}
                    shellProcess.Start()
                    ' The process exists at this point, so its priority can be set. Handlers
                    ' attached after Start lose no lines, because asynchronous reading only begins
                    ' with BeginErrorReadLine and BeginOutputReadLine below.
                    shellProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                    ' Hands the running process to the caller before any output is read.
                    processAction?.Invoke(shellProcess)
                    AddHandler shellProcess.ErrorDataReceived,
                        Sub(sender As Object, e As DataReceivedEventArgs)
                            If Not String.IsNullOrWhiteSpace(e.Data) Then
                                ' Drops the shell's hint line that points to --help, so it does
                                ' not appear in the error message. A non-zero exit code still
                                ' reports the failure.
                                If (e.Data.StartsWith("try") AndAlso e.Data.EndsWith("--help' for more information")) Then Return
                                SyncLock sbError
                                    sbError.AppendLine(e.Data)
                                End SyncLock
                            End If
                        End Sub
                    AddHandler shellProcess.OutputDataReceived,
                        Sub(sender As Object, e As DataReceivedEventArgs)
                            If Not endOnError AndAlso Not String.IsNullOrWhiteSpace(e.Data) Then
                                ' The paging prompt appears when the batch size is reached.
                                ' Answering with exit ends the shell rather than paging further,
                                ' and the prompt itself is not stored.
                                If "Type ""it"" for more".Equals(e.Data) Then
                                    shellProcess.StandardInput.WriteLine("exit")
                                    Return
                                End If

                                ' From the first line starting with "Error:" onward, every stdout
                                ' line goes to sbError, so a multi-line error message stays
                                ' together and is kept out of the result.
                                If (isError OrElse e.Data.StartsWith("Error:")) Then
                                    SyncLock sbError
                                        sbError.AppendLine(e.Data)
                                    End SyncLock
                                    isError = True
                                    Return
                                End If

                                Try
                                    Dim processedData = e.Data
                                    ' Strips the shell's type wrappers so that lines become plain
                                    ' JSON values. For example, `"_id" : ObjectId("5f1a")` matches
                                    ' with group 1 `ObjectId("5f1a")` and group 3 `"5f1a"`, giving
                                    ' `"_id" : "5f1a"`, and `NumberLong(42)` becomes `42`. Values
                                    ' with characters outside letters, digits, colon, dot and
                                    ' hyphen keep their wrapper.
                                    For Each outputMatch As Match In Regex.Matches(e.Data, ":\s?((ObjectId|ISODate|NumberLong|NumberInt|NumberDecimal)\((\""?[a-zA-Z0-9:.\-]+\""?)\))")
                                        processedData = processedData.Replace(outputMatch.Groups(1).Value, outputMatch.Groups(3).Value)
                                    Next

                                    ' If the handler returns True, the timeout is extended, so
                                    ' output that keeps arriving never times out. If it returns
                                    ' False, the shell is told to exit and all later lines are
                                    ' dropped.
                                    If (pOutputHandler IsNot Nothing) Then
                                        If pOutputHandler(processedData) Then
                                            readOutputExpireDate = DateTimeOffset.Now.AddSeconds(pDataLoadInfo.CommandTimeout)
                                        Else
                                            endOnError = True
                                            shellProcess.StandardInput.WriteLine("exit")
                                        End If
                                    Else
                                        SyncLock sbOutput
                                            sbOutput.AppendLine(processedData)
                                        End SyncLock
                                    End If
                                Catch ex As Exception
                                    parseException = ex
                                    endOnError = True
                                End Try
                            End If
                        End Sub
                    shellProcess.BeginErrorReadLine()
                    shellProcess.BeginOutputReadLine()
                    ' The remaining time is recomputed on each pass because the handler can move
                    ' the deadline during a wait. Each WaitForExit blocks for at most the time
                    ' left when it started, so the new deadline is picked up on the next pass. The
                    ' loop ends when the process exits, the deadline passes, or endOnError is seen
                    ' between waits.
                    While Not endOnError
                        Dim readOutputTimeSpan As TimeSpan = readOutputExpireDate.Subtract(DateTimeOffset.Now)

                        If readOutputTimeSpan <= TimeSpan.Zero Then
                            isTimeout = True
                            Exit While
                        Else
                            If (shellProcess.HasExited OrElse shellProcess.WaitForExit(CInt(readOutputTimeSpan.TotalMilliseconds))) Then
                                Exit While
                            End If
                        End If
                    End While
                    ' After a timeout, the message is recorded and exit is sent. When endOnError
                    ' is set, nothing more is sent: the handler already wrote exit after a False
                    ' result, but not after a parse error. In every case the shell gets 30 seconds
                    ' to quit before it is killed.
                    If shellProcess.HasExited = False Then
                        If endOnError = False Then
                            If isTimeout Then
                                SyncLock sbError
                                    sbError.Append("Timeout expired.")
                                End SyncLock
                            End If
                            shellProcess.StandardInput.WriteLine("exit")
                        End If
                        If Not shellProcess.WaitForExit(30000) Then
                            shellProcess.Kill()
                        End If
                    End If
                    ' Without a timeout, WaitForExit also waits until both handlers have taken
                    ' the last line. A fixed one-second pause follows before ExitCode is read and
                    ' the buffers are collected.
                    shellProcess.WaitForExit()
                    Threading.Thread.Sleep(1000)
                    exitCode = shellProcess.ExitCode
                End Using
            End Using
            ' Marks the run as finished so that any output event still arriving drops its line.
            endOnError = True
            ' The error text comes from stderr and Error: lines, including the timeout note. If
            ' that is empty, stdout containing "TypeError:" is used, cut to its first 4000
            ' characters; otherwise a generic message is used. The collected stdout, also cut to
            ' 4000 characters, is attached under "Message". It is empty when a handler consumed
            ' the lines.
            If isTimeout OrElse isError OrElse (exitCode <> 0) Then
                SyncLock sbError
                    Dim errorMessage = sbError.ToString.Trim
                    Dim tempOutput = sbOutput.ToString.Trim
                    If String.IsNullOrWhiteSpace(errorMessage) Then
                        If tempOutput.Contains("TypeError:") Then
                            errorMessage = Left(tempOutput, 4000)
                        Else
                            errorMessage = "MongoDB Shell script execution failed."
                        End If
                    End If
                    Dim shellException As New DornetorException(errorMessage, Nothing)
                    shellException.Add("ExitCode", exitCode)
                    shellException.Add("Message", Left(tempOutput, 4000))
                    Throw shellException
                End SyncLock
            End If
            If parseException IsNot Nothing Then Throw New DornetorException("Error while parsing MongoDB Shell output.", parseException)
        Catch ex As Exception
            ' Context is added to whichever exception escaped, including the DornetorException
            ' built above. The command line is masked before it is attached, and Throw keeps the
            ' original stack.
            ex.Data.Add("Root path", pRootPath)
            ex.Data.Add("Directory path", directoryPath)
            ex.Data.Add("Arguments", ProtectArguments(commandLine))
            Throw
        End Try
        ' When pOutputHandler was used, the returned string is empty because lines went to the
        ' handler instead.
        SyncLock sbOutput
            result = sbOutput.ToString
        End SyncLock
        Return result
    End Function

    Private Function ProtectArguments(ByVal arguments As String) As String
        arguments = Regex.Replace(arguments, "--(password|tlsCertificateKeyFilePassword) ""[^""]*""", "--$1 ""************""")
        arguments = Regex.Replace(arguments, "(://[^:/@\s""]*:)[^@\s""]*@", "$1************@")
        Return Regex.Replace(arguments, "([?&](password|tlsCertificateKeyFilePassword)=)[^&\s""]*", "$1************")
    End Function

    Public Function WriteRows(ByVal pDataLoadInfo As DataLoadInfo, ByVal collection As String, filePath As String,
                              Optional pRootPath As String = Nothing, Optional deleteFileAfterWrite As Boolean = False,
                              Optional processAction As Action(Of Process) = Nothing) As MongoImportResult
        ' These patterns read mongoimport's stderr summary. The reason is the text after "Failed:
        ' " with trailing whitespace trimmed. For example, "120 document(s) imported
        ' successfully." gives ImportedDocuments 120.
        Dim regexReason As Regex = New Regex("(Failed: (.*?)\s*$)")
        Dim regexImported As Regex = New Regex("(([0-9]+) document\(s\) imported successfully.)")
        Dim regexFailed As Regex = New Regex("(([0-9]+) document\(s\) failed to import.)")

        Dim commandLine As String
        Dim sbError As Text.StringBuilder = New Text.StringBuilder
        Dim endOnError As Boolean = False
        Dim isError As Boolean = False
        Dim exitCode As Integer = 0
        Dim parseException As Exception = Nothing
        ' Unlike ExecuteScript, this deadline is never extended. The whole import must finish
        ' within ConnectionTimeout seconds, and this is checked about once per second. With 30,
        ' the process is killed after roughly 30 to 31 seconds.
        Dim readOutputExpireDate As DateTimeOffset = DateTimeOffset.Now.AddSeconds(pDataLoadInfo.ConnectionTimeout)
        Dim isTimeout As Boolean = False
        Dim result = New MongoImportResult
        ' The folder fallback works as in ExecuteScript: mongoimport.exe is taken from the root
        ' folder when the subfolder is missing.
        Dim directoryPath As String = pRootPath + "DataLoad\MongoImport\"

        Try
            exitCode = 0
            isError = False
            If pRootPath IsNot Nothing AndAlso Not IO.Directory.Exists(directoryPath) Then
                directoryPath = pRootPath
            End If
            ' A single Read of up to 101 characters (buffer(100) has 101 elements) decides whether
            ' --jsonArray is passed. Only a "[" at the very first character counts, so leading
            ' whitespace makes the file count as not an array. Unfilled slots stay null characters
            ' and do not affect StartsWith.
            Dim isArray As Boolean = False
            Using reader As New IO.StreamReader(filePath)
                Dim buffer(100) As Char
                reader.Read(buffer, 0, buffer.Length)
                isArray = (New String(buffer)).StartsWith("[")
            End Using

            ' Connection settings go inside the --uri value. The database, collection and file are
            ' passed as separate arguments by MongoImportArrayCommand.
            Using uriBuilder = New MongoShellConnectionHelper.MongoShellURIBuilder()
                Dim uri = BuildMongoUri(uriBuilder, pDataLoadInfo)
                commandLine = MongoImportArrayCommand(uri, pDataLoadInfo, collection, filePath, isArray)
                ' Only stderr is redirected and read, so the failure and count lines are expected
                ' there. Stdin is not redirected, so the process can only be ended by Kill.
                Using importProcess = New Process With {.StartInfo = New ProcessStartInfo With {
                     .FileName = directoryPath + "mongoimport.exe",
                     .CreateNoWindow = True,
                     .StandardErrorEncoding = Text.Encoding.UTF8,
                     .UseShellExecute = False,
                     .RedirectStandardOutput = False,
                     .RedirectStandardError = True,
                     .RedirectStandardInput = False,
                     .Arguments = commandLine
                }}
                    importProcess.Start()
                    importProcess.PriorityClass = ProcessPriorityClass.BelowNormal
                    processAction?.Invoke(importProcess)
                    AddHandler importProcess.ErrorDataReceived,
                        Sub(sender As Object, e As DataReceivedEventArgs)
                            If Not String.IsNullOrWhiteSpace(e.Data) Then
                                Try
                                    Dim data = e.Data
                                    Dim failedMatch As Match = regexReason.Match(data)
                                    Dim importedMatch As Match = regexImported.Match(data)
                                    Dim failedDocumentsMatch As Match = regexFailed.Match(data)
                                    ' The lock is needed because the handler thread writes result
                                    ' while the calling thread reads it after the process ends. A
                                    ' "Failed:" line also sets isError, which forces the exception
                                    ' below even when the exit code is 0.
                                    SyncLock result
                                        If failedMatch.Success Then
                                            result.HasFailed = True
                                            isError = True
                                            result.FailedReason = failedMatch.Groups(2).Value
                                        End If
                                        If importedMatch.Success Then
                                            result.ImportedDocuments = CInt(importedMatch.Groups(2).Value)
                                        End If
                                        If failedDocumentsMatch.Success Then
                                            result.FailedDocuments = CInt(failedDocumentsMatch.Groups(2).Value)
                                        End If
                                        ' Lines are appended with no separator, so Logs runs them
                                        ' together.
                                        result.Logs &= e.Data
                                    End SyncLock
                                Catch ex As Exception
                                    parseException = ex
                                    endOnError = True
                                End Try
                            End If
                        End Sub
                    importProcess.BeginErrorReadLine()
                    ' Polls once per second rather than blocking, so the fixed deadline is checked
                    ' while the import runs.
                    While Not importProcess.HasExited
                        If readOutputExpireDate.Subtract(DateTimeOffset.Now) <= TimeSpan.Zero Then
                            isTimeout = True
                            Exit While
                        End If
                        Threading.Thread.Sleep(1000)
                    End While
                    ' Waiting after Kill makes ExitCode readable. Without a timeout, WaitForExit
                    ' also waits until the handler has taken the last stderr line.
                    If isTimeout AndAlso Not importProcess.HasExited Then
                        importProcess.Kill()
                    End If
                    importProcess.WaitForExit()
                    exitCode = importProcess.ExitCode
                End Using
            End Using

            ' The message is FailedReason, which is Nothing after a timeout or a non-zero exit
            ' without a "Failed:" line. The whole result, with its counts and logs, is attached
            ' for the caller.
            If isTimeout OrElse isError OrElse (exitCode <> 0) Then
                SyncLock result
                    Dim importException As New DornetorException(result.FailedReason, Nothing)
                    importException.Add("ExitCode", exitCode)
                    importException.Add("Result", result)
                    Throw importException
                End SyncLock
            End If
            If parseException IsNot Nothing Then Throw New DornetorException("Error while parsing MongoDB Shell output.", parseException)

        Catch ex As Exception
            ex.Data.Add("Root path", pRootPath)
            ex.Data.Add("Directory path", directoryPath)
            ' commandLine is still Nothing if building the URI threw.
            ex.Data.Add("Arguments", If(commandLine Is Nothing, Nothing, ProtectArguments(commandLine)))
            Throw
        Finally
            ' Runs on both success and failure, after the process has ended, so the input file is
            ' removed only when nothing reads it any more.
            If deleteFileAfterWrite Then IO.File.Delete(filePath)
        End Try
        SyncLock result
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Options without a value are passed as Nothing (norc, quiet, tls), while the others carry
    ''' their setting. The port is added only when positive. The certificate key password is passed
    ''' as Nothing when it is empty. ProtectArguments later masks the quoted --password and
    ''' --tlsCertificateKeyFilePassword values in the resulting string.
    ''' </summary>
    Private Function BuildArguments(argumentBuilder As MongoShellConnectionHelper.MongoShellArgumentBuilder, dataLoadInfo As DataLoadInfo, script As String) As String
        argumentBuilder.AddOption("norc", Nothing)
        argumentBuilder.AddOption("quiet", Nothing)
        argumentBuilder.AddOption("networkMessageCompressors", "snappy,zlib")
        argumentBuilder.AddOption("authenticationDatabase", dataLoadInfo.AuthDatabase)
        argumentBuilder.AddOption("authenticationMechanism", dataLoadInfo.AuthMechanism)
        argumentBuilder.AddOption("username", dataLoadInfo.AuthUser)
        argumentBuilder.AddOption("password", dataLoadInfo.AuthPassword)
        argumentBuilder.AddOption("host", dataLoadInfo.Server)
        If dataLoadInfo.Port > 0 Then
            argumentBuilder.AddOption("port", dataLoadInfo.Port.ToString)
        End If
        argumentBuilder.AddOption("eval", script)
        If dataLoadInfo.UseSSL Then
            argumentBuilder.AddOption("tls", Nothing)
            argumentBuilder.AddOption("tlsCertificateKeyFile", dataLoadInfo.SSLClientCert)
            argumentBuilder.AddOption("tlsCAFile", dataLoadInfo.SSLAuthorityCert)
            argumentBuilder.AddOption("tlsCertificateKeyFilePassword", If(String.IsNullOrEmpty(dataLoadInfo.SSLClientCertPassword), Nothing, dataLoadInfo.SSLClientCertPassword))
        End If
        Return argumentBuilder.ToString
    End Function

    ''' <summary>
    ''' connectTimeoutMS is seconds times 1000, so ConnectionTimeout 15 gives "15000". An empty
    ''' AuthDatabase falls back to "admin". Unlike BuildArguments, the port is always added, even
    ''' when it is 0.
    ''' </summary>
    Public Function BuildMongoUri(uriBuilder As MongoShellConnectionHelper.MongoShellURIBuilder, dataLoadInfo As DataLoadInfo) As String
        uriBuilder.AddOption("compressors", "snappy,zlib")
        uriBuilder.AddOption("connectTimeoutMS", (dataLoadInfo.ConnectionTimeout * 1000).ToString)
        uriBuilder.AddOption("authSource", If(String.IsNullOrEmpty(dataLoadInfo.AuthDatabase), "admin", dataLoadInfo.AuthDatabase))
        uriBuilder.AddOption("authMechanism", dataLoadInfo.AuthMechanism)
        uriBuilder.AddOption("username", dataLoadInfo.AuthUser)
        uriBuilder.AddOption("password", dataLoadInfo.AuthPassword)
        uriBuilder.AddOption("host", dataLoadInfo.Server)
        uriBuilder.AddOption("port", dataLoadInfo.Port.ToString)
        If dataLoadInfo.UseSSL Then
            uriBuilder.AddOption("tls", True.ToString)
            uriBuilder.AddOption("tlsCertificateKeyFile", dataLoadInfo.SSLClientCert)
            uriBuilder.AddOption("tlsCAFile", dataLoadInfo.SSLAuthorityCert)
            uriBuilder.AddOption("tlsCertificateKeyFilePassword", If(String.IsNullOrEmpty(dataLoadInfo.SSLClientCertPassword), Nothing, dataLoadInfo.SSLClientCertPassword))
        End If
        Return uriBuilder.ToString
    End Function

    ''' <summary>
    ''' Every value is quoted with DoubleQuotedString so that paths and URIs with spaces stay single
    ''' arguments. --jsonArray is appended when isArray is True, which is the default for callers
    ''' that omit it.
    ''' </summary>
    Public Function MongoImportArrayCommand(uri As String, dataLoadInfo As DataLoadInfo, collection As String, filePath As String, Optional isArray As Boolean = True) As String
        Dim output As String = String.Format("--uri {0} --db {1} --collection {2} --file {3}", MongoShellConnectionHelper.DoubleQuotedString(uri), MongoShellConnectionHelper.DoubleQuotedString(dataLoadInfo.Database), MongoShellConnectionHelper.DoubleQuotedString(collection), MongoShellConnectionHelper.DoubleQuotedString(filePath))
        If isArray Then output = String.Format("{0} --jsonArray", output)
        Return output
    End Function

#End Region

End Module
