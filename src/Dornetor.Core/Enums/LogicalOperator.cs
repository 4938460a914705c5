/*
 * Logical operators whose Description attributes repeat the member names in upper case.
 */
using System.ComponentModel;

namespace Dornetor.Enums
{
public enum LogicalOperator
{
    [Description("AND")]
	AND,
    [Description("OR")]
    OR
}
}
