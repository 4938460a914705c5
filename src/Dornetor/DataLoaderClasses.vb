''' <summary>
''' Defines the types the loader exchanges: a result that pairs an exit code with an output log, an
''' exception type for loader failures, and data contracts. The data contracts cover table and
''' column metadata, startup and machine details, log entries and column descriptions. They are
''' plain field holders in which only members marked DataMember are serialized. DataTableColumnInfo
''' omits its optional members when they hold their default value, and lists of it are what
''' CassandraHelper.GetTableColumns returns.
''' </summary>
Public Class DataLoaderResult

    Public ExitCode As Integer

    Private _OutputLogBuilder As New LogBuilder
    ''' <summary>
    ''' The LogBuilder is created with the result and cannot be replaced, so everyone holding the
    ''' result appends to the same log.
    ''' </summary>
    Public ReadOnly Property OutputLog As LogBuilder
        Get
            Return _OutputLogBuilder
        End Get
    End Property

End Class

Public Class DataLoaderException
    Inherits Exception

    ''' <summary>
    ''' innerException defaults to Nothing, which gives an exception carrying only a message.
    ''' </summary>
    Public Sub New(message As String, Optional innerException As Exception = Nothing)
        MyBase.New(message, innerException)
    End Sub

End Class

<Runtime.Serialization.DataContract()>
Public Class TableMetaData

    <Runtime.Serialization.DataMember()>
    Public Columns As List(Of TableColumnMetaData)

End Class

<Runtime.Serialization.DataContract()>
Public Class TableColumnMetaData

    <Runtime.Serialization.DataMember()>
    Public ColumnName As String
    <Runtime.Serialization.DataMember()>
    Public DataTypeName As String
    <Runtime.Serialization.DataMember()>
    Public ColumnSize As Integer
    <Runtime.Serialization.DataMember()>
    Public NumericPrecision As Integer
    <Runtime.Serialization.DataMember()>
    Public NumericScale As Integer

End Class

<Runtime.Serialization.DataContract()>
Public Class DataLoaderStartupInformation

    <Runtime.Serialization.DataMember()>
    Public SecurityToken As String
    ''' <summary>
    ''' The empty-list initializer runs only on construction with New. DataContractSerializer
    ''' creates instances without running initializers, so after deserialization this field is
    ''' Nothing when the payload lacks it.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public SecondarySecurityTokens As New List(Of String)
    <Runtime.Serialization.DataMember()>
    Public MachineName As String
    <Runtime.Serialization.DataMember()>
    Public MachineId As String
    <Runtime.Serialization.DataMember()>
    Public OSFullName As String
    <Runtime.Serialization.DataMember()>
    Public OSPlatform As String
    <Runtime.Serialization.DataMember()>
    Public OSVersion As String
    <Runtime.Serialization.DataMember()>
    Public TotalPhysicalMemory As ULong
    <Runtime.Serialization.DataMember()>
    Public InstalledUICulture As String
    <Runtime.Serialization.DataMember()>
    Public Is64BitOperatingSystem As Boolean
    <Runtime.Serialization.DataMember()>
    Public Version As String
    <Runtime.Serialization.DataMember()>
    Public ConnectionId As String
    <Runtime.Serialization.DataMember()>
    Public IPAddress As String
    <Runtime.Serialization.DataMember()>
    Public HttpPort As Integer
    <Runtime.Serialization.DataMember()>
    Public InstallationFolder As String
    <Runtime.Serialization.DataMember()>
    Public IsPortable As Boolean

End Class

<Runtime.Serialization.DataContract()>
Public Class DataLoaderLogEntry

    ''' <summary>
    ''' Bracketed because Date is a Visual Basic keyword. The value is kept as a string, so no date
    ''' format is imposed here.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public [Date] As String
    <Runtime.Serialization.DataMember()>
    Public Name As String
    <Runtime.Serialization.DataMember()>
    Public Type As String
    <Runtime.Serialization.DataMember()>
    Public Status As String

End Class

<Runtime.Serialization.DataContract()>
Public Class DataLoaderSystemLogEntry

    <Runtime.Serialization.DataMember()>
    Public [Date] As String
    <Runtime.Serialization.DataMember()>
    Public Source As String
    <Runtime.Serialization.DataMember()>
    Public Level As String
    <Runtime.Serialization.DataMember()>
    Public Message As String

End Class

<Runtime.Serialization.DataContract()>
Public Class DataTableColumnInfo
    <Runtime.Serialization.DataMember()>
    Public ColumnName As String
    ''' <summary>
    ''' EmitDefaultValue False omits Label, InternalType and SourceType when they are Nothing, and
    ''' IsPrimaryKey when it is False. Readers must therefore treat a missing member as that
    ''' default.
    ''' </summary>
    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    Public Label As String
    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    Public InternalType As String
    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    Public IsPrimaryKey As Boolean
    <Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    Public SourceType As String
End Class
