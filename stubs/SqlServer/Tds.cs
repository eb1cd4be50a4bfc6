// Stands in for SQL Server: the TDS 7.4 side of the stand-in (packets, PRELOGIN, LOGIN7,
// SQLBatch, RPC, and the tokens of the answers), as Mono's System.Data.SqlClient speaks it.
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>Kinds of column the stand-in answers with (each one a TDS type).</summary>
public enum ColKind { Int, BigInt, SmallInt, TinyInt, Bit, Float, Real, Decimal, DateTime, Date, Time, NVarChar, Guid, VarBinary }

public sealed class Col
{
    public string Name = "";
    public ColKind Kind;
    public byte Prec = 18, Scale;
    public bool Max;  // nvarchar(max) / varbinary(max)
}

public sealed class ResultSet
{
    public List<Col> Cols = new();
    public List<object[]> Rows = new();
}

/// <summary>Typed value of a parameter or variable (T-SQL type name plus .NET value, null = NULL).</summary>
public sealed class Val
{
    public string Type = "nvarchar";
    public object Value;
    public Val(string type, object value) { Type = type; Value = value; }
}

public sealed class SqlError : Exception
{
    public int Number; public byte State = 1, Class = 16;
    public string PgState;        // SQLSTATE when PostgreSQL raised it
    public SqlError(int number, string msg, byte cls = 16) : base(msg) { Number = number; Class = cls; }
}

/// <summary>Builds the token stream of one answer; sent as packets of the negotiated size.</summary>
public sealed class TokenWriter
{
    public const ushort DONE_MORE = 1, DONE_ERROR = 2, DONE_COUNT = 0x10, DONE_ATTN = 0x20;
    public readonly MemoryStream Buf = new();
    readonly BinaryWriter w;
    public bool InProc;           // statements of an RPC answer with DONEINPROC
    public long Affected;         // total of DONE counts of non-SELECT statements
    public bool Failed;
    public TokenWriter() { w = new BinaryWriter(Buf, Encoding.Unicode); }

    void BVarChar(string s) { s ??= ""; w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { s ??= ""; w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS

    public void LoginAck()
    {
        var prog = "Microsoft SQL Server";
        w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
        w.Write((byte)1); w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        BVarChar(prog); w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
    }

    public void EnvChange(byte type, string nv, string ov)
    {
        var body = new MemoryStream(); var bw = new BinaryWriter(body);
        bw.Write(type);
        bw.Write((byte)nv.Length); bw.Write(Encoding.Unicode.GetBytes(nv));
        bw.Write((byte)ov.Length); bw.Write(Encoding.Unicode.GetBytes(ov));
        w.Write((byte)0xE3); w.Write((ushort)body.Length); w.Write(body.ToArray());
    }

    /// <summary>ENVCHANGE 8 (begin: new descriptor), 9 (commit) or 10 (rollback: old descriptor).</summary>
    public void EnvTransaction(byte type, long descriptor)
    {
        w.Write((byte)0xE3); w.Write((ushort)(1 + 1 + 8 + 1)); w.Write(type);
        if (type == 8) { w.Write((byte)8); w.Write(descriptor); w.Write((byte)0); }
        else { w.Write((byte)0); w.Write((byte)8); w.Write(descriptor); }
    }

    public void EnvCollation()
    {
        w.Write((byte)0xE3); w.Write((ushort)(1 + 1 + 5 + 1));
        w.Write((byte)7); w.Write((byte)5); w.Write(Collation); w.Write((byte)0);
    }

    public void Info(int number, string msg, byte cls, bool error)
    {
        var body = new MemoryStream(); var bw = new BinaryWriter(body);
        // The state byte is written as 1 and SqlError.State goes unused, and the line number
        // written below is always 1. SQL Server instead sends the error's own state and the batch
        // line that raised it.
        bw.Write(number); bw.Write((byte)1); bw.Write(cls);
        bw.Write((ushort)msg.Length); bw.Write(Encoding.Unicode.GetBytes(msg));
        // Every message names the fixed server "SQLSTANDIN", while SQL Server sends its own server
        // name.
        var srv = "SQLSTANDIN"; bw.Write((byte)srv.Length); bw.Write(Encoding.Unicode.GetBytes(srv));
        bw.Write((byte)0); bw.Write(1);
        w.Write(error ? (byte)0xAA : (byte)0xAB); w.Write((ushort)body.Length); w.Write(body.ToArray());
    }

    public string LastError;
    public void Error(SqlError e) { Info(e.Number, e.Message, e.Class, true); Failed = true; LastError = $"Msg {e.Number}: {e.Message}"; }

    public void Done(ushort status, ushort curCmd, long count, byte token = 0)
    {
        if (token == 0) token = InProc ? (byte)0xFF : (byte)0xFD;
        w.Write(token); w.Write(status); w.Write(curCmd); w.Write(count);
    }

    /// <summary>DONE (or DONEINPROC) of one statement: SELECT=0xC1, INSERT=0xC3, DELETE=0xC4, UPDATE=0xC5.</summary>
    public void StatementDone(ushort curCmd, long count, bool counted)
    {
        if (counted && curCmd != 0xC1) Affected += count;
        Done((ushort)(DONE_MORE | (counted ? DONE_COUNT : 0)), curCmd, counted ? count : 0);
    }

    public void ReturnStatus(int v) { w.Write((byte)0x79); w.Write(v); }

    public void Result(ResultSet rs)
    {
        w.Write((byte)0x81); w.Write((ushort)rs.Cols.Count);
        foreach (var c in rs.Cols)
        {
            w.Write(0); w.Write((ushort)0x0009); // usertype; flags: nullable, updatable unknown
            switch (c.Kind)
            {
                case ColKind.Int: w.Write((byte)0x26); w.Write((byte)4); break;
                case ColKind.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
                case ColKind.SmallInt: w.Write((byte)0x26); w.Write((byte)2); break;
                case ColKind.TinyInt: w.Write((byte)0x26); w.Write((byte)1); break;
                case ColKind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                case ColKind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                case ColKind.Real: w.Write((byte)0x6D); w.Write((byte)4); break;
                case ColKind.Decimal: w.Write((byte)0x6A); w.Write(DecLen(c.Prec)); w.Write(c.Prec); w.Write(c.Scale); break;
                case ColKind.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                case ColKind.Date: w.Write((byte)0x28); break;
                case ColKind.Time: w.Write((byte)0x29); w.Write((byte)7); break;
                case ColKind.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
                case ColKind.NVarChar: w.Write((byte)0xE7); w.Write(c.Max ? (ushort)0xFFFF : (ushort)8000); w.Write(Collation); break;
                case ColKind.VarBinary: w.Write((byte)0xA5); w.Write(c.Max ? (ushort)0xFFFF : (ushort)8000); break;
            }
            BVarChar(c.Name);
        }
        foreach (var row in rs.Rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < rs.Cols.Count; i++) Value(rs.Cols[i], row[i]);
        }
    }

    static byte DecLen(byte prec) => (byte)(prec <= 9 ? 5 : prec <= 19 ? 9 : prec <= 28 ? 13 : 17);

    void Value(Col c, object v)
    {
        bool nul = v == null || v is DBNull;
        switch (c.Kind)
        {
            case ColKind.Int: if (nul) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToInt32(v)); } break;
            case ColKind.BigInt: if (nul) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToInt64(v)); } break;
            case ColKind.SmallInt: if (nul) w.Write((byte)0); else { w.Write((byte)2); w.Write(Convert.ToInt16(v)); } break;
            case ColKind.TinyInt: if (nul) w.Write((byte)0); else { w.Write((byte)1); w.Write(Convert.ToByte(v)); } break;
            case ColKind.Bit: if (nul) w.Write((byte)0); else { w.Write((byte)1); w.Write(Convert.ToBoolean(v) ? (byte)1 : (byte)0); } break;
            case ColKind.Float: if (nul) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(v)); } break;
            case ColKind.Real: if (nul) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToSingle(v)); } break;
            case ColKind.Decimal:
                if (nul) { w.Write((byte)0); break; }
                {
                    var d = Math.Round(Convert.ToDecimal(v), c.Scale, MidpointRounding.AwayFromZero);
                    var mag = BigInteger.Parse(Math.Abs(d).ToString("F" + c.Scale, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ""));
                    int len = DecLen(c.Prec) - 1;
                    var bytes = mag.ToByteArray(); var outb = new byte[len];
                    Array.Copy(bytes, outb, Math.Min(len, bytes.Length));
                    w.Write((byte)(len + 1)); w.Write(d < 0 ? (byte)0 : (byte)1); w.Write(outb);
                }
                break;
            case ColKind.DateTime:
                if (nul) { w.Write((byte)0); break; }
                {
                    var dt = (DateTime)v;
                    int days = (int)Math.Floor((dt.Date - new DateTime(1900, 1, 1)).TotalDays);
                    long ticks = (long)Math.Round(dt.TimeOfDay.Ticks / 10000.0 * 0.3);
                    if (ticks >= 300L * 86400) { days++; ticks = 0; }
                    w.Write((byte)8); w.Write(days); w.Write((uint)ticks);
                }
                break;
            case ColKind.Date:
                if (nul) { w.Write((byte)0); break; }
                {
                    var dt = v is DateOnly dO ? dO.ToDateTime(TimeOnly.MinValue) : (DateTime)v;
                    int days = (int)(dt.Date - DateTime.MinValue).TotalDays;
                    w.Write((byte)3); w.Write((byte)days); w.Write((byte)(days >> 8)); w.Write((byte)(days >> 16));
                }
                break;
            case ColKind.Time:
                if (nul) { w.Write((byte)0); break; }
                {
                    long t = v is TimeSpan ts ? ts.Ticks : v is TimeOnly to ? to.Ticks : 0;
                    w.Write((byte)5); for (int i = 0; i < 5; i++) w.Write((byte)(t >> (8 * i)));
                }
                break;
            case ColKind.Guid: if (nul) w.Write((byte)0); else { w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); } break;
            case ColKind.NVarChar:
            case ColKind.VarBinary:
                {
                    byte[] b = nul ? null : c.Kind == ColKind.VarBinary ? (byte[])v : Encoding.Unicode.GetBytes(Session.AsText(v));
                    if (c.Max)
                    {
                        if (b == null) { w.Write(ulong.MaxValue); break; }
                        w.Write((ulong)b.Length);
                        if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                        w.Write(0);
                    }
                    else if (b == null) w.Write((ushort)0xFFFF);
                    else { w.Write((ushort)b.Length); w.Write(b); }
                }
                break;
        }
    }

}

/// <summary>One client connection: reads TDS messages, answers them.</summary>
public sealed class TdsConnection
{
    readonly TcpClient client;
    readonly NetworkStream ns;
    readonly Server server;
    int packetSize = 4096;
    Session session;

    public TdsConnection(TcpClient c, Server s) { client = c; server = s; ns = c.GetStream(); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, payload) = ReadMessage();
                if (payload == null) break;
                switch (type)
                {
                    case 0x12: Send(0x04, PreloginAnswer()); break;
                    case 0x10: Login(payload); break;
                    case 0x01: Answer(status, tw => session.RunBatch(SqlBatchText(payload), null, tw)); break;
                    case 0x03: Answer(status, tw => Rpc(payload, tw)); break;
                    case 0x06: { var tw = new TokenWriter(); tw.Done(TokenWriter.DONE_ATTN, 0, 0); Send(0x04, tw.Buf.ToArray()); break; }
                    case 0x0E: Answer(status, tw => session.Transaction(BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0)), tw)); break; // transaction manager, after ALL_HEADERS
                    default: Log($"unsupported message type {type}"); return;
                }
            }
        }
        catch (IOException) { }
        catch (Exception e) { Log("connection: " + e); }
        finally { session?.Dispose(); client.Close(); }
    }

    static void Log(string s) => Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + s);

    void Answer(byte status, Action<TokenWriter> run)
    {
        if ((status & 0x08) != 0 || (status & 0x10) != 0) session.Reset();
        var tw = new TokenWriter();
        try { run(tw); }
        catch (SqlError e) { tw.Error(e); tw.Done(TokenWriter.DONE_ERROR, 0, 0); }
        Send(0x04, tw.Buf.ToArray());
    }

    (byte, byte, byte[]) ReadMessage()
    {
        var all = new MemoryStream(); byte type = 0, first = 0; bool firstPkt = true;
        var hdr = new byte[8];
        while (true)
        {
            if (!ReadExact(hdr, 8)) return (0, 0, null);
            int len = (hdr[2] << 8) | hdr[3];
            var body = new byte[len - 8];
            if (!ReadExact(body, body.Length)) return (0, 0, null);
            if (firstPkt) { type = hdr[0]; first = hdr[1]; firstPkt = false; }
            all.Write(body);
            if ((hdr[1] & 0x01) != 0) return (type, first, all.ToArray());
        }
    }

    bool ReadExact(byte[] b, int n)
    {
        int off = 0;
        while (off < n) { int r = ns.Read(b, off, n - off); if (r <= 0) return false; off += r; }
        return true;
    }

    void Send(byte type, byte[] data)
    {
        int max = packetSize - 8, off = 0; byte id = 1;
        var outs = new MemoryStream();
        do
        {
            int n = Math.Min(max, data.Length - off);
            bool last = off + n >= data.Length;
            int len = n + 8;
            // The SPID bytes of every packet header are left at 0. SQL Server puts the session's
            // process id there.
            outs.Write(new byte[] { type, (byte)(last ? 1 : 0), (byte)(len >> 8), (byte)len, 0, 0, id++, 0 });
            outs.Write(data, off, n); off += n;
        } while (off < data.Length);
        ns.Write(outs.ToArray()); ns.Flush();
    }

    /// <summary>
    /// Encryption is answered as not supported and MARS as off, whatever the client asked. SQL
    /// Server answers these from its configuration and can negotiate TLS and MARS.
    /// </summary>
    static byte[] PreloginAnswer()
    {
        // options: VERSION(0) 6 bytes, ENCRYPTION(1) 1 byte = ENCRYPT_NOT_SUP, INSTOPT(2) 1 byte, THREADID(3) 0, MARS(4) 1 byte
        var opts = new (byte tok, byte[] data)[] {
            (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        var ms = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (tok, data) in opts) { ms.WriteByte(tok); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte(0); ms.WriteByte((byte)data.Length); off += data.Length; }
        ms.WriteByte(0xFF);
        foreach (var (_, data) in opts) ms.Write(data);
        return ms.ToArray();
    }

    void Login(byte[] p)
    {
        string Str(int at) { int o = BitConverter.ToUInt16(p, at), n = BitConverter.ToUInt16(p, at + 2); return Encoding.Unicode.GetString(p, o, n * 2); }
        // Only the requested packet size and the database name are read from LOGIN7. User name and
        // password are never checked, so a login fails only when Session throws, unlike SQL
        // Server, which authenticates the login.
        int reqSize = BitConverter.ToInt32(p, 8);
        string db = Str(68);
        if (string.IsNullOrEmpty(db)) db = server.DefaultDb;
        var tw = new TokenWriter();
        try { session = new Session(server, db.ToLowerInvariant()); }
        catch (SqlError e)
        {
            tw.Error(e); tw.Done(TokenWriter.DONE_ERROR, 0, 0); Send(0x04, tw.Buf.ToArray()); return;
        }
        if (reqSize >= 512 && reqSize <= 32767) packetSize = reqSize; else if (reqSize > 32767) packetSize = 32767;
        tw.LoginAck();
        tw.EnvChange(1, db, "master");
        tw.EnvCollation();
        tw.EnvChange(2, "us_english", "");
        tw.EnvChange(4, packetSize.ToString(), "4096");
        tw.Done(0, 0, 0);
        Send(0x04, tw.Buf.ToArray());
    }

    static string SqlBatchText(byte[] p)
    {
        int hdr = p.Length >= 4 ? BitConverter.ToInt32(p, 0) : 0;
        if (hdr < 4 || hdr > p.Length) hdr = 0;
        return Encoding.Unicode.GetString(p, hdr, p.Length - hdr);
    }

    void Rpc(byte[] p, TokenWriter tw)
    {
        var r = new Reader(p);
        int hdr = BitConverter.ToInt32(p, 0); r.Pos = hdr;
        while (r.Pos < p.Length)
        {
            string name; int len = r.U16();
            // Only procedure ids 10, 12 and 13 get a name. Other well-known ids that SQL Server
            // handles, such as sp_prepare or sp_unprepare, become "proc#n" and are left to
            // Session.
            if (len == 0xFFFF) name = (int)r.U16() switch { 10 => "sp_executesql", 13 => "sp_prepexec", 12 => "sp_execute", int n => "proc#" + n };
            else name = r.Str(len);
            r.U16(); // option flags
            var pars = new List<(string name, Val val)>();
            while (r.Pos < p.Length && p[r.Pos] != 0xFF && p[r.Pos] != 0x80 && p[r.Pos] != 0xFE)
            {
                string pn = r.Str(r.U8()); r.U8(); // status flags
                pars.Add((pn, r.TypedValue()));
            }
            tw.InProc = true;
            session.RunRpc(name, pars, tw);
            tw.InProc = false;
            bool more = r.Pos < p.Length;
            tw.ReturnStatus(tw.Failed ? -6 : 0);
            tw.Done((ushort)((more ? TokenWriter.DONE_MORE : 0) | (tw.Failed ? TokenWriter.DONE_ERROR : 0)), 0xE0, 0, 0xFE);
            if (more) r.Pos++; // batch separator
        }
    }
}

/// <summary>Reads the parts of an RPC request, including typed parameter values.</summary>
sealed class Reader
{
    readonly byte[] p; public int Pos;
    public Reader(byte[] b) { p = b; }
    public byte U8() => p[Pos++];
    public ushort U16() { var v = BitConverter.ToUInt16(p, Pos); Pos += 2; return v; }
    public int I32() { var v = BitConverter.ToInt32(p, Pos); Pos += 4; return v; }
    public byte[] Bytes(int n) { var b = new byte[n]; Array.Copy(p, Pos, b, 0, n); Pos += n; return b; }
    public string Str(int chars) { var s = Encoding.Unicode.GetString(p, Pos, chars * 2); Pos += chars * 2; return s; }

    static readonly Encoding Latin1 = Encoding.Latin1;

    public Val TypedValue()
    {
        byte t = U8();
        switch (t)
        {
            case 0x26: { U8(); int n = U8(); if (n == 0) return new Val("int", null);
                    var b = Bytes(n); return n switch { 1 => new Val("tinyint", (int)b[0]), 2 => new Val("smallint", (int)BitConverter.ToInt16(b)), 4 => new Val("int", BitConverter.ToInt32(b)), _ => new Val("bigint", BitConverter.ToInt64(b)) }; }
            case 0x30: return new Val("tinyint", (int)U8());
            case 0x34: return new Val("smallint", (int)BitConverter.ToInt16(Bytes(2)));
            case 0x38: return new Val("int", I32());
            case 0x7F: return new Val("bigint", BitConverter.ToInt64(Bytes(8)));
            case 0x32: return new Val("bit", U8() != 0);
            case 0x68: { U8(); int n = U8(); return new Val("bit", n == 0 ? null : U8() != 0); }
            case 0x3B: return new Val("float", (double)BitConverter.ToSingle(Bytes(4)));
            case 0x3E: return new Val("float", BitConverter.ToDouble(Bytes(8)));
            case 0x6D: { U8(); int n = U8(); if (n == 0) return new Val("float", null); return new Val("float", n == 4 ? BitConverter.ToSingle(Bytes(4)) : BitConverter.ToDouble(Bytes(8))); }
            case 0x6A: case 0x6C:
                {
                    U8(); U8(); byte scale = U8(); int n = U8(); if (n == 0) return new Val("decimal", null);
                    int sign = U8(); var mag = new BigInteger(Bytes(n - 1), isUnsigned: true);
                    var d = (decimal)mag; for (int i = 0; i < scale; i++) d /= 10;
                    return new Val("decimal", sign == 0 ? -d : d);
                }
            case 0x3C: case 0x7A: case 0x6E:
                {
                    int n = t == 0x3C ? 8 : t == 0x7A ? 4 : U8(); if (t == 0x6E) n = U8();
                    if (n == 0) return new Val("money", null);
                    long raw = n == 4 ? I32() : ((long)I32() << 32) | (uint)I32();
                    return new Val("money", raw / 10000m);
                }
            case 0x3D: case 0x3A: case 0x6F:
                {
                    int n = t == 0x3D ? 8 : t == 0x3A ? 4 : U8(); if (t == 0x6F) n = U8();
                    if (n == 0) return new Val("datetime", null);
                    if (n == 4) { int d = U16(), m = U16(); return new Val("datetime", new DateTime(1900, 1, 1).AddDays(d).AddMinutes(m)); }
                    int days = I32(); uint ticks = (uint)I32();
                    return new Val("datetime", new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * 10000000.0 / 300)));
                }
            case 0x28: { int n = U8(); if (n == 0) return new Val("date", null); var b = Bytes(3); return new Val("date", DateTime.MinValue.AddDays(b[0] | b[1] << 8 | b[2] << 16)); }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = U8(); int n = U8(); if (n == 0) return new Val(t == 0x29 ? "time" : "datetime2", null);
                    int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long tv = 0; var tb = Bytes(tl); for (int i = tl - 1; i >= 0; i--) tv = tv << 8 | tb[i];
                    for (int i = scale; i < 7; i++) tv *= 10;
                    if (t == 0x29) return new Val("time", new TimeSpan(tv));
                    var db = Bytes(3); var dt = DateTime.MinValue.AddDays(db[0] | db[1] << 8 | db[2] << 16).AddTicks(tv);
                    if (t == 0x2B) { short off = BitConverter.ToInt16(Bytes(2)); dt = dt.AddMinutes(off); }
                    return new Val("datetime2", dt);
                }
            case 0x24: { U8(); int n = U8(); return new Val("uniqueidentifier", n == 0 ? null : new Guid(Bytes(16))); }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    bool uni = t == 0xE7 || t == 0xEF, bin = t == 0xA5 || t == 0xAD;
                    int max = U16(); if (!bin) Bytes(5);
                    byte[] data;
                    if (max == 0xFFFF)
                    {
                        ulong total = BitConverter.ToUInt64(Bytes(8));
                        if (total == ulong.MaxValue) data = null;
                        else { var ms = new MemoryStream(); int c; while ((c = I32()) != 0) ms.Write(Bytes(c)); data = ms.ToArray(); }
                    }
                    else { int n = U16(); data = n == 0xFFFF ? null : Bytes(n); }
                    string ty = bin ? "varbinary" : uni ? "nvarchar" : "varchar";
                    if (data == null) return new Val(ty, null);
                    return new Val(ty, bin ? data : uni ? Encoding.Unicode.GetString(data) : Latin1.GetString(data));
                }
            case 0x63: case 0x23: case 0x22:
                {
                    I32(); if (t != 0x22) Bytes(5);
                    int n = I32(); if (n == -1) return new Val("ntext", null);
                    var data = Bytes(n);
                    return t == 0x22 ? new Val("varbinary", data) : new Val("nvarchar", t == 0x63 ? Encoding.Unicode.GetString(data) : Latin1.GetString(data));
                }
            // Parameter types missing from this switch, such as xml, sql_variant or table-valued
            // parameters, are refused here with error 8016. SQL Server accepts them as RPC
            // parameters.
            default: throw new SqlError(8016, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Type 0x{t:X2} is not supported by this server.");
        }
    }
}
