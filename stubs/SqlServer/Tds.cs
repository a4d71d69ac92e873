// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: the TDS 7.4 wire protocol (PRELOGIN with TLS inside PRELOGIN packets, LOGIN7, SQL batch, RPC, transaction
// manager requests, attention) and the token stream sent back (ENVCHANGE, LOGINACK, COLMETADATA, ROW, DONE, ERROR).
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace SqlServerStandIn;

public enum ColType { Int, Bit, Float, Decimal, NVarChar, VarBinary, DateTime, DateTime2, Date, Time, Guid }

public sealed class Column
{
    public string Name;
    public ColType Type;
    public int Size = 4;      // Int: 1/2/4/8 bytes; NVarChar/VarBinary: -1 = max
    public byte Scale = 7;    // DateTime2/Time scale; Decimal scale
    public byte Precision = 38;
    public Column(string name, ColType type) { Name = name; Type = type; }
}

public sealed class ResultSet
{
    public List<Column> Columns = new();
    public List<object[]> Rows = new();
}

public sealed class TdsSession
{
    const byte PktBatch = 0x01, PktRpc = 0x03, PktReply = 0x04, PktAttention = 0x06, PktLogin = 0x10, PktTm = 0x0E, PktPrelogin = 0x12;
    static X509Certificate2 _cert;
    static readonly object CertLock = new();

    readonly Server _server;
    readonly TcpClient _client;
    Stream _stream;
    PreloginTlsStream _wrap;
    int _packetSize = 4096;
    Session _session;
    bool _encrypt;

    public TdsSession(Server server, TcpClient client) { _server = server; _client = client; }

    public void Run()
    {
        try
        {
            _wrap = new PreloginTlsStream(_client.GetStream());
            _stream = _wrap;
            while (true)
            {
                var (type, status, data) = ReadMessage();
                if (data == null) break;
                if ((status & 0x08) != 0 || (status & 0x10) != 0) _session?.Reset();
                switch (type)
                {
                    case PktPrelogin: Prelogin(data); break;
                    case PktLogin: if (!Login(data)) return; break;
                    case PktBatch: Batch(data); break;
                    case PktRpc: Rpc(data); break;
                    case PktTm: Tm(data); break;
                    // Attention is only acknowledged. Messages are handled one after another on
                    // this thread, so the batch it was meant to cancel has already run to its end,
                    // unlike SQL Server, which stops the running request.
                    case PktAttention: { var w = new TokenWriter(); w.Done(0x20, 0, null); Send(w); break; }
                    default: Console.Error.WriteLine($"tds: packet type {type} not handled"); return;
                }
            }
        }
        catch (IOException e) { if (Environment.GetEnvironmentVariable("SQLSTANDIN_LOG") == "1") Console.Error.WriteLine("tds: " + e.Message); }
        catch (Exception e) { Console.Error.WriteLine("tds: " + e); }
        finally
        {
            try { _session?.Dispose(); } catch { }
            try { _client.Close(); } catch { }
        }
    }

    (byte, byte, byte[]) ReadMessage()
    {
        var ms = new MemoryStream();
        byte type = 0, status = 0;
        var hdr = new byte[8];
        while (true)
        {
            if (!ReadFull(_stream, hdr, 8)) return (0, 0, null);
            type = hdr[0]; status |= hdr[1];
            int len = (hdr[2] << 8) | hdr[3];
            var body = new byte[len - 8];
            if (!ReadFull(_stream, body, body.Length)) return (0, 0, null);
            ms.Write(body);
            if ((hdr[1] & 0x01) != 0) break;
        }
        return (type, status, ms.ToArray());
    }

    internal static bool ReadFull(Stream s, byte[] buf, int count)
    {
        int off = 0;
        while (off < count)
        {
            int n = s.Read(buf, off, count - off);
            if (n <= 0) return false;
            off += n;
        }
        return true;
    }

    void Send(TokenWriter w, byte type = PktReply)
    {
        var data = w.ToArray();
        int max = _packetSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            var pkt = new byte[n + 8];
            pkt[0] = type; pkt[1] = (byte)(off + n >= data.Length ? 1 : 0);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
            pkt[6] = id++;
            Buffer.BlockCopy(data, off, pkt, 8, n);
            _stream.Write(pkt, 0, pkt.Length);
            off += n;
        } while (off < data.Length);
        _stream.Flush();
    }

    // ---- PRELOGIN ----
    void Prelogin(byte[] d)
    {
        byte clientEnc = 2;
        for (int p = 0; p < d.Length && d[p] != 0xFF; p += 5)
        {
            int off = (d[p + 1] << 8) | d[p + 2];
            if (d[p] == 1 && off < d.Length) clientEnc = d[off];
        }
        // Encrypt everything when the client asks (ON/REQ); otherwise answer NOT_SUP (no TLS at all).
        _encrypt = clientEnc == 1 || clientEnc == 3;
        var opts = new List<(byte, byte[])>
        {
            (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }),
            (1, new byte[] { (byte)(_encrypt ? 1 : 2) }),
            (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()),
            (4, new byte[] { 0 }),
        };
        var w = new TokenWriter();
        int hdrLen = opts.Count * 5 + 1, pos = hdrLen;
        foreach (var (tok, val) in opts) { w.U8(tok); w.U16BE(pos); w.U16BE(val.Length); pos += val.Length; }
        w.U8(0xFF);
        foreach (var (_, val) in opts) w.Bytes(val);
        Send(w);
        // When the client does not ask for encryption, the LOGIN7 packet, password included,
        // travels in clear. SQL Server answering OFF would still encrypt the login exchange.
        if (_encrypt)
        {
            var ssl = new SslStream(_wrap, true);
            _wrap.Handshaking = true;
            ssl.AuthenticateAsServer(Certificate(), false, System.Security.Authentication.SslProtocols.Tls12, false);
            _wrap.Handshaking = false;
            _stream = ssl;
        }
    }

    static X509Certificate2 Certificate()
    {
        lock (CertLock)
        {
            if (_cert != null) return _cert;
            using var rsa = RSA.Create(2048);
            var req = new CertificateRequest("CN=localhost", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            req.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));
            using var c = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(5));
            _cert = X509CertificateLoader.LoadPkcs12(c.Export(X509ContentType.Pfx, ""), "");
            return _cert;
        }
    }

    // ---- LOGIN7 ----
    bool Login(byte[] d)
    {
        string Str(int at) { int off = BitConverter.ToUInt16(d, at), len = BitConverter.ToUInt16(d, at + 2); return len == 0 ? "" : Encoding.Unicode.GetString(d, off, len * 2); }
        int pk = BitConverter.ToInt32(d, 8);
        // The password is never read or checked, and no SSPI exchange takes place, so any login
        // naming an existing database succeeds. An integrated login simply takes the local user
        // name. SQL Server authenticates the login first.
        string user = Str(40), db = Str(68);
        bool sspi = BitConverter.ToUInt16(d, 80) > 0 || (d[25] & 0x80) != 0;
        if (string.IsNullOrEmpty(user)) user = sspi ? Environment.UserName : "sa";
        if (string.IsNullOrEmpty(db)) db = "master";
        if (pk >= 512 && pk <= 32767) _packetSize = pk;
        var w = new TokenWriter();
        var name = _server.FindDatabase(db);
        if (name == null)
        {
            w.Error(4060, 1, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.", 1, "");
            w.Error(18456, 1, 14, $"Login failed for user '{user}'.", 1, "");
            w.Done(0x02, 0, null);
            Send(w);
            return false;
        }
        _session = new Session(_server, name, user);
        w.EnvChange(1, name, "master");
        w.U8(0xE3); w.U16(8); w.U8(7); w.U8(5); w.Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); w.U8(0);
        w.Info(5701, 2, 0, $"Changed database context to '{name}'.");
        w.EnvChange(2, "us_english", "");
        w.Info(5703, 1, 0, "Changed language setting to us_english.");
        w.EnvChange(4, _packetSize.ToString(), _packetSize.ToString());
        // LOGINACK
        var prog = "Microsoft SQL Server";
        w.U8(0xAD); w.U16(1 + 4 + 1 + prog.Length * 2 + 4);
        // The answer always reports TDS 7.4 and server version 15.0.2000, whatever version the
        // client asked for. SQL Server replies with the version it negotiated with the client.
        w.U8(1); w.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        w.BVarChar(prog); w.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        w.Done(0, 0, null);
        Send(w);
        return true;
    }

    static int SkipAllHeaders(byte[] d)
    {
        if (d.Length >= 4)
        {
            int total = BitConverter.ToInt32(d, 0);
            if (total >= 4 && total <= d.Length && total < 1000) return total;
        }
        return 0;
    }

    // ---- SQL batch ----
    void Batch(byte[] d)
    {
        int off = SkipAllHeaders(d);
        var text = Encoding.Unicode.GetString(d, off, d.Length - off);
        var outs = _session.ExecuteBatch(text, null);
        var w = new TokenWriter();
        WriteOutputs(w, outs, false);
        Send(w);
    }

    void WriteOutputs(TokenWriter w, List<Output> outs, bool inProc)
    {
        bool error = false;
        foreach (var o in outs)
        {
            switch (o)
            {
                case ResultOutput r: w.Result(r.Set); break;
                case DoneOutput dn:
                    if (inProc) w.DoneToken(0xFF, (ushort)(0x01 | (dn.Count.HasValue ? 0x10 : 0)), dn.Cmd, dn.Count ?? 0);
                    else w.Done(0x01, dn.Cmd, dn.Count);
                    break;
                case ErrorOutput e:
                    w.Error(e.Number, e.State, e.Class, e.Message, e.Line, e.Proc ?? "");
                    error = true;
                    break;
                case InfoOutput i: w.Info(i.Number, 1, 0, i.Message); break;
                case EnvOutput env:
                    if (env.Type == 8) { w.U8(0xE3); w.U16(1 + 1 + 8 + 1); w.U8(8); w.U8(8); w.I64(env.Tx); w.U8(0); }
                    else { w.U8(0xE3); w.U16(1 + 1 + 1 + 8); w.U8(env.Type); w.U8(0); w.U8(8); w.I64(env.Tx); }
                    break;
            }
        }
        if (inProc)
        {
            // No RETURNVALUE tokens are written, so output parameters never come back. The return
            // status is always 0, or -6 after an error, rather than the procedure's RETURN value,
            // unlike SQL Server, which sends both.
            w.U8(0x79); w.I32(error ? -6 : 0);
            w.DoneToken(0xFE, (ushort)(error ? 0x02 : 0), 0, 0);
        }
        else w.Done((ushort)(error ? 0x02 : 0), 0, null);
    }

    // ---- RPC ----
    void Rpc(byte[] d)
    {
        var r = new Reader(d) { Pos = SkipAllHeaders(d) };
        int nameLen = r.U16();
        string proc;
        if (nameLen == 0xFFFF)
        {
            int id = r.U16();
            proc = id switch { 10 => "sp_executesql", 13 => "sp_prepexec", 11 => "sp_prepare", 12 => "sp_execute", 15 => "sp_unprepare", _ => "proc" + id };
        }
        else proc = r.UStr(nameLen);
        r.U16(); // option flags
        var pars = new List<Param>();
        while (r.Pos < d.Length)
        {
            if (d[r.Pos] == 0x80 || d[r.Pos] == 0xFF) break; // batched RPC: not used by the programs
            var p = new Param { Name = r.UStr(r.U8()) };
            byte status = r.U8();
            p.Output = (status & 1) != 0;
            r.TypedValue(p);
            pars.Add(p);
        }
        List<Output> outs;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            string stmt = pars.Count > 0 ? pars[0].Value as string : "";
            var vars = new List<Param>();
            for (int i = 2; i < pars.Count; i++) vars.Add(pars[i]);
            if (pars.Count > 1 && pars[1].Value is string decl) Session.MatchDeclaredNames(decl, vars);
            outs = _session.ExecuteBatch(stmt ?? "", vars);
        }
        else outs = _session.ExecuteProcedure(proc, pars);
        var w = new TokenWriter();
        WriteOutputs(w, outs, true);
        Send(w);
    }

    // ---- transaction manager request ----
    void Tm(byte[] d)
    {
        var r = new Reader(d) { Pos = SkipAllHeaders(d) };
        int req = r.U16();
        var outs = new List<Output>();
        switch (req)
        {
            case 5: // TM_BEGIN_XACT
                byte iso = r.U8();
                outs.AddRange(_session.BeginTran(iso));
                break;
            case 7: outs.AddRange(_session.CommitTran()); break; // TM_COMMIT_XACT
            case 8: outs.AddRange(_session.RollbackTran()); break; // TM_ROLLBACK_XACT
            // TM_SAVE_XACT is acknowledged without creating a savepoint, so a later rollback
            // request undoes the whole transaction.
            case 9: break; // TM_SAVE_XACT
            default: outs.Add(new ErrorOutput(8525, 16, $"Transaction request {req} is not supported.")); break;
        }
        var w = new TokenWriter();
        foreach (var o in outs)
        {
            if (o is EnvOutput env)
            {
                if (env.Type == 8) { w.U8(0xE3); w.U16(11); w.U8(8); w.U8(8); w.I64(env.Tx); w.U8(0); }
                else { w.U8(0xE3); w.U16(11); w.U8(env.Type); w.U8(0); w.U8(8); w.I64(env.Tx); }
            }
            else if (o is ErrorOutput e) w.Error(e.Number, e.State, e.Class, e.Message, 1, "");
        }
        w.Done((ushort)(outs.Any(o => o is ErrorOutput) ? 0x02 : 0), 0, null);
        Send(w);
    }
}

// During the TLS handshake the TLS records travel inside PRELOGIN packets; afterwards the TLS stream carries the TDS packets.
sealed class PreloginTlsStream : Stream
{
    readonly Stream _inner;
    public bool Handshaking;
    byte[] _buf = Array.Empty<byte>();
    int _pos;
    public PreloginTlsStream(Stream inner) { _inner = inner; }
    public override int Read(byte[] buffer, int offset, int count)
    {
        if (!Handshaking && _pos >= _buf.Length) return _inner.Read(buffer, offset, count);
        if (_pos >= _buf.Length)
        {
            var hdr = new byte[8];
            if (!TdsSession.ReadFull(_inner, hdr, 8)) return 0;
            int len = ((hdr[2] << 8) | hdr[3]) - 8;
            _buf = new byte[len]; _pos = 0;
            if (!TdsSession.ReadFull(_inner, _buf, len)) return 0;
        }
        int n = Math.Min(count, _buf.Length - _pos);
        Buffer.BlockCopy(_buf, _pos, buffer, offset, n);
        _pos += n;
        return n;
    }
    public override void Write(byte[] buffer, int offset, int count)
    {
        if (!Handshaking) { _inner.Write(buffer, offset, count); return; }
        var pkt = new byte[count + 8];
        pkt[0] = 0x12; pkt[1] = 1; pkt[2] = (byte)((count + 8) >> 8); pkt[3] = (byte)(count + 8); pkt[6] = 1;
        Buffer.BlockCopy(buffer, offset, pkt, 8, count);
        _inner.Write(pkt, 0, pkt.Length);
    }
    public override void Flush() => _inner.Flush();
    public override bool CanRead => true;
    public override bool CanSeek => false;
    public override bool CanWrite => true;
    public override long Length => throw new NotSupportedException();
    public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
    public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
    public override void SetLength(long value) => throw new NotSupportedException();
}

public sealed class Param
{
    public string Name;
    public object Value;     // null = SQL NULL
    public string SqlType;   // T-SQL type name as sent: int, nvarchar, datetime, date, time, uniqueidentifier, varbinary, bit ...
    public bool Output;
}

sealed class Reader
{
    readonly byte[] _d;
    public int Pos;
    public Reader(byte[] d) { _d = d; }
    public byte U8() => _d[Pos++];
    public int U16() { int v = BitConverter.ToUInt16(_d, Pos); Pos += 2; return v; }
    public int I32() { int v = BitConverter.ToInt32(_d, Pos); Pos += 4; return v; }
    public long I64() { long v = BitConverter.ToInt64(_d, Pos); Pos += 8; return v; }
    public byte[] Take(int n) { var b = new byte[n]; Buffer.BlockCopy(_d, Pos, b, 0, n); Pos += n; return b; }
    public string UStr(int chars) { var s = Encoding.Unicode.GetString(_d, Pos, chars * 2); Pos += chars * 2; return s; }

    byte[] Plp()
    {
        ulong total = (ulong)I64();
        if (total == 0xFFFFFFFFFFFFFFFF) return null;
        var ms = new MemoryStream();
        while (true) { int n = I32(); if (n == 0) break; ms.Write(_d, Pos, n); Pos += n; }
        return ms.ToArray();
    }

    static readonly DateTime Base1900 = new(1900, 1, 1);

    public void TypedValue(Param p)
    {
        byte t = U8();
        switch (t)
        {
            case 0x26: { U8(); int n = U8(); p.SqlType = n switch { 1 => "tinyint", 2 => "smallint", 8 => "bigint", _ => "int" };
                p.Value = n switch { 0 => null, 1 => (long)U8(), 2 => (long)BitConverter.ToInt16(Take(2)), 4 => (long)I32(), _ => I64() }; break; }
            case 0x30: p.SqlType = "tinyint"; p.Value = (long)U8(); break;
            case 0x34: p.SqlType = "smallint"; p.Value = (long)BitConverter.ToInt16(Take(2)); break;
            case 0x38: p.SqlType = "int"; p.Value = (long)I32(); break;
            case 0x7F: p.SqlType = "bigint"; p.Value = I64(); break;
            case 0x32: p.SqlType = "bit"; p.Value = (long)U8(); break;
            case 0x68: { U8(); int n = U8(); p.SqlType = "bit"; p.Value = n == 0 ? null : (long)U8(); break; }
            case 0x6D: { U8(); int n = U8(); p.SqlType = "float"; p.Value = n == 0 ? null : n == 4 ? (double)BitConverter.ToSingle(Take(4)) : BitConverter.ToDouble(Take(8)); break; }
            case 0x3E: p.SqlType = "float"; p.Value = BitConverter.ToDouble(Take(8)); break;
            case 0x6E: { U8(); int n = U8(); p.SqlType = "money";
                if (n == 0) p.Value = null; else if (n == 4) p.Value = I32() / 10000m; else { long hi = (uint)I32(), lo = (uint)I32(); p.Value = ((hi << 32) | lo) / 10000m; } break; }
            case 0x6A: case 0x6C:
            {
                U8(); byte prec = U8(), scale = U8(); int n = U8(); p.SqlType = $"decimal({prec},{scale})";
                if (n == 0) { p.Value = null; break; }
                bool pos = U8() == 1; var mag = Take(n - 1);
                var big = new System.Numerics.BigInteger(mag, true, false);
                var v = (decimal)big / (decimal)Math.Pow(10, scale);
                p.Value = pos ? v : -v; break;
            }
            case 0x6F: { U8(); int n = U8(); p.SqlType = "datetime";
                if (n == 0) p.Value = null;
                else if (n == 4) { int days = BitConverter.ToUInt16(Take(2)); int mins = BitConverter.ToUInt16(Take(2)); p.Value = Base1900.AddDays(days).AddMinutes(mins); }
                else { int days = I32(); uint ticks = (uint)I32(); p.Value = Base1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)); } break; }
            case 0x3D: { p.SqlType = "datetime"; int days = I32(); uint ticks = (uint)I32(); p.Value = Base1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)); break; }
            case 0x24: { U8(); int n = U8(); p.SqlType = "uniqueidentifier"; p.Value = n == 0 ? null : new Guid(Take(16)); break; }
            case 0x28: { int n = U8(); p.SqlType = "date"; p.Value = n == 0 ? null : DateTime.MinValue.AddDays(Days3()); break; }
            case 0x29: { byte sc = U8(); int n = U8(); p.SqlType = "time"; p.Value = n == 0 ? null : TimeSpan.FromTicks(TimeTicks(n, sc)); break; }
            case 0x2A: { byte sc = U8(); int n = U8(); p.SqlType = "datetime2";
                if (n == 0) { p.Value = null; break; }
                long ticks = TimeTicks(n - 3, sc); p.Value = DateTime.MinValue.AddDays(Days3()).AddTicks(ticks); break; }
            case 0x2B: { byte sc = U8(); int n = U8(); p.SqlType = "datetimeoffset";
                if (n == 0) { p.Value = null; break; }
                long ticks = TimeTicks(n - 5, sc); var utc = DateTime.MinValue.AddDays(Days3()).AddTicks(ticks); int offMin = BitConverter.ToInt16(Take(2));
                // The UTC time read from the wire is shifted by the offset into local clock time,
                // and the offset itself is dropped. SQL Server's datetimeoffset keeps the offset
                // alongside the value.
                p.Value = utc.AddMinutes(offMin); break; }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
            {
                int max = U16(); Take(5);
                bool uni = t == 0xE7 || t == 0xEF;
                p.SqlType = (uni ? "nvarchar" : "varchar") + (max == 0xFFFF ? "(max)" : "");
                byte[] raw;
                if (max == 0xFFFF) raw = Plp();
                else { int n = U16(); raw = n == 0xFFFF ? null : Take(n); }
                p.Value = raw == null ? null : uni ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                break;
            }
            case 0xA5: case 0xAD:
            {
                int max = U16(); p.SqlType = "varbinary" + (max == 0xFFFF ? "(max)" : "");
                if (max == 0xFFFF) p.Value = Plp();
                else { int n = U16(); p.Value = n == 0xFFFF ? null : Take(n); }
                break;
            }
            case 0x63: case 0x23: case 0x22:
            {
                I32(); if (t != 0x22) Take(5);
                int n = I32();
                if (n == -1 || n == 0 && false) { p.Value = null; }
                else
                {
                    // text pointer form: textptr length byte, textptr, timestamp, length
                    var raw = Take(n);
                    p.Value = t == 0x22 ? raw : t == 0x63 ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                }
                p.SqlType = t == 0x22 ? "image" : t == 0x63 ? "ntext" : "text";
                break;
            }
            case 0xF1: { U8(); p.SqlType = "xml"; var raw = Plp(); p.Value = raw == null ? null : Encoding.Unicode.GetString(raw); break; }
            default: throw new InvalidDataException($"RPC parameter type 0x{t:X2} not supported");
        }
    }

    int Days3() { int v = _d[Pos] | (_d[Pos + 1] << 8) | (_d[Pos + 2] << 16); Pos += 3; return v; }
    long TimeTicks(int n, byte scale)
    {
        long v = 0;
        for (int i = 0; i < n; i++) v |= (long)_d[Pos + i] << (8 * i);
        Pos += n;
        for (int i = scale; i < 7; i++) v *= 10;
        return v;
    }
}

public sealed class TokenWriter
{
    readonly MemoryStream _ms = new();
    public byte[] ToArray() => _ms.ToArray();
    public void U8(int v) => _ms.WriteByte((byte)v);
    public void U16(int v) { _ms.WriteByte((byte)v); _ms.WriteByte((byte)(v >> 8)); }
    public void U16BE(int v) { _ms.WriteByte((byte)(v >> 8)); _ms.WriteByte((byte)v); }
    public void I32(int v) => _ms.Write(BitConverter.GetBytes(v));
    public void I64(long v) => _ms.Write(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => _ms.Write(b);
    public void BVarChar(string s) { s ??= ""; U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string nv, string ov)
    {
        U8(0xE3); U16(1 + 1 + nv.Length * 2 + 1 + ov.Length * 2); U8(type); BVarChar(nv); BVarChar(ov);
    }

    public void Done(ushort status, ushort cmd, long? count) =>
        DoneToken(0xFD, (ushort)(status | (count.HasValue ? 0x10 : 0)), cmd, count ?? 0);

    public void DoneToken(byte token, ushort status, ushort cmd, long count) { U8(token); U16(status); U16(cmd); I64(count); }

    public void Error(int number, byte state, byte cls, string msg, int line, string proc) => Message(0xAA, number, state, cls, msg, line, proc);
    public void Info(int number, byte state, byte cls, string msg) => Message(0xAB, number, state, cls, msg, 1, "");

    void Message(byte token, int number, byte state, byte cls, string msg, int line, string proc)
    {
        msg ??= "";
        if (msg.Length > 4000) msg = msg.Substring(0, 4000);
        var server = "SQLEXPRESS";
        U8(token);
        U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + proc.Length * 2 + 4);
        I32(number); U8(state); U8(cls); USVarChar(msg); BVarChar(server); BVarChar(proc); I32(line);
    }

    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly DateTime Base1900 = new(1900, 1, 1);

    public void Result(ResultSet rs)
    {
        U8(0x81); U16(rs.Columns.Count);
        foreach (var c in rs.Columns)
        {
            // Every column is flagged nullable with user type 0, whatever the source column
            // declares. SQL Server sends each column's real nullability.
            I32(0); U16(0x0001 | 0x0008);
            switch (c.Type)
            {
                case ColType.Int: U8(0x26); U8(c.Size); break;
                case ColType.Bit: U8(0x68); U8(1); break;
                case ColType.Float: U8(0x6D); U8(8); break;
                case ColType.Decimal: U8(0x6A); U8(17); U8(c.Precision); U8(c.Scale); break;
                // Non-max strings and binaries are always described as 8000-byte columns, not with
                // the declared length that SQL Server would send.
                case ColType.NVarChar: U8(0xE7); U16(c.Size < 0 ? 0xFFFF : 8000); Bytes(Collation); break;
                case ColType.VarBinary: U8(0xA5); U16(c.Size < 0 ? 0xFFFF : 8000); break;
                case ColType.DateTime: U8(0x6F); U8(8); break;
                case ColType.DateTime2: U8(0x2A); U8(c.Scale); break;
                case ColType.Date: U8(0x28); break;
                case ColType.Time: U8(0x29); U8(c.Scale); break;
                case ColType.Guid: U8(0x24); U8(16); break;
            }
            BVarChar(c.Name ?? "");
        }
        foreach (var row in rs.Rows)
        {
            U8(0xD1);
            for (int i = 0; i < rs.Columns.Count; i++) Value(rs.Columns[i], row[i]);
        }
    }

    void Value(Column c, object v)
    {
        switch (c.Type)
        {
            case ColType.Int:
                if (v == null) { U8(0); break; }
                long l = Convert.ToInt64(v);
                U8(c.Size);
                if (c.Size == 1) U8((byte)l); else if (c.Size == 2) U16((ushort)(short)l); else if (c.Size == 4) I32((int)l); else I64(l);
                break;
            case ColType.Bit: if (v == null) U8(0); else { U8(1); U8(Convert.ToBoolean(v) ? 1 : 0); } break;
            case ColType.Float: if (v == null) U8(0); else { U8(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); } break;
            case ColType.Decimal:
            {
                if (v == null) { U8(0); break; }
                decimal d = Math.Round(Convert.ToDecimal(v), c.Scale);
                var big = new System.Numerics.BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, c.Scale));
                var mag = new byte[16]; var bb = big.ToByteArray(true, false); Buffer.BlockCopy(bb, 0, mag, 0, Math.Min(16, bb.Length));
                U8(17); U8(d < 0 ? 0 : 1); Bytes(mag);
                break;
            }
            case ColType.NVarChar:
            {
                if (c.Size < 0) { Plp(v == null ? null : Encoding.Unicode.GetBytes(v.ToString())); break; }
                if (v == null) { U16(0xFFFF); break; }
                var b = Encoding.Unicode.GetBytes(v.ToString()); U16(b.Length); Bytes(b); break;
            }
            case ColType.VarBinary:
            {
                if (c.Size < 0) { Plp((byte[])v); break; }
                if (v == null) { U16(0xFFFF); break; }
                var b = (byte[])v; U16(b.Length); Bytes(b); break;
            }
            case ColType.DateTime:
            {
                if (v == null) { U8(0); break; }
                var dt = (DateTime)v;
                int days = (int)(dt.Date - Base1900).TotalDays;
                uint ticks = (uint)Math.Round((dt - dt.Date).TotalMilliseconds * 0.3);
                U8(8); I32(days); I32((int)ticks); break;
            }
            case ColType.DateTime2:
            {
                if (v == null) { U8(0); break; }
                var dt = (DateTime)v;
                U8(5 + 3); TimeBytes(dt.TimeOfDay.Ticks, 5); Days3((int)(dt.Date - DateTime.MinValue).TotalDays); break;
            }
            case ColType.Date:
                if (v == null) { U8(0); break; }
                U8(3); Days3((int)(((DateTime)v).Date - DateTime.MinValue).TotalDays); break;
            case ColType.Time:
                if (v == null) { U8(0); break; }
                U8(5); TimeBytes(((TimeSpan)v).Ticks, 5); break;
            case ColType.Guid:
                if (v == null) { U8(0); break; }
                U8(16); Bytes(((Guid)v).ToByteArray()); break;
        }
    }

    void TimeBytes(long ticks, int n) { for (int i = 0; i < n; i++) U8((int)((ticks >> (8 * i)) & 0xFF)); }
    void Days3(int days) { U8(days & 0xFF); U8((days >> 8) & 0xFF); U8((days >> 16) & 0xFF); }

    void Plp(byte[] b)
    {
        if (b == null) { I64(-1); return; }
        I64(b.Length);
        if (b.Length > 0) { I32(b.Length); Bytes(b); }
        I32(0);
    }
}
