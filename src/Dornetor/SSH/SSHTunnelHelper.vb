' Opens an SSH connection using password or private-key authentication and forwards a local
' endpoint to a remote host and port through it. It then runs a caller's action against the local
' end and tears down the forwarding and the connection afterwards. SSHTunnelOptions carries the
' server, the credentials and both endpoints, and its PrivateKeyIsFile property decides whether
' the key is read from a path or parsed from the string itself. Three overloads share the same
' path of building credentials, connecting, forwarding, running the action and cleaning up.
' Whatever the action does must finish before it returns, because the tunnel is closed right
' after.
Imports System.IO
Imports System.Text
Imports Dornetor.Exceptions
Imports Dornetor.SSH.Enums
Imports Renci.SshNet

Namespace SSH
Public Class SSHTunnelOptions
    Public SSHServerHost As String
    Public SSHPort As Integer
    Public AuthenticationMethod As SSHAuthenticationMethod
    Public User As String
    Public Password As String
    Public PrivateKey As String
    Public PrivateKeyPassPhrase As String
    Public RemoteHost As String
    Public LocalHost As String
    Public RemotePort As Integer
    Public LocalPort As Integer

    ''' <summary>
    ''' True only when PrivateKey is non-empty and names an existing file, so a mistyped path is not
    ''' an error here and is instead treated as key text by the helpers.
    ''' </summary>
    Public ReadOnly Property PrivateKeyIsFile As Boolean
        Get
            Return Not String.IsNullOrEmpty(Me.PrivateKey) AndAlso File.Exists(Me.PrivateKey)
        End Get
    End Property


End Class

Module SSHTunnelHelper

    ''' <summary>
    ''' Returns whatever the action returns, called with LocalHost and the port actually bound. It
    ''' throws DornetorException when the connection or forwarding does not come up, and
    ''' NotImplementedException for an authentication value outside the enum's two members.
    ''' </summary>
    Public Function ExecuteActionViaSSHTunnel(action As Func(Of String, Integer, Object), options As SSHTunnelOptions) As Object
        Dim connectionInfo As ConnectionInfo = Nothing

        Select Case options.AuthenticationMethod
            Case SSHAuthenticationMethod.Password
                connectionInfo = New PasswordConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, options.Password)
            Case SSHAuthenticationMethod.PrivateKey
                Dim keyStream As MemoryStream
                Dim keyFileInfo As PrivateKeyFile

                ' The passphrase is passed only when non-empty, so an unencrypted key uses the
                ' constructor without one.
                If options.PrivateKeyIsFile Then
                    If Not String.IsNullOrEmpty(options.PrivateKeyPassPhrase) Then
                        keyFileInfo = New PrivateKeyFile(options.PrivateKey, options.PrivateKeyPassPhrase)
                    Else
                        keyFileInfo = New PrivateKeyFile(options.PrivateKey)
                    End If
                Else
                    ' Key text is treated as UTF-8 and read from memory rather than from disk.
                    keyStream = New MemoryStream(Encoding.UTF8.GetBytes(options.PrivateKey))
                    If Not String.IsNullOrEmpty(options.PrivateKeyPassPhrase) Then
                        keyFileInfo = New PrivateKeyFile(keyStream, options.PrivateKeyPassPhrase)
                    Else
                        keyFileInfo = New PrivateKeyFile(keyStream)
                    End If
                End If

                ' Exactly one key is offered to the server.
                connectionInfo = New PrivateKeyConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, {keyFileInfo})
            Case Else
                ' Reached for any other value, such as an integer cast to the enum, before any
                ' connection is attempted.
                Throw New NotImplementedException()
        End Select

        Using client = New SshClient(connectionInfo)
            Try
                client.Connect()
                If client.IsConnected Then
                    ' The action gets BoundPort rather than LocalPort, since BoundPort is the port
                    ' the listener really holds.
                    Using forwardedPort = New ForwardedPortLocal(options.LocalHost, options.LocalPort, options.RemoteHost, options.RemotePort)
                        Try
                            ' The port is attached to the client before Start, which forwards
                            ' through the client's connected session.
                            client.AddForwardedPort(forwardedPort)
                            forwardedPort.Start()

                            If forwardedPort.IsStarted Then
                                ' Returning from inside the Try still runs both Finally blocks, so
                                ' the port stops and the client disconnects once the action has
                                ' completed.
                                Return action(options.LocalHost, forwardedPort.BoundPort)
                            Else
                                Throw New DornetorException($"Cannot forward port {options.LocalHost}:{options.LocalPort} to {options.RemoteHost}:{options.RemotePort}", Nothing)
                            End If
                        Finally
                            ' Runs on the return path and on every exception path, including a
                            ' failed Start.
                            forwardedPort.Stop()
                            forwardedPort.Dispose()
                        End Try
                    End Using
                Else
                    Throw New DornetorException("Cannot connect to SSH Server", Nothing)
                End If
            Finally
                ' Runs even when Connect itself throws, so no half-open session is left behind.
                client.Disconnect()
                client.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Typed twin of the Object overload, with identical steps, key handling and exceptions. The
    ''' action's result comes back as T without a cast.
    ''' </summary>
    Public Function ExecuteActionViaSSHTunnel(Of T)(action As Func(Of String, Integer, T), options As SSHTunnelOptions) As T
        Dim connectionInfo As ConnectionInfo = Nothing

        Select Case options.AuthenticationMethod
            Case SSHAuthenticationMethod.Password
                connectionInfo = New PasswordConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, options.Password)
            Case SSHAuthenticationMethod.PrivateKey
                Dim keyStream As MemoryStream
                Dim keyFileInfo As PrivateKeyFile

                If options.PrivateKeyIsFile Then
                    If Not String.IsNullOrEmpty(options.PrivateKeyPassPhrase) Then
                        keyFileInfo = New PrivateKeyFile(options.PrivateKey, options.PrivateKeyPassPhrase)
                    Else
                        keyFileInfo = New PrivateKeyFile(options.PrivateKey)
                    End If
                Else
                    keyStream = New MemoryStream(Encoding.UTF8.GetBytes(options.PrivateKey))
                    If Not String.IsNullOrEmpty(options.PrivateKeyPassPhrase) Then
                        keyFileInfo = New PrivateKeyFile(keyStream, options.PrivateKeyPassPhrase)
                    Else
                        keyFileInfo = New PrivateKeyFile(keyStream)
                    End If
                End If

                connectionInfo = New PrivateKeyConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, {keyFileInfo})
            Case Else
                Throw New NotImplementedException()
        End Select

        Using client = New SshClient(connectionInfo)
            Try
                client.Connect()
                If client.IsConnected Then
                    Using forwardedPort = New ForwardedPortLocal(options.LocalHost, options.LocalPort, options.RemoteHost, options.RemotePort)
                        Try
                            client.AddForwardedPort(forwardedPort)
                            forwardedPort.Start()

                            If forwardedPort.IsStarted Then
                                Return action(options.LocalHost, forwardedPort.BoundPort)
                            Else
                                Throw New DornetorException($"Cannot forward port {options.LocalHost}:{options.LocalPort} to {options.RemoteHost}:{options.RemotePort}", Nothing)
                            End If
                        Finally
                            forwardedPort.Stop()
                            forwardedPort.Dispose()
                        End Try
                    End Using
                Else
                    Throw New DornetorException("Cannot connect to SSH Server", Nothing)
                End If
            Finally
                client.Disconnect()
                client.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Differs from the other overloads: PrivateKey is always parsed as key text, never as a file
    ''' path. The action receives dataLoadInfo with Server and Port pointed at the tunnel's local
    ''' end instead of a host and port pair.
    ''' </summary>
    Public Function ExecuteActionViaSSHTunnel(Of T)(action As Func(Of DataLoadInfo, T), dataLoadInfo As DataLoadInfo, options As SSHTunnelOptions) As T
        Dim connectionInfo As ConnectionInfo = Nothing
        Select Case options.AuthenticationMethod
            Case SSHAuthenticationMethod.Password
                connectionInfo = New PasswordConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, options.Password)
            Case SSHAuthenticationMethod.PrivateKey
                Dim keyStream = New MemoryStream(Encoding.UTF8.GetBytes(options.PrivateKey))
                ' An empty passphrase becomes Nothing, so one constructor covers encrypted and
                ' unencrypted keys.
                Dim keyFileInfo As New PrivateKeyFile(keyStream, If(String.IsNullOrEmpty(options.PrivateKeyPassPhrase), Nothing, options.PrivateKeyPassPhrase))
                connectionInfo = New PrivateKeyConnectionInfo(options.SSHServerHost, options.SSHPort, options.User, {keyFileInfo})
            Case Else
                Throw New NotImplementedException()
        End Select

        Using client = New SshClient(connectionInfo)
            Try
                client.Connect()
                If client.IsConnected Then
                    Using forwardedPort = New ForwardedPortLocal(options.LocalHost, options.LocalPort, options.RemoteHost, options.RemotePort)
                        Try
                            client.AddForwardedPort(forwardedPort)
                            forwardedPort.Start()
                            'Overriding server and port for data load
                            dataLoadInfo.Server = options.LocalHost
                            ' Server and Port are assigned before the IsStarted check, so they are
                            ' already overwritten when the forwarding exception is thrown.
                            dataLoadInfo.Port = forwardedPort.BoundPort
                            If forwardedPort.IsStarted Then
                                Return action(dataLoadInfo)
                            Else
                                Throw New DornetorException($"Cannot forward port {options.LocalHost}:{options.LocalPort} to {options.RemoteHost}:{options.RemotePort}", Nothing)
                            End If
                        Finally
                            forwardedPort.Stop()
                            forwardedPort.Dispose()
                        End Try
                    End Using
                Else
                    Throw New DornetorException("Cannot connect to SSH Server", Nothing)
                End If
            Finally
                client.Disconnect()
                client.Dispose()
            End Try
        End Using

    End Function

End Module

End Namespace
