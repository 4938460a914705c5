using System;

namespace Dornetor.Data
{
/// <summary>
/// Utility and extension methods for MySQL database providers.
/// </summary>
public static class MySqlUtils
{
    /// <summary>
    /// Quotes a name, table, or column name.
    /// </summary>
    public static string QuoteName(string name)
    {
        if (name == null) throw new ArgumentNullException(nameof(name));
        // Backticks inside the name are doubled so the result stays one quoted identifier.
        return $"`{name.Replace("`", "``")}`";
    }
}
}
