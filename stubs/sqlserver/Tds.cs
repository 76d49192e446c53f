// Plain stand-in for SQL Server (not the real thing): listens for TDS 7.4 (what System.Data.SqlClient
// speaks) on loopback, accepts any login, and hands the SQL to the SQLite-backed interpreter in Engine.cs.
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

/// <summary>
/// Starts one listener per port listed in SQLSTANDIN_PORTS (default 1433 and 53021) after it finds
/// the data and procedure directories, and serves each accepted client on its own background thread
/// through Conn.Serve. Conn reads whole TDS messages and passes prelogin, login, SQL batch, RPC,
/// transaction and attention requests to the Sess interpreter. It then sends back the tokens that a
/// Resp collected, while TI converts parameter and column values between their TDS encodings and
/// CLR objects.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        string root = Environment.GetEnvironmentVariable("SQLSTANDIN_ROOT");
        if (string.IsNullOrEmpty(root))
        {
            var d = new DirectoryInfo(AppContext.BaseDirectory);
            while (d != null && !Directory.Exists(Path.Combine(d.FullName, "stubs", "sqlserver"))) d = d.Parent;
            root = d?.FullName ?? Directory.GetCurrentDirectory();
        }
        Store.Root = root;
        Store.DataDir = Environment.GetEnvironmentVariable("SQLSTANDIN_DATA") is { Length: > 0 } dd ? dd : Path.Combine(root, ".run", "sqldata");
        foreach (var p in (Environment.GetEnvironmentVariable("SQLSTANDIN_PROCS") ?? "").Split(':', StringSplitOptions.RemoveEmptyEntries)) Store.ExtraProcDirs.Add(p);
        var ports = (Environment.GetEnvironmentVariable("SQLSTANDIN_PORTS") ?? "1433,53021").Split(',').Select(int.Parse).ToList();
        var tasks = ports.Select(port => Task.Run(async () =>
        {
            var l = new TcpListener(IPAddress.Loopback, port); l.Start();
            while (true) { var c = await l.AcceptTcpClientAsync(); new Thread(new Conn(c).Serve) { IsBackground = true }.Start(); }
        })).ToArray();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{string.Join(",", ports)}; data in {Store.DataDir}");
        Task.WaitAny(tasks);
        tasks.First(t => t.IsFaulted).Wait();
    }
}

// TYPE_INFO of one value: what the client declared for a parameter, or what we send for a column.
class TI
{
    public byte T; public int Len; public byte Prec, Scale; public byte[] Coll;
    public bool Plp => Len == 0xFFFF && (T == 0xE7 || T == 0xA7 || T == 0xA5 || T == 0xEF || T == 0xAF);
    bool Chars => T is 0xE7 or 0xA7 or 0xEF or 0xAF or 0x23 or 0x63;
    bool Unicode => T is 0xE7 or 0xEF or 0x63;
    static readonly Encoding Ansi = Encoding.GetEncoding(1252);

    public static TI Read(BinaryReader r)
    {
        var t = new TI { T = r.ReadByte() };
        switch (t.T)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: t.Len = r.ReadByte(); break;
            case 0x6A: case 0x6C: t.Len = r.ReadByte(); t.Prec = r.ReadByte(); t.Scale = r.ReadByte(); break;
            case 0x2A: case 0x29: case 0x2B: t.Scale = r.ReadByte(); break;
            case 0x28: break;
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: t.Len = r.ReadUInt16(); t.Coll = r.ReadBytes(5); break;
            case 0xA5: case 0xAD: t.Len = r.ReadUInt16(); break;
            case 0x23: case 0x63: t.Len = r.ReadInt32(); t.Coll = r.ReadBytes(5); break;
            case 0x22: t.Len = r.ReadInt32(); break;
            case 0x30: t.Len = 1; break; case 0x34: t.Len = 2; break; case 0x38: t.Len = 4; break; case 0x7F: t.Len = 8; break;
            case 0x32: t.Len = 1; break; case 0x3E: t.Len = 8; break; case 0x3B: t.Len = 4; break; case 0x3D: t.Len = 8; break;
            case 0x1F: break;
            default: throw new SqlErr(8009, $"Unsupported parameter type 0x{t.T:X2}.");
        }
        return t;
    }

    public void Write(BinaryWriter w)
    {
        w.Write(T);
        switch (T)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: w.Write((byte)Len); break;
            case 0x6A: case 0x6C: w.Write((byte)Len); w.Write(Prec); w.Write(Scale); break;
            case 0x2A: case 0x29: case 0x2B: w.Write(Scale); break;
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: w.Write((ushort)Len); w.Write(Coll ?? Types.Coll); break;
            case 0xA5: case 0xAD: w.Write((ushort)Len); break;
            case 0x23: case 0x63: w.Write(Len); w.Write(Coll ?? Types.Coll); break;
            case 0x22: w.Write(Len); break;
        }
    }

    static readonly DateTime D1900 = new(1900, 1, 1), D0001 = new(1, 1, 1);

    public object ReadVal(BinaryReader r)
    {
        switch (T)
        {
            case 0x30: return (long)r.ReadByte(); case 0x34: return (long)r.ReadInt16(); case 0x38: return (long)r.ReadInt32(); case 0x7F: return r.ReadInt64();
            case 0x32: return r.ReadByte() != 0; case 0x3E: return r.ReadDouble(); case 0x3B: return (double)r.ReadSingle();
            case 0x3D: return D1900.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0));
            case 0x1F: return null;
        }
        if (T is 0xE7 or 0xA7 or 0xEF or 0xAF or 0xA5 or 0xAD or 0x23 or 0x63 or 0x22)
        {
            byte[] data;
            if (Plp)
            {
                ulong total = r.ReadUInt64(); if (total == ulong.MaxValue) return null;
                var ms = new MemoryStream(); uint n; while ((n = r.ReadUInt32()) != 0) ms.Write(r.ReadBytes((int)n)); data = ms.ToArray();
            }
            else if (T is 0x23 or 0x63 or 0x22)
            {
                int n = r.ReadInt32(); if (n == -1) return null;
                data = r.ReadBytes(n);
            }
            else { int n = r.ReadUInt16(); if (n == 0xFFFF) return null; data = r.ReadBytes(n); }
            if (!Chars) return data;
            return Unicode ? Encoding.Unicode.GetString(data) : Ansi.GetString(data);
        }
        int len = r.ReadByte(); if (len == 0) return null;
        var b = r.ReadBytes(len);
        switch (T)
        {
            case 0x26: return len switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
            case 0x68: return b[0] != 0;
            case 0x6D: return len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
            case 0x6E: return len == 4 ? BitConverter.ToInt32(b) / 10000m : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m;
            case 0x6A: case 0x6C:
                {
                    var mag = new BigInteger(b.AsSpan(1), isUnsigned: true);
                    var d = (decimal)mag / (decimal)BigInteger.Pow(10, Scale);
                    return b[0] == 1 ? d : -d;
                }
            case 0x6F: return len == 4 ? D1900.AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2)) : D1900.AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0));
            case 0x28: return D0001.AddDays(b[0] | b[1] << 8 | b[2] << 16);
            case 0x2A: case 0x29:
                {
                    int tl = T == 0x29 ? len : len - 3; ulong units = 0;
                    for (int i = tl - 1; i >= 0; i--) units = units << 8 | b[i];
                    var time = TimeSpan.FromTicks((long)(units * (ulong)Math.Pow(10, 7 - Scale)));
                    if (T == 0x29) return time.ToString();
                    return D0001.AddDays(b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16).Add(time);
                }
            case 0x24: return new Guid(b);
        }
        throw new SqlErr(8009, $"Unsupported parameter type 0x{T:X2}.");
    }

    public void WriteVal(BinaryWriter w, object v)
    {
        bool nul = v == null || v is DBNull;
        if (Plp || T is 0xE7 or 0xA7 or 0xEF or 0xAF or 0xA5 or 0xAD)
        {
            byte[] data = nul ? null : v is byte[] bb ? bb : Unicode ? Encoding.Unicode.GetBytes(Conv.Str(v)) : Chars ? Ansi.GetBytes(Conv.Str(v)) : Encoding.UTF8.GetBytes(Conv.Str(v));
            if (Plp)
            {
                if (data == null) { w.Write(ulong.MaxValue); return; }
                w.Write((ulong)data.Length); if (data.Length > 0) { w.Write((uint)data.Length); w.Write(data); } w.Write(0u); return;
            }
            if (data == null) { w.Write((ushort)0xFFFF); return; }
            if (data.Length > Len) data = data[..(Unicode ? Len & ~1 : Len)];
            w.Write((ushort)data.Length); w.Write(data); return;
        }
        if (nul) { w.Write((byte)0); return; }
        switch (T)
        {
            case 0x26:
                long l = Convert.ToInt64(Types.ToClr(new TI { T = 0x26, Len = 8 }, Conv.Norm(v)));
                w.Write((byte)Len); if (Len == 1) w.Write((byte)l); else if (Len == 2) w.Write((short)l); else if (Len == 4) w.Write((int)l); else w.Write(l); break;
            case 0x68: w.Write((byte)1); w.Write((bool)Types.ToClr(this, Conv.Norm(v)) ? (byte)1 : (byte)0); break;
            case 0x6D:
                double d = (double)Types.ToClr(this, Conv.Norm(v));
                w.Write((byte)Len); if (Len == 4) w.Write((float)d); else w.Write(d); break;
            case 0x6A: case 0x6C:
                {
                    var m = (decimal)Types.ToClr(this, Conv.Norm(v));
                    var mag = new BigInteger(Math.Abs(m) * (decimal)Math.Pow(10, Scale));
                    var bytes = new byte[Len - 1]; mag.TryWriteBytes(bytes, out _, isUnsigned: true);
                    w.Write((byte)Len); w.Write(m >= 0 ? (byte)1 : (byte)0); w.Write(bytes); break;
                }
            case 0x6E:
                {
                    var m = Convert.ToDecimal(Conv.Norm(v)); long x = (long)(m * 10000);
                    if (Len == 4) { w.Write((byte)4); w.Write((int)x); } else { w.Write((byte)8); w.Write((int)(x >> 32)); w.Write((uint)x); }
                    break;
                }
            case 0x6F:
                {
                    var dt = Conv.Date(Conv.Norm(v)) ?? throw new SqlErr(241, "Conversion failed when converting date and/or time from character string.");
                    if (Len == 4) { w.Write((byte)4); w.Write((ushort)(dt - D1900).Days); w.Write((ushort)dt.TimeOfDay.TotalMinutes); break; }
                    int days = (dt.Date - D1900).Days; long ticks = (long)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    w.Write((byte)8); w.Write(days); w.Write((uint)ticks); break;
                }
            case 0x28: case 0x2A:
                {
                    var dt = Conv.Date(Conv.Norm(v)) ?? throw new SqlErr(241, "Conversion failed when converting date and/or time from character string.");
                    int tl = T == 0x28 ? 0 : Scale <= 2 ? 3 : Scale <= 4 ? 4 : 5;
                    w.Write((byte)(tl + 3));
                    if (tl > 0) { ulong u = (ulong)(dt.TimeOfDay.Ticks / (long)Math.Pow(10, 7 - Scale)); for (int i = 0; i < tl; i++) w.Write((byte)(u >> (8 * i))); }
                    int dd = (dt.Date - D0001).Days; w.Write((byte)dd); w.Write((byte)(dd >> 8)); w.Write((byte)(dd >> 16)); break;
                }
            case 0x24: w.Write((byte)16); w.Write(Guid.Parse(Conv.Str(v)).ToByteArray()); break;
            default: w.Write((byte)0); break;
        }
    }
}

// Collects the tokens of one response.
class Resp : ISink
{
    public MemoryStream Ms = new(); public BinaryWriter W; public bool InProc; public bool Error;
    public Resp() { W = new BinaryWriter(Ms, Encoding.Unicode); }
    public void BVarChar(string s) { s ??= ""; W.Write((byte)s.Length); W.Write(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { s ??= ""; W.Write((ushort)s.Length); W.Write(Encoding.Unicode.GetBytes(s)); }

    public void Rows(List<Col> cols, List<object[]> rows)
    {
        W.Write((byte)0x81); W.Write((ushort)cols.Count);
        foreach (var c in cols) { W.Write(0u); W.Write((ushort)0x0009); c.Ti.Write(W); BVarChar(c.Name); }
        foreach (var r in rows) { W.Write((byte)0xD1); for (int i = 0; i < cols.Count; i++) cols[i].Ti.WriteVal(W, r[i]); }
    }
    public void Done(long count, bool select, bool hasCount) => DoneTok(InProc ? (byte)0xFF : (byte)0xFD, (ushort)(0x01 | (hasCount ? 0x10 : 0)), select ? (ushort)0xC1 : (ushort)0xC3, count);
    public void DoneTok(byte tok, ushort status, ushort cmd, long count) { W.Write(tok); W.Write(status); W.Write(cmd); W.Write(count < 0 ? 0L : count); }
    public void Env(byte type, byte[] nv, byte[] ov)
    {
        W.Write((byte)0xE3); W.Write((ushort)(3 + nv.Length + ov.Length)); W.Write(type);
        W.Write((byte)nv.Length); W.Write(nv); W.Write((byte)ov.Length); W.Write(ov);
    }
    public void EnvStr(byte type, string nv, string ov)
    {
        var a = Encoding.Unicode.GetBytes(nv); var b = Encoding.Unicode.GetBytes(ov);
        W.Write((byte)0xE3); W.Write((ushort)(3 + a.Length + b.Length)); W.Write(type);
        W.Write((byte)nv.Length); W.Write(a); W.Write((byte)ov.Length); W.Write(b);
    }
    public void Err(SqlErr e)
    {
        Error = true;
        var msg = e.Message.Length > 4000 ? e.Message[..4000] : e.Message;
        var body = new MemoryStream(); var bw = new BinaryWriter(body);
        bw.Write(e.Num); bw.Write((byte)1); bw.Write((byte)e.Cls);
        bw.Write((ushort)msg.Length); bw.Write(Encoding.Unicode.GetBytes(msg));
        bw.Write((byte)9); bw.Write(Encoding.Unicode.GetBytes("localhost")); bw.Write((byte)0); bw.Write(1);
        W.Write((byte)0xAA); W.Write((ushort)body.Length); W.Write(body.ToArray());
    }
}

class Conn
{
    readonly TcpClient client; readonly NetworkStream ns; int packetSize = 4096;
    readonly Sess s = new();
    public Conn(TcpClient c) { client = c; c.NoDelay = true; ns = c.GetStream(); }

    byte[] ReadFull(int n)
    {
        var b = new byte[n]; int o = 0;
        while (o < n) { int k = ns.Read(b, o, n - o); if (k <= 0) throw new EndOfStreamException(); o += k; }
        return b;
    }

    (byte type, byte status, byte[] data) ReadMessage()
    {
        var ms = new MemoryStream(); byte type = 0, status0 = 0; bool first = true;
        while (true)
        {
            var h = ReadFull(8); int len = h[2] << 8 | h[3];
            if (first) { type = h[0]; status0 = h[1]; first = false; }
            ms.Write(ReadFull(len - 8));
            if ((h[1] & 1) != 0) break;
        }
        return (type, status0, ms.ToArray());
    }

    void Send(byte type, byte[] data)
    {
        int max = packetSize - 8, off = 0; byte id = 1; var o = new MemoryStream();
        do
        {
            int n = Math.Min(max, data.Length - off); bool last = off + n >= data.Length;
            o.Write(new byte[] { type, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 }); o.Write(data, off, n); off += n;
        } while (off < data.Length);
        ns.Write(o.GetBuffer(), 0, (int)o.Length);
    }

    public void Serve()
    {
        try
        {
            using (client)
                while (true)
                {
                    var (type, status, data) = ReadMessage();
                    var r = new Resp();
                    s.Out = r;
                    if ((status & 0x18) != 0) s.Reset();
                    switch (type)
                    {
                        case 0x12: Send(0x04, Prelogin()); continue;
                        case 0x10: Login(data, r); break;
                        case 0x01: Batch(data, r); break;
                        case 0x03: Rpc(data, r); break;
                        case 0x0E: Tm(data, r); break;
                        // An attention gets only the DONE acknowledgement with status 0x20. Each
                        // request is answered in full before the next message is read, so no
                        // running request is left for it to cancel, as SQL Server would.
                        case 0x06: r.DoneTok(0xFD, 0x20, 0, 0); break;
                        default: r.Err(new SqlErr(50000, $"Unsupported TDS message type 0x{type:X2}")); r.DoneTok(0xFD, 2, 0, 0); break;
                    }
                    s.Out = null;
                    Send(0x04, r.Ms.ToArray());
                }
        }
        catch (Exception e) when (e is EndOfStreamException or IOException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine("[connection] " + e); }
        finally { try { s.Reset(); } catch { } s.Db?.Dispose(); }
    }

    static byte[] Prelogin()
    {
        var ms = new MemoryStream(); var w = new BinaryWriter(ms);
        (byte tok, byte[] val)[] opts = { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        int off = opts.Length * 5 + 1;
        foreach (var (tok, val) in opts) { w.Write(tok); w.Write((byte)(off >> 8)); w.Write((byte)off); w.Write((byte)0); w.Write((byte)val.Length); off += val.Length; }
        w.Write((byte)0xFF);
        foreach (var (_, val) in opts) w.Write(val);
        return ms.ToArray();
    }

    void Login(byte[] d, Resp r)
    {
        string Str(int at) { int ib = BitConverter.ToUInt16(d, at), cch = BitConverter.ToUInt16(d, at + 2); return Encoding.Unicode.GetString(d, ib, cch * 2); }
        packetSize = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        var db = Str(68); if (db.Length == 0) db = "master";
        try
        {
            s.Use(db); s.LoginDb = db;
            r.EnvStr(1, db, "master");
            r.Env(7, Types.Coll, Array.Empty<byte>());
            r.EnvStr(4, packetSize.ToString(), "4096");
            var prog = Encoding.Unicode.GetBytes("Microsoft SQL Server");
            r.W.Write((byte)0xAD); r.W.Write((ushort)(1 + 4 + 1 + prog.Length + 4));
            r.W.Write((byte)1); r.W.Write(new byte[] { 0x74, 0, 0, 4 }); r.W.Write((byte)(prog.Length / 2)); r.W.Write(prog); r.W.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            r.DoneTok(0xFD, 0, 0, 0);
        }
        catch (Exception e)
        {
            Console.Error.WriteLine("[login] " + e);
            r.Err(new SqlErr(4060, $"Cannot open database \"{db}\" requested by the login. The login failed. ({e.Message})", 11)); r.DoneTok(0xFD, 2, 0, 0);
        }
    }

    static int SkipHeaders(byte[] d) => d.Length >= 4 && BitConverter.ToInt32(d, 0) is int n && n >= 4 && n <= d.Length && n < 0x100 ? n : 0;

    void Batch(byte[] d, Resp r)
    {
        int h = SkipHeaders(d);
        var text = Encoding.Unicode.GetString(d, h, d.Length - h);
        s.ScopeId = DBNull.Value;
        try { s.RunBatch(text, new Ctx()); }
        catch (SqlErr e) { r.Err(e); }
        catch (Exception e) { Console.Error.WriteLine("[batch] " + e); r.Err(new SqlErr(50000, e.Message)); }
        r.DoneTok(0xFD, (ushort)(r.Error ? 2 : 0), 0, 0);
    }

    void Tm(byte[] d, Resp r)
    {
        var br = new BinaryReader(new MemoryStream(d)); br.ReadBytes(SkipHeaders(d));
        int req = br.ReadUInt16();
        try
        {
            // Only begin (5), commit (7) and rollback (8) are acted on. Any other request, such as
            // a savepoint (9), is ignored and still answered with a successful DONE, where SQL
            // Server would carry it out.
            if (req == 5) s.TranBegin();
            else if (req == 7) s.TranCommit();
            else if (req == 8) s.TranRollback();
        }
        catch (SqlErr e) { r.Err(e); }
        r.DoneTok(0xFD, (ushort)(r.Error ? 2 : 0), 0, 0);
    }

    void Rpc(byte[] d, Resp r)
    {
        var br = new BinaryReader(new MemoryStream(d), Encoding.Unicode); br.ReadBytes(SkipHeaders(d));
        r.InProc = true;
        while (br.BaseStream.Position < d.Length)
        {
            string proc; int nl = br.ReadUInt16();
            // Of the procedure IDs that SQL Server accepts, only 10 (sp_executesql) is mapped. Any
            // other ID, such as one for sp_prepare or sp_execute, ends in the Unsupported RPC
            // error below.
            if (nl == 0xFFFF) { int id = br.ReadUInt16(); proc = id == 10 ? "sp_executesql" : "#" + id; }
            else proc = Encoding.Unicode.GetString(br.ReadBytes(nl * 2));
            br.ReadUInt16();
            var args = new List<Arg>();
            while (br.BaseStream.Position < d.Length)
            {
                byte peek = d[br.BaseStream.Position];
                if (peek == 0x80 || peek == 0xFF) { br.ReadByte(); break; }
                var a = new Arg { Name = Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2)) };
                byte st = br.ReadByte(); a.Out = (st & 1) != 0;
                if (d[br.BaseStream.Position] == 0xF3) ReadTvp(br, a);
                else { a.Ti = TI.Read(br); a.Val = a.Ti.ReadVal(br); }
                if ((st & 2) != 0 && !a.Out) continue;
                args.Add(a);
            }
            object status = 0L;
            try
            {
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) ExecuteSql(args);
                else if (proc.StartsWith("#")) throw new SqlErr(50000, $"Unsupported RPC {proc}");
                else status = s.CallProc(proc, args);
            }
            catch (SqlErr e) { r.Err(e); }
            catch (Exception e) { Console.Error.WriteLine("[rpc] " + e); r.Err(new SqlErr(50000, e.Message)); }
            if (!r.Error)
            {
                r.W.Write((byte)0x79); r.W.Write((int)Convert.ToInt64(status ?? 0L));
                for (int i = 0; i < args.Count; i++)
                {
                    var a = args[i]; if (!a.Out || a.Ti == null) continue;
                    r.W.Write((byte)0xAC); r.W.Write((ushort)i); r.BVarChar(a.Name); r.W.Write((byte)1); r.W.Write(0u); r.W.Write((ushort)0x0009);
                    a.Ti.Write(r.W);
                    var probe = new BinaryWriter(new MemoryStream());
                    try { a.Ti.WriteVal(probe, a.Val); } catch (Exception) { a.Val = null; }
                    a.Ti.WriteVal(r.W, a.Val);
                }
            }
            r.DoneTok(0xFE, (ushort)(r.Error ? 2 : 0), 0xE0, 0);
        }
    }

    void ReadTvp(BinaryReader br, Arg a)
    {
        br.ReadByte();
        string B() => Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2));
        B(); var schema = B(); a.TvpType = (schema.Length > 0 ? schema + "." : "") + B();
        var cols = new List<TI>(); int n = br.ReadUInt16();
        if (n != 0xFFFF) for (int i = 0; i < n; i++) { br.ReadUInt32(); int fl = br.ReadUInt16(); var t = TI.Read(br); B(); cols.Add((fl & 0x200) != 0 ? null : t); }
        while (true)
        {
            byte tok = br.ReadByte(); if (tok == 0) break;
            int cnt = br.ReadUInt16();
            if (tok == 0x10) br.ReadBytes(cnt * 3); else br.ReadBytes(cnt * 2);
        }
        a.TvpRows = new();
        while (br.ReadByte() == 0x01) a.TvpRows.Add(cols.Select(t => t == null ? null : t.ReadVal(br)).ToArray());
    }

    void ExecuteSql(List<Arg> args)
    {
        var c = new Ctx(); s.ScopeId = DBNull.Value;
        var decl = args.Count > 1 ? Conv.Str(args[1].Val) ?? "" : "";
        var types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var p in Tx.SplitCommas(Lex.Run(decl)))
            if (p.Count > 1 && p[0].K == K.Var) types[p[0].V] = Tx.TypeText(p.Skip(1).TakeWhile(x => !x.Is("OUTPUT") && !x.Is("OUT") && !x.Is("READONLY")).ToList());
        var temps = new List<string>();
        foreach (var a in args.Skip(2))
        {
            // SQL Server accepts table-valued parameters in sp_executesql, but here they are
            // rejected, and only CallProc receives them.
            if (a.TvpRows != null) { throw new SqlErr(50000, "Table-valued parameters are supported only for stored procedures."); }
            c.V[a.Name] = new Var { Type = types.TryGetValue(a.Name, out var ty) ? ty : null, Val = Conv.Norm(a.Val) };
        }
        s.RunBatch(Conv.Str(args[0].Val) ?? "", c);
        foreach (var a in args.Skip(2)) if (a.Out && c.V.TryGetValue(a.Name, out var v)) a.Val = v.Val;
    }
}
