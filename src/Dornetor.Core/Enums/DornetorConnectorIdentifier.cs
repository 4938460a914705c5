/*
 * Holds one integer connector identifier as a constant, so it can be used in switch cases.
 */
namespace Dornetor.Enums
{
public struct DornetorConnectorIdentifier
{
    public const int FileStorage1 = -10;
}
}
