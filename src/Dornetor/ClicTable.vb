''' <summary>
''' A table description as a list of columns, each with its header.
''' </summary>
Public Class ClicTable
    ''' <summary>
    ''' Nothing sets this list here, so Columns stays Nothing until a caller assigns one.
    ''' </summary>
    Public Columns As List(Of Column)

    Public Class Column
        Public Header As Header

        Public Sub New(name As String, internalType As String)
            Header = New Header(name, internalType)
        End Sub
    End Class

    Public Class Header
        Public Name As String
        Public Caption As String
        Public IsUniqueKey As Boolean
        Public Guid As String
        ''' <summary>
        ''' Kept only as text, so each GetInternalType call builds a separate Types.InternalType
        ''' from it.
        ''' </summary>
        Private ReadOnly _internalType As String

        Public Sub New(name As String, internalType As String)
            Me.Name = name
            _internalType = internalType
        End Sub

        Public Function GetInternalType() As Types.InternalType
            Return New Types.InternalType(_internalType)
        End Function
    End Class
End Class
