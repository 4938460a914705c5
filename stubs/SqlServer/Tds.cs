// Stand-in for a SQL Server: TDS 7.4 packets, response tokens and the data types of result columns and RPC
// parameters, written from the public MS-TDS specification (2.2.3 packets, 2.2.5 data types, 2.2.7 tokens)
// for what Microsoft.Data.SqlClient needs from the callers in this code. It is no SQL Server.
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads whole TDS messages and writes responses split into packets of the negotiated size.</summary>
sealed class TdsStream(Stream stream)
{
    public int PacketSize = 4096;
    readonly MemoryStream pending = new();
    byte packetId;

    /// <summary>The next message (packet type and payload of all its packets), or null when the client left.</summary>
    public (byte Type, byte[] Data)? Read()
    {
        var data = new MemoryStream();
        var header = new byte[8];
        byte type;
        while (true)
        {
            if (!Fill(header)) return null;
            type = header[0];
            int length = (header[2] << 8) | header[3];
            if (length < 8) throw new InvalidDataException("bad packet length");
            var body = new byte[length - 8];
            if (!Fill(body)) return null;
            data.Write(body);
            if ((header[1] & 0x01) != 0) break; // EOM
        }
        return (type, data.ToArray());
    }

    bool Fill(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = stream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    /// <summary>Token bytes of the response being built; full packets go out as it grows.</summary>
    public Tokens Begin() { pending.SetLength(0); packetId = 1; return new Tokens(this, pending); }

    /// <summary>Sends the full packets; with cut also the rest as a shorter packet, with last as the final one.</summary>
    internal void Send(bool last, bool cut = false)
    {
        // An ATTENTION (cancel) sent while a long result streams out stops it.
        if (!last && stream is System.Net.Sockets.NetworkStream ns && ns.DataAvailable && Read() is { Type: 0x06 })
            throw new AttentionException();
        int max = PacketSize - 8;
        var buffer = pending.GetBuffer();
        int offset = 0, length = (int)pending.Length;
        while (length - offset > max || ((last || cut) && offset < length) || (last && offset == length))
        {
            int size = Math.Min(max, length - offset);
            bool eom = last && offset + size == length;
            var header = new byte[] { 0x04, (byte)(eom ? 1 : 0), (byte)((size + 8) >> 8), (byte)(size + 8), 0, 0, packetId++, 0 };
            stream.Write(header);
            stream.Write(buffer, offset, size);
            offset += size;
            if (eom) break;
        }
        var rest = buffer.AsSpan(offset, length - offset).ToArray();
        pending.SetLength(0);
        pending.Write(rest);
        if (last) stream.Flush();
    }
}

sealed class AttentionException : Exception { }

/// <summary>Writes the tokens of one response (type 4, tabular result).</summary>
sealed class Tokens(TdsStream owner, MemoryStream s)
{
    public const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    public const ushort More = 0x01, Error = 0x02, Count = 0x10, Attention = 0x20;
    public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // LCID 1033, case-insensitive

    public void Byte(int b) => s.WriteByte((byte)b);
    public void Bytes(ReadOnlySpan<byte> b) => s.Write(b);
    public void UShort(int v) { Byte(v); Byte(v >> 8); }
    public void Int(long v) { for (int i = 0; i < 4; i++) Byte((int)(v >> (8 * i))); }
    public void Long(long v) { for (int i = 0; i < 8; i++) Byte((int)(v >> (8 * i))); }
    public void BVarChar(string t) { Byte(t.Length); Bytes(Encoding.Unicode.GetBytes(t)); }
    public void UsVarChar(string t) { UShort(t.Length); Bytes(Encoding.Unicode.GetBytes(t)); }

    /// <summary>Sends the full packets so far (long results stream out while they are read).</summary>
    public void Flush() { if (s.Length >= owner.PacketSize) owner.Send(false); }
    public void End() => owner.Send(true);

    /// <summary>Bytes left in the packet being filled, past `ahead` more bytes.</summary>
    public int Room(int ahead = 0) { int max = owner.PacketSize - 8; return max - (int)((s.Length + ahead) % max); }
    public void Cut() => owner.Send(false, cut: true);

    /// <summary>A token with a USHORT length in front of its body.</summary>
    public void Sized(byte token, Action<Tokens> body)
    {
        var inner = new MemoryStream();
        body(new Tokens(owner, inner));
        Byte(token); UShort((int)inner.Length); Bytes(inner.ToArray());
    }

    public void DoneToken(byte token, ushort status, int curCmd, long rows)
    {
        Byte(token); UShort(status); UShort(curCmd); Long(rows);
    }

    public void ErrorToken(int number, int @class, string message, int state = 1) => Sized(0xAA, t =>
    {
        t.Int(number); t.Byte(state); t.Byte(@class); t.UsVarChar(message);
        t.BVarChar("SqlServerStandIn"); t.BVarChar(""); t.Int(1);
    });

    public void EnvChange(int type, string newValue, string oldValue) => Sized(0xE3, t =>
    {
        t.Byte(type); t.BVarChar(newValue); t.BVarChar(oldValue);
    });
}

/// <summary>A result column as SqlClient sees it: its TDS type info and how its values are written.</summary>
sealed class TdsColumn
{
    public string Name = "";
    public bool Nullable = true, Key;
    public (string Schema, string Name) Table; // the column's table, for KeyInfo
    public string BaseName;           // the table's column name when it differs from Name
    public byte Type;                 // TDS type byte
    public int Length, Precision, Scale;
    public bool Plp => (Type == 0xE7 || Type == 0xA5) && Length == 0xFFFF;

    /// <summary>Maps a PostgreSQL type (by OID, with size/precision/scale from the row description).</summary>
    public static TdsColumn From(uint oid, int? size, int? precision, int? scale)
    {
        var c = new TdsColumn();
        switch (oid)
        {
            case 21: c.Type = 0x26; c.Length = 2; break;        // int2 -> smallint
            case 23: c.Type = 0x26; c.Length = 4; break;        // int4 -> int
            case 20: c.Type = 0x26; c.Length = 8; break;        // int8 -> bigint
            case 16: c.Type = 0x68; c.Length = 1; break;        // bool -> bit
            case 700: c.Type = 0x6D; c.Length = 4; break;       // float4 -> real
            case 701: c.Type = 0x6D; c.Length = 8; break;       // float8 -> float
            case 1700:                                          // numeric -> decimal(p,s)
                c.Type = 0x6A;
                c.Precision = precision is > 0 and <= 38 ? precision.Value : 38;
                c.Scale = precision is > 0 and <= 38 ? scale ?? 0 : 10;
                c.Length = c.Precision <= 9 ? 5 : c.Precision <= 19 ? 9 : c.Precision <= 28 ? 13 : 17;
                break;
            case 1082: c.Type = 0x28; break;                    // date -> date
            case 1083: c.Type = 0x29; c.Scale = 7; break;       // time -> time(7)
            case 1114: c.Type = 0x2A; c.Scale = 7; break;       // timestamp -> datetime2(7)
            case 1184: c.Type = 0x2B; c.Scale = 7; break;       // timestamptz -> datetimeoffset(7)
            case 2950: c.Type = 0x24; c.Length = 16; break;     // uuid -> uniqueidentifier
            case 17: c.Type = 0xA5; c.Length = 0xFFFF; break;   // bytea -> varbinary(max)
            default:                                            // text, varchar, char, name, others -> nvarchar
                c.Type = 0xE7;
                c.Length = oid == 19 ? 256 : size is > 0 and <= 4000 ? size.Value * 2 : 0xFFFF;
                break;
        }
        return c;
    }

    public void WriteMetadata(Tokens t)
    {
        t.Int(0); // UserType
        t.UShort((Nullable ? 0x01 : 0) | 0x08 | (Key ? 0x4000 : 0)); // fNullable, usUpdateable unknown, fKey
        t.Byte(Type);
        switch (Type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x24: t.Byte(Length); break;
            case 0x6A: t.Byte(Length); t.Byte(Precision); t.Byte(Scale); break;
            case 0x29: case 0x2A: case 0x2B: t.Byte(Scale); break;
            case 0xE7: t.UShort(Length); t.Bytes(Tokens.Collation); break;
            case 0xA5: t.UShort(Length); break;
        }
        t.BVarChar(Name);
    }

    public void WriteValue(Tokens t, object v)
    {
        if (v == null || v is DBNull)
        {
            if (Plp) t.Long(-1);
            else if (Type == 0xE7 || Type == 0xA5) t.UShort(0xFFFF);
            else t.Byte(0);
            return;
        }
        switch (Type)
        {
            case 0x26: t.Byte(Length); for (int i = 0; i < Length; i++) t.Byte((int)(Convert.ToInt64(v) >> (8 * i))); break;
            case 0x68: t.Byte(1); t.Byte((bool)v ? 1 : 0); break;
            case 0x6D:
                t.Byte(Length);
                t.Bytes(Length == 4 ? BitConverter.GetBytes(Convert.ToSingle(v)) : BitConverter.GetBytes(Convert.ToDouble(v)));
                break;
            case 0x6A:
                var d = Math.Round((decimal)v, Scale, MidpointRounding.AwayFromZero);
                var unscaled = BigInteger.Parse(Math.Abs(d).ToString("F" + Scale, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ""));
                var bytes = new byte[Length - 1];
                unscaled.ToByteArray(isUnsigned: true).AsSpan().CopyTo(bytes);
                t.Byte(Length); t.Byte(d < 0 ? 0 : 1); t.Bytes(bytes);
                break;
            case 0x28: t.Byte(3); Date(t, (DateTime)v); break;
            case 0x29: t.Byte(5); Time(t, ((TimeSpan)v).Ticks); break;
            case 0x2A: t.Byte(8); Time(t, ((DateTime)v).TimeOfDay.Ticks); Date(t, (DateTime)v); break;
            case 0x2B:
                var utc = v is DateTimeOffset o ? o.UtcDateTime : ((DateTime)v).ToUniversalTime();
                t.Byte(10); Time(t, utc.TimeOfDay.Ticks); Date(t, utc); t.UShort(0);
                break;
            case 0x24: t.Byte(16); t.Bytes(((Guid)v).ToByteArray()); break;
            default:
                var data = v is byte[] b ? b : Encoding.Unicode.GetBytes(v as string ?? Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                if (!Plp) { t.UShort(data.Length); t.Bytes(data); break; }
                // Each chunk ends inside its packet and holds whole characters: SqlClient reads a chunk's
                // characters from its buffer without looking for the next packet header.
                t.Long(data.Length);
                for (int at = 0; at < data.Length;)
                {
                    if (t.Room(4) < 2) t.Cut();
                    int chunk = Math.Min(data.Length - at, t.Room(4));
                    if (Type == 0xE7 && chunk < data.Length - at) chunk &= ~1;
                    t.Int(chunk); t.Bytes(data.AsSpan(at, chunk));
                    at += chunk;
                }
                t.Int(0); // PLP terminator
                break;
        }
    }

    static void Date(Tokens t, DateTime d) { int days = (int)(d.Date.Ticks / TimeSpan.TicksPerDay); t.Byte(days); t.Byte(days >> 8); t.Byte(days >> 16); }
    static void Time(Tokens t, long ticks) { for (int i = 0; i < 5; i++) t.Byte((int)(ticks >> (8 * i))); }
}

/// <summary>Reads the parameters of an RPC request (MS-TDS 2.2.6.6): name, status, TYPE_INFO and value.</summary>
sealed class RpcReader(byte[] data, int position)
{
    int p = position;
    public bool AtEnd => p >= data.Length || data[p] == 0xFF || data[p] == 0x80; // end or next batched RPC

    byte B() => data[p++];
    int U16() { int v = data[p] | (data[p + 1] << 8); p += 2; return v; }
    byte[] Take(int n) { var r = data.AsSpan(p, n).ToArray(); p += n; return r; }
    public string Chars(int count) => Encoding.Unicode.GetString(Take(count * 2));
    string BVarChar() => Chars(B());
    public int UShort() => U16();

    public (string Name, object Value) Parameter()
    {
        string name = BVarChar();
        B(); // status flags (by-ref output parameters are not returned)
        byte type = B();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x24: case 0x6F: case 0x6E:
                { B(); int n = B(); return (name, n == 0 ? null : Fixed(type, Take(n))); }
            case 0x6A: case 0x6C:
                {
                    B(); B(); int scale = B(); int n = B();
                    if (n == 0) return (name, null);
                    var sign = B();
                    var value = (decimal)new BigInteger(Take(n - 1), isUnsigned: true) / (decimal)BigInteger.Pow(10, scale);
                    return (name, sign == 0 ? -value : value);
                }
            case 0x28: case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = type == 0x28 ? 0 : B(); int n = B();
                    return (name, n == 0 ? null : DateTimeValue(type, scale, Take(n)));
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = U16();
                    bool text = type is 0xE7 or 0xEF or 0xA7 or 0xAF;
                    if (text) Take(5); // collation
                    byte[] raw = max == 0xFFFF ? Plp() : VarLen();
                    if (raw == null) return (name, null);
                    if (!text) return (name, raw);
                    return (name, type is 0xE7 or 0xEF ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw));
                }
            default: throw new NotSupportedException($"The stand-in does not read parameters of TDS type 0x{type:X2}.");
        }
    }

    byte[] VarLen() { int n = U16(); return n == 0xFFFF ? null : Take(n); }

    byte[] Plp()
    {
        ulong total = BitConverter.ToUInt64(Take(8));
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int chunk = BitConverter.ToInt32(Take(4));
            if (chunk == 0) return ms.ToArray();
            ms.Write(Take(chunk));
        }
    }

    static object Fixed(byte type, byte[] b) => type switch
    {
        0x26 => b.Length switch { 1 => (object)(short)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
        0x68 => b[0] != 0,
        0x6D => b.Length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
        0x24 => new Guid(b),
        0x6F => b.Length == 4
            ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
            : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks(BitConverter.ToUInt32(b, 4) * TimeSpan.TicksPerSecond / 300),
        _ => (b.Length == 4 ? BitConverter.ToInt32(b) : ((long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4))) / 10000m, // money
    };

    static object DateTimeValue(byte type, int scale, byte[] b)
    {
        long Read(int from, int count) { long v = 0; for (int i = count - 1; i >= 0; i--) v = (v << 8) | b[from + i]; return v; }
        int timeLength = type == 0x28 ? 0 : scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
        long ticks = type == 0x28 ? 0 : Read(0, timeLength) * (long)Math.Pow(10, 7 - scale);
        if (type == 0x29) return new TimeSpan(ticks);
        var date = new DateTime(Read(timeLength, 3) * TimeSpan.TicksPerDay + ticks);
        if (type != 0x2B) return date;
        return new DateTimeOffset(date, TimeSpan.Zero); // the wire holds UTC; PostgreSQL takes it as UTC
    }
}
