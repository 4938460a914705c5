/*
 * Upper-case status strings for test log entries, from success and error to end.
 */
namespace Dornetor.Enums
{
public struct TestLogStatus
{
    public const string Success = "SUCCESS";
    public const string Error = "ERROR";
    public const string Waiting = "WAITING";
    public const string Info = "INFO";
    public const string End = "END";
}
}
