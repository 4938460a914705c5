' Name and value pair serialized through DataContract, with both fields as data members.
Imports Dornetor.SSH.Enums

<Runtime.Serialization.DataContract>
Public Class SSOUserParameterAttributeValue
    <Runtime.Serialization.DataMember>
    Public ParameterName As String

    <Runtime.Serialization.DataMember>
    Public ParameterValue As String

End Class
