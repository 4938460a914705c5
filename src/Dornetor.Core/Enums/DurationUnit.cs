/*
 * Names of duration units as lowercase string constants, listed from the smallest unit to the
 * largest.
 */
namespace Dornetor.Enums
{
/// <summary>
/// Having only const fields, the struct needs no instance to use its values.
/// </summary>
public struct DurationUnit
{
    public const string Nanoseconds = "nanoseconds";
    public const string Microseconds = "microseconds";
    public const string Milliseconds = "milliseconds";
    public const string Seconds = "seconds";
    public const string Minutes = "minutes";
    public const string Hours = "hours";
    public const string Days = "days";
    public const string Weeks = "weeks";
    public const string Months = "months";
    public const string Years = "years";
}
}
