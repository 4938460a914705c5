' Two change-log security modes; Mask is zero, so it is the default value.
Namespace Log
    Public Enum ChangeLogSecurityMode
        Mask = 0
        Remove
    End Enum
End Namespace
