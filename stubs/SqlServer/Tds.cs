// Stand-in for SQL Server: the TDS 7.x protocol as System.Data.SqlClient speaks it (prelogin without
// encryption, login, SQL batches, RPC with sp_executesql, transaction-manager requests, attention).
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServer;

public sealed class TdsConnection(TcpClient client, string pg)
{
    static readonly Encoding Latin = Encoding.GetEncoding(1252);
    public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // SQL_Latin1_General_CP1_CI_AS
    readonly NetworkStream net = client.GetStream();
    readonly object writeLock = new();
    public int PacketSize = 4096;
    byte packetId;
    Session session;
    uint tdsVersion = 0x74000004;

    // ---------- packets ----------
    (byte type, bool reset, byte[] data)? ReadMessage()
    {
        var ms = new MemoryStream();
        var h = new byte[8];
        byte type = 0; bool reset = false, first = true;
        while (true)
        {
            try { net.ReadExactly(h); } catch (EndOfStreamException) { return null; } catch (IOException) { return null; }
            type = h[0];
            if (first) reset = (h[1] & 0x08) != 0;
            first = false;
            int len = h[2] << 8 | h[3];
            var body = new byte[len - 8];
            net.ReadExactly(body);
            ms.Write(body);
            if ((h[1] & 0x01) != 0) break;
        }
        return (type, reset, ms.ToArray());
    }

    internal void Send(MemoryStream buf, bool final)
    {
        lock (writeLock)
        {
            var data = buf.GetBuffer();
            int len = (int)buf.Length, pos = 0, max = PacketSize - 8;
            while (len - pos > max || (final && pos < len) || (final && len == 0 && pos == 0))
            {
                int n = Math.Min(max, len - pos);
                bool last = final && pos + n >= len;
                var h = new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, packetId++, 0 };
                net.Write(h);
                net.Write(data, pos, n);
                pos += n;
                if (last) break;
            }
            var rest = len - pos;
            Buffer.BlockCopy(data, pos, data, 0, rest);
            buf.SetLength(rest);
            buf.Position = rest;
        }
    }

    // ---------- the conversation ----------
    public void Run()
    {
        Task worker = null; TdsSink workSink = null;
        try
        {
            while (true)
            {
                var m = ReadMessage();
                if (m == null) break;
                var (type, reset, data) = m.Value;
                if (type == 0x06)
                {
                    if (workSink != null && worker != null && !worker.IsCompleted) { workSink.Cancelled = true; session?.Cancel(); }
                    worker?.Wait();
                    if (workSink == null || !workSink.AttentionAcked) { var s = new TdsSink(this); s.DoneToken(0xFD, 0x20, 0, 0); s.Flush(); }
                    workSink = null;
                    continue;
                }
                worker?.Wait();
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: if (!Login(data)) return; break;
                    case 0x01:
                        if (reset) session.Reset();
                        workSink = new TdsSink(this);
                        var sink1 = workSink;
                        worker = Task.Run(() => Batch(data, sink1));
                        break;
                    case 0x03:
                        if (reset) session.Reset();
                        workSink = new TdsSink(this);
                        var sink2 = workSink;
                        worker = Task.Run(() => Rpc(data, sink2));
                        break;
                    case 0x0E:
                        if (reset) session.Reset();
                        Transaction(data);
                        break;
                    default:
                        { var s = new TdsSink(this); s.Error(new SqlError(50000, $"TDS message type {type} is not supported by the stand-in", 20)); s.DoneToken(0xFD, 0x02, 0, 0); s.Flush(); break; }
                }
            }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"connection ended: {e}"); }
        finally
        {
            if (worker != null && !worker.IsCompleted) { workSink.Cancelled = true; session?.Cancel(); }
            try { worker?.Wait(); } catch { }
            session?.Dispose();
            client.Dispose();
        }
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        var opts = new (byte token, byte[] data)[] { (0, [16, 0, 0x0F, 0xA0, 0, 0]), (1, [2]), (2, [0]), (3, []), (4, [0]) };
        var ms = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (t, d) in opts) { ms.WriteByte(t); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte((byte)(d.Length >> 8)); ms.WriteByte((byte)d.Length); off += d.Length; }
        ms.WriteByte(0xFF);
        foreach (var (_, d) in opts) ms.Write(d);
        Send(ms, true);
    }

    bool Login(byte[] d)
    {
        tdsVersion = BinaryPrimitives.ReadUInt32LittleEndian(d.AsSpan(4));
        int ps = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(8));
        string Str(int at) { int o = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(at)), n = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(at + 2)); return Encoding.Unicode.GetString(d, o, n * 2); }
        // Only the database name is read from the login record. User name and password are never
        // checked, so any login succeeds unless opening the session fails. SQL Server rejects bad
        // credentials.
        var db = Str(68);
        var sink = new TdsSink(this);
        try
        {
            session = new Session(pg);
            if (db != "") session.Database = db;
        }
        catch (Exception e)
        {
            sink.Error(new SqlError(4060, $"Cannot open database \"{db}\" requested by the login. The login failed. ({e.Message})", 11));
            sink.DoneToken(0xFD, 0x02, 0, 0); sink.Flush();
            return false;
        }
        sink.EnvString(1, session.Database, "master");
        sink.Info($"Changed database context to '{session.Database}'.", 5701);
        sink.EnvChange(7, Collation, []);
        // The language is always set to Español here, whatever the login asks for. SQL Server sets
        // the language named in the login, or else the login's default.
        sink.EnvString(2, "Español", "us_english");
        sink.Info("Se cambió la configuración de idioma a Español.", 5703);
        // LOGINACK
        var prog = "Microsoft SQL Server";
        var body = new MemoryStream();
        body.WriteByte(1);
        body.WriteByte((byte)(tdsVersion >> 24)); body.WriteByte((byte)(tdsVersion >> 16)); body.WriteByte((byte)(tdsVersion >> 8)); body.WriteByte((byte)tdsVersion);
        body.WriteByte((byte)prog.Length); body.Write(Encoding.Unicode.GetBytes(prog));
        body.Write([16, 0, 0x0F, 0xA0]);
        sink.Token(0xAD, body.ToArray());
        int size = ps <= 0 ? 4096 : Math.Clamp(ps, 512, 32767);
        sink.EnvString(4, size.ToString(), "4096");
        sink.DoneToken(0xFD, 0, 0, 0);
        sink.Flush();
        PacketSize = size;
        return true;
    }

    static int SkipHeaders(byte[] d) => d.Length >= 4 ? BinaryPrimitives.ReadInt32LittleEndian(d) : 0;

    void Batch(byte[] d, TdsSink sink)
    {
        int start = SkipHeaders(d);
        var text = Encoding.Unicode.GetString(d, start, d.Length - start);
        ushort status = 0;
        try { session.RunBatch(text, sink); }
        catch (SqlError e) { if (!sink.Cancelled) sink.Error(e); status = 0x02; }
        catch (Exception e) { sink.Error(new SqlError(50000, e.Message)); status = 0x02; }
        Finish(sink, 0xFD, status);
    }

    void Finish(TdsSink sink, byte token, ushort status)
    {
        if (sink.Cancelled) { status = 0x20; sink.AttentionAcked = true; }
        try { sink.DoneToken(token, status, 0, 0); sink.Flush(); } catch (IOException) { }
    }

    void Transaction(byte[] d)
    {
        var sink = new TdsSink(this);
        session.Attach(sink);
        var r = new Reader(d, SkipHeaders(d));
        ushort status = 0;
        try
        {
            var kind = r.U16();
            switch (kind)
            {
                case 5: { var iso = r.U8(); r.Bytes(r.U8()); session.Begin(iso); break; }
                case 7: case 8:
                    {
                        // The transaction name is read and dropped, so a rollback always ends the
                        // whole transaction in this stub. SQL Server rolls back only to the named
                        // savepoint when a name is given.
                        r.Bytes(r.U8());
                        var flags = r.Pos < d.Length ? r.U8() : (byte)0;
                        if (kind == 7) session.Commit(); else session.Rollback();
                        if ((flags & 1) != 0) { var iso = r.U8(); session.Begin(iso); }
                        break;
                    }
                // In SQL Server, request 9 sets a savepoint. This stub accepts it and does
                // nothing.
                case 9: break;
                default: throw new SqlError(50000, $"transaction request {kind} is not supported by the stand-in");
            }
        }
        catch (SqlError e) { sink.Error(e); status = 0x02; }
        sink.DoneToken(0xFD, status, 0, 0);
        sink.Flush();
    }

    // ---------- RPC ----------
    sealed record Param(string Name, bool Output, SqlType Type, object Value);

    void Rpc(byte[] d, TdsSink sink)
    {
        var r = new Reader(d, SkipHeaders(d));
        ushort status = 0;
        try
        {
            var nameLen = r.U16();
            // SQL Server accepts several well-known procedure ids in place of a name, but this
            // stub maps only 10 to a name. Any other id becomes "#" followed by the number and is
            // passed on to RunProc.
            string proc = nameLen == 0xFFFF ? r.U16() switch { 10 => "sp_executesql", var id => "#" + id } : r.Chars(nameLen);
            proc = proc.Split('.')[^1].Trim('[', ']');
            r.U16(); // option flags
            var ps = new List<Param>();
            while (r.Pos < d.Length && d[r.Pos] is not (0x80 or 0xFF or 0xFE))
            {
                var name = r.BVarchar();
                var st = r.U8();
                var (t, v) = r.TypedValue();
                ps.Add(new Param(name, (st & 1) != 0, t, v));
            }
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                var text = Conv.ToText(ps[0].Value);
                var vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
                if (ps.Count > 1 && !Conv.IsNull(ps[1].Value))
                    foreach (var (n, t) in Declarations(Conv.ToText(ps[1].Value))) vars[n] = new Var(t);
                foreach (var p in ps.Skip(2))
                    if (vars.TryGetValue(p.Name, out var v)) v.Value = Conv.To(p.Value, v.Type);
                try { session.RunBatch(text, sink, vars, true); }
                catch (SqlError e) { if (!sink.Cancelled) sink.Error(e); status = 0x02; }
                if (status == 0)
                {
                    sink.ReturnStatus(0);
                    int ord = 0;
                    foreach (var p in ps.Skip(2))
                    {
                        ord++;
                        if (p.Output && vars.TryGetValue(p.Name, out var v)) sink.ReturnValue(ord + 1, p.Name, v.Type, v.Value);
                    }
                }
            }
            else
            {
                try
                {
                    var (rv, outs) = session.RunProc(proc, ps.Select(p => (p.Name == "" ? null : p.Name, p.Value, p.Output)).ToList(), sink);
                    sink.ReturnStatus(rv);
                    foreach (var (n, v) in outs) sink.ReturnValue(ps.FindIndex(p => n.Equals(p.Name, StringComparison.OrdinalIgnoreCase)), n, v.Type, v.Value);
                }
                catch (SqlError e) { if (!sink.Cancelled) sink.Error(e); status = 0x02; }
            }
        }
        catch (Exception e) when (e is not IOException) { sink.Error(e as SqlError ?? new SqlError(50000, e.Message)); status = 0x02; }
        Finish(sink, 0xFE, status);
    }

    /// <summary>sp_executesql's parameter list: "@a int, @b decimal(18,5) OUTPUT".</summary>
    static List<(string, SqlType)> Declarations(string s)
    {
        var list = new List<(string, SqlType)>();
        int depth = 0, start = 0;
        for (int i = 0; i <= s.Length; i++)
        {
            if (i < s.Length && s[i] == '(') depth++;
            if (i < s.Length && s[i] == ')') depth--;
            if (i == s.Length || (s[i] == ',' && depth == 0))
            {
                var part = s[start..i].Trim();
                start = i + 1;
                if (part == "") continue;
                var m = System.Text.RegularExpressions.Regex.Match(part, @"^(@\w+)\s+(?:AS\s+)?(.+?)(\s+(OUTPUT|OUT))?(\s*=.*)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                list.Add((m.Groups[1].Value, SqlType.Parse(m.Groups[2].Value)));
            }
        }
        return list;
    }

    /// <summary>Reads TDS request payloads.</summary>
    sealed class Reader(byte[] d, int pos)
    {
        public int Pos = pos;
        public byte U8() => d[Pos++];
        public ushort U16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(Pos)); Pos += 2; return v; }
        public int I32() { var v = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(Pos)); Pos += 4; return v; }
        public long I64() { var v = BinaryPrimitives.ReadInt64LittleEndian(d.AsSpan(Pos)); Pos += 8; return v; }
        public byte[] Bytes(int n) { var b = d.AsSpan(Pos, n).ToArray(); Pos += n; return b; }
        public string Chars(int n) { var s = Encoding.Unicode.GetString(d, Pos, n * 2); Pos += n * 2; return s; }
        public string BVarchar() => Chars(U8());

        public (SqlType, object) TypedValue()
        {
            var t = U8();
            switch (t)
            {
                case 0x1F: return (SqlType.Null, DBNull.Value);
                case 0x30: return (SqlType.TinyInt, U8());
                case 0x32: return (SqlType.Bit, U8() != 0);
                case 0x34: return (SqlType.SmallInt, (short)U16());
                case 0x38: return (SqlType.Int, I32());
                case 0x7F: return (SqlType.BigInt, I64());
                case 0x3B: { var v = BitConverter.Int32BitsToSingle(I32()); return (SqlType.Real, v); }
                case 0x3E: { var v = BitConverter.Int64BitsToDouble(I64()); return (SqlType.Float, v); }
                case 0x3D: return (SqlType.DateTime, DateTimeValue(8));
                case 0x3A: return (SqlType.DateTime, DateTimeValue(4));
                case 0x3C: return (SqlType.Money, MoneyValue(8));
                case 0x7A: return (SqlType.Money, MoneyValue(4));
                case 0x26: { var max = U8(); var n = U8(); var ty = max switch { 1 => SqlType.TinyInt, 2 => SqlType.SmallInt, 4 => SqlType.Int, _ => SqlType.BigInt }; return (ty, n == 0 ? DBNull.Value : n switch { 1 => U8(), 2 => (short)U16(), 4 => I32(), _ => (object)I64() }); }
                case 0x68: { U8(); var n = U8(); return (SqlType.Bit, n == 0 ? DBNull.Value : U8() != 0); }
                case 0x6D: { var max = U8(); var n = U8(); var ty = max == 4 ? SqlType.Real : SqlType.Float; return (ty, n == 0 ? DBNull.Value : n == 4 ? BitConverter.Int32BitsToSingle(I32()) : BitConverter.Int64BitsToDouble(I64())); }
                case 0x6E: { U8(); var n = U8(); return (SqlType.Money, n == 0 ? DBNull.Value : MoneyValue(n)); }
                case 0x6F: { U8(); var n = U8(); return (SqlType.DateTime, n == 0 ? DBNull.Value : DateTimeValue(n)); }
                case 0x6A: case 0x6C:
                    {
                        U8(); var p = U8(); var s = U8(); var n = U8();
                        var ty = SqlType.Dec(p, s);
                        if (n == 0) return (ty, DBNull.Value);
                        var sign = U8();
                        var mag = new BigInteger(Bytes(n - 1), isUnsigned: true, isBigEndian: false);
                        var v = (decimal)mag;
                        for (int i = 0; i < s; i++) v /= 10;
                        return (ty, Conv.SetScale(sign == 0 ? -v : v, s));
                    }
                case 0x28: { var n = U8(); return (SqlType.Date, n == 0 ? DBNull.Value : new DateTime(1, 1, 1).AddDays(U8() | U8() << 8 | U8() << 16)); }
                case 0x2A: case 0x29: case 0x2B:
                    {
                        var scale = U8(); var n = U8();
                        if (n == 0) return (SqlType.DateTime, DBNull.Value);
                        int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        long ticks = 0;
                        if (t != 0x28) { var tb = Bytes(tl); for (int i = tl - 1; i >= 0; i--) ticks = ticks << 8 | tb[i]; for (int i = scale; i < 7; i++) ticks *= 10; }
                        if (t == 0x29) return (SqlType.DateTime, new DateTime(1900, 1, 1).AddTicks(ticks));
                        var days = U8() | U8() << 8 | U8() << 16;
                        // The datetimeoffset offset is read and dropped, so the value arrives as a
                        // plain DateTime. SQL Server keeps the offset.
                        if (t == 0x2B) U16();
                        return (SqlType.DateTime, new DateTime(1, 1, 1).AddDays(days).AddTicks(ticks));
                    }
                // A uniqueidentifier parameter arrives here as a varchar(36) string. SQL Server
                // keeps it as a uniqueidentifier value.
                case 0x24: { U8(); var n = U8(); return (new SqlType(TK.VarChar, 36), n == 0 ? DBNull.Value : new Guid(Bytes(n)).ToString()); }
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
                    {
                        var max = U16();
                        bool chars = t is 0xA7 or 0xAF or 0xE7 or 0xEF, uni = t is 0xE7 or 0xEF;
                        if (chars) Bytes(5);
                        var ty = new SqlType(uni ? TK.NVarChar : TK.VarChar, max == 0xFFFF ? -1 : uni ? max / 2 : max);
                        byte[] raw;
                        if (max == 0xFFFF)
                        {
                            var total = (ulong)I64();
                            if (total == ulong.MaxValue) return (ty, DBNull.Value);
                            var ms = new MemoryStream();
                            for (int len; (len = I32()) > 0;) ms.Write(Bytes(len));
                            raw = ms.ToArray();
                        }
                        else
                        {
                            var n = U16();
                            if (n == 0xFFFF) return (ty, DBNull.Value);
                            raw = Bytes(n);
                        }
                        // Binary parameters arrive as hexadecimal text typed as varchar. SQL
                        // Server keeps them as binary data.
                        if (!chars) return (ty, Convert.ToHexString(raw));
                        return (ty, uni ? Encoding.Unicode.GetString(raw) : Latin.GetString(raw));
                    }
                case 0x23: case 0x63:
                    {
                        I32(); Bytes(5);
                        var n = I32();
                        var ty = new SqlType(t == 0x63 ? TK.NText : TK.Text, -1);
                        if (n == -1) return (ty, DBNull.Value);
                        var raw = Bytes(n);
                        return (ty, t == 0x63 ? Encoding.Unicode.GetString(raw) : Latin.GetString(raw));
                    }
                default: throw new SqlError(50000, $"parameter type 0x{t:X2} is not supported by the stand-in");
            }
        }

        DateTime DateTimeValue(int n)
        {
            if (n == 4) { int days = U16(), mins = U16(); return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins); }
            int dd = I32(); uint ticks = (uint)I32();
            return new DateTime(1900, 1, 1).AddDays(dd).AddMilliseconds(Math.Round(ticks * 10 / 3.0));
        }

        decimal MoneyValue(int n)
        {
            if (n == 4) return I32() / 10000m;
            long hi = I32(), lo = (uint)I32();
            return (hi << 32 | lo) / 10000m;
        }
    }
}

/// <summary>Writes TDS tokens for one response.</summary>
public sealed class TdsSink(TdsConnection conn) : ISink
{
    static readonly Encoding Latin = Encoding.GetEncoding(1252);
    readonly MemoryStream buf = new();
    public volatile bool Cancelled;
    public bool AttentionAcked;
    bool ISink.Cancelled => Cancelled;

    void U8(int v) => buf.WriteByte((byte)v);
    void U16(int v) { U8(v); U8(v >> 8); }
    void I32(int v) { U16(v); U16(v >> 16); }
    void I64(long v) { I32((int)v); I32((int)(v >> 32)); }
    void BVarchar(string s) { U8(s.Length); buf.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarchar(string s) { U16(s.Length); buf.Write(Encoding.Unicode.GetBytes(s)); }

    void Spill() { if (buf.Length >= conn.PacketSize * 4) conn.Send(buf, false); }
    public void Flush() => conn.Send(buf, true);

    public void Token(byte token, byte[] body) { U8(token); U16(body.Length); buf.Write(body); }

    public void DoneToken(byte token, ushort status, ushort cmd, long rows) { U8(token); U16(status); U16(cmd); I64(rows); }

    public void Done(bool inProc, bool count, long rows, ushort curCmd)
    {
        DoneToken(inProc ? (byte)0xFF : (byte)0xFD, (ushort)(0x01 | (count ? 0x10 : 0)), curCmd, count ? rows : 0);
        Spill();
    }

    void Message(byte token, SqlError e)
    {
        // The server name is fixed as localhost and the procedure name is sent empty. SQL Server
        // reports its own instance name and the procedure that raised the message.
        var server = "localhost";
        int len = 4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + server.Length * 2 + 1 + 4;
        U8(token); U16(len); I32(e.Number); U8(1); U8(e.Severity); UsVarchar(e.Message); BVarchar(server); BVarchar(""); I32(e.Line);
    }

    public void Error(SqlError e) => Message(0xAA, e);
    public void Info(string message) => Info(message, 0);
    public void Info(string message, int number) => Message(0xAB, new SqlError(number, message, 0));

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        U8(0xE3); U16(1 + 1 + newValue.Length + 1 + oldValue.Length); U8(type);
        U8(newValue.Length); buf.Write(newValue); U8(oldValue.Length); buf.Write(oldValue);
    }

    public void EnvString(byte type, string n, string o)
    {
        U8(0xE3); U16(1 + 1 + n.Length * 2 + 1 + o.Length * 2); U8(type); BVarchar(n); BVarchar(o);
    }

    public void ReturnStatus(int v) { U8(0x79); I32(v); }

    public void ReturnValue(int ordinal, string name, SqlType t, object v)
    {
        U8(0xAC); U16(ordinal); BVarchar(name); U8(1); I32(0); U16(0x0001);
        TypeInfo(t); Value(t, Session.OutValue(v, t));
    }

    public void Columns(List<OutCol> cols)
    {
        U8(0x81); U16(cols.Count);
        foreach (var c in cols) { I32(0); U16(0x0001 | 0x0008); TypeInfo(c.Type); BVarchar(c.Name); }
    }

    public void Row(List<OutCol> cols, object[] values)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) Value(cols[i].Type, values[i]);
        Spill();
    }

    static int DecLen(int p) => p <= 9 ? 5 : p <= 19 ? 9 : p <= 28 ? 13 : 17;
    static bool Plp(SqlType t) => t.Len <= 0 || t.Len > (t.IsUnicode ? 4000 : 8000);

    void TypeInfo(SqlType t)
    {
        switch (t.Kind)
        {
            case TK.Bit: U8(0x68); U8(1); break;
            case TK.TinyInt: U8(0x26); U8(1); break;
            case TK.SmallInt: U8(0x26); U8(2); break;
            case TK.Int: case TK.Null: U8(0x26); U8(4); break;
            case TK.BigInt: U8(0x26); U8(8); break;
            case TK.Decimal: U8(0x6A); U8(DecLen(t.Prec)); U8(t.Prec); U8(t.Scale); break;
            case TK.Money: U8(0x6E); U8(8); break;
            case TK.Float: U8(0x6D); U8(8); break;
            case TK.Real: U8(0x6D); U8(4); break;
            // smalldatetime columns go out here as 8-byte datetime. SQL Server describes them with
            // a length of 4 bytes.
            case TK.DateTime: case TK.SmallDateTime: U8(0x6F); U8(8); break;
            case TK.Date: U8(0x28); break;
            default:
                bool uni = t.IsUnicode, fixedLen = t.Kind is TK.Char or TK.NChar && !Plp(t);
                U8(uni ? (fixedLen ? 0xEF : 0xE7) : (fixedLen ? 0xAF : 0xA7));
                U16(Plp(t) ? 0xFFFF : uni ? t.Len * 2 : t.Len);
                buf.Write(TdsConnection.Collation);
                break;
        }
    }

    void Value(SqlType t, object v)
    {
        bool nul = Conv.IsNull(v);
        switch (t.Kind)
        {
            case TK.Bit: if (nul) U8(0); else { U8(1); U8(v is bool b && b ? 1 : 0); } break;
            case TK.TinyInt: if (nul) U8(0); else { U8(1); U8(Convert.ToByte(v)); } break;
            case TK.SmallInt: if (nul) U8(0); else { U8(2); U16(Convert.ToInt16(v)); } break;
            case TK.Int: case TK.Null: if (nul) U8(0); else { U8(4); I32(Convert.ToInt32(v)); } break;
            case TK.BigInt: if (nul) U8(0); else { U8(8); I64(Convert.ToInt64(v)); } break;
            case TK.Decimal:
                {
                    if (nul) { U8(0); break; }
                    var d = Conv.ToDecimal(v);
                    var digits = Math.Round(Math.Abs(d), t.Scale, MidpointRounding.AwayFromZero).ToString("F" + t.Scale, System.Globalization.CultureInfo.InvariantCulture).Replace(".", "");
                    var mag = BigInteger.Parse(digits);
                    int len = DecLen(t.Prec);
                    var bytes = mag.ToByteArray(isUnsigned: true, isBigEndian: false);
                    if (bytes.Length > len - 1) { len = 17; }
                    U8(len); U8(d < 0 ? 0 : 1);
                    buf.Write(bytes); for (int i = bytes.Length; i < len - 1; i++) U8(0);
                    break;
                }
            case TK.Money:
                {
                    if (nul) { U8(0); break; }
                    long m = (long)Math.Round(Conv.ToDecimal(v) * 10000m);
                    U8(8); I32((int)(m >> 32)); I32((int)m);
                    break;
                }
            case TK.Float: if (nul) U8(0); else { U8(8); I64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v))); } break;
            case TK.Real: if (nul) U8(0); else { U8(4); I32(BitConverter.SingleToInt32Bits(Convert.ToSingle(v))); } break;
            case TK.DateTime: case TK.SmallDateTime:
                {
                    if (nul) { U8(0); break; }
                    var dt = (DateTime)v;
                    int days = (int)Math.Floor((dt.Date - new DateTime(1900, 1, 1)).TotalDays);
                    long ticks = (long)Math.Round(dt.TimeOfDay.Ticks / 10000.0 * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    U8(8); I32(days); I32((int)ticks);
                    break;
                }
            case TK.Date:
                {
                    if (nul) { U8(0); break; }
                    int days = (int)(((DateTime)v).Date - new DateTime(1, 1, 1)).TotalDays;
                    U8(3); U8(days); U8(days >> 8); U8(days >> 16);
                    break;
                }
            default:
                {
                    var bytes = nul ? null : t.IsUnicode ? Encoding.Unicode.GetBytes((string)v) : Latin.GetBytes((string)v);
                    if (Plp(t))
                    {
                        if (bytes == null) { I64(-1); break; }
                        I64(bytes.Length);
                        if (bytes.Length > 0) { I32(bytes.Length); buf.Write(bytes); }
                        I32(0);
                    }
                    else if (bytes == null) U16(0xFFFF);
                    else { U16(bytes.Length); buf.Write(bytes); }
                    break;
                }
        }
    }
}
