Imports System.IO
Imports System.Net
Imports System.Text

Public Module MongoShellConnectionHelper
    ''' <summary>
    ''' Creates a new temp file holding value and returns its path. The caller is responsible for
    ''' deleting it.
    ''' </summary>
    Public Function StringToFile(value As String) As String
        Dim lPEMFilePath = System.IO.Path.GetTempFileName
        System.IO.File.AppendAllText(lPEMFilePath, value)
        Return lPEMFilePath
    End Function

    ''' <summary>
    ''' Doubles embedded quotes, so a"b becomes "a""b". Nothing stays Nothing.
    ''' </summary>
    Public Function DoubleQuotedString(pString As String) As String
        If pString Is Nothing Then
            Return Nothing
        Else
            Return """" & pString.Replace("""", """""") & """"
        End If
    End Function

    ''' <summary>
    ''' Builds "--name value" shell arguments. Certificate options take PEM text, which is written
    ''' to a temp file and replaced by that file's path. Dispose deletes those files, so keep the
    ''' instance alive until the shell has read them.
    ''' </summary>
    Public Class MongoShellArgumentBuilder
        Implements IDisposable
        Private options As Dictionary(Of String, String)
        Private PEMFilePath As String
        Private CAFilePath As String
        Sub New(defaultOptions As Dictionary(Of String, String))
            ' The passed dictionary is used as-is, so AddOption adds to the caller's instance.
            options = defaultOptions
        End Sub

        Sub New()
            options = New Dictionary(Of String, String)
        End Sub

        Public Sub AddOption(mongoOption As String, value As String)
            ' The first value for a name wins. A name already present, including one from the
            ' defaults, is ignored, and no temp file is written for it.
            If (Not options.ContainsKey(mongoOption)) Then
                ' Flags in NoValueOptions are accepted without a value; other options need a
                ' non-empty value.
                If MongoShellArguments.NoValueOptions.Contains(mongoOption) OrElse Not String.IsNullOrEmpty(value) Then
                    If mongoOption.Equals(MongoShellArguments.TLSOptions.CertificateKeyFile) AndAlso Not String.IsNullOrEmpty(value) Then
                        PEMFilePath = MongoShellConnectionHelper.StringToFile(value)
                        value = PEMFilePath
                    End If
                    If mongoOption.Equals(MongoShellArguments.TLSOptions.CAFile) AndAlso Not String.IsNullOrEmpty(value) Then
                        CAFilePath = MongoShellConnectionHelper.StringToFile(value)
                        value = CAFilePath
                    End If
                    ' A flag added with Nothing renders as "--quiet " with an empty value.
                    options.Add(mongoOption, DoubleQuotedString(value))
                End If
            End If
        End Sub

        Private disposedValue As Boolean

        ''' <summary>
        ''' disposedValue makes repeated Dispose calls no-ops.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not String.IsNullOrEmpty(CAFilePath) Then File.Delete(CAFilePath)
                    If Not String.IsNullOrEmpty(PEMFilePath) Then File.Delete(PEMFilePath)
                End If
                Me.disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        'There are join ways, but we want to be explicit for tests purposes
        Public Overrides Function ToString() As String
            ' Pairs are joined with one space in the dictionary's enumeration order.
            Dim separator As String = Space(1)
            Return String.Join(separator, options.
                               Select(Function(kv) String.Format("--{0} {1}", kv.Key, kv.Value)))
        End Function

    End Class

    Public Class MongoShellURIBuilder
        Implements IDisposable
        Private options As Dictionary(Of String, String)
        Private PEMFilePath As String
        Private CAFilePath As String
        Sub New(defaultOptions As Dictionary(Of String, String))
            options = defaultOptions
        End Sub

        Sub New()
            options = New Dictionary(Of String, String)
        End Sub

        Public Sub AddOption(mongoOption As String, value As String)
            If (Not options.ContainsKey(mongoOption)) Then
                ' Unlike the argument builder, empty values are always dropped, so flags need an
                ' explicit value such as "true".
                If Not String.IsNullOrEmpty(value) Then
                    ' The MongoShellArguments.TLSOptions names here hold the same strings as
                    ' MongoShellUriOption.TLSOptions.
                    If mongoOption.Equals(MongoShellArguments.TLSOptions.CertificateKeyFile) AndAlso Not String.IsNullOrEmpty(value) Then
                        PEMFilePath = MongoShellConnectionHelper.StringToFile(value)
                        value = PEMFilePath
                    End If
                    If mongoOption.Equals(MongoShellArguments.TLSOptions.CAFile) AndAlso Not String.IsNullOrEmpty(value) Then
                        CAFilePath = MongoShellConnectionHelper.StringToFile(value)
                        value = CAFilePath
                    End If
                    options.Add(mongoOption, value)
                End If
            End If
        End Sub

        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not String.IsNullOrEmpty(CAFilePath) Then File.Delete(CAFilePath)
                    If Not String.IsNullOrEmpty(PEMFilePath) Then File.Delete(PEMFilePath)
                End If
                Me.disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        'There are join ways, but we want to be explicit for tests purposes
        Public Overrides Function ToString() As String
            Dim uri = New StringBuilder("mongodb://")
            ' Only username and password are URL-encoded, e.g. p@ss becomes p%40ss. Host, port and
            ' query values are inserted unchanged.
            uri.Append(String.Format("{0}:{1}@{2}:{3}/", WebUtility.UrlEncode(options("username")), WebUtility.UrlEncode(options("password")), options("host"), options("port")))
            ' The remaining options become the query string, with "?" before the first and "&"
            ' before the rest.
            For Each pair In (options.Where(Function(kv) Not {"username", "password", "host", "port"}.Contains(kv.Key)).ToList)
                If Not uri.ToString.Contains("?") Then
                    uri.Append("?")
                Else
                    uri.Append("&")
                End If
                uri.Append(String.Format("{0}={1}", pair.Key, pair.Value))
            Next
            Return uri.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Shell option names without the leading "--", which MongoShellArgumentBuilder adds.
    ''' </summary>
    Public Structure MongoShellArguments
        Const Shell As String = "shell"
        Const NoDB As String = "nodb"
        Const Norc As String = "norc"
        Const Quiet As String = "quiet"
        Const Port As String = "port"
        Const Host As String = "host"
        Const Eval As String = "eval"
        Const Username As String = "username"
        Const Password As String = "password"
        Const AWSIamSessionToken As String = "awsIamSessionToken"
        Const Help As String = "help"
        Const Version As String = "version"
        Const Verbose As String = "verbose"
        Const NetworkMessageCompressor As String = "networkMessageCompressors"
        Const IPV6 As String = "ipv6"
        Const EnableJavaScriptJIT As String = "enableJavaScriptJIT"
        Const DisableJavaScriptJIT As String = "disableJavaScriptJIT"
        Const DisableJavaScriptProtection As String = "disableJavaScriptProtection"
        Const AuthenticationDatabase As String = "authenticationDatabase"
        Const AuthenticationMechanism As String = "authenticationMechanism"
        Const TLS As String = "tls"

        ''' <summary>
        ''' Flags that take no value. A new list is built on every call.
        ''' </summary>
        Public Shared Function NoValueOptions() As List(Of String)

            Return New List(Of String) From
                {
                    Shell,
                    NoDB,
                    Norc,
                    Quiet,
                    Help,
                    Version,
                    Verbose,
                    IPV6,
                    EnableJavaScriptJIT,
                    DisableJavaScriptJIT,
                    DisableJavaScriptProtection,
                    TLS,
                    TLSOptions.AllowInvalidHostnames,
                    TLSOptions.AllowInvalidCertificates
                }

        End Function

        Public Structure TLSOptions
            Const CertificateKeyFile As String = "tlsCertificateKeyFile"
            Const CertificateKeyFilePassword As String = "tlsCertificateKeyFilePassword"
            Const CAFile As String = "tlsCAFile"
            Const CRLFile As String = "tlsCRLFile"
            Const AllowInvalidHostnames As String = "tlsAllowInvalidHostnames"
            Const AllowInvalidCertificates As String = "tlsAllowInvalidCertificates"
            Const DisabledProtocols As String = "tlsDisabledProtocols"
        End Structure
    End Structure

    ''' <summary>
    ''' Connection-string option names. Host, port, username and password go into the authority part
    ''' of the URI; the rest go into the query string.
    ''' </summary>
    Public Structure MongoShellUriOption
        Const Port = "port"
        Const Host = "host"
        Const Username = "username"
        Const Password = "password"
        Const ReplicaSet = "replicaSet"
        Const TLS = "tls"

        Public Structure Authentication
            Const AuthSource As String = "authSource" '<auth-db>

            Const AuthMechanism As String = "authMechanism"
            '   MONGODB-CR - RFC 2617 challenge-response scheme. Not supported by MongoDB 4.0.
            '   SCRAM-SHA-1 - RFC 5802 standard that uses the SHA-1 hashing function. Supported in MongoDB 3.0+
            '   SCRAM-SHA-256(Default for MongoDB 4.0+) - RFC 7677 standard that uses the SHA-256 hashing function.
            '   MONGODB-X509 - The driver's TLS certificate which must match the user's TLS certificate in MongoDB.
            '   GSSAPI - External authentication using the Kerberos protocol (Enterprise Only).
            '   PLAIN - External authentication using LDAP formatted as RFC 4616 (Enterprise Only).
            '   MONGODB-AWS - Authenticates using AWS IAM credentials (Atlas Only).

            Const AuthMechanismProperties As String = "authMechanismProperties"
            Const GSSApiServiceName As String = "gssapiServiceName"
        End Structure

        Public Structure Compression
            Const Compressors = "compressors"
            Const ZLibCompressionLevel = "zlibCompressionLevel"
        End Structure

        Public Structure ConnectionPool
            Const MaxPoolSize As String = "maxPoolSize" '<int>
            Const MinPoolSize As String = "minPoolSize" '<int>
            Const MaxIdleTimeMS As String = "maxIdleTimeMS" '<int>
            Const WaitQueueMultiple As String = "waitQueueMultiple" '<int>
            Const WaitQueueTimeout As String = "waitQueueTimeoutMS" '<int>
        End Structure

        Public Structure Miscellaneous
            Const AppName As String = "appName" '<string>
            Const RetryReads As String = "retryReads" '<boolean>
            Const RetryWrites As String = "retryWrites" '<boolean>
            Const UUIDRepresentation As String = "uuidRepresentation" '<string>
            '     standard - Encodes the UUID in big-endian order using a binary subtype of 0x04
            '     csharp - Encodes the UUID in little-endian order using a .NET legacy binary subtype of 0x03
            '     java - Encodes the UUID in little-endian order using a Java legacy binary subtype of 0x03
            '     python - Encodes the UUID in big-endian order using a Python legacy binary subtype of 0x03
            '     unspecified - Throws an exception when attempting to write a deserialized UUID
        End Structure

        Public Structure ReadConcerns
            Const ReadConcernLevel As String = "readConcernLevel" '<string>
            'Specify the level of isolation for your read operations.
            'available - Greatest speed but allows reading of potentially orphaned data.
            'local - Default level. Good speed but may read data that gets rolled back.
            'majority - Slower speed but data cannot be rolled back.
            'linearizable - Slowest speed but prevents all stale data.
            'snapshot - Read transactions are given an available, unchanging snapshot.
            Const ReadPreference As String = "readPreference" '<string>
            '   primary(defautlt)
            '   secondary
            '   primaryPreferred
            '   secondaryPreferred
            '   nearest
            Const MaxStalenessSeconds As String = "maxStalenessSeconds" '<int>
            'Value must be at least 90 seconds.Smardy copnfigure 'writePreference' to avoid false staleness
            Const ReadPreferenceTags As String = "readPreferenceTags" ' <string>
            ' A comma-separated list of colon-separated key-value pairs, 
            ' preceded by a / comma-separated list of colon separated key-value pairs
        End Structure

        Public Structure ServerSelection
            Const LocalThreshold As String = "localThresholdMS" '<int>
            Const ServerSelectionTimeout As String = "serverSelectionTimeoutMS" '<int>
            Const ServerSelectionTryOnce As String = "serverSelectionTryOnce" '<boolean>
            Const HeartbeatFrequency As String = "heartbeatFrequencyMS" '<int>
        End Structure

        Public Structure TLSOptions
            Const TlsCertificateKeyFile As String = "tlsCertificateKeyFile" '<string>
            Const TlsCertificateKeyFilePassword As String = "tlsCertificateKeyFilePassword" '<string>
            Const TlsCAFile As String = "tlsCAFile" '<string>
            Const TlsAllowInvalidHostnames As String = "tlsAllowInvalidHostnames" '<boolean>
            Const TlsAllowInvalidCertificates As String = "tlsAllowInvalidCertificates" '<boolean>
            Const TlsInsecure As String = "tlsInsecure" '<boolean>
        End Structure

        Public Structure Timeout
            Const ConnectTimeout As String = "connectTimeoutMS" '<int>
            Const SocketTimeout As String = "socketTimeoutMS" '<int>
        End Structure

        Public Structure WriteConcerns
            Const Write As String = "w" '<string>
            Const WriteTimeout As String = "wtimeoutMS" '<int>
            Const Journal As String = "journal" '<boolean>
        End Structure

    End Structure
End Module
