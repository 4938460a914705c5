/*
 * Names two Snowflake item kinds as upper-case constants; All reads every public field by
 * reflection, so any constant added here joins its list.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Dornetor.Enums
{
    public struct SnowflakeItem
    {
        public const string Warehouses = "WAREHOUSES";
        public const string Roles = "ROLES";

        public static List<string> All()
        {
            return typeof(SnowflakeItem).GetFields().Select(x => x.GetValue(null).ToString()).ToList();
        }
    }
}
