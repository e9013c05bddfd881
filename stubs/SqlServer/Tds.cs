// Stand-in for SQL Server, used only for running and testing gecko here.
// TDS 7.4 server side: PRELOGIN, LOGIN7, SQL batch, RPC (sp_executesql).
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

sealed class Wr
{
    public readonly MemoryStream M = new();
    public void B(int b) => M.WriteByte((byte)b);
    public void U16(int v) { B(v); B(v >> 8); }
    public void I32(int v) { U16(v & 0xFFFF); U16((v >> 16) & 0xFFFF); }
    public void I64(long v) { I32((int)v); I32((int)(v >> 32)); }
    public void Bytes(byte[] b) => M.Write(b);
    public void BVar(string s) { s ??= ""; B(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public int Mark() { int p = (int)M.Position; U16(0); return p; }
    public void Patch(int p) { long end = M.Position; M.Position = p; U16((int)(end - p - 2)); M.Position = end; }
}

sealed class Session
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static readonly Encoding Ansi;
    static Session() { Encoding.RegisterProvider(CodePagesEncodingProvider.Instance); Ansi = Encoding.GetEncoding(1252); }

    readonly Socket sock; readonly NetworkStream ns;
    int packetSize = 4096; byte packetId = 1;
    Db db;

    public Session(Socket s) { sock = s; ns = new NetworkStream(s, true); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, reset, data) = Read();
                if (type < 0) break;
                var w = new Wr();
                // Only the environment-change reply to a reset request is written; the open Db
                // object is kept as it is, whereas SQL Server resets the session state before
                // running the request.
                if (reset && db != null) EnvReset(w);
                try
                {
                    switch (type)
                    {
                        case 0x12: PreLogin(w); break;
                        case 0x10: Login(data, w); break;
                        case 0x01: SqlBatch(data, w); break;
                        case 0x03: Rpc(data, w); break;
                        // Any other packet type, such as an attention request to cancel, gets an
                        // error here, whereas SQL Server acknowledges an attention with a DONE
                        // token.
                        default: Error(w, 50000, $"TDS packet type {type} not supported by the stand-in."); Done(w, 0xFD, 0x02, 0, 0); break;
                    }
                }
                catch (Exception e) when (type is 0x01 or 0x03)
                {
                    w = new Wr(); Error(w, e is TsqlError te ? te.No : 50000, e.Message); Done(w, 0xFD, 0x02, 0, 0);
                }
                Send(w);
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine("session: " + e); }
        finally { db?.Dispose(); try { ns.Dispose(); } catch { } }
    }

    (int type, bool reset, byte[] data) Read()
    {
        var body = new MemoryStream(); var h = new byte[8]; int type = -1; bool reset = false, first = true;
        while (true)
        {
            if (!Fill(h, 8)) return (-1, false, null);
            int len = (h[2] << 8) | h[3];
            var p = new byte[len - 8];
            if (!Fill(p, p.Length)) return (-1, false, null);
            if (first) { type = h[0]; reset = (h[1] & 0x18) != 0; first = false; }
            body.Write(p);
            if ((h[1] & 0x01) != 0) break;
        }
        return (type, reset, body.ToArray());
    }

    bool Fill(byte[] b, int n)
    {
        int o = 0;
        while (o < n) { int r = ns.Read(b, o, n - o); if (r <= 0) return false; o += r; }
        return true;
    }

    void Send(Wr w)
    {
        var data = w.M.ToArray(); int max = Math.Max(512, packetSize) - 8, o = 0;
        do
        {
            int n = Math.Min(max, data.Length - o); bool last = o + n >= data.Length;
            var pk = new byte[n + 8];
            pk[0] = 0x04; pk[1] = (byte)(last ? 1 : 0); pk[2] = (byte)((n + 8) >> 8); pk[3] = (byte)(n + 8); pk[6] = packetId++;
            Buffer.BlockCopy(data, o, pk, 8, n);
            ns.Write(pk); o += n;
        } while (o < data.Length);
    }

    // ---------- login ----------
    void PreLogin(Wr w)
    {
        byte[][] opts = { new byte[] { 13, 0, 0x0F, 0xA0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++) { w.B(i); w.B(off >> 8); w.B(off); w.B(opts[i].Length >> 8); w.B(opts[i].Length); off += opts[i].Length; }
        w.B(0xFF);
        foreach (var o in opts) w.Bytes(o);
    }

    static int U16(byte[] d, int p) => d[p] | (d[p + 1] << 8);
    static int I32(byte[] d, int p) => d[p] | (d[p + 1] << 8) | (d[p + 2] << 16) | (d[p + 3] << 24);

    /// <summary>
    /// The login's user name and password are never read, so every login succeeds as long as the
    /// database opens, whereas SQL Server checks the credentials.
    /// </summary>
    void Login(byte[] d, Wr w)
    {
        string Str(int at) { int o = U16(d, at), n = U16(d, at + 2); return Encoding.Unicode.GetString(d, o, n * 2); }
        packetSize = Math.Clamp(I32(d, 8), 512, 32767);
        string database = Str(68), loginDb = string.IsNullOrEmpty(database) ? "master" : database;
        try { db = new Db(loginDb); }
        catch (Exception e) { Error(w, 4060, $"Cannot open database \"{loginDb}\" requested by the login. The login failed. ({e.Message})"); Done(w, 0xFD, 0x02, 0, 0); return; }
        EnvStr(w, 1, db.Catalog, "master");
        EnvStr(w, 2, "us_english", "");
        w.B(0xE3); int m = w.Mark(); w.B(7); w.B(5); w.Bytes(Collation); w.B(0); w.Patch(m);
        EnvStr(w, 4, packetSize.ToString(), "4096");
        w.B(0xAD); m = w.Mark(); w.B(1); w.B(0x74); w.B(0); w.B(0); w.B(4); w.BVar("Microsoft SQL Server"); w.B(13); w.B(0); w.B(0x0F); w.B(0xA0); w.Patch(m);
        Done(w, 0xFD, 0, 0, 0);
    }

    static void EnvStr(Wr w, int type, string nv, string ov) { w.B(0xE3); int m = w.Mark(); w.B(type); w.BVar(nv); w.BVar(ov); w.Patch(m); }
    static void EnvReset(Wr w) { w.B(0xE3); w.U16(3); w.B(18); w.B(0); w.B(0); }

    static int SkipHeaders(byte[] d) => d.Length >= 4 && I32(d, 0) is int n && n >= 4 && n <= d.Length ? n : 0;

    // ---------- requests ----------
    void SqlBatch(byte[] d, Wr w)
    {
        int o = SkipHeaders(d);
        string sql = Encoding.Unicode.GetString(d, o, d.Length - o);
        Results(w, db.Batch(sql, null), false);
    }

    // one sp_executesql call: statement, parameter declarations, then the named parameters
    void Rpc(byte[] d, Wr w)
    {
        int p = SkipHeaders(d);
        // The procedure name or id is skipped unread and every RPC is run as sp_executesql,
        // whereas SQL Server calls the procedure it names.
        int nl = U16(d, p); p += 2 + (nl == 0xFFFF ? 2 : nl * 2) + 2; // procedure id or name, option flags
        var args = new List<(string name, object value)>();
        while (p < d.Length)
        {
            int n = d[p++]; string pn = n > 0 ? Encoding.Unicode.GetString(d, p, n * 2) : null; p += n * 2;
            // The status byte is skipped, so output parameters are never sent back in RETURNVALUE
            // tokens as SQL Server does.
            p++; // status
            args.Add((pn, ReadValue(d, ref p)));
        }
        var ps = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        // The declaration string in the second argument is not read, so parameter types come only
        // from the values sent, whereas SQL Server binds parameters by those declarations.
        foreach (var a in args.Skip(2)) ps[a.name] = a.value;
        Results(w, db.Batch(Conv.Str(args[0].value), ps), true);
    }

    // ---------- RPC parameter values ----------
    static object ReadValue(byte[] d, ref int p)
    {
        int t = d[p++];
        int Len1(ref int q) => d[q++];
        if (t is 0x26 or 0x68 or 0x6D or 0x6F)
        {
            p++; int n = Len1(ref p); if (n == 0) return null;
            int q = p; p += n;
            return t switch
            {
                0x26 => n switch { 1 => (long)d[q], 2 => (long)BitConverter.ToInt16(d, q), 4 => (long)I32(d, q), _ => BitConverter.ToInt64(d, q) },
                0x68 => d[q] != 0,
                0x6D => n == 4 ? (double)BitConverter.ToSingle(d, q) : BitConverter.ToDouble(d, q),
                _ => DateTime8(d, q)
            };
        }
        if (t == 0x6C)
        {
            p++; p++; int scale = d[p++]; int n = Len1(ref p); if (n == 0) return null;
            bool pos = d[p] == 1; var mag = new BigInteger(d.AsSpan(p + 1, n - 1), isUnsigned: true); p += n;
            decimal v = (decimal)mag; for (int i = 0; i < scale; i++) v /= 10;
            return pos ? v : -v;
        }
        if (t == 0x28) { int n = Len1(ref p); if (n == 0) return null; var v = new DateTime(1, 1, 1).AddDays(d[p] | d[p + 1] << 8 | d[p + 2] << 16); p += n; return v; }
        if (t is 0xA7 or 0xE7 or 0xA5 or 0xAD)
        {
            int max = U16(d, p); p += 2;
            bool text = t is 0xA7 or 0xE7, uni = t == 0xE7;
            if (text) p += 5;
            byte[] raw;
            if (max == 0xFFFF) raw = Plp(d, ref p);
            else { int n = U16(d, p); p += 2; if (n == 0xFFFF) return null; raw = d.AsSpan(p, n).ToArray(); p += n; }
            if (raw == null) return null;
            return !text ? raw : uni ? Encoding.Unicode.GetString(raw) : Ansi.GetString(raw);
        }
        if (t == 0x22)
        {
            p += 4;
            int n = I32(d, p); p += 4; if (n == -1) return null;
            var raw = d.AsSpan(p, n).ToArray(); p += n;
            return raw;
        }
        throw new TsqlError(8016, $"The incoming RPC has a parameter of TDS type 0x{t:X2} that the stand-in does not read.");
    }

    static byte[] Plp(byte[] d, ref int p)
    {
        long total = BitConverter.ToInt64(d, p); p += 8;
        if (total == -1) return null;
        var ms = new MemoryStream();
        while (true) { int n = I32(d, p); p += 4; if (n == 0) break; ms.Write(d, p, n); p += n; }
        return ms.ToArray();
    }

    static DateTime DateTime8(byte[] d, int p) => new DateTime(1900, 1, 1).AddDays(I32(d, p)).AddMilliseconds(Math.Round((uint)I32(d, p + 4) * 10 / 3.0));

    // ---------- responses ----------
    void Results(Wr w, List<Res> rs, bool rpc)
    {
        ushort doneTok = (ushort)(rpc ? 0xFF : 0xFD);
        bool err = false;
        for (int i = 0; i < rs.Count; i++)
        {
            var r = rs[i]; bool last = i == rs.Count - 1 && !rpc;
            if (r.ErrNo != 0) { Error(w, r.ErrNo, r.ErrMsg); err = true; if (!rpc) Done(w, 0xFD, 0x02, 0, 0); continue; }
            if (r.Cols != null) ResultSet(w, r);
            int st = (last ? 0 : 1) | (r.Count >= 0 ? 0x10 : 0);
            Done(w, doneTok, st, r.Cmd, r.Count < 0 ? 0 : r.Count);
        }
        if (rpc)
        {
            w.B(0x79); w.I32(err ? 1 : 0);
            Done(w, 0xFE, err ? 0x02 : 0, 0, 0);
        }
        else if (rs.Count == 0) Done(w, 0xFD, 0, 0, 0);
    }

    static void Done(Wr w, int tok, int status, int cmd, long count) { w.B(tok); w.U16(status); w.U16(cmd); w.I64(count); }

    static void Error(Wr w, int no, string msg)
    {
        if (msg.Length > 4000) msg = msg[..4000];
        // Every error goes out with the same state, class and line number and an empty procedure
        // name, whereas SQL Server reports those of the actual error.
        w.B(0xAA); int m = w.Mark(); w.I32(no); w.B(1); w.B(16); w.UsVar(msg); w.BVar("127.0.0.1"); w.BVar(""); w.I32(1); w.Patch(m);
    }

    static void ResultSet(Wr w, Res r)
    {
        var cols = r.Cols;
        w.B(0x81); w.U16(cols.Length);
        foreach (var c in cols)
        {
            w.I32(0); w.U16(0x0009);
            switch (c.T)
            {
                case TT.Int: w.B(0x26); w.B(4); break;
                case TT.SmallInt: w.B(0x26); w.B(2); break;
                case TT.BigInt: w.B(0x26); w.B(8); break;
                case TT.Real: w.B(0x6D); w.B(4); break;
                case TT.Float: w.B(0x6D); w.B(8); break;
                case TT.DateTime: w.B(0x6F); w.B(8); break;
                case TT.Decimal: w.B(0x6A); w.B(17); w.B(c.Prec); w.B(c.Scale); break;
                case TT.NVarChar: w.B(0xE7); w.U16(c.Len < 0 ? 0xFFFF : c.Len * 2); w.Bytes(Collation); break;
                case TT.VarBinary: w.B(0xA5); w.U16(0xFFFF); break;
            }
            w.BVar(c.Name);
        }
        foreach (var row in r.Rows)
        {
            w.B(0xD1);
            for (int i = 0; i < cols.Length; i++) Value(w, cols[i], row[i]);
        }
    }

    static void Value(Wr w, Col c, object v)
    {
        switch (c.T)
        {
            case TT.Int: case TT.SmallInt: case TT.BigInt:
                {
                    var l = Conv.Lng(v); int n = c.T switch { TT.Int => 4, TT.SmallInt => 2, _ => 8 };
                    if (l == null) { w.B(0); return; }
                    w.B(n); if (n == 2) w.U16((int)l.Value); else if (n == 4) w.I32((int)l.Value); else w.I64(l.Value);
                    return;
                }
            case TT.Real: case TT.Float:
                {
                    var x = Conv.Dbl(v); if (x == null) { w.B(0); return; }
                    if (c.T == TT.Real) { w.B(4); w.Bytes(BitConverter.GetBytes((float)x.Value)); } else { w.B(8); w.Bytes(BitConverter.GetBytes(x.Value)); }
                    return;
                }
            case TT.DateTime:
                {
                    var dt = Conv.ToDate(v); if (dt == null) { w.B(0); return; }
                    var t = dt.Value;
                    int dd = (t.Date - new DateTime(1900, 1, 1)).Days; long ticks = (long)Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { dd++; ticks = 0; }
                    w.B(8); w.I32(dd); w.I32((int)ticks); return;
                }
            case TT.Decimal:
                {
                    var x = Conv.Dbl(v); if (x == null) { w.B(0); return; }
                    decimal dv = v is long lv ? lv : (decimal)x.Value;
                    var scaled = new BigInteger(Math.Round(Math.Abs(dv) * (decimal)Math.Pow(10, c.Scale), MidpointRounding.AwayFromZero));
                    var b = new byte[16]; scaled.TryWriteBytes(b, out _, isUnsigned: true);
                    w.B(17); w.B(dv < 0 ? 0 : 1); w.Bytes(b); return;
                }
            case TT.NVarChar:
                {
                    string s = Conv.Str(v);
                    if (s == null) { if (c.Len < 0) w.I64(-1); else w.U16(0xFFFF); return; }
                    var b = Encoding.Unicode.GetBytes(s);
                    if (c.Len < 0) Plp(w, b); else { w.U16(b.Length); w.Bytes(b); }
                    return;
                }
            case TT.VarBinary:
                {
                    if (v is byte[] b) Plp(w, b); else w.I64(-1);
                    return;
                }
        }
    }

    static void Plp(Wr w, byte[] b)
    {
        w.I64(b.Length);
        if (b.Length > 0) { w.I32(b.Length); w.Bytes(b); }
        w.I32(0);
    }
}
