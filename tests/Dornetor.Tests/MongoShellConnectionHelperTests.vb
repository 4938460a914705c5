Imports System.IO
Imports Dornetor.MongoShellConnectionHelper

Public Class MongoShellConnectionHelperTests
    <Fact>
    Public Sub QuotesAndWritesStrings()
        Assert.Equal("""a""""b""", DoubleQuotedString("a""b"))
        Assert.Null(DoubleQuotedString(Nothing))
        Dim file = StringToFile("pem text")
        Assert.Equal("pem text", IO.File.ReadAllText(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ArgumentBuilderRendersFlagsValuesAndCertificateFiles()
        Dim certFile As String
        Using builder As New MongoShellArgumentBuilder(New Dictionary(Of String, String) From {{"host", """h"""}})
            builder.AddOption(MongoShellArguments.Quiet, Nothing)
            builder.AddOption(MongoShellArguments.Host, "other")
            builder.AddOption(MongoShellArguments.Port, "")
            builder.AddOption(MongoShellArguments.Eval, "print(""x"")")
            builder.AddOption(MongoShellArguments.TLSOptions.CertificateKeyFile, "CERT")
            Dim text = builder.ToString()
            certFile = text.Substring(text.IndexOf("--tlsCertificateKeyFile ") + 25).TrimEnd(""""c)
            Assert.Equal($"--host ""h"" --quiet  --eval ""print(""""x"""")"" --tlsCertificateKeyFile ""{certFile}""", text)
            Assert.Equal("CERT", File.ReadAllText(certFile))
        End Using
        Assert.False(File.Exists(certFile))
    End Sub

    <Fact>
    Public Sub UriBuilderEncodesCredentialsAndAddsQueryOptions()
        Dim caFile As String
        Using builder As New MongoShellURIBuilder()
            For Each pair In {("host", "h"), ("port", "27017"), ("username", "u"), ("password", "p@ss"), ("tls", ""), ("replicaSet", "rs"), ("replicaSet", "other"), ("tlsCAFile", "CA")}
                builder.AddOption(pair.Item1, pair.Item2)
            Next
            Dim uri = builder.ToString()
            caFile = uri.Substring(uri.IndexOf("tlsCAFile=") + 10)
            Assert.Equal($"mongodb://u:p%40ss@h:27017/?replicaSet=rs&tlsCAFile={caFile}", uri)
            Assert.Equal("CA", File.ReadAllText(caFile))
        End Using
        Assert.False(File.Exists(caFile))
    End Sub
End Class
