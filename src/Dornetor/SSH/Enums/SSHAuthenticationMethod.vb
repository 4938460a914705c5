' Chooses how the SSH tunnel authenticates: Password, which is zero and the default, or
' PrivateKey.
Namespace SSH.Enums
Public Enum SSHAuthenticationMethod
    Password = 0
    PrivateKey
End Enum
End Namespace
