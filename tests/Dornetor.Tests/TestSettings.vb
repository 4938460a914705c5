Imports System.IO

''' <summary>
''' Reads the service settings that scripts/services.sh writes to .services/settings.env.
''' </summary>
Public Module TestSettings
    ''' <summary>
    ''' Load runs on the first lookup and its dictionary is reused afterwards, so settings.env is
    ''' read at most once per test run.
    ''' </summary>
    Private ReadOnly _values As Lazy(Of Dictionary(Of String, String)) = New Lazy(Of Dictionary(Of String, String))(AddressOf Load)

    Public Function [Get](key As String) As String
        ' A key absent from settings.env throws KeyNotFoundException; there is no default value.
        Return _values.Value(key)
    End Function

    ''' <summary>
    ''' Points info at the OpenSSH server of scripts/services.sh with its user and password.
    ''' </summary>
    Public Sub UseSsh(info As DataLoadInfo, authenticationType As String)
        info.UseSSH = True
        info.SSHHost = [Get]("SSH_HOST")
        ' CInt throws if SSH_PORT is not numeric.
        info.SSHPort = CInt([Get]("SSH_PORT"))
        info.SSHUser = [Get]("SSH_USER")
        info.SSHAuthenticationType = authenticationType
        info.SSHPassword = [Get]("SSH_PASSWORD")
    End Sub

    Private Function Load() As Dictionary(Of String, String)
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        ' Climbs from the test output folder toward the root; Parent becomes Nothing past the
        ' root, ending the loop.
        While folder IsNot Nothing AndAlso Not File.Exists(Path.Combine(folder.FullName, ".services", "settings.env"))
            folder = folder.Parent
        End While
        If folder Is Nothing Then Throw New FileNotFoundException("Run scripts/services.sh first: .services/settings.env is missing.")
        ' Lines without "=" are skipped, and each line splits at its first "=", so "A=b=c" gives
        ' key "A", value "b=c"; a repeated key makes ToDictionary throw.
        Return File.ReadAllLines(Path.Combine(folder.FullName, ".services", "settings.env")).
            Where(Function(l) l.Contains("=")).
            ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)), Function(l) l.Substring(l.IndexOf("="c) + 1))
    End Function
End Module
