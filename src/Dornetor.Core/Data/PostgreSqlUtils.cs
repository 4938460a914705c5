using System;
using System.Collections;
using System.Globalization;
using System.Linq;
using Dornetor.Types;

namespace Dornetor.Data
{
/// <summary>
/// Utility and extension methods for PostgreSQL database providers.
/// </summary>
public static class PostgreSqlUtils
{
    /// <summary>
    /// Quotes a name, table, or column name.
    /// </summary>
    public static string QuoteName(string name)
    {
        if (name == null) throw new ArgumentNullException(nameof(name));
        return StringUtils.DoubleQuote(name);
    }

    public static string QuoteNames(string table, string column)
    {
        return QuoteName(table) + "." + QuoteName(column);
    }

    /// <summary>
    /// Unquote a quoted name (e.g. "a""New name", [Another "" new name]) to [a"New name] and [Another " new name].
    /// Note that quoted names can be either double quotes ("), or brackets ([]). The <paramref name="quotedName"/> will be returned as is if it is not quoted.
    /// </summary>
    /// <param name="quotedName">The quoted name to unquote.</param>
    public static string FromQuotedname(string quotedName)
    {
        // Null passes through rather than throwing, unlike the quoting methods.
        if (quotedName == null) return null;
        // Both bracket and double-quote forms are accepted; the doubled closing character inside
        // is collapsed back to one.
        if (quotedName.StartsWith("[") && quotedName.EndsWith("]"))
            return quotedName.Substring(1, quotedName.Length - 2).Replace("]]", "]");
        else if (quotedName.StartsWith("\"") && quotedName.EndsWith("\""))
            return quotedName.Substring(1, quotedName.Length - 2).Replace("\"\"", "\"");
        // A name that is not wrapped in matching delimiters comes back unchanged.
        return quotedName;
    }

    /// <summary>
    /// Quotes the <paramref name="str"/> as a string litteral.
    /// </summary>
    /// <param name="str">The string to quote.</param>
    public static string QuoteString(string str)
    {
        // Null becomes the bare keyword NULL, not a quoted empty string.
        if (str == null) return "NULL";
        return StringUtils.Quote(str);
    }

    /// <summary>
    /// Converts to string any supported type object into a PostgreSQL string representation.
    /// </summary>
    /// <param name="value">The value object to represent in PostgreSQL.</param>
    public static string Stringify(object value)
    {
        // Order matters: string is tested before IEnumerable, since a string is itself enumerable
        // and would otherwise become a list of characters.
        if (value == null) return "NULL";

        if (value is string) return QuoteString((string)value);
        // Booleans are written as 1 and 0, not true and false.
        if (value is bool) return (bool)value ? "1" : "0";
        if (value is bool?) return ((bool?)value).Value ? "1" : "0";
        if (value is long || value is long? || value is int || value is int? || value is short || value is short? || value is byte || value is byte? || value is ulong || value is ulong? || value is uint || value is uint? || value is ushort || value is ushort? || value is sbyte || value is sbyte?) return value.ToString();
        // Only to the second, in the invariant culture; fractional seconds and the kind of the
        // DateTime are dropped.
        if (value is DateTime) return "'" + ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
        if (value is DateTime?) return "'" + ((DateTime?)value).Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
        if (value is DateTimeOffset) return "'" + ((DateTimeOffset)value).ToISOString() + "'";
        if (value is DateTimeOffset?) return "'" + ((DateTimeOffset?)value).Value.ToISOString() + "'";
        // Bytes become a bytea literal in hex format, e.g. {0x0A, 0xFF} gives '\x0AFF'::bytea.
        if (value is byte[]) return "'\\x" + BitConverter.ToString((byte[])value).Replace("-", "") + "'::bytea";
        // Other collections become a parenthesized list, each item stringified recursively, e.g.
        // {1, "a"} gives (1, 'a'), fit for an IN clause.
        if (value is IEnumerable) return "(" + String.Join(", ", ((IEnumerable)value).Cast<object>().Select(v => Stringify(v))) + ")";

        // Anything else falls back to its ToString as a quoted string literal.
        return QuoteString(value.ToString());
    }

    public static InternalType GetInternalType(string postgresType, params object[] parameters)
    {
        return InternalType.FromPostgres(postgresType, parameters);
    }
}
}
