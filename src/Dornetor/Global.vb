' Declares the data contracts exchanged for a single sign-on attempt. SingleSignOnInfo is the
' request: Attribute-prefixed strings, company domain, application code, authenticator codes and
' the caller's client details. SingleSignOnResult is the answer: an authentication flag with error
' details, the resolved user values, and a copy of the request it answers. ClientRequestInfo and
' SSOUserParameterAttributeDefinition also carry Serializable, so formatter-based serializers
' accept them as well as DataContractSerializer.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SingleSignOnInfo
    <DataMember()> Public AttributeEmail As String
    <DataMember()> Public AttributeFirstName As String
    <DataMember()> Public AttributeLastName As String
    <DataMember()> Public AttributeTeamName As String
    <DataMember()> Public AttributeLogon As String
    ''' <summary>
    ''' The New initializer runs only on construction. DataContractSerializer does not run field
    ''' initializers when deserializing, so a payload without this member leaves it Nothing.
    ''' </summary>
    <DataMember()> Public AttributeUserParameters As New List(Of SSOUserParameterAttributeDefinition)
    <DataMember()> Public AttributeCanSignIn As String
    <DataMember()> Public LoginHubConnectionId As String
    <DataMember()> Public CompanyDomain As String
    ''' <summary>
    ''' Same as the list above: present after New, but Nothing after deserializing a payload that
    ''' lacks it.
    ''' </summary>
    <DataMember()> Public ClientRequestInfo As New ClientRequestInfo
    <DataMember()> Public ApplicationCode As String
    <DataMember()> Public AuthenticatorPINCode As String
    <DataMember()> Public AuthenticatorRecoveryCode As String
End Class

<DataContract()>
Public Class SingleSignOnResult
    <DataMember()> Public IsAuthenticated As Boolean
    <DataMember()> Public ErrorMessage As String
    <DataMember()> Public ErrorIsUnknown As Boolean
    <DataMember()> Public FirstName As String
    <DataMember()> Public LastName As String
    <DataMember()> Public Email As String
    <DataMember()> Public CanSignIn As String
    <DataMember()> Public TeamName As String
    <DataMember()> Public UserParameters As New List(Of SSOUserParameterAttributeValue)
    <DataMember()> Public CompanyDomain As String
    ''' <summary>
    ''' Unlike the request, no instance is created here, so this stays Nothing until assigned.
    ''' </summary>
    <DataMember()> Public ClientRequestInfo As ClientRequestInfo
    <DataMember()> Public ApplicationCode As String
    <DataMember()> Public AuthenticatorPINCode As String
    <DataMember()> Public AuthenticatorRecoveryCode As String
    ''' <summary>
    ''' Holds the request this result answers, so a receiver can still read request-only fields such
    ''' as LoginHubConnectionId.
    ''' </summary>
    <DataMember()> Public OriginalSingleSignOnInfo As SingleSignOnInfo
End Class

<Serializable(), DataContract()>
Public Class ClientRequestInfo
    <DataMember()> Public Browser As String
    <DataMember()> Public BrowserCultureCode As String
    ''' <summary>
    ''' Nullable so that an unset value stays distinct from False.
    ''' </summary>
    <DataMember()> Public BrowserSupportsCallback As Boolean?
    <DataMember()> Public BrowserSupportsXmlHttp As Boolean?
    <DataMember()> Public BrowserVersion As String
    <DataMember()> Public Device As String
    <DataMember()> Public IPAddress As String
    <DataMember()> Public OperatingSystem As String
    <DataMember()> Public OperatingSystemVersion As String
    <DataMember()> Public UserAgent As String
    <DataMember()> Public ScreenSize As String
End Class

<Serializable(), DataContract()>
Public Class SSOUserParameterAttributeDefinition
    <DataMember()> Public AttributeName As String
    <DataMember()> Public ParameterName As String
End Class
