namespace Dornetor.Enums
{
/// <summary>
/// Authentication types supported by Dornetor' connectors.
/// </summary>
public struct ConnectorAuthenticationType
{
    /// <summary>
    /// Connector authentication identifiers; these strings are matched exactly, so changing one
    /// breaks stored values that use it.
    /// </summary>
    public const string Anonymous = "anonymous";

    /// <summary>
    /// The API key authentication type.
    /// </summary>
    public const string ApiKey = "apikey";

    /// <summary>
    /// The API token authentication type.
    /// </summary>
    public const string ApiToken = "apitoken";

    /// <summary>
    /// The API ID Token authentication type.
    /// </summary>
    public const string ApiIdToken = "apiidtoken";

    /// <summary>
    /// The cloud authentication value used with in Azure AD authentication.
    /// </summary>
    public const string AzureADPassword = "activedirectorypassword";

    /// <summary>
    /// The cloud authentication value used with Azure AD integrate authentication.
    /// </summary>
    public const string AzureADIntegrated = "activedirectoryintegrated";

    /// <summary>
    /// The client authentication type 'user name and password'.
    /// </summary>
    public const string UserCredentials = "usercredentials";

    /// <summary>
    /// The AWS secret key authentication type.
    /// </summary>
    public const string AccessSecretKey = "accesssecretkey";

    public const string ConnectionString = "connectionstring";


    /// <summary>
    /// The Comsumer key authentication type.
    /// </summary>
    public const string ConsumerKeySecret = "comsumerkeysecret";

    /// <summary>
    /// The DSN connection authentication type.
    /// </summary>
    public const string DsnConnection = "dsnconnectionstring";

    /// <summary>
    /// The OAuth authentication type.
    /// </summary>
    public const string OAuth = "oauth";

    /// <summary>
    /// The OAuth authentication type with authorization code grant type.
    /// </summary>
    public const string OAuth2AuthorizationCode = "oauth2_authorization_code";

    /// <summary>
    /// The OAuth authentication type with client credentilas grant type.
    /// </summary>
    public const string OAuth2ClientCredentials = "oauth2_client_credentials";

    public const string OAuth2ClientCredentialsCertificate = "oauth2_client_credentials_certificate";

    /// <summary>
    /// The SAS authentication type.
    /// </summary>
    public const string SharedAccessSignature = "sharedaccesssignature";

    public const string ServiceAccountKey = "serviceaccountkey";

    /// <summary>
    /// User name and password authentication for DataLoader.
    /// </summary>
    public const string DataLoaderSession = "session";

    /// <summary>
    /// User name and password authentication for DataLoader, with option to impersonate a user.
    /// </summary>
    public const string DataLoaderSessionImpersonate = "impersonate";

    public const string OAuth2BambooHR = "oauth2_bamboohr";

    public const string SnowflakeKeyPair = "snowflake_keypair";

    public const string OAuth2AuthorizationCodeCustomClients = "oauth2_authorization_code_custom_clients";

    public const string Basic = "basic";

    public const string Digest = "digest";

    public const string OAuth10 = "oauth10";

    public const string OAuth20 = "oauth20";

    public const string AWSSignature = "awssignature";

    public const string Bearer = "bearer";

    public const string Custom = "custom";
}
}
