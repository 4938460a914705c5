// Stand-in for a SQL Server: the T-SQL forms that this code's callers send (SqlServerHelper, DataLoadHelper)
// and that PostgreSQL reads otherwise, rewritten for PostgreSQL. Written from those callers and the public
// MS-TDS specification; it is no SQL Server.
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

static class SqlText
{
    const RegexOptions Opts = RegexOptions.IgnoreCase | RegexOptions.Singleline;

    /// <summary>The batch without the SET FMTONLY / SET NO_BROWSETABLE wrapping SqlClient adds for
    /// CommandBehavior.SchemaOnly and KeyInfo; tells whether each was switched on.</summary>
    public static string StripOptions(string sql, out bool fmtOnly, out bool keyInfo)
    {
        bool fmt = false, key = false;
        var rest = Regex.Replace(sql, @"\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\b\s*;?", m =>
        {
            if (m.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase))
            {
                if (m.Groups[1].Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) fmt = true; else key = true;
            }
            return " ";
        }, Opts);
        fmtOnly = fmt; keyInfo = key;
        return rest.Trim();
    }

    /// <summary>[bracket] quoting to "double quotes", TOP n to LIMIT n, COUNT_BIG to COUNT, sys.databases to
    /// the server's databases, INFORMATION_SCHEMA.TABLES to the database's own tables and views.</summary>
    public static string ToPostgres(string sql)
    {
        sql = Brackets(sql);
        sql = Regex.Replace(sql, @"\bCOUNT_BIG\s*\(", "COUNT(", Opts);
        sql = Regex.Replace(sql, @"\bsys\.databases\b",
            "(SELECT datname::text AS name FROM pg_database WHERE NOT datistemplate) AS databases", Opts);
        sql = Regex.Replace(sql, @"\bINFORMATION_SCHEMA\.TABLES\b",
            "(SELECT * FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema')) AS tables", Opts);
        var top = Regex.Match(sql, @"^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+(.*?)(\s*;?\s*)$", Opts);
        if (top.Success)
            sql = top.Groups[1].Value + top.Groups[3].Value + " LIMIT " + top.Groups[2].Value + top.Groups[4].Value;
        return sql;
    }

    /// <summary>Turns [name]] part] into "name] part", leaving string literals and quoted names as they are.</summary>
    static string Brackets(string sql)
    {
        var sb = new StringBuilder(sql.Length);
        for (int i = 0; i < sql.Length; i++)
        {
            char c = sql[i];
            if (c == '\'' || c == '"')
            {
                int end = sql.IndexOf(c, i + 1);
                while (end >= 0 && end + 1 < sql.Length && sql[end + 1] == c) end = sql.IndexOf(c, end + 2);
                if (end < 0) end = sql.Length - 1;
                sb.Append(sql, i, end - i + 1);
                i = end;
            }
            else if (c == '[')
            {
                var name = new StringBuilder();
                int j = i + 1;
                for (; j < sql.Length; j++)
                {
                    if (sql[j] == ']')
                    {
                        if (j + 1 < sql.Length && sql[j + 1] == ']') { name.Append(']'); j++; continue; }
                        break;
                    }
                    name.Append(sql[j]);
                }
                sb.Append('"').Append(name.Replace("\"", "\"\"")).Append('"');
                i = j;
            }
            else sb.Append(c);
        }
        return sb.ToString();
    }
}
