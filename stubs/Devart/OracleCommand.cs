// Stand-in for Devart dotConnect for Oracle's OracleCommand (not the vendor's code), written from
// OracleHelper: the statement runs on PostgreSQL through Npgsql. The one piece of Oracle syntax the
// helper sends that PostgreSQL 15 refuses, a subquery in FROM without a name, is given a name;
// ExecutePageReader pages on the server with LIMIT and OFFSET.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text;
using Npgsql;

namespace Devart.Data.Oracle
{
    public class OracleCommand : DbCommand
    {
        private readonly NpgsqlCommand _inner = new NpgsqlCommand();
        private NpgsqlCommand _running;
        private OracleConnection _connection;

        public OracleCommand(string commandText, OracleConnection connection)
        {
            CommandText = commandText;
            _connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get => _inner.CommandTimeout; set => _inner.CommandTimeout = value; }
        public override CommandType CommandType { get => _inner.CommandType; set => _inner.CommandType = value; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get => _inner.UpdatedRowSource; set => _inner.UpdatedRowSource = value; }
        protected override DbConnection DbConnection { get => _connection; set => _connection = (OracleConnection)value; }
        protected override DbParameterCollection DbParameterCollection => _inner.Parameters;
        protected override DbTransaction DbTransaction { get => _inner.Transaction; set => _inner.Transaction = (NpgsqlTransaction)value; }

        public new OracleDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);

        public new OracleDataReader ExecuteReader(CommandBehavior behavior) => (OracleDataReader)ExecuteDbDataReader(behavior);

        /// <summary>
        /// Every execute path here runs the text through ToPostgres and then on the Npgsql
        /// connection, whereas dotConnect sends CommandText unchanged to an Oracle server.
        /// </summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) =>
            new OracleDataReader(Prepared(_inner, ToPostgres(CommandText)).ExecuteReader(behavior), _connection.TrimFixedChar);

        /// <summary>
        /// Reads at most <paramref name="maxRecords"/> rows from row <paramref name="startRecord"/> (0 is
        /// the first) of a SELECT statement; the server skips and stops.
        /// </summary>
        public OracleDataReader ExecutePageReader(CommandBehavior behavior, int startRecord, int maxRecords)
        {
            if (!CommandText.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Paging execute allowed only for select statements.");
            var page = new NpgsqlCommand { CommandTimeout = CommandTimeout, Transaction = _inner.Transaction };
            foreach (NpgsqlParameter parameter in _inner.Parameters) page.Parameters.Add(parameter.Clone());
            page.Parameters.AddWithValue("oracle_page_start", startRecord);
            page.Parameters.AddWithValue("oracle_page_max", maxRecords);
            var text = $"SELECT * FROM (\n{ToPostgres(CommandText)}\n) AS oracle_page LIMIT @oracle_page_max OFFSET @oracle_page_start";
            return new OracleDataReader(Prepared(page, text).ExecuteReader(behavior), _connection.TrimFixedChar);
        }

        public override object ExecuteScalar() => Prepared(_inner, ToPostgres(CommandText)).ExecuteScalar();
        public override int ExecuteNonQuery() => Prepared(_inner, ToPostgres(CommandText)).ExecuteNonQuery();
        public override void Cancel() => _running?.Cancel();
        /// <summary>
        /// Prepare does nothing in this stub, whereas dotConnect prepares the statement on the
        /// server.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => _inner.CreateParameter();

        private NpgsqlCommand Prepared(NpgsqlCommand command, string text)
        {
            command.Connection = _connection.Inner;
            command.CommandText = text;
            _running = command;
            return command;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }

        private static readonly HashSet<string> NotAnAlias = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "INTERSECT", "MINUS", "EXCEPT", "JOIN", "INNER", "LEFT",
            "RIGHT", "FULL", "CROSS", "NATURAL", "ON", "USING", "CONNECT", "START", "FETCH", "OFFSET", "FOR", "WINDOW"
        };

        /// <summary>
        /// Oracle lets a subquery after FROM or JOIN go without a name; PostgreSQL 15 does not, so each
        /// such subquery is given one. Quoted text and comments are left alone.
        /// </summary>
        internal static string ToPostgres(string sql)
        {
            if (sql == null) return null;
            var result = new StringBuilder(sql);
            var open = new Stack<bool>();
            var inserts = new List<int>();
            string lastWord = null;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '"') { i = sql.IndexOf(c, i + 1); if (i < 0) break; lastWord = null; }
                else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { i = sql.IndexOf('\n', i); if (i < 0) break; }
                else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*') { i = sql.IndexOf("*/", i + 2, StringComparison.Ordinal) + 1; if (i < 1) break; }
                else if (char.IsLetter(c) || c == '_')
                {
                    int start = i;
                    while (i + 1 < sql.Length && (char.IsLetterOrDigit(sql[i + 1]) || sql[i + 1] == '_' || sql[i + 1] == '$')) i++;
                    lastWord = sql.Substring(start, i - start + 1);
                }
                else if (c == '(') { open.Push("FROM".Equals(lastWord, StringComparison.OrdinalIgnoreCase) || "JOIN".Equals(lastWord, StringComparison.OrdinalIgnoreCase)); lastWord = null; }
                else if (c == ')')
                {
                    if (open.Count > 0 && open.Pop())
                    {
                        int next = i + 1;
                        while (next < sql.Length && char.IsWhiteSpace(sql[next])) next++;
                        int end = next;
                        while (end < sql.Length && (char.IsLetterOrDigit(sql[end]) || sql[end] == '_' || sql[end] == '"')) end++;
                        if (end == next || NotAnAlias.Contains(sql.Substring(next, end - next))) inserts.Add(i + 1);
                    }
                    lastWord = null;
                }
                else if (!char.IsWhiteSpace(c)) lastWord = null;
            }
            for (int k = inserts.Count - 1; k >= 0; k--) result.Insert(inserts[k], $" AS oracle_subquery{k + 1}");
            return result.ToString();
        }
    }
}
