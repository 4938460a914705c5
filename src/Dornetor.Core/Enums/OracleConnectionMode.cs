/*
 * Oracle connection modes as strings; only Normal is lowercase, the others upper-case.
 */
namespace Dornetor.Enums
{
public struct OracleConnectionMode
{
    public const string Normal = "normal";
    public const string SYSDBA = "SYSDBA";
    public const string SYSOPER = "SYSOPER";
}
}
