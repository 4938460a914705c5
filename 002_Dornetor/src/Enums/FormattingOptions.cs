namespace Dornetor.Enums
{
/// <summary>
/// Member order gives the underlying values 0 to 3.
/// </summary>
public enum FormattingOptions
{
    Regular,
    Important,
    Error,
    Internal,
}
}
