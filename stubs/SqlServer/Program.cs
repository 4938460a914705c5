// Stand-in for a SQL Server: a small TDS 7.4 listener (without encryption) that the real Microsoft.Data.SqlClient
// talks to, handing logins and statements on to PostgreSQL through Npgsql. Written from the callers in this code
// (SqlServerHelper, DataLoadHelper, DataLoadInfo) and the public MS-TDS specification; it is no SQL Server.
// Start: dotnet SqlServerStandIn.dll --port 1433 --pg-host 127.0.0.1 --pg-port 5432 [--verbose]
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Npgsql;
using SqlServerStandIn;

int port = 1433, pgPort = 5432;
string pgHost = "127.0.0.1";
for (int i = 0; i + 1 < args.Length; i++)
{
    if (args[i] == "--port") port = int.Parse(args[++i]);
    else if (args[i] == "--pg-host") pgHost = args[++i];
    else if (args[i] == "--pg-port") pgPort = int.Parse(args[++i]);
}
Session.Verbose = args.Contains("--verbose");

var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SqlServerStandIn listening on 127.0.0.1:{port}, PostgreSQL at {pgHost}:{pgPort}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new Session(client, pgHost, pgPort).Run());
}

/// <summary>One client connection: PRELOGIN, LOGIN7, then SQL batches, RPC requests and attentions.</summary>
sealed class Session(TcpClient client, string pgHost, int pgPort)
{
    public static bool Verbose;
    readonly TdsStream tds = new(client.GetStream());
    NpgsqlConnection pg;

    public void Run()
    {
        try
        {
            using (client)
            {
                while (tds.Read() is { } message)
                {
                    var t = tds.Begin();
                    try
                    {
                        switch (message.Type)
                        {
                            case 0x12: PreLogin(t); break;
                            case 0x10: if (!Login(t, message.Data)) { t.End(); return; } break;
                            case 0x01 when pg != null: Batch(t, message.Data); break;
                            case 0x03 when pg != null: Rpc(t, message.Data); break;
                            case 0x06: t.DoneToken(Tokens.Done, Tokens.Attention, 0, 0); break; // cancel: the answer went out whole already
                            default: throw new NotSupportedException($"The stand-in does not handle TDS packets of type 0x{message.Type:X2} here.");
                        }
                    }
                    catch (AttentionException)
                    {
                        t.DoneToken(Tokens.Done, Tokens.Attention, 0, 0);
                    }
                    catch (Exception e)
                    {
                        if (Verbose) Console.Error.WriteLine(e);
                        // Every failure goes out as number 50000 for a PostgreSQL error or 40000
                        // for anything else, at severity 16, where SQL Server sends the number and
                        // severity of the error itself.
                        t.ErrorToken(e is PostgresException ? 50000 : 40000, 16, e is PostgresException pe ? pe.MessageText : e.Message);
                        t.DoneToken(message.Type == 0x03 ? Tokens.DoneProc : Tokens.Done, Tokens.Error, 0, 0);
                    }
                    t.End();
                }
            }
        }
        catch (Exception e) when (e is IOException or InvalidDataException or ObjectDisposedException) { }
        finally { pg?.Dispose(); }
    }

    /// <summary>PRELOGIN answer: version, encryption not supported, no instance, no MARS.</summary>
    static void PreLogin(Tokens t)
    {
        // SQL Server offers TLS in its PRELOGIN answer; this one answers NOT_SUP, so the login and
        // everything after it travel unencrypted.
        byte[][] options = [[16, 0, 0x07, 0xD0, 0, 0], [0x02], [0x00], [], [0x00]]; // VERSION, ENCRYPTION=NOT_SUP, INSTOPT, THREADID, MARS
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            t.Byte(i); t.Byte(offset >> 8); t.Byte(offset); t.Byte(0); t.Byte(options[i].Length);
            offset += options[i].Length;
        }
        t.Byte(0xFF);
        foreach (var o in options) t.Bytes(o);
    }

    /// <summary>LOGIN7 (MS-TDS 2.2.6.4): the login is checked by logging on to PostgreSQL with it.</summary>
    bool Login(Tokens t, byte[] d)
    {
        string Text(int at, bool password = false)
        {
            int offset = BitConverter.ToUInt16(d, at), chars = BitConverter.ToUInt16(d, at + 2);
            var bytes = d.AsSpan(offset, chars * 2).ToArray();
            if (password) // undo the LOGIN7 password scramble: XOR 0xA5, then swap the nibbles
                for (int i = 0; i < bytes.Length; i++) { int b = bytes[i] ^ 0xA5; bytes[i] = (byte)((b << 4 | b >> 4) & 0xFF); }
            return Encoding.Unicode.GetString(bytes);
        }
        int packetSize = BitConverter.ToInt32(d, 8);
        string user = Text(40), password = Text(44, true), database = Text(68);
        var csb = new NpgsqlConnectionStringBuilder
        {
            Host = pgHost, Port = pgPort, Username = user, Password = password,
            Database = database.Length > 0 ? database : null, PersistSecurityInfo = true, Timeout = 15,
        };
        if (Verbose) Console.Error.WriteLine($"login user={user} database={database} packet={packetSize}");
        try
        {
            // The login is checked against PostgreSQL roles and databases, not SQL Server logins;
            // an empty database name first reaches PostgreSQL's own default, the database named
            // like the user.
            pg = Open(csb);
        }
        catch (PostgresException e) when (e.SqlState == "3D000" && database.Length == 0)
        {
            csb.Database = "postgres"; // no database named like the user: the default database
            try { pg = Open(csb); } catch (Exception e2) { return LoginFailed(t, user, database, e2); }
        }
        catch (Exception e) { return LoginFailed(t, user, database, e); }

        if (packetSize >= 512 && packetSize <= 32767) tds.PacketSize = packetSize;
        t.EnvChange(1, pg.Database, "master");
        t.Sized(0xE3, x => { x.Byte(7); x.Byte(5); x.Bytes(Tokens.Collation); x.Byte(0); }); // SQL collation
        t.Sized(0xAD, x => // LOGINACK: SQL_TSQL, TDS 7.4, program name and version
        {
            x.Byte(1); x.Bytes([0x74, 0x00, 0x00, 0x04]); x.BVarChar("Microsoft SQL Server"); x.Bytes([16, 0, 0x07, 0xD0]);
        });
        t.EnvChange(4, tds.PacketSize.ToString(), "4096");
        t.DoneToken(Tokens.Done, 0, 0, 0);
        return true;
    }

    static NpgsqlConnection Open(NpgsqlConnectionStringBuilder csb)
    {
        var connection = new NpgsqlConnection(csb.ConnectionString);
        try { connection.Open(); return connection; }
        catch { connection.Dispose(); throw; }
    }

    /// <summary>SQL Server's own refusals: 4060 for a database the login cannot open (then 18456), else 18456.</summary>
    static bool LoginFailed(Tokens t, string user, string database, Exception e)
    {
        if (Verbose) Console.Error.WriteLine($"login refused: {e.Message}");
        if (e is PostgresException { SqlState: "3D000" or "42501" })
            t.ErrorToken(4060, 11, $"Cannot open database \"{database}\" requested by the login. The login failed.");
        t.ErrorToken(18456, 14, $"Login failed for user '{user}'.");
        t.DoneToken(Tokens.Done, Tokens.Error, 0, 0);
        return false;
    }

    /// <summary>SQLBatch (MS-TDS 2.2.6.7): ALL_HEADERS, then the statement text.</summary>
    void Batch(Tokens t, byte[] d)
    {
        // The ALL_HEADERS block, which carries the transaction descriptor, is skipped unread, so
        // the batch runs on the session's one PostgreSQL connection whatever transaction the
        // client names, unlike SQL Server.
        int headers = d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0;
        if (headers < 4 || headers > d.Length) headers = 0;
        Execute(t, Encoding.Unicode.GetString(d, headers, d.Length - headers), [], false);
        t.DoneToken(Tokens.Done, 0, 0, 0);
    }

    /// <summary>RPC request (MS-TDS 2.2.6.6): sp_executesql with its statement, declarations and parameters.</summary>
    void Rpc(Tokens t, byte[] d)
    {
        int headers = BitConverter.ToInt32(d, 0);
        var r = new RpcReader(d, headers);
        int nameLength = r.UShort();
        string proc = nameLength == 0xFFFF ? $"#{r.UShort()}" : r.Chars(nameLength); // #10 is sp_executesql
        r.UShort(); // option flags
        // Only sp_executesql is run, by name or by its id 10; SQL Server would run any stored
        // procedure or other special procedure such as sp_prepexec, which here fail with a
        // could-not-find error.
        if (proc != "#10" && !proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            throw new NotSupportedException($"Could not find stored procedure '{proc}'.");
        var parameters = new List<(string Name, object Value)>();
        while (!r.AtEnd) parameters.Add(r.Parameter());
        if (parameters.Count == 0 || parameters[0].Value is not string statement)
            throw new InvalidDataException("sp_executesql expects a statement.");
        // The second parameter, the declaration list, is dropped, so each value's type is whatever
        // Npgsql infers rather than the declared SQL Server type.
        Execute(t, statement, parameters.Skip(2).ToList(), true);
        // The return status is always 0, as no procedure body runs.
        t.Byte(0x79); t.Int(0); // RETURNSTATUS
        t.DoneToken(Tokens.DoneProc, 0, 0, 0);
    }

    /// <summary>Runs the statements on PostgreSQL and writes each result set (or its metadata only under
    /// SET FMTONLY ON, with key flags under SET NO_BROWSETABLE ON) and the rows affected.</summary>
    void Execute(Tokens t, string text, List<(string Name, object Value)> parameters, bool inProc)
    {
        if (Verbose) Console.Error.WriteLine($"sql: {text}");
        string sql = SqlText.ToPostgres(SqlText.StripOptions(text, out bool fmtOnly, out bool keyInfo));
        byte done = inProc ? Tokens.DoneInProc : Tokens.Done;
        if (sql.Length == 0) return;
        using var command = new NpgsqlCommand(sql, pg);
        foreach (var (name, value) in parameters)
            command.Parameters.AddWithValue(name.TrimStart('@'), value ?? DBNull.Value);
        var behavior = (fmtOnly ? CommandBehavior.SchemaOnly : 0) | (keyInfo ? CommandBehavior.KeyInfo : 0);
        using var reader = command.ExecuteReader(behavior);
        try { Results(t, reader, fmtOnly, keyInfo, done); }
        catch (AttentionException) { command.Cancel(); try { reader.Dispose(); } catch (Exception) { } throw; }
    }

    static void Results(Tokens t, NpgsqlDataReader reader, bool fmtOnly, bool keyInfo, byte done)
    {
        do
        {
            if (reader.FieldCount == 0) continue;
            var columns = Describe(reader, keyInfo);
            t.Byte(0x81); t.UShort(columns.Count);
            foreach (var c in columns) c.WriteMetadata(t);
            if (keyInfo) KeyTokens(t, columns);
            long rows = 0;
            var values = new object[columns.Count];
            while (!fmtOnly && reader.Read())
            {
                for (int i = 0; i < values.Length; i++) values[i] = reader.IsDBNull(i) ? null : Value(reader, i, columns[i]);
                t.Byte(0xD1); // ROW
                for (int i = 0; i < values.Length; i++) columns[i].WriteValue(t, values[i]);
                rows++;
                t.Flush();
            }
            t.DoneToken(done, (ushort)(Tokens.More | (fmtOnly ? 0 : Tokens.Count)), 0xC1, rows); // 0xC1: SELECT
        } while (reader.NextResult());
        reader.Close();
        if (reader.RecordsAffected >= 0 && !fmtOnly) t.DoneToken(done, Tokens.More | Tokens.Count, 0, reader.RecordsAffected);
    }

    static List<TdsColumn> Describe(NpgsqlDataReader reader, bool keyInfo)
    {
        var columns = new List<TdsColumn>();
        foreach (var s in reader.GetColumnSchema())
        {
            var c = TdsColumn.From(s.TypeOID, s.ColumnSize, s.NumericPrecision, s.NumericScale);
            c.Name = s.ColumnName == "?column?" ? "" : s.ColumnName; // SQL Server leaves such a column unnamed
            c.Nullable = s.AllowDBNull != false;
            if (keyInfo)
            {
                c.Key = s.IsKey == true;
                if (s.BaseTableName != null) c.Table = (s.BaseSchemaName ?? "", s.BaseTableName);
                if (s.BaseColumnName != null && s.BaseColumnName != c.Name) c.BaseName = s.BaseColumnName;
            }
            columns.Add(c);
        }
        return columns;
    }

    /// <summary>TABNAME and COLINFO (MS-TDS 2.2.7.23, 2.2.7.3): each column's table and key flag.</summary>
    static void KeyTokens(Tokens t, List<TdsColumn> columns)
    {
        var tables = columns.Where(c => c.Table != default).Select(c => c.Table).Distinct().ToList();
        t.Sized(0xA4, x => { foreach (var (s, n) in tables) { x.Byte(2); x.UsVarChar(s); x.UsVarChar(n); } });
        t.Sized(0xA5, x =>
        {
            for (int i = 0; i < columns.Count; i++)
            {
                var c = columns[i];
                int table = tables.IndexOf(c.Table) + 1; // 0: an expression, no table
                x.Byte(i + 1); x.Byte(table);
                x.Byte((table == 0 ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (c.BaseName != null ? 0x20 : 0));
                if (c.BaseName != null) x.BVarChar(c.BaseName);
            }
        });
    }

    static object Value(NpgsqlDataReader reader, int i, TdsColumn c) => c.Type switch
    {
        0x28 or 0x2A or 0x2B => reader.GetFieldValue<DateTime>(i),
        0x29 => reader.GetFieldValue<TimeSpan>(i),
        _ => reader.GetValue(i),
    };
}
