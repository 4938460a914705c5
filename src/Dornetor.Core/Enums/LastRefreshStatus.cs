/*
 * Two lowercase string values saying whether the last refresh succeeded or failed.
 */
namespace Dornetor.Enums
{
public struct LastRefreshStatus
{
    public const string Succeeded = "succeeded";
    public const string Failed = "failed";
}
}
