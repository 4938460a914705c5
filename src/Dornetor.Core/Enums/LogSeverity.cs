/*
 * Severity levels from 1 to 3; the default value 0 matches no member.
 */
namespace Dornetor.Enums
{
public enum LogSeverity
{
    Information = 1,
    Warning = 2,
    Critical = 3
}
}
