Namespace Enums
    ''' <summary>
    ''' The values of the SSHAuthenticationType setting.
    ''' </summary>
    Public NotInheritable Class SSHAuthenticationTypeEnum
        Public Const password As String = "password"
        Public Const publickey As String = "publickey"
        Public Const keyboardinteraction As String = "keyboardinteraction"
    End Class
End Namespace
