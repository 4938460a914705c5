namespace Dornetor.Enums
{
/// <summary>
/// Member order gives the underlying values 0 to 3; the second names are those the log writers
/// use, and Indent writes text untagged like None.
/// </summary>
public enum FormattingOptions
{
    Regular,
    Important,
    Error,
    Internal,
    None = Regular, Emphasis = Important, Negative = Error, Muted = Internal, Indent = Regular,
}
}
