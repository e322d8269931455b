// Stands in for SQL Server: one client connection (PRELOGIN, LOGIN7, RPC, transaction requests) and the
// PostgreSQL connection behind it. The convention it follows is written at the top of Program.cs.
using System.Data;
using System.Net.Sockets;
using System.Text;
using Npgsql;
using NpgsqlTypes;

/// <summary>
/// Serves one TDS client connection. Run reads each message and dispatches PRELOGIN, LOGIN7, RPC
/// and transaction requests. Login opens the PostgreSQL connection that later calls share, and Rpc
/// parses the procedure name and parameters that Call turns into one SELECT on the matched
/// function. Call runs that SELECT in the client's open transaction under a savepoint, or in a
/// transaction of its own. It gathers result sets from rows or refcursors through Exec and Fetch,
/// then writes them, the return status and the output parameters back as TDS tokens. The running
/// command is shared with a timer that cancels it once the client has gone.
/// </summary>
sealed class ResultSet
{
    public string[] Names, PgTypes;
    public Type[] ClrTypes;
    public List<object[]> Rows = [];
}

sealed class Routine
{
    public string Schema, Name;
    public bool RetSet, Void;
    public string[] ArgNames, Modes, Types;
}

sealed class Session(TcpClient client)
{
    public static readonly string PgHost = Environment.GetEnvironmentVariable("TDS_PG_HOST") ?? "127.0.0.1";
    public static readonly string PgPort = Environment.GetEnvironmentVariable("TDS_PG_PORT") ?? "5432";
    static readonly bool Trace = Environment.GetEnvironmentVariable("TDS_TRACE") == "1";

    // VERSION 13.0.4001, ENCRYPTION 02 (not supported: the client then never starts TLS), INSTOPT, THREADID, MARS.
    static readonly byte[] PreloginReply =
        [0x00, 0x00, 0x1a, 0x00, 0x06, 0x01, 0x00, 0x20, 0x00, 0x01, 0x02, 0x00, 0x21, 0x00, 0x01,
         0x03, 0x00, 0x22, 0x00, 0x00, 0x04, 0x00, 0x22, 0x00, 0x01, 0xff,
         0x0d, 0x00, 0x0f, 0xa1, 0x00, 0x00, 0x02, 0x00, 0x00];

    readonly Socket sock = client.Client;
    readonly NetworkStream net = client.GetStream();
    int packetSize = 4096;
    NpgsqlConnection pg;
    NpgsqlTransaction tx;
    long txId;
    volatile NpgsqlCommand running;

    public void Run()
    {
        // The client drops the connection when its CommandTimeout expires (no attention packet): cancel the query.
        using var watch = new Timer(_ => { var c = running; if (c != null && Dropped()) try { c.Cancel(); } catch { } }, null, 1000, 1000);
        try
        {
            while (Read(out byte type, out byte[] data, out bool reset))
            {
                // On a reset, only the open transaction is rolled back and the PostgreSQL session
                // keeps the rest of its state. SQL Server's connection reset also clears SET
                // options and temporary objects.
                if (reset && tx != null) { tx.Rollback(); tx.Dispose(); tx = null; }   // pooled connection reused
                switch (type)
                {
                    case 0x12: Send(PreloginReply); break;
                    case 0x10: if (!Login(data)) return; break;
                    case 0x03: Send(Rpc(data)); break;
                    case 0x0e: Send(Transaction(data)); break;
                    // The batch text is never run. Each batch is answered with an empty DONE,
                    // unlike SQL Server, which executes it.
                    case 0x01: case 0x06:   // SQL batch (only SET FMTONLY/NO_BROWSETABLE are sent), attention
                        var o = new TdsOut();
                        o.Done(0xfd, type == 0x06 ? 0x20 : 0, 0, 0);
                        Send(o.ToArray());
                        break;
                    default: return;
                }
                if (type != 0x12 && pg?.State != ConnectionState.Open) return;
            }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine("tds stand-in: " + e); }
        finally
        {
            running = null;
            try { tx?.Dispose(); pg?.Dispose(); } catch { }
            client.Close();
        }
    }

    bool Dropped()
    {
        try { return sock.Poll(0, SelectMode.SelectRead) && sock.Available == 0; } catch { return true; }
    }

    /// <summary>Reads one message (packets up to the one with EOM); reset is the RESETCONNECTION bit of its first packet.</summary>
    bool Read(out byte type, out byte[] data, out bool reset)
    {
        type = 0; data = null; reset = false;
        var ms = new MemoryStream();
        var h = new byte[8];
        for (bool first = true; ; first = false)
        {
            if (!Fill(h)) return false;
            var body = new byte[((h[2] << 8) | h[3]) - 8];
            if (!Fill(body)) return false;
            if (first) { type = h[0]; reset = (h[1] & 0x08) != 0; }
            ms.Write(body);
            if ((h[1] & 0x01) != 0) break;
        }
        data = ms.ToArray();
        return true;
    }

    bool Fill(byte[] buf)
    {
        try { net.ReadExactly(buf); return true; } catch (EndOfStreamException) { return false; }
    }

    void Send(byte[] data)
    {
        int off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(packetSize - 8, data.Length - off);
            var p = new byte[n + 8];
            p[0] = 0x04; p[1] = (byte)(off + n == data.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
            Array.Copy(data, off, p, 8, n);
            net.Write(p);
            off += n;
        } while (off < data.Length);
    }

    bool Login(byte[] b)
    {
        int At(int i) => b[i] | (b[i + 1] << 8);
        string Str(int i) => Encoding.Unicode.GetString(b, At(i), At(i + 2) * 2);
        string user = Str(40), db = Str(68);
        var pw = b.AsSpan(At(44), At(46) * 2).ToArray();
        for (int i = 0; i < pw.Length; i++) { int x = pw[i] ^ 0xa5; pw[i] = (byte)((x << 4) | (x >> 4)); }
        packetSize = Math.Clamp(BitConverter.ToInt32(b, 8), 512, 32767);
        if (db == "") db = user;
        var o = new TdsOut();
        try
        {
            pg = new NpgsqlConnection(new NpgsqlConnectionStringBuilder
            {
                Host = PgHost, Port = int.Parse(PgPort), Username = user.ToLowerInvariant(), Password = Encoding.Unicode.GetString(pw),
                Database = db.ToLowerInvariant(), ApplicationName = "tds-stand-in",
            }.ConnectionString);
            pg.Open();
        }
        catch (Exception e)
        {
            Console.Error.WriteLine($"tds stand-in: login of '{user}' to '{db}' failed: {e.Message}");
            o.Message(0xaa, 18456, 1, 14, $"Login failed for user '{user}'.", "");
            o.Done(0xfd, 0x02, 0, 0);
            Send(o.ToArray());
            return false;
        }
        o.EnvChange(1, TdsOut.BVarcharBytes(db), TdsOut.BVarcharBytes("master"));
        o.EnvChange(7, [5, .. Tds.Collation], [0]);   // without it the first VarChar parameter fails on the client
        o.EnvChange(2, TdsOut.BVarcharBytes("us_english"), [0]);
        var ack = new TdsOut();
        ack.U8(1); ack.Raw([0x74, 0x00, 0x00, 0x04]); ack.BVarchar("Microsoft SQL Server"); ack.Raw([13, 0, 0x0f, 0xa1]);
        o.U8(0xad); o.U16(ack.Length); o.Raw(ack.ToArray());
        o.EnvChange(4, TdsOut.BVarcharBytes(packetSize.ToString()), TdsOut.BVarcharBytes("4096"));
        o.Done(0xfd, 0, 0, 0);
        Send(o.ToArray());
        return true;
    }

    byte[] Rpc(byte[] b)
    {
        var r = new TdsIn(b, (int)BitConverter.ToUInt32(b, 0));   // skip ALL_HEADERS
        string proc = "";
        var o = new TdsOut();
        try
        {
            int nl = r.U16();
            // A procedure called by number, such as sp_executesql, is refused here with error
            // 2812, whereas SQL Server runs it.
            if (nl == 0xffff) throw new TdsError(2812, $"Could not find stored procedure with id {r.U16()}.", 62);
            proc = Encoding.Unicode.GetString(r.Bytes(nl * 2));
            r.U16();   // option flags
            var ps = new List<RpcParam>();
            // Any further RPCs in the same message get no reply, whereas SQL Server runs each of
            // them in turn.
            while (r.More && r.Peek is not (0x80 or 0xff))   // one RPC per message: stop at a batch separator
            {
                var p = new RpcParam { Name = r.BVarchar(), Status = r.U8() };
                p.Type = r.TypeInfo();
                p.Value = r.Value(p.Type);
                ps.Add(p);
            }
            Call(proc, ps, o);
        }
        catch (Exception e) when (e is not (IOException or SocketException))
        {
            var (number, state, text) = e switch
            {
                TdsError t => (t.Number, t.State, t.Message),
                PostgresException p => (50000, 1, p.MessageText),
                _ => (50000, 1, e.Message),
            };
            Console.Error.WriteLine($"tds stand-in: {proc}: {text}");
            o = new TdsOut();
            o.Message(0xaa, number, state, pg?.State == ConnectionState.Open ? 16 : 20, text, SplitName(proc)[^1]);
            o.Done(0xfe, 0x02, 0xe0, 0);
        }
        return o.ToArray();
    }

    void Call(string proc, List<RpcParam> ps, TdsOut o)
    {
        var parts = SplitName(proc);
        var keys = ps.Select(p => p.Name.TrimStart('@').ToLowerInvariant()).ToList();
        var fn = Find(parts.Count > 1 ? parts[^2].ToLowerInvariant() : null, parts[^1].ToLowerInvariant(), keys)
            ?? throw new TdsError(2812, $"Could not find stored procedure '{proc}'.", 62);

        var cmd = new NpgsqlCommand { Connection = pg, CommandTimeout = 0 };
        var args = new List<string>();
        for (int k = 0; k < ps.Count; k++)
        {
            int i = Array.IndexOf(fn.ArgNames, keys[k]);
            if (i < 0) throw new TdsError(8145, $"{ps[k].Name} is not a parameter for procedure {parts[^1]}.");
            if (fn.Modes[i] is "o" or "t") continue;
            object v = ps[k].Value is List<object[]> rows ? Tds.Json(rows, ps[k].Type.TvpCols, TvpNames(keys[k])) : ps[k].Value;
            cmd.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Text, Value = (object)Tds.Text(v) ?? DBNull.Value });
            args.Add($"{QuoteIdent(keys[k])} => CAST(${cmd.Parameters.Count} AS {fn.Types[i]})");
        }
        cmd.CommandText = $"SELECT * FROM {QuoteIdent(fn.Schema)}.{QuoteIdent(fn.Name)}({string.Join(", ", args)})";
        if (Trace) Console.Error.WriteLine($"tds stand-in: {cmd.CommandText}  [{string.Join(", ", cmd.Parameters.Select(p => p.Value is DBNull ? "NULL" : $"'{p.Value}'"))}]");

        var sets = new List<ResultSet>();
        var outs = new Dictionary<string, object>();
        int status = 0;
        long? affected = null;
        bool own = tx == null;
        var t = tx ?? pg.BeginTransaction();   // refcursors live until the end of the transaction
        try
        {
            if (!own) t.Save("tds_call");
            if (fn.Void) Exec(cmd, false);
            else
            {
                var main = Exec(cmd, true);
                var outArgs = Enumerable.Range(0, fn.Modes.Length).Where(i => fn.Modes[i] is "o" or "b").Select(i => fn.ArgNames[i]).ToList();
                if (fn.RetSet || outArgs.Count == 0)
                {
                    if (main.PgTypes.All(x => x == "refcursor"))
                        foreach (var row in main.Rows) foreach (var c in row) { if (c != null) sets.Add(Fetch((string)c)); }
                    else sets.Add(main);
                }
                else
                {
                    var row = main.Rows.FirstOrDefault() ?? new object[main.Names.Length];
                    for (int c = 0; c < row.Length; c++)
                    {
                        string n = c < outArgs.Count ? outArgs[c] : main.Names[c];
                        if (main.PgTypes[c] == "refcursor") { if (row[c] != null) sets.Add(Fetch((string)row[c])); }
                        else if (n == "return_value") status = row[c] == null ? 0 : Convert.ToInt32(row[c]);
                        else if (n == "rows_affected") affected = row[c] == null ? null : Convert.ToInt64(row[c]);
                        else outs[n] = row[c];
                    }
                }
            }
            if (own) t.Commit(); else t.Release("tds_call");
        }
        catch
        {
            try { if (own) t.Rollback(); else t.Rollback("tds_call"); } catch { }
            throw;
        }
        finally
        {
            if (own) t.Dispose();
        }

        foreach (var s in sets)
        {
            var types = Enumerable.Range(0, s.Names.Length).Select(i => ColumnType(s, i)).ToArray();
            o.U8(0x81); o.U16(types.Length);
            for (int i = 0; i < types.Length; i++) { o.U32(0); o.U16(0x0009); o.Raw(types[i].Raw); o.BVarchar(s.Names[i] == "?column?" ? "" : s.Names[i]); }
            foreach (var row in s.Rows)
            {
                o.U8(0xd1);
                for (int i = 0; i < types.Length; i++) Tds.Value(o, types[i], row[i]);
            }
            o.Done(0xff, 0x11, 0xc1, s.Rows.Count);   // MORE|COUNT, SELECT: not counted as rows affected
        }
        if (affected != null) o.Done(0xff, 0x11, 0xc5, affected.Value);   // UPDATE count: what ExecuteNonQuery returns
        o.U8(0x79); o.U32((uint)status);   // RETURNSTATUS -> the ReturnValue parameter
        for (int k = 0; k < ps.Count; k++)
        {
            if ((ps[k].Status & 1) == 0) continue;
            // RETURNVALUE: matched by exact name on the client, which keeps the type sent, so echo both.
            o.U8(0xac); o.U16(k); o.BVarchar(ps[k].Name); o.U8(1); o.U32(0); o.U16(1); o.Raw(ps[k].Type.Raw);
            Tds.Value(o, ps[k].Type, outs.TryGetValue(keys[k], out var v) ? v : ps[k].Value);
        }
        o.Done(0xfe, 0, 0xe0, 0);
    }

    ResultSet Exec(NpgsqlCommand c, bool read)
    {
        running = c;
        try
        {
            if (!read) { c.ExecuteNonQuery(); return null; }
            using var rd = c.ExecuteReader();
            int n = rd.FieldCount;
            var s = new ResultSet { Names = new string[n], PgTypes = new string[n], ClrTypes = new Type[n] };
            for (int i = 0; i < n; i++) { s.Names[i] = rd.GetName(i); s.PgTypes[i] = rd.GetDataTypeName(i); s.ClrTypes[i] = rd.GetFieldType(i); }
            while (rd.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++) row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i);
                s.Rows.Add(row);
            }
            return s;
        }
        finally { running = null; }
    }

    ResultSet Fetch(string cursor) => Exec(new NpgsqlCommand($"FETCH ALL FROM {QuoteIdent(cursor)}; CLOSE {QuoteIdent(cursor)}", pg) { CommandTimeout = 0 }, true);

    /// <summary>The TDS column type for a PostgreSQL result column; text and anything unlisted become nvarchar.</summary>
    static TypeInfo ColumnType(ResultSet s, int i)
    {
        var t = s.ClrTypes[i];
        var vals = s.Rows.Select(r => r[i]).Where(v => v != null);
        if (t == typeof(short)) return TypeInfo.Of(0x26, 2);
        if (t == typeof(int)) return TypeInfo.Of(0x26, 4);
        if (t == typeof(long)) return TypeInfo.Of(0x26, 8);
        if (t == typeof(bool)) return TypeInfo.Of(0x68, 1);
        if (t == typeof(decimal)) return TypeInfo.Of(0x6c, 17, 38, (byte)vals.Select(v => (decimal.GetBits((decimal)v)[3] >> 16) & 0xff).DefaultIfEmpty(0).Max());
        if (t == typeof(float)) return TypeInfo.Of(0x6d, 4);
        if (t == typeof(double)) return TypeInfo.Of(0x6d, 8);
        if (t == typeof(DateTime)) return TypeInfo.Of(0x6f, 8);
        if (t == typeof(DateOnly)) return TypeInfo.Of(0x28);
        if (t == typeof(byte[])) return TypeInfo.Of(0xa5, 0xff, 0xff);
        // A column's TDS type comes from its CLR type and the values returned, not from a declared
        // column type as in SQL Server. Text becomes a bounded nvarchar, or nvarchar(max) once any
        // value passes 4000 characters. Decimals take precision 38 and the largest scale among the
        // values, so 1.5 and 2.25 give scale 2.
        bool max = vals.Any(v => Tds.Text(v).Length > 4000);
        return TypeInfo.Of([0xe7, (byte)(max ? 0xff : 0x40), (byte)(max ? 0xff : 0x1f), .. Tds.Collation]);
    }

    byte[] Transaction(byte[] b)
    {
        var r = new TdsIn(b, (int)BitConverter.ToUInt32(b, 0));
        int req = r.U16();
        byte[] desc = [8, .. BitConverter.GetBytes(txId)];
        var o = new TdsOut();
        try
        {
            switch (req)
            {
                case 5:   // TM_BEGIN_XACT
                    int iso = r.U8();
                    tx ??= pg.BeginTransaction(iso switch
                    {
                        1 => IsolationLevel.ReadUncommitted, 3 => IsolationLevel.RepeatableRead,
                        4 => IsolationLevel.Serializable, 5 => IsolationLevel.Snapshot, _ => IsolationLevel.ReadCommitted,
                    });
                    o.EnvChange(8, [8, .. BitConverter.GetBytes(++txId)], [0]);
                    break;
                case 7:   // TM_COMMIT_XACT
                    try { tx?.Commit(); } finally { tx?.Dispose(); tx = null; }
                    o.EnvChange(9, [0], desc);
                    break;
                case 8:   // TM_ROLLBACK_XACT, to a savepoint when named
                    string save = r.BVarchar();
                    if (save != "" && tx != null) { tx.Rollback(save); break; }
                    try { tx?.Rollback(); } finally { tx?.Dispose(); tx = null; }
                    o.EnvChange(10, [0], desc);
                    break;
                case 9:   // TM_SAVE_XACT
                    // With no open transaction, a save request does nothing here, whereas SQL
                    // Server reports an error.
                    tx?.Save(r.BVarchar());
                    break;
                default:
                    // Any other request type, such as the distributed-transaction ones, is
                    // answered with error 50000.
                    throw new TdsError(50000, $"Transaction request {req} is not supported by the TDS stand-in.");
            }
            o.Done(0xfd, 0, 0, 0);
        }
        catch (Exception e) when (e is not (IOException or SocketException))
        {
            o = new TdsOut();
            o.Message(0xaa, e is TdsError te ? te.Number : 50000, 1, pg?.State == ConnectionState.Open ? 16 : 20,
                e is PostgresException p ? p.MessageText : e.Message, "");
            if (tx == null && req is 7 or 8) o.EnvChange(10, [0], desc);
            o.Done(0xfd, 0x02, 0, 0);
        }
        return o.ToArray();
    }

    /// <summary>The routine a SQL Server procedure name stands for (see the convention in Program.cs).</summary>
    Routine Find(string schema, string name, List<string> keys)
    {
        const string sql = """
            SELECT n.nspname, p.proname, p.proretset, p.prorettype = 'void'::regtype,
                   coalesce(p.proargnames, '{}'), coalesce(p.proargmodes::text[], '{}'),
                   array(SELECT CASE WHEN u.t = 'bpchar'::regtype THEN 'bpchar' ELSE format_type(u.t, NULL) END
                         FROM unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) WITH ORDINALITY AS u(t, i) ORDER BY u.i)
            FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
            WHERE p.proname = $2 AND ($1::text IS NULL OR n.nspname = $1) AND p.prokind = 'f'
            ORDER BY n.nspname = 'dbo' DESC, n.nspname = 'public' DESC, p.oid
            """;
        using var c = new NpgsqlCommand(sql, pg);
        c.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Text, Value = (object)schema ?? DBNull.Value });
        c.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Text, Value = name });
        var found = new List<Routine>();
        using (var rd = c.ExecuteReader())
            while (rd.Read())
            {
                var types = rd.GetFieldValue<string[]>(6);
                var names = rd.GetFieldValue<string[]>(4);
                var modes = rd.GetFieldValue<string[]>(5);
                found.Add(new Routine
                {
                    Schema = rd.GetString(0), Name = rd.GetString(1), RetSet = rd.GetBoolean(2), Void = rd.GetBoolean(3), Types = types,
                    ArgNames = names.Length > 0 ? names : new string[types.Length],
                    Modes = modes.Length > 0 ? modes : Enumerable.Repeat("i", types.Length).ToArray(),
                });
            }
        return found.FirstOrDefault(f => keys.All(k => f.ArgNames.Contains(k))) ?? found.FirstOrDefault();
    }

    /// <summary>Column names of a table-valued parameter: the attributes of the composite type tvp.&lt;name&gt;.</summary>
    List<string> TvpNames(string key)
    {
        using var c = new NpgsqlCommand("""
            SELECT a.attname FROM pg_type t JOIN pg_namespace n ON n.oid = t.typnamespace JOIN pg_attribute a ON a.attrelid = t.typrelid
            WHERE n.nspname = 'tvp' AND t.typname = $1 AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum
            """, pg);
        c.Parameters.Add(new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Text, Value = key });
        var names = new List<string>();
        using var rd = c.ExecuteReader();
        while (rd.Read()) names.Add(rd.GetString(0));
        return names;
    }

    /// <summary>Splits `[db].[schema].[name]` into its parts, brackets and quotes removed.</summary>
    static List<string> SplitName(string s)
    {
        var parts = new List<string>();
        var cur = new StringBuilder();
        char close = '\0';
        foreach (char ch in s.Trim())
        {
            if (close != '\0') { if (ch == close) close = '\0'; else cur.Append(ch); }
            else if (ch is '[' or '"') close = ch == '[' ? ']' : '"';
            else if (ch == '.') { parts.Add(cur.ToString()); cur.Clear(); }
            else cur.Append(ch);
        }
        parts.Add(cur.ToString());
        return parts;
    }

    static string QuoteIdent(string id) => "\"" + id.Replace("\"", "\"\"") + "\"";
}
