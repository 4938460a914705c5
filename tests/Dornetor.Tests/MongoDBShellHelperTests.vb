Imports System.IO
Imports Dornetor.Exceptions

''' <summary>
''' One data root for the run: DORNETOR_MONGO_DATA is process-wide, so all Mongo tests share it (one class) and each
''' test uses a server folder (port) of its own.
''' </summary>
Public Class MongoDataRoot
    Implements IDisposable
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dornetor_mongo_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("DORNETOR_MONGO_DATA", Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' The Mongo tests run alone, after the others. The helper starts each shell at below-normal priority and counts its
''' deadline from the start: CPU taken by the tests and servers running beside them made shells miss a deadline.
''' </summary>
<CollectionDefinition("Mongo shell", DisableParallelization:=True)>
Public Class MongoShellCollection
End Class

''' <summary>MongoDBShellHelper through the Node stand-ins in stubs/mongo. Deadlines that a test does not check are
''' long: a shell under load still answers in time.</summary>
<Collection("Mongo shell")>
Public Class MongoDBShellHelperTests
    Implements IClassFixture(Of MongoDataRoot)
    Private ReadOnly DataRoot As String
    Private Shared ReadOnly ShellRoot As String = FindShellRoot()

    Public Sub New(root As MongoDataRoot)
        DataRoot = root.Folder
    End Sub

    Private Shared Function FindShellRoot() As String
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        While Not Directory.Exists(Path.Combine(folder.FullName, "stubs", "mongo"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, "stubs", "mongo") & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Makes server 127.0.0.1:port with user ann (password "p@ss w:rd") and the given collections of db "sales".</summary>
    Private Function Server(port As Integer, ParamArray collections As String()) As DataLoadInfo
        Dim dir = Path.Combine(DataRoot, "127.0.0.1_" & port, "sales")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(DataRoot, "127.0.0.1_" & port, "users.json"), "{ ""ann"": ""p@ss w:rd"" }")
        For Each c In collections
            Dim docs = Enumerable.Range(1, 5).Select(Function(i) "{ ""_id"": { ""$oid"": ""65a0000000000000000000" & i.ToString("00") & """ }, ""n"": { ""$numberLong"": """ & i & """ } }")
            File.WriteAllText(Path.Combine(dir, c & ".json"), "[" & String.Join(",", docs) & "]")
        Next
        Return New DataLoadInfo With {.Server = "127.0.0.1", .Port = CUShort(port), .AuthUser = "ann", .AuthPassword = "p@ss w:rd",
            .AuthDatabase = "admin", .Database = "sales", .ConnectionTimeout = 60, .CommandTimeout = 60}
    End Function

    <Fact>
    Public Sub ListsDatabasesAndCollectionsAndTestsTheLogin()
        Dim info = Server(27101, "orders", "items")
        Directory.CreateDirectory(Path.Combine(DataRoot, "127.0.0.1_27101", "archive"))
        Assert.Equal({"archive", "sales"}, MongoDBShellHelper.GetDatabases(info, ShellRoot))
        Assert.Equal({"items", "orders"}, MongoDBShellHelper.GetTables(info, ShellRoot))
        MongoDBShellHelper.TestConnection(info, ShellRoot)

        info.AuthPassword = "wrong"
        Dim refused = Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.TestConnection(info, ShellRoot))
        Assert.StartsWith("Error: Authentication failed.", refused.Message)
        info.Port = 27199
        Dim unreachable = Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.TestConnection(info, ShellRoot))
        Assert.StartsWith("Error: couldn't connect to server 127.0.0.1:27199", unreachable.Message)
    End Sub

    <Fact>
    Public Sub ExecuteScriptCollectsOrHandsOnTheLines()
        Dim info = Server(27102, "orders")
        Dim output = MongoDBShellHelper.ExecuteScript("db.orders.find({ n: NumberLong(2) })", info, ShellRoot)
        Dim doc = Newtonsoft.Json.Linq.JObject.Parse(output)
        Assert.Equal("65a000000000000000000002", doc("_id").ToString())
        Assert.Equal(2, CInt(doc("n")))

        ' MaxRows is the batch size: the handler sees one batch, then the helper answers the prompt with exit.
        Dim lines As New List(Of String)
        Dim answer = True
        Dim handler = Function(l As String)
                          lines.Add(l)
                          Return answer
                      End Function
        info.MaxRows = 2
        Assert.Equal("", MongoDBShellHelper.ExecuteScript("db.orders.find()", info, ShellRoot, handler))
        Assert.Equal(2, lines.Count)
        Assert.Contains("""n"" : 2", lines(1))

        ' A False answer stops a script that would never end on its own (else: "Timeout expired.").
        lines.Clear()
        answer = False
        MongoDBShellHelper.ExecuteScript("print('a'); print('b'); while (true) {}", info, ShellRoot, handler)
        Assert.Equal({"a"}, lines)
    End Sub

    <Fact>
    Public Sub ExecuteScriptFailsOnTimeoutAndErrorLines()
        Dim info = Server(27103)
        info.ConnectionTimeout = 1
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Dim timeout = Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.ExecuteScript("while (true) {}", info, ShellRoot))
        Assert.Equal("Timeout expired.", timeout.Message)
        ' Ended by "exit", not killed after the helper's 30 s wait.
        Assert.InRange(watch.Elapsed.TotalSeconds, 1, 30)

        info.ConnectionTimeout = 60
        Dim failed = Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.ExecuteScript("throw new Error('boom')", info, ShellRoot))
        Assert.Equal("Error: boom :", failed.Message)
        Assert.Equal(1, failed.Data("ExitCode"))
        Dim arguments = CStr(failed.Data("Arguments"))
        Assert.Contains("--password ""************""", arguments)
        Assert.DoesNotContain("p@ss", arguments)
    End Sub

    <Fact>
    Public Sub WriteRowsImportsArraysAndLinesAndReportsRefusals()
        Dim info = Server(27104)
        Dim arrayFile = Path.Combine(DataRoot, "array 27104.json")
        File.WriteAllText(arrayFile, "[{ ""a"": 1 }, { ""a"": 2 }, 3]")
        Dim result = MongoDBShellHelper.WriteRows(info, "imported", arrayFile, ShellRoot)
        Assert.Equal({2, 1}, {result.ImportedDocuments, result.FailedDocuments})
        Assert.True(File.Exists(arrayFile))
        ' The summary line still counts when the handler takes it after the import has exited.
        Dim slowHandler = Sub(p As Process) AddHandler p.ErrorDataReceived, Sub(s, e) Threading.Thread.Sleep(1500)
        result = MongoDBShellHelper.WriteRows(info, "later", arrayFile, ShellRoot, processAction:=slowHandler)
        Assert.Equal({2, 1}, {result.ImportedDocuments, result.FailedDocuments})

        Dim linesFile = Path.Combine(DataRoot, "lines 27104.json")
        File.WriteAllText(linesFile, "{ ""a"": 3 }" & vbLf & "not json" & vbLf & "{ ""a"": 4 }" & vbLf & "{ ""a"": 5 }" & vbLf)
        result = MongoDBShellHelper.WriteRows(info, "imported", linesFile, ShellRoot, deleteFileAfterWrite:=True)
        Assert.Equal({3, 1}, {result.ImportedDocuments, result.FailedDocuments})
        Assert.False(File.Exists(linesFile))
        Assert.Equal(5, Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(Path.Combine(DataRoot, "127.0.0.1_27104", "sales", "imported.json"))).Count)

        ' The reason is the whole text after "Failed: ".
        info.AuthPassword = "wrong"
        Dim refused = Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.WriteRows(info, "imported", arrayFile, ShellRoot))
        Assert.Equal("Authentication failed.", refused.Message)
        Assert.True(DirectCast(refused.Data("Result"), MongoDBShellHelper.MongoImportResult).HasFailed)
        info.Port = 27199
        Assert.Equal("no reachable servers", Assert.Throws(Of DornetorException)(Sub() MongoDBShellHelper.WriteRows(info, "imported", arrayFile, ShellRoot)).Message)
    End Sub

    <Fact>
    Public Sub UriAndImportCommandReachTheStandIn()
        Dim info = Server(27105)
        info.UseSSL = True
        info.SSLClientCert = "-----BEGIN CERTIFICATE-----"
        info.SSLAuthorityCert = "-----BEGIN CERTIFICATE-----"
        Dim jsonFile = Path.Combine(DataRoot, "one ""doc"" 27105.json")
        File.WriteAllText(jsonFile, "[{ ""a"": 1 }]")
        Using uriBuilder As New MongoShellConnectionHelper.MongoShellURIBuilder()
            Dim uri = MongoDBShellHelper.BuildMongoUri(uriBuilder, info)
            Assert.StartsWith("mongodb://ann:p%40ss+w%3Ard@127.0.0.1:27105/?compressors=snappy,zlib&connectTimeoutMS=60000&authSource=admin&tls=True&tlsCertificateKeyFile=", uri)
            Dim start As New ProcessStartInfo(ShellRoot & "mongoimport.exe", MongoDBShellHelper.MongoImportArrayCommand(uri, info, "my coll", jsonFile)) With {.RedirectStandardError = True}
            Using import = Process.Start(start)
                Dim log = import.StandardError.ReadToEnd()
                import.WaitForExit()
                Assert.Contains("1 document(s) imported successfully. 0 document(s) failed to import.", log)
            End Using
        End Using
        Assert.True(File.Exists(Path.Combine(DataRoot, "127.0.0.1_27105", "sales", "my coll.json")))
    End Sub
End Class
