namespace Dornetor.Json
{
/// <summary>
/// Picks how JSON is shaped by where it goes.
/// </summary>
public enum SerializationType
{
    /// <summary>
    /// JSON sent over internal services (i.e. Server/ServerApp).
    /// </summary>
    Internal,

    /// <summary>
    /// JSON sent to external systems (i.e. Server to client, ServerApp to Server).
    /// </summary>
    External,
}
}
