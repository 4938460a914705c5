using System;
using Dornetor.Types;

namespace Dornetor.Data
{
/// <summary>
/// Helper methods to deal with Microsoft SQL Server.
/// </summary>
public static class SqlServerUtils
{
    /// <summary>
    /// The maximum allowed length for a column name (Microsoft SQL Server).
    /// </summary>
    public const int COLUMN_NAME_MAX_LENGTH = 128;

    /// <summary>
    /// Quotes a name, table, or column name.
    /// </summary>
    public static string QuoteName(string name)
    {
        if (name == null) throw new ArgumentNullException(nameof(name));
        return StringUtils.SquareQuote(name);
    }

    public static string QuoteNames(string table, string column)
    {
        return QuoteName(table) + "." + QuoteName(column);
    }

    /// <summary>
    /// Quotes the <paramref name="str"/> as a unicode string litteral.
    /// </summary>
    /// <param name="str">The string to quote.</param>
    public static string QuoteUnicodeString(string str)
    {
        // The N prefix marks a Unicode literal; unlike the PostgreSQL helper, null is not turned
        // into NULL here.
        return "N" + StringUtils.Quote(str);
    }

    /// <summary>
    /// Estimates a down-bound size of the given table once bulk-inserted into a Microsoft SQL Server database.
    /// </summary>
    /// <param name="table">The table for which to estimate the size.</param>
    public static long EstimateSize(Table table)
    {
        // A lower bound, not an exact size: types not listed add nothing, and per-row overhead is
        // approximate.
        long rowsCount = table.Rows.Count;

        if (rowsCount == 0) 
            return 0;

        // Compute the row size first
        long size = (6 + (table.Columns.Count + 7) / 8) * rowsCount;
        foreach (Column column in table.Columns)
        {
            // A column with an unparsable type fails here since the result is used without a null
            // check.
            InternalType type = column.GetInternalType();
            switch (type.Enum)
            {
                case "binary":
                    size += type.Length * rowsCount;
                    break;
                case "varbinary":
                    foreach (Row r in table.Rows)
                        size += 2 + ((r[column] as byte[])?.Length ?? 0);
                    break;
                case "guid":
                    size += 16 * rowsCount;
                    break;
                case "text":
                case "json":
                    foreach (Row r in table.Rows)
                        size += 2 + ((r[column] as string)?.Length ?? 0) * 2;
                    break;
                case "textsimple":
                    foreach (Row r in table.Rows)
                        size += 2 +  ((r[column] as string)?.Length ?? 0);
                    break;
                case "bit":
                case "byte":
                    size += rowsCount;
                    break;
                case "single":
                case "int32":
                    size += 4 * rowsCount;
                    break;
                case "double":
                case "int64":
                case "datetime_old":
                case "money":
                    size += 8 * rowsCount;
                    break;
                case "int16":
                    size += 2 * rowsCount;
                    break;
                case "date":
                    size += 3 * rowsCount;
                    break;
                case "datetimesmall":
                    size += 4 * rowsCount;
                    break;
                case "datetime":
                    // Length is read as the fractional-seconds precision: up to 2 digits take 6
                    // bytes, 3 or 4 take 7, more take 8.
                    switch (type.Length)
                    {
                        case <= 2:
                            size += 6 * rowsCount;
                            break;
                        case <= 4:
                            size += 7 * rowsCount;
                            break;
                        default:
                            size += 8 * rowsCount;
                            break;
                    }
                    break;
                case "datetimeoffset":
                    size += 10 * rowsCount;
                    break;
                case "time":
                    size += 5 * rowsCount;
                    break;
                case "duration":
                    size += 8 * rowsCount;
                    break;
                case "moneysmall":
                    size += 4 * rowsCount;
                    break;
                case "id":
                    size += 8 * rowsCount;
                    break;
                case "percentage":
                case "decimalstrict":
                    // Length is read as precision: below 9 takes 5 bytes, below 19 takes 9, below
                    // 28 takes 13, otherwise 17.
                    switch (type.Length)
                    {
                        case < 9:
                            size += 5 * rowsCount;
                            break;
                        case < 19:
                            size += 9 * rowsCount;
                            break;
                        case < 28:
                            size += 13 * rowsCount;
                            break;
                        default:
                            size += 17 * rowsCount;
                            break;
                    }
                    break;
            }
        }

        return size;
    }

    /// <summary>
    /// Get an internal type using a Microsoft SQL Server type name and parameters.
    /// </summary>
    /// <param name="sqlType">The Microsoft SQL Server type name.</param>
    /// <param name="parameters">The type parameters.</param>
    public static InternalType GetInternalType(string sqlType, params object[] parameters)
    {
        return InternalType.FromSql(sqlType, parameters);
    }
}
}
