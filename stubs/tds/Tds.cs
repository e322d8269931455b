// Stands in for SQL Server: the TDS wire format (types, values, tokens) that the stand-in reads and writes.
using System.Buffers.Binary;
using System.Globalization;
using System.Numerics;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;

/// <summary>A TYPE_INFO as sent by the client (Raw is echoed back for output parameters).</summary>
sealed class TypeInfo
{
    public byte Type;
    public int MaxLen;
    public byte Prec, Scale;
    public byte[] Raw;
    public List<(TypeInfo Type, bool Default)> TvpCols;   // Structured: column types, null for a null TVP

    public static TypeInfo Of(params byte[] raw) => new TdsIn(raw).TypeInfo();
}

sealed class RpcParam
{
    public string Name;
    public byte Status;
    public TypeInfo Type;
    public object Value;   // null for NULL; List<object[]> for a TVP
}

/// <summary>Error sent to the client as an ERROR token with this number.</summary>
sealed class TdsError(int number, string message, int state = 1) : Exception(message)
{
    public int Number = number, State = state;
}

static class Tds
{
    public static readonly Encoding Cp1252 = Encoding.GetEncoding(1252);
    /// <summary>
    /// Every value is tagged with this one fixed collation, while SQL Server reports the collation
    /// of the actual column or database.
    /// </summary>
    public static readonly byte[] Collation = [0x09, 0x04, 0xd0, 0x00, 0x34];   // en-US, sort 52: cp1252
    internal static readonly DateTime Base1900 = new(1900, 1, 1);
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static string Text(object v) => v switch
    {
        null => null,
        string s => s,
        bool b => b ? "1" : "0",
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Inv),
        DateTimeOffset d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", Inv),
        DateOnly d => d.ToString("yyyy-MM-dd", Inv),
        TimeOnly d => d.ToString("HH:mm:ss.FFFFFFF", Inv),
        byte[] b => "\\x" + Convert.ToHexString(b).ToLowerInvariant(),
        IFormattable f => f.ToString(null, Inv),
        _ => v.ToString(),
    };

    static bool Bool(object v) => v switch
    {
        bool b => b,
        string s => s.Trim() is "1" || bool.TryParse(s.Trim(), out var b) && b || s.Trim().ToLowerInvariant() is "t" or "y" or "yes" or "on",
        _ => Convert.ToDecimal(v, Inv) != 0,
    };

    static DateTime Date(object v) => v switch
    {
        DateTime d => d.Kind == DateTimeKind.Utc ? d.ToLocalTime() : d,
        DateTimeOffset d => d.LocalDateTime,
        DateOnly d => d.ToDateTime(TimeOnly.MinValue),
        _ => Convert.ToDateTime(v, Inv),
    };

    public static string Json(List<object[]> rows, List<(TypeInfo Type, bool Default)> cols, List<string> names)
    {
        var ms = new MemoryStream();
        using (var w = new Utf8JsonWriter(ms, new JsonWriterOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping }))
        {
            w.WriteStartArray();
            foreach (var row in rows)
            {
                w.WriteStartObject();
                for (int i = 0; i < cols.Count; i++)
                {
                    if (cols[i].Default) continue;
                    w.WritePropertyName(i < names.Count ? names[i] : "Column" + (i + 1));
                    switch (row[i])
                    {
                        case null: w.WriteNullValue(); break;
                        case bool b: w.WriteBooleanValue(b); break;
                        case byte or short or int or long: w.WriteNumberValue(Convert.ToInt64(row[i])); break;
                        case decimal d: w.WriteNumberValue(d); break;
                        case double or float: w.WriteNumberValue(Convert.ToDouble(row[i])); break;
                        case DateTime d: w.WriteStringValue(d.ToString("yyyy-MM-ddTHH:mm:ss.FFFFFFF", Inv)); break;
                        default: w.WriteStringValue(Text(row[i])); break;
                    }
                }
                w.WriteEndObject();
            }
            w.WriteEndArray();
        }
        return Encoding.UTF8.GetString(ms.ToArray());
    }

    /// <summary>Writes a value in the given TYPE_INFO, converting it to that type.</summary>
    public static void Value(TdsOut o, TypeInfo t, object v)
    {
        switch (t.Type)
        {
            case 0x26:   // INTN
                if (v == null) { o.U8(0); break; }
                long x = v is bool bi ? (bi ? 1 : 0) : Convert.ToInt64(v, Inv);
                o.U8(t.MaxLen);
                if (t.MaxLen == 1) o.U8((byte)x); else if (t.MaxLen == 2) o.U16((ushort)x); else if (t.MaxLen == 4) o.U32((uint)x); else o.U64((ulong)x);
                break;
            case 0x68:   // BITN
                if (v == null) o.U8(0); else { o.U8(1); o.U8(Bool(v) ? 1 : 0); }
                break;
            case 0x6a: case 0x6c:   // DECIMALN / NUMERICN
                if (v == null) { o.U8(0); break; }
                decimal d = Math.Round(Convert.ToDecimal(v, Inv), Math.Min((int)t.Scale, 28), MidpointRounding.AwayFromZero);
                int[] bits = decimal.GetBits(d);
                var mag = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
                int sc = (bits[3] >> 16) & 0xff;
                mag = sc <= t.Scale ? mag * BigInteger.Pow(10, t.Scale - sc) : mag / BigInteger.Pow(10, sc - t.Scale);
                var m = new byte[16];
                mag.TryWriteBytes(m, out _, isUnsigned: true);
                // The value is always written as 17 bytes (a sign byte plus a 16-byte magnitude),
                // whatever the precision; SQL Server sizes it by precision as 5, 9, 13 or 17
                // bytes.
                o.U8(17); o.U8(d < 0 ? 0 : 1); o.Raw(m);
                break;
            case 0x6e:   // MONEYN
                if (v == null) { o.U8(0); break; }
                long u = (long)Math.Round(Convert.ToDecimal(v, Inv) * 10000);
                if (t.MaxLen == 4) { o.U8(4); o.U32((uint)u); } else { o.U8(8); o.U32((uint)(u >> 32)); o.U32((uint)u); }
                break;
            case 0x6d:   // FLTN
                if (v == null) o.U8(0);
                else if (t.MaxLen == 4) { o.U8(4); o.U32((uint)BitConverter.SingleToInt32Bits(Convert.ToSingle(v, Inv))); }
                else { o.U8(8); o.U64((ulong)BitConverter.DoubleToInt64Bits(Convert.ToDouble(v, Inv))); }
                break;
            case 0x6f:   // DATETIMN
            {
                if (v == null) { o.U8(0); break; }
                var dt = Date(v);
                int days = (dt.Date - Base1900).Days;
                if (t.MaxLen == 4) { o.U8(4); o.U16(days); o.U16((int)dt.TimeOfDay.TotalMinutes); break; }
                long ticks = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                if (ticks >= 300L * 86400) { days++; ticks = 0; }
                o.U8(8); o.U32((uint)days); o.U32((uint)ticks);
                break;
            }
            case 0x28:   // DATE
                if (v == null) { o.U8(0); break; }
                int dd = (Date(v).Date - DateTime.MinValue).Days;
                o.U8(3); o.U8(dd); o.U8(dd >> 8); o.U8(dd >> 16);
                break;
            case 0x24:   // GUID
                if (v == null) o.U8(0); else { o.U8(16); o.Raw(v is Guid g ? g.ToByteArray() : Guid.Parse(Text(v)).ToByteArray()); }
                break;
            case 0xa7: case 0xaf: case 0xe7: case 0xef: case 0xa5: case 0xad:   // (N)VARCHAR, (N)CHAR, VARBINARY, BINARY
            {
                byte[] data = v == null ? null
                    : t.Type is 0xa5 or 0xad ? (v as byte[] ?? Encoding.UTF8.GetBytes(Text(v)))
                    : (t.Type is 0xa7 or 0xaf ? Cp1252 : Encoding.Unicode).GetBytes(Text(v));
                if (t.MaxLen == 0xffff) { o.Plp(data); break; }
                if (data == null) { o.U16(0xffff); break; }
                if (data.Length > t.MaxLen) data = data[..t.MaxLen];
                if (t.Type is 0xaf or 0xef or 0xad && data.Length < t.MaxLen)   // fixed length: padded
                {
                    var pad = t.Type == 0xad ? new byte[t.MaxLen - data.Length]
                        : (t.Type == 0xaf ? Cp1252 : Encoding.Unicode).GetBytes(new string(' ', (t.MaxLen - data.Length) / (t.Type == 0xef ? 2 : 1)));
                    data = [.. data, .. pad];
                }
                o.U16(data.Length); o.Raw(data);
                break;
            }
            default:
                // Only the types in the cases above can be returned, so time, datetime2,
                // datetimeoffset, text, ntext, image and TVP output values fail with error 50000
                // here, although SQL Server returns them.
                throw new TdsError(50000, $"The TDS stand-in cannot return a value of TDS type 0x{t.Type:x2}.");
        }
    }
}

/// <summary>Reads a client message (RPC parameters, LOGIN7 fields).</summary>
sealed class TdsIn(byte[] b, int pos = 0)
{
    public int Pos = pos;
    public bool More => Pos < b.Length;
    public byte Peek => b[Pos];
    public byte U8() => b[Pos++];
    public ushort U16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(b.AsSpan(Pos)); Pos += 2; return v; }
    public uint U32() { var v = BinaryPrimitives.ReadUInt32LittleEndian(b.AsSpan(Pos)); Pos += 4; return v; }
    public ulong U64() { var v = BinaryPrimitives.ReadUInt64LittleEndian(b.AsSpan(Pos)); Pos += 8; return v; }
    ulong UN(int n) { ulong v = 0; for (int i = 0; i < n; i++) v |= (ulong)U8() << (8 * i); return v; }
    public byte[] Bytes(int n) { var r = b.AsSpan(Pos, n).ToArray(); Pos += n; return r; }
    public string BVarchar() => Encoding.Unicode.GetString(Bytes(U8() * 2));
    public string UsVarchar() => Encoding.Unicode.GetString(Bytes(U16() * 2));

    public TypeInfo TypeInfo()
    {
        int start = Pos;
        var t = new TypeInfo { Type = U8() };
        switch (t.Type)
        {
            case 0x26: case 0x68: case 0x6d: case 0x6e: case 0x6f: case 0x24: t.MaxLen = U8(); break;
            case 0x6a: case 0x6c: t.MaxLen = U8(); t.Prec = U8(); t.Scale = U8(); break;
            case 0x28: break;
            case 0x29: case 0x2a: case 0x2b: t.Scale = U8(); break;
            case 0xa7: case 0xaf: case 0xe7: case 0xef: t.MaxLen = U16(); Pos += 5; break;
            case 0xa5: case 0xad: t.MaxLen = U16(); break;
            case 0x22: t.MaxLen = (int)U32(); break;
            case 0x23: case 0x63: t.MaxLen = (int)U32(); Pos += 5; break;
            case 0xf3:   // TVP: db, schema and type names, columns, optional order tokens, end
                BVarchar(); BVarchar(); BVarchar();
                int n = U16();
                if (n != 0xffff)
                {
                    t.TvpCols = [];
                    for (int i = 0; i < n; i++)
                    {
                        U32(); int flags = U16(); var ct = TypeInfo(); BVarchar();
                        t.TvpCols.Add((ct, (flags & 0x200) != 0));
                    }
                }
                while (Peek != 0) { int tok = U8(); Pos += U16() * (tok == 0x10 ? 3 : 2); }
                Pos++;
                break;
            // Types outside this switch, such as xml, sql_variant or UDTs, are rejected with error
            // 50000, where SQL Server accepts them as RPC parameters.
            default: throw new TdsError(50000, $"The TDS stand-in does not read TDS type 0x{t.Type:x2}.");
        }
        t.Raw = b[start..Pos];
        return t;
    }

    byte[] Plp()
    {
        if (U64() == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (uint n; (n = U32()) != 0;) ms.Write(Bytes((int)n));
        return ms.ToArray();
    }

    public object Value(TypeInfo t)
    {
        int n;
        switch (t.Type)
        {
            case 0x26:
                n = U8();
                return n switch { 0 => null, 1 => U8(), 2 => (short)U16(), 4 => (int)U32(), _ => (object)(long)U64() };
            case 0x68: return U8() == 0 ? null : U8() != 0;
            case 0x6a: case 0x6c:
            {
                if ((n = U8()) == 0) return null;
                bool positive = U8() == 1;
                var digits = new BigInteger(Bytes(n - 1), isUnsigned: true).ToString().PadLeft(t.Scale + 1, '0');
                var d = decimal.Parse(t.Scale == 0 ? digits : digits[..^t.Scale] + "." + digits[^t.Scale..], CultureInfo.InvariantCulture);
                return positive ? d : -d;
            }
            case 0x6e:
                if ((n = U8()) == 0) return null;
                if (n == 4) return (int)U32() / 10000m;
                long hi = (int)U32(); long lo = U32();
                return ((hi << 32) | lo) / 10000m;
            case 0x6d:
                if ((n = U8()) == 0) return null;
                return n == 4 ? BitConverter.Int32BitsToSingle((int)U32()) : (object)BitConverter.Int64BitsToDouble((long)U64());
            case 0x6f:
            {
                if ((n = U8()) == 0) return null;
                if (n == 4) { int d = U16(); return Tds.Base1900.AddDays(d).AddMinutes(U16()); }
                int days = (int)U32(); uint ticks = U32();
                return Tds.Base1900.AddDays(days).AddTicks((long)Math.Round(ticks * (double)TimeSpan.TicksPerSecond / 300));
            }
            case 0x28: return U8() == 0 ? null : DateTime.MinValue.AddDays(UN(3));
            case 0x29: case 0x2a: case 0x2b:
            {
                if ((n = U8()) == 0) return null;
                int tl = t.Scale <= 2 ? 3 : t.Scale <= 4 ? 4 : 5;
                var time = TimeSpan.FromTicks((long)UN(tl) * (long)Math.Pow(10, 7 - t.Scale));
                if (t.Type == 0x29) return time;
                var dt = DateTime.MinValue.AddDays(UN(3)).Add(time);
                if (t.Type == 0x2a) return dt;
                var off = TimeSpan.FromMinutes((short)U16());
                return new DateTimeOffset(dt + off, off);
            }
            case 0x24: return U8() == 0 ? null : new Guid(Bytes(16));
            case 0xa7: case 0xaf: case 0xe7: case 0xef: case 0xa5: case 0xad:
            {
                byte[] data = t.MaxLen == 0xffff ? Plp() : (n = U16()) == 0xffff ? null : Bytes(n);
                if (data == null) return null;
                return t.Type is 0xa7 or 0xaf ? Tds.Cp1252.GetString(data) : t.Type is 0xe7 or 0xef ? Encoding.Unicode.GetString(data) : data;
            }
            case 0x22: case 0x23: case 0x63:
            {
                uint len = U32();
                if (len == uint.MaxValue) return null;
                var data = Bytes((int)len);
                return t.Type == 0x22 ? data : t.Type == 0x23 ? Tds.Cp1252.GetString(data) : Encoding.Unicode.GetString(data);
            }
            case 0xf3:
            {
                if (t.TvpCols == null) { if (More && Peek == 0) Pos++; return null; }
                var rows = new List<object[]>();
                while (U8() == 1)
                {
                    var row = new object[t.TvpCols.Count];
                    for (int i = 0; i < row.Length; i++) if (!t.TvpCols[i].Default) row[i] = Value(t.TvpCols[i].Type);
                    rows.Add(row);
                }
                return rows;
            }
        }
        throw new TdsError(50000, $"The TDS stand-in does not read TDS type 0x{t.Type:x2}.");
    }
}

/// <summary>Builds a server reply (token stream).</summary>
sealed class TdsOut
{
    readonly MemoryStream ms = new();
    public int Length => (int)ms.Length;
    public byte[] ToArray() => ms.ToArray();
    public void U8(int v) => ms.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void U32(uint v) { U16((int)(v & 0xffff)); U16((int)(v >> 16)); }
    public void U64(ulong v) { U32((uint)v); U32((uint)(v >> 32)); }
    public void Raw(byte[] v) => ms.Write(v);
    public void BVarchar(string s) { U8(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
    public void UsVarchar(string s) { U16(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }

    public void Plp(byte[] data)
    {
        if (data == null) { U64(ulong.MaxValue); return; }
        U64((ulong)data.Length);
        if (data.Length > 0) { U32((uint)data.Length); Raw(data); }
        U32(0);
    }

    public void Done(int token, int status, int curcmd, long count) { U8(token); U16(status); U16(curcmd); U64((ulong)count); }

    public void EnvChange(int type, byte[] newValue, byte[] oldValue)
    {
        U8(0xe3); U16(1 + newValue.Length + oldValue.Length); U8(type); Raw(newValue); Raw(oldValue);
    }

    public static byte[] BVarcharBytes(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];

    /// <summary>ERROR (0xaa) or INFO (0xab) token.</summary>
    public void Message(int token, int number, int state, int cls, string text, string proc)
    {
        if (text.Length > 4000) text = text[..4000];
        var m = new TdsOut();
        // The server name is always "STANDIN" and the line number always 1, where SQL Server sends
        // its own instance name and the line in the batch that raised the message.
        m.U32((uint)number); m.U8(state); m.U8(cls); m.UsVarchar(text); m.BVarchar("STANDIN"); m.BVarchar(proc ?? ""); m.U32(1);
        U8(token); U16(m.Length); Raw(m.ToArray());
    }
}
