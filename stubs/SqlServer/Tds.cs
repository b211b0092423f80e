// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// The TDS side: packets, pre-login, login7, SQL batches, RPC requests, attention, and the response tokens.
using System.Buffers.Binary;
using System.Globalization;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public sealed class Column
{
    public string Name; public SqlType Type; public bool Nullable = true;
    public Column(string name, SqlType type) { Name = name; Type = type; }
}

public sealed class ResultSet
{
    public List<Column> Columns = new();
    public List<object[]> Rows = new();
    public ResultSet() { }
    /// <summary>Columns given as "name:type name:type ...".</summary>
    public ResultSet(string spec)
    {
        foreach (var part in spec.Split(' ', StringSplitOptions.RemoveEmptyEntries))
        {
            int i = part.LastIndexOf(':');
            Columns.Add(new Column(part.Substring(0, i), SqlType.Parse(part.Substring(i + 1))));
        }
    }
    public ResultSet Add(params object[] row) { Rows.Add(row.Select(SqlType.ToStorage).ToArray()); return this; }
}

/// <summary>Builds the response tokens of one request and sends them as packets.</summary>
public sealed class TokenWriter
{
    readonly MemoryStream ms = new();
    long lastDonePos = -1;
    public bool HasOutput => ms.Length > 0;
    public string ServerName = "";
    public bool Attention;

    void B(byte b) => ms.WriteByte(b);
    void U16(int v) { Span<byte> s = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(s, (ushort)v); ms.Write(s); }
    void U32(uint v) { Span<byte> s = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(s, v); ms.Write(s); }
    void I32(int v) => U32((uint)v);
    void U64(ulong v) { Span<byte> s = stackalloc byte[8]; BinaryPrimitives.WriteUInt64LittleEndian(s, v); ms.Write(s); }
    void Bytes(byte[] b) => ms.Write(b, 0, b.Length);
    void BVarChar(string s) { s ??= ""; if (s.Length > 255) s = s.Substring(0, 255); B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void USVarChar(string s) { s ??= ""; if (s.Length > 65535) s = s.Substring(0, 65535); U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        var nb = Encoding.Unicode.GetBytes(newValue ?? ""); var ob = Encoding.Unicode.GetBytes(oldValue ?? "");
        B(0xE3); U16(1 + 1 + nb.Length + 1 + ob.Length); B(type);
        B((byte)(newValue ?? "").Length); Bytes(nb); B((byte)(oldValue ?? "").Length); Bytes(ob);
    }
    public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
    {
        B(0xE3); U16(1 + 1 + newValue.Length + 1 + oldValue.Length); B(type);
        B((byte)newValue.Length); Bytes(newValue); B((byte)oldValue.Length); Bytes(oldValue);
    }
    void Message(byte token, int number, byte state, byte cls, string msg, string proc, int line)
    {
        msg ??= "";
        if (msg.Length > 4000) msg = msg.Substring(0, 4000);
        int len = 4 + 1 + 1 + 2 + msg.Length * 2 + 1 + ServerName.Length * 2 + 1 + (proc ?? "").Length * 2 + 4;
        B(token); U16(len); I32(number); B(state); B(cls); USVarChar(msg); BVarChar(ServerName); BVarChar(proc ?? ""); I32(line);
    }
    public void Error(int number, byte state, byte cls, string msg, string proc = "", int line = 1) => Message(0xAA, number, state, cls, msg, proc, line);
    public void Info(int number, string msg, string proc = "", int line = 1, byte cls = 0) => Message(0xAB, number, 1, cls, msg, proc, line);
    public void LoginAck(string progName, byte major, byte minor, int build)
    {
        B(0xAD); U16(1 + 4 + 1 + progName.Length * 2 + 4); B(1);
        B(0x73); B(0x0B); B(0x00); B(0x03); // TDS 7.3B (SQL Server 2008)
        BVarChar(progName); B(major); B(minor); B((byte)(build >> 8)); B((byte)(build & 0xFF));
    }
    public void Done(ushort status, ushort curCmd, long rowCount, byte token = 0xFD)
    {
        lastDonePos = ms.Position;
        B(token); U16(status | 0x01); U16(curCmd); U64((ulong)Math.Max(0, rowCount));
    }
    public void ReturnStatus(int v) { B(0x79); I32(v); }

    /// <summary>Marks the last DONE as final (clears DONE_MORE), or appends a final DONE.</summary>
    public void Finish(byte token = 0xFD, bool error = false)
    {
        if (lastDonePos >= 0 && lastDonePos + 13 == ms.Length && ms.GetBuffer()[lastDonePos] == token)
        {
            var buf = ms.GetBuffer();
            buf[lastDonePos + 1] &= 0xFE;
            if (error) buf[lastDonePos + 1] |= 0x02;
            return;
        }
        B(token); U16(error ? 0x02 : 0); U16(0); U64(0);
    }

    // ---------------- result sets ----------------
    public void Result(ResultSet rs)
    {
        long start = ms.Position;
        try { WriteResult(rs); }
        catch { ms.SetLength(start); ms.Position = start; throw; }
    }
    void WriteResult(ResultSet rs)
    {
        B(0x81); U16(rs.Columns.Count);
        foreach (var c in rs.Columns)
        {
            U32(0); U16(c.Nullable ? 0x09 : 0x08);
            TypeInfo(c.Type);
            BVarChar(c.Name);
        }
        foreach (var row in rs.Rows)
        {
            B(0xD1);
            for (int i = 0; i < rs.Columns.Count; i++) Value(rs.Columns[i].Type, row[i]);
        }
    }

    static bool Plp(SqlType t) => t.IsMax || (t.IsString && t.TI.IsUnicode ? t.Length > 4000 : t.Length > 8000);
    static readonly Encoding Cp1252 = GetCp1252();
    static Encoding GetCp1252() { Encoding.RegisterProvider(CodePagesEncodingProvider.Instance); return Encoding.GetEncoding(1252); }
    static bool Narrow(SqlType t) => t.Name is "varchar" or "char" or "text";
    void TypeInfo(SqlType t)
    {
        switch (t.Name)
        {
            case "bit": B(0x68); B(1); break;
            case "tinyint": B(0x26); B(1); break;
            case "smallint": B(0x26); B(2); break;
            case "int": B(0x26); B(4); break;
            case "bigint": B(0x26); B(8); break;
            case "float": B(0x6D); B(8); break;
            case "real": B(0x6D); B(4); break;
            case "money": B(0x6E); B(8); break;
            case "smallmoney": B(0x6E); B(4); break;
            case "decimal": case "numeric": B(0x6A); B(17); B(Math.Max((byte)1, t.Precision)); B(t.Scale); break;
            case "datetime": case "datetime2": case "date": case "datetimeoffset": B(0x6F); B(8); break;
            case "smalldatetime": B(0x6F); B(4); break;
            case "uniqueidentifier": B(0x24); B(16); break;
            case "sql_variant": B(0x62); I32(8016); break;
            case "varbinary": case "binary": case "image": case "timestamp":
                B(0xA5); U16(Plp(t) ? 0xFFFF : Math.Max(1, t.Length)); break;
            case "varchar": case "text": B(0xA7); U16(Plp(t) ? 0xFFFF : Math.Max(1, t.Length)); Bytes(Collation); break;
            case "char": if (Plp(t)) goto case "varchar"; B(0xAF); U16(Math.Max(1, t.Length)); Bytes(Collation); break;
            case "nchar": if (Plp(t)) goto default; B(0xEF); U16(Math.Max(1, t.Length) * 2); Bytes(Collation); break;
            default:
                B(0xE7); U16(Plp(t) ? 0xFFFF : Math.Max(1, t.Length) * 2); Bytes(Collation); break;
        }
    }

    static decimal ToDecimal(object v) => v switch { long l => l, double d => (decimal)d, string s => decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture), _ => Convert.ToDecimal(v, CultureInfo.InvariantCulture) };
    static DateTime ToDate(object v)
    {
        if (v is string s && SqlType.TryParseDate(s, out var d)) return d;
        if (v is long l) return SqlType.Epoch.AddDays(l);
        if (v is double f) return SqlType.Epoch.AddDays(f);
        throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }
    void Value(SqlType t, object v)
    {
        if (v is DBNull) v = null;
        switch (t.Name)
        {
            case "bit": if (v == null) B(0); else { B(1); B((byte)(Convert.ToDouble(v is string ? t.Convert(v) : v, CultureInfo.InvariantCulture) != 0 ? 1 : 0)); } return;
            case "tinyint": case "smallint": case "int": case "bigint":
                {
                    if (v == null) { B(0); return; }
                    long l = v is long x ? x : (long)t.Convert(v);
                    switch (t.Name)
                    {
                        case "tinyint": B(1); B((byte)l); break;
                        case "smallint": B(2); U16((ushort)(short)l); break;
                        case "int": B(4); I32((int)l); break;
                        default: B(8); U64((ulong)l); break;
                    }
                    return;
                }
            case "float": case "real":
                {
                    if (v == null) { B(0); return; }
                    double d = v is double x ? x : v is long l ? l : Convert.ToDouble(t.Convert(v), CultureInfo.InvariantCulture);
                    if (t.Name == "real") { B(4); U32(BitConverter.SingleToUInt32Bits((float)d)); } else { B(8); U64(BitConverter.DoubleToUInt64Bits(d)); }
                    return;
                }
            case "money": case "smallmoney":
                {
                    if (v == null) { B(0); return; }
                    long m = (long)Math.Round(ToDecimal(v) * 10000m);
                    if (t.Name == "smallmoney") { B(4); I32((int)m); } else { B(8); I32((int)(m >> 32)); U32((uint)(m & 0xFFFFFFFF)); }
                    return;
                }
            case "decimal": case "numeric":
                {
                    if (v == null) { B(0); return; }
                    decimal d = Math.Round(ToDecimal(v), t.Scale, MidpointRounding.AwayFromZero);
                    bool neg = d < 0; if (neg) d = -d;
                    var bi = new System.Numerics.BigInteger(d * (decimal)Math.Pow(10, t.Scale));
                    var bytes = bi.ToByteArray(); var data = new byte[16];
                    Array.Copy(bytes, data, Math.Min(16, bytes.Length));
                    B(17); B((byte)(neg ? 0 : 1)); Bytes(data);
                    return;
                }
            case "datetime": case "datetime2": case "date": case "datetimeoffset": case "smalldatetime":
                {
                    if (v == null) { B(0); return; }
                    var d = ToDate(v);
                    int days = (int)(d.Date - SqlType.Epoch).TotalDays;
                    if (t.Name == "smalldatetime") { B(4); U16(days); U16((int)d.TimeOfDay.TotalMinutes); return; }
                    B(8); I32(days); U32((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
                    return;
                }
            case "uniqueidentifier":
                if (v == null) { B(0); return; }
                B(16); Bytes((v is byte[] gb ? new Guid(gb) : Guid.Parse(v.ToString())).ToByteArray()); return;
            case "sql_variant": Variant(v); return;
            case "varbinary": case "binary": case "image": case "timestamp":
                {
                    byte[] b = v == null ? null : v is byte[] x ? x : (byte[])new SqlType("varbinary", -1).Convert(v);
                    VarBytes(b, Plp(t)); return;
                }
            default:
                {
                    string s = v == null ? null : v is string x ? x : SqlType.Str(v);
                    if (s != null && t.Name is "char" or "nchar" && !Plp(t) && s.Length < t.Length) s = s.PadRight(t.Length);
                    VarBytes(s == null ? null : Narrow(t) ? Cp1252.GetBytes(s) : Encoding.Unicode.GetBytes(s), Plp(t)); return;
                }
        }
    }
    void VarBytes(byte[] b, bool plp)
    {
        if (!plp)
        {
            if (b == null) { U16(0xFFFF); return; }
            U16(b.Length); Bytes(b); return;
        }
        if (b == null) { U64(ulong.MaxValue); return; }
        U64((ulong)b.Length);
        if (b.Length > 0) { U32((uint)b.Length); Bytes(b); }
        U32(0);
    }
    void Variant(object v)
    {
        switch (v)
        {
            case null: U32(0); return;
            case long l when l >= int.MinValue && l <= int.MaxValue: U32(2 + 4); B(0x38); B(0); I32((int)l); return;
            case long l: U32(2 + 8); B(0x7F); B(0); U64((ulong)l); return;
            case double d: U32(2 + 8); B(0x3E); B(0); U64(BitConverter.DoubleToUInt64Bits(d)); return;
            case byte[] b: U32((uint)(2 + 2 + b.Length)); B(0xA5); B(2); U16(8000); Bytes(b); return;
            default:
                var s = Encoding.Unicode.GetBytes(SqlType.Str(v));
                U32((uint)(2 + 7 + s.Length)); B(0xE7); B(7); Bytes(Collation); U16(8000); Bytes(s); return;
        }
    }
    public void ReturnValue(int ordinal, string name, SqlType t, object v)
    {
        B(0xAC); U16(ordinal); BVarChar(name); B(1); U32(0); U16(0x09); TypeInfo(t); Value(t, v);
    }

    public byte[] Take() { var r = ms.ToArray(); ms.SetLength(0); lastDonePos = -1; return r; }
}

/// <summary>One client connection.</summary>
public sealed class TdsConnection
{
    readonly TcpClient client; readonly NetworkStream ns; readonly Server server;
    Session session; int packetSize = 4096; uint tdsVersion = 0x74000004;
    long transactionId;

    public TdsConnection(TcpClient c, Server s) { client = c; ns = c.GetStream(); server = s; }

    readonly Queue<(byte, byte, byte[])> pending = new();
    bool attention;
    /// <summary>Polled by the engine between statements: has the client sent an attention packet?</summary>
    bool PollAttention()
    {
        if (attention) return true;
        // A closed connection also ends the running request.
        if (client.Available == 0 && client.Client.Poll(0, SelectMode.SelectRead)) { attention = true; return true; }
        while (client.Available > 0)
        {
            var m = ReadMessage(true);
            if (m.data == null) return false;
            if (server.Trace) Console.Error.WriteLine($"[spid {session?.Spid}] polled packet type {m.type}");
            if (m.type == 6) { attention = true; return true; }
            pending.Enqueue(m);
        }
        return false;
    }
    (byte type, byte status, byte[] data) ReadMessage(bool raw = false)
    {
        if (!raw && pending.Count > 0) return pending.Dequeue();
        var all = new MemoryStream(); byte type = 0, status = 0;
        var hdr = new byte[8];
        while (true)
        {
            if (!ReadExact(hdr, 8)) return (0, 0, null);
            type = hdr[0]; status = hdr[1];
            int len = (hdr[2] << 8) | hdr[3];
            var body = new byte[Math.Max(0, len - 8)];
            if (!ReadExact(body, body.Length)) return (0, 0, null);
            all.Write(body);
            if ((hdr[1] & 0x01) != 0 || type == 6) break;
        }
        return (type, status, all.ToArray());
    }
    bool ReadExact(byte[] b, int n)
    {
        int off = 0;
        while (off < n) { int r = ns.Read(b, off, n - off); if (r <= 0) return false; off += r; }
        return true;
    }
    void Send(byte[] payload, byte type = 4)
    {
        int max = packetSize - 8; int off = 0; byte id = 1;
        int spid = session?.Spid ?? 0;
        do
        {
            int n = Math.Min(max, payload.Length - off);
            var pkt = new byte[n + 8];
            pkt[0] = type; pkt[1] = (byte)(off + n >= payload.Length ? 1 : 0);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)((n + 8) & 0xFF);
            pkt[4] = (byte)(spid >> 8); pkt[5] = (byte)spid; pkt[6] = id++; pkt[7] = 0;
            Array.Copy(payload, off, pkt, 8, n);
            ns.Write(pkt, 0, pkt.Length);
            off += n;
        } while (off < payload.Length);
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, data) = ReadMessage();
                if (data == null) break;
                if (server.Trace) Console.Error.WriteLine($"[spid {session?.Spid}] packet type {type} status {status} len {data.Length}");
                switch (type)
                {
                    case 0x12: PreLogin(data); break;
                    case 0x10: if (!Login(data)) return; break;
                    case 0x01: Batch(data, status); break;
                    case 0x03: Rpc(data, status); break;
                    case 0x06: { attention = false; var w = NewWriter(); w.Done(0x20, 0, 0); w.Finish(); Send(w.Take()); break; }
                    case 0x0E: TransactionManager(data); break;
                    default:
                        { var w = NewWriter(); w.Error(50000, 1, 16, $"stand-in SQL Server: TDS packet type {type} is not supported"); w.Finish(error: true); Send(w.Take()); break; }
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (Exception e) { Console.Error.WriteLine("connection error: " + e); }
        finally { session?.Close(); client.Close(); }
    }
    TokenWriter NewWriter() => new TokenWriter { ServerName = server.Name };

    void PreLogin(byte[] data)
    {
        // Reply: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS off.
        var opts = new List<(byte, byte[])>
        {
            (0, new byte[] { 10, 0, (byte)(Server.Build >> 8), (byte)(Server.Build & 0xFF), 0, 0 }),
            (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 })
        };
        var ms = new MemoryStream(); int off = opts.Count * 5 + 1;
        foreach (var (t, d) in opts) { ms.WriteByte(t); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte((byte)(d.Length >> 8)); ms.WriteByte((byte)d.Length); off += d.Length; }
        ms.WriteByte(0xFF);
        foreach (var (_, d) in opts) ms.Write(d);
        Send(ms.ToArray());
    }

    static string LoginStr(byte[] d, int pos)
    {
        int ib = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(pos)), cch = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(pos + 2));
        if (cch == 0 || ib + cch * 2 > d.Length) return "";
        return Encoding.Unicode.GetString(d, ib, cch * 2);
    }

    bool Login(byte[] d)
    {
        var w = NewWriter();
        tdsVersion = BinaryPrimitives.ReadUInt32LittleEndian(d.AsSpan(4));
        int requested = (int)BinaryPrimitives.ReadUInt32LittleEndian(d.AsSpan(8));
        bool integrated = (d[25] & 0x80) != 0;
        string user = LoginStr(d, 40), app = LoginStr(d, 48), lang = LoginStr(d, 64), db = LoginStr(d, 68), host = LoginStr(d, 36);
        int ib = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(44)), cch = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(46));
        var pw = new byte[cch * 2];
        for (int i = 0; i < pw.Length; i++) { byte b = (byte)(d[ib + i] ^ 0xA5); pw[i] = (byte)((b << 4) | (b >> 4)); }
        string password = Encoding.Unicode.GetString(pw);
        if (integrated)
        {
            w.Error(18452, 1, 14, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", "", 1);
            w.Finish(error: true); Send(w.Take()); return false;
        }
        var login = server.CheckLogin(user, password);
        if (login == null)
        {
            w.Error(18456, 1, 14, $"Login failed for user '{user}'.", "", 1);
            w.Finish(error: true); Send(w.Take()); return false;
        }
        string dbName = string.IsNullOrEmpty(db) ? login.DefaultDatabase : db;
        var database = server.FindDatabase(dbName);
        if (database == null || !server.HasAccess(login, database))
        {
            w.Error(4060, 1, 11, $"Cannot open database \"{dbName}\" requested by the login. The login failed.", "", 1);
            w.Error(18456, 1, 14, $"Login failed for user '{user}'.", "", 1);
            w.Finish(error: true); Send(w.Take()); return false;
        }
        packetSize = requested >= 512 && requested <= 32767 ? requested : 4096;
        session = server.OpenSession(login, database, app, host);
        session.AttentionPending = PollAttention;
        w.EnvChange(1, database.Name, "master");
        w.Info(5701, $"Changed database context to '{database.Name}'.", "", 1);
        w.EnvChangeBytes(7, TokenWriter.Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        w.Info(5703, "Changed language setting to us_english.", "", 1);
        w.LoginAck("Microsoft SQL Server", 10, 0, Server.Build);
        w.EnvChange(4, packetSize.ToString(), "4096");
        w.Done(0, 0, 0); w.Finish();
        Send(w.Take());
        return true;
    }

    int SkipAllHeaders(byte[] d)
    {
        if (d.Length >= 4 && tdsVersion >= 0x72000000)
        {
            int total = (int)BinaryPrimitives.ReadUInt32LittleEndian(d);
            if (total >= 4 && total <= d.Length) return total;
        }
        return 0;
    }

    void ResetIfAsked(byte status)
    {
        if ((status & 0x08) != 0 || (status & 0x10) != 0) session.Reset();
    }

    void Batch(byte[] d, byte status)
    {
        if (session == null) return;
        ResetIfAsked(status);
        int off = SkipAllHeaders(d);
        string text = Encoding.Unicode.GetString(d, off, d.Length - off);
        var w = NewWriter();
        try { server.Engine.ExecuteBatch(session, text, w); }
        catch (AttentionSignal) { SendAttentionAck(w); return; }
        Send(w.Take());
    }
    void SendAttentionAck(TokenWriter w)
    {
        w.Take(); attention = false;
        w.Done(0x20, 0, 0); w.Finish();
        Send(w.Take());
    }

    void TransactionManager(byte[] d)
    {
        var w = NewWriter();
        int off = SkipAllHeaders(d);
        int req = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(off));
        var oldId = BitConverter.GetBytes(transactionId);
        switch (req)
        {
            case 5: // begin
                transactionId = Interlocked.Increment(ref server.TransactionCounter);
                session.TranCount = 1;
                w.EnvChangeBytes(8, BitConverter.GetBytes(transactionId), Array.Empty<byte>()); break;
            case 7: // commit
                session.TranCount = 0;
                w.EnvChangeBytes(9, Array.Empty<byte>(), oldId); transactionId = 0; break;
            case 8: // rollback
                session.TranCount = 0;
                w.Error(50000, 1, 16, "stand-in SQL Server: transaction rollback is not supported; the changes stay");
                w.EnvChangeBytes(10, Array.Empty<byte>(), oldId); transactionId = 0; break;
            default:
                w.Error(50000, 1, 16, $"stand-in SQL Server: transaction manager request {req} is not supported"); break;
        }
        w.Done(0, 0, 0); w.Finish();
        Send(w.Take());
    }

    // ---------------- RPC ----------------
    public sealed class RpcParam { public string Name; public bool Output; public SqlType Type; public object Value; }

    void Rpc(byte[] d, byte status)
    {
        if (session == null) return;
        ResetIfAsked(status);
        var w = NewWriter();
        var r = new Reader(d, SkipAllHeaders(d));
        var calls = new List<(string name, List<RpcParam> ps)>();
        try
        {
            while (r.Pos < d.Length)
            {
                int nameLen = r.U16(); string name;
                if (nameLen == 0xFFFF)
                {
                    int id = r.U16();
                    name = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "procid " + id };
                }
                else name = r.Str(nameLen);
                r.U16(); // option flags
                var ps = new List<RpcParam>();
                while (r.Pos < d.Length && d[r.Pos] != 0x80 && d[r.Pos] != 0xFF && d[r.Pos] != 0xFE)
                {
                    var p = new RpcParam { Name = r.Str(r.U8()) };
                    p.Output = (r.U8() & 0x01) != 0;
                    (p.Type, p.Value) = r.TypedValue();
                    ps.Add(p);
                }
                calls.Add((name, ps));
                if (r.Pos < d.Length) r.U8();
            }
        }
        catch (SqlError e) { w.Error(e.Number, e.State, e.Class, e.Message); w.Finish(0xFE, true); Send(w.Take()); return; }
        try
        {
            for (int i = 0; i < calls.Count; i++)
                server.Engine.ExecuteRpc(session, calls[i].name, calls[i].ps, w);
        }
        catch (AttentionSignal) { SendAttentionAck(w); return; }
        Send(w.Take());
    }

    sealed class Reader
    {
        readonly byte[] d; public int Pos;
        public Reader(byte[] data, int pos) { d = data; Pos = pos; }
        public byte U8() => d[Pos++];
        public int U16() { int v = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(Pos)); Pos += 2; return v; }
        public int I32() { int v = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(Pos)); Pos += 4; return v; }
        public long I64() { long v = BinaryPrimitives.ReadInt64LittleEndian(d.AsSpan(Pos)); Pos += 8; return v; }
        public byte[] Take(int n) { var b = d.AsSpan(Pos, n).ToArray(); Pos += n; return b; }
        public string Str(int chars) => Encoding.Unicode.GetString(Take(chars * 2));

        byte[] Plp()
        {
            long total = I64();
            if (total == -1) return null;
            var ms = new MemoryStream();
            while (true) { int n = I32(); if (n == 0) break; ms.Write(Take(n)); }
            return ms.ToArray();
        }
        static object Fixed(byte type, byte[] b)
        {
            switch (type)
            {
                case 0x30: case 0x32: return (long)b[0];
                case 0x34: return (long)BitConverter.ToInt16(b);
                case 0x38: return (long)BitConverter.ToInt32(b);
                case 0x7F: return BitConverter.ToInt64(b);
                case 0x3B: return (double)BitConverter.ToSingle(b);
                case 0x3E: return BitConverter.ToDouble(b);
                case 0x3C: return ((long)BitConverter.ToInt32(b, 0) << 32 | BitConverter.ToUInt32(b, 4)) / 10000.0;
                case 0x7A: return BitConverter.ToInt32(b) / 10000.0;
                case 0x3D: return SqlType.FormatDate(SqlType.Epoch.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) / 0.3));
                case 0x3A: return SqlType.FormatDate(SqlType.Epoch.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)));
            }
            return null;
        }
        static SqlType FixedType(byte type, int len) => type switch
        {
            0x30 => SqlType.TinyInt, 0x32 => SqlType.Bit, 0x34 => SqlType.SmallInt, 0x38 => SqlType.Int, 0x7F => SqlType.BigInt,
            0x3B => new SqlType("real"), 0x3E => SqlType.Float, 0x3C => new SqlType("money"), 0x7A => new SqlType("smallmoney"),
            0x3D => SqlType.DateTime, 0x3A => new SqlType("smalldatetime"),
            0x26 => len switch { 1 => SqlType.TinyInt, 2 => SqlType.SmallInt, 4 => SqlType.Int, _ => SqlType.BigInt },
            0x68 => SqlType.Bit, 0x6D => len == 4 ? new SqlType("real") : SqlType.Float,
            0x6E => len == 4 ? new SqlType("smallmoney") : new SqlType("money"), 0x6F => len == 4 ? new SqlType("smalldatetime") : SqlType.DateTime,
            _ => null
        };
        static object FromN(byte type, byte[] b) => type switch
        {
            0x26 => b.Length switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
            0x68 => (long)(b[0] != 0 ? 1 : 0),
            0x6D => b.Length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
            0x6E => b.Length == 4 ? Fixed(0x7A, b) : Fixed(0x3C, b),
            0x6F => b.Length == 4 ? Fixed(0x3A, b) : Fixed(0x3D, b),
            0x24 => new Guid(b).ToString().ToUpperInvariant(),
            _ => null
        };
        static object Decimal(byte[] b, byte scale)
        {
            var mag = new System.Numerics.BigInteger(b.AsSpan(1), isUnsigned: true);
            decimal v = (decimal)mag / (decimal)Math.Pow(10, scale);
            if (b[0] == 0) v = -v;
            return SqlType.ToStorage(v);
        }
        static DateTime DatePart(byte[] b, int off) => new DateTime(1, 1, 1).AddDays(b[off] | b[off + 1] << 8 | b[off + 2] << 16);
        static TimeSpan TimePart(byte[] b, int len, byte scale)
        {
            long t = 0; for (int i = len - 1; i >= 0; i--) t = (t << 8) | b[i];
            for (int i = scale; i < 7; i++) t *= 10;
            return TimeSpan.FromTicks(t);
        }

        public (SqlType, object) TypedValue()
        {
            byte type = U8();
            switch (type)
            {
                case 0x1F: return (SqlType.Int, null);
                case 0x30: case 0x32: case 0x34: case 0x38: case 0x7F: case 0x3B: case 0x3E: case 0x3C: case 0x7A: case 0x3D: case 0x3A:
                    {
                        int n = type switch { 0x30 or 0x32 => 1, 0x34 => 2, 0x38 or 0x3B or 0x7A or 0x3A => 4, _ => 8 };
                        return (FixedType(type, n), Fixed(type, Take(n)));
                    }
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    {
                        int max = U8(); int len = U8();
                        var t = type == 0x24 ? new SqlType("uniqueidentifier") : FixedType(type, max);
                        return (t, len == 0 ? null : FromN(type, Take(len)));
                    }
                case 0x6A: case 0x6C:
                    {
                        U8(); byte prec = U8(), scale = U8(); int len = U8();
                        return (new SqlType(type == 0x6A ? "decimal" : "numeric", 0, prec, scale), len == 0 ? null : Decimal(Take(len), scale));
                    }
                case 0x28: { int len = U8(); return (new SqlType("date"), len == 0 ? null : DatePart(Take(len), 0).ToString("yyyy-MM-dd")); }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        byte scale = U8(); int len = U8();
                        var tt = new SqlType(type == 0x29 ? "time" : type == 0x2A ? "datetime2" : "datetimeoffset", 0, 0, scale);
                        if (len == 0) return (tt, null);
                        var b = Take(len); int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        var time = TimePart(b, tl, scale);
                        if (type == 0x29) return (tt, time.ToString(@"hh\:mm\:ss\.fffffff"));
                        var dt = DatePart(b, tl).Add(time);
                        return (tt, dt.ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture));
                    }
                case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF:
                    {
                        int max = U16();
                        bool chars = type is 0xA7 or 0xAF or 0xE7 or 0xEF, unicode = type is 0xE7 or 0xEF;
                        if (chars) Take(5);
                        string tn = type switch { 0xA5 => "varbinary", 0xA7 => "varchar", 0xAD => "binary", 0xAF => "char", 0xE7 => "nvarchar", _ => "nchar" };
                        byte[] b;
                        if (max == 0xFFFF) b = Plp();
                        else { int len = U16(); b = len == 0xFFFF ? null : Take(len); }
                        var t = new SqlType(tn, max == 0xFFFF ? -1 : unicode ? Math.Max(1, max / 2) : Math.Max(1, max));
                        if (b == null) return (t, null);
                        if (!chars) return (t, b);
                        return (t, unicode ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b));
                    }
                case 0x23: case 0x63: case 0x22:
                    {
                        I32(); if (type != 0x22) Take(5);
                        int len = I32();
                        string tn = type == 0x23 ? "text" : type == 0x63 ? "ntext" : "image";
                        if (len < 0) return (new SqlType(tn), null);
                        var b = Take(len);
                        return (new SqlType(tn), type == 0x22 ? b : type == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b));
                    }
                case 0xF1:
                    {
                        if (U8() != 0) throw SqlError.NotSupported("typed xml parameter");
                        var b = Plp();
                        return (new SqlType("xml"), b == null ? null : Encoding.Unicode.GetString(b));
                    }
                case 0x62:
                    {
                        I32(); int len = I32();
                        if (len == 0) return (SqlType.Variant, null);
                        int end = Pos + len; byte bt = U8(); int props = U8();
                        var propBytes = Take(props); var data = Take(end - Pos);
                        object v = bt switch
                        {
                            0xE7 or 0xEF => Encoding.Unicode.GetString(data),
                            0xA7 or 0xAF => Encoding.Latin1.GetString(data),
                            0xA5 or 0xAD => data,
                            0x6A or 0x6C => Decimal(data, propBytes[1]),
                            0x24 => new Guid(data).ToString().ToUpperInvariant(),
                            _ => Fixed(bt, data)
                        };
                        return (SqlType.Variant, v);
                    }
                default:
                    throw SqlError.NotSupported($"RPC parameter TDS type 0x{type:X2}");
            }
        }
    }
}
