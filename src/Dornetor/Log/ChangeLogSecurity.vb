Namespace Log
    ''' <summary>
    ''' Marks a member whose value a change log must mask or remove.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public Class ChangeLogSecurityAttribute
        Inherits Attribute

        Public ReadOnly Property Mode As ChangeLogSecurityMode

        Public Sub New(mode As ChangeLogSecurityMode)
            Me.Mode = mode
        End Sub
    End Class
End Namespace
