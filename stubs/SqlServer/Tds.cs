// Stand-in for Microsoft SQL Server: the TDS 7.4 wire protocol (packets, tokens, typed values) as
// the managed System.Data.SqlClient speaks it. Only what that client sends and reads is handled.
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>TDS value kinds this server sends back.</summary>
enum TdsKind { Int1, Int2, Int4, Int8, Bit, Dec, Flt8, Flt4, DateTime, Guid, NVar, VarBin }

class Col
{
    public string Name; public TdsKind Kind; public int Scale; public int Prec = 38; public bool Max;
    public Col(string name, TdsKind kind) { Name = name; Kind = kind; }
}

/// <summary>A parameter value read from an RPC request, with the type the client gave it.</summary>
class TdsParam
{
    public string Name; public bool Output; public object Value; public string SqlType; public Col Col;
}

class TdsIO
{
    readonly NetworkStream s; public int PacketSize = 4096; byte pid = 1;
    public TdsIO(NetworkStream ns) { s = ns; }

    void ReadExact(byte[] b, int off, int n)
    {
        while (n > 0) { int r = s.Read(b, off, n); if (r <= 0) throw new EndOfStreamException(); off += r; n -= r; }
    }

    /// <summary>Reads one message (all packets up to end-of-message).</summary>
    public (byte type, byte status, byte[] data) Read()
    {
        var ms = new MemoryStream(); byte type = 0, first = 0; var h = new byte[8]; bool firstPkt = true;
        while (true)
        {
            ReadExact(h, 0, 8);
            int len = (h[2] << 8) | h[3];
            var body = new byte[len - 8]; ReadExact(body, 0, body.Length);
            if (firstPkt) { type = h[0]; first = h[1]; firstPkt = false; }
            ms.Write(body);
            if ((h[1] & 1) != 0) break;
        }
        return (type, first, ms.ToArray());
    }

    public void Send(byte type, byte[] data)
    {
        int max = PacketSize - 8, off = 0;
        do
        {
            int n = Math.Min(max, data.Length - off); bool last = off + n >= data.Length;
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            p[6] = pid++; Buffer.BlockCopy(data, off, p, 8, n);
            s.Write(p, 0, p.Length); off += n;
        } while (off < data.Length);
        s.Flush();
    }
}

/// <summary>Builds a token stream for a response.</summary>
class TdsWriter
{
    public readonly MemoryStream M = new();
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS
    public void U8(int v) => M.WriteByte((byte)v);
    public void U16(int v) { M.WriteByte((byte)v); M.WriteByte((byte)(v >> 8)); }
    public void U32(uint v) => M.Write(BitConverter.GetBytes(v));
    public void I32(int v) => M.Write(BitConverter.GetBytes(v));
    public void I64(long v) => M.Write(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => M.Write(b);
    public void BVarChar(string v) { v ??= ""; U8(v.Length); M.Write(Encoding.Unicode.GetBytes(v)); }
    public void USVarChar(string v) { v ??= ""; U16(v.Length); M.Write(Encoding.Unicode.GetBytes(v)); }

    /// <summary>Writes a token with a 2-byte length prefix built by <paramref name="body"/>.</summary>
    public void Token(byte tok, Action<TdsWriter> body)
    {
        var t = new TdsWriter(); body(t); U8(tok); U16((int)t.M.Length); Bytes(t.M.ToArray());
    }

    public void EnvChange(int type, string nv, string ov) => Token(0xE3, t => { t.U8(type); t.BVarChar(nv); t.BVarChar(ov); });
    public void EnvChangeBytes(int type, byte[] nv, byte[] ov) => Token(0xE3, t =>
    {
        t.U8(type); t.U8(nv.Length); t.Bytes(nv); t.U8(ov.Length); t.Bytes(ov);
    });
    public void Collate() => EnvChangeBytes(7, Collation, Array.Empty<byte>());

    public void Message(bool error, int number, int cls, string msg, string proc = "", int line = 1) => Token((byte)(error ? 0xAA : 0xAB), t =>
    {
        t.I32(number); t.U8(1); t.U8(cls); t.USVarChar(msg); t.BVarChar("SQLSTANDIN"); t.BVarChar(proc); t.I32(line);
    });

    public void Done(byte tok, int status, int curCmd, long count) { U8(tok); U16(status); U16(curCmd); I64(count); }

    public void TypeInfo(Col c)
    {
        switch (c.Kind)
        {
            case TdsKind.Int1: U8(0x26); U8(1); break;
            case TdsKind.Int2: U8(0x26); U8(2); break;
            case TdsKind.Int4: U8(0x26); U8(4); break;
            case TdsKind.Int8: U8(0x26); U8(8); break;
            case TdsKind.Bit: U8(0x68); U8(1); break;
            case TdsKind.Dec: U8(0x6A); U8(17); U8(c.Prec); U8(c.Scale); break;
            case TdsKind.Flt8: U8(0x6D); U8(8); break;
            case TdsKind.Flt4: U8(0x6D); U8(4); break;
            case TdsKind.DateTime: U8(0x6F); U8(8); break;
            case TdsKind.Guid: U8(0x24); U8(16); break;
            case TdsKind.NVar: U8(0xE7); U16(c.Max ? 0xFFFF : 8000); Bytes(Collation); break;
            case TdsKind.VarBin: U8(0xA5); U16(c.Max ? 0xFFFF : 8000); break;
        }
    }

    public void ColMetadata(IList<Col> cols)
    {
        U8(0x81); U16(cols.Count);
        foreach (var c in cols) { U32(0); U16(0x0009); TypeInfo(c); BVarChar(c.Name); }
    }

    public void Row(IList<Col> cols, object[] vals)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) Value(cols[i], vals[i]);
    }

    static readonly DateTime Base1900 = new(1900, 1, 1);

    public void Value(Col c, object v)
    {
        bool nul = v == null || v is DBNull;
        switch (c.Kind)
        {
            case TdsKind.Int1: case TdsKind.Int2: case TdsKind.Int4: case TdsKind.Int8:
                {
                    int n = c.Kind == TdsKind.Int1 ? 1 : c.Kind == TdsKind.Int2 ? 2 : c.Kind == TdsKind.Int4 ? 4 : 8;
                    if (nul) { U8(0); break; }
                    long l = Convert.ToInt64(v); U8(n);
                    M.Write(BitConverter.GetBytes(l), 0, n); break;
                }
            case TdsKind.Bit: if (nul) U8(0); else { U8(1); U8(Conv.ToBool(v) ? 1 : 0); } break;
            case TdsKind.Flt8: if (nul) U8(0); else { U8(8); M.Write(BitConverter.GetBytes(Convert.ToDouble(v))); } break;
            case TdsKind.Flt4: if (nul) U8(0); else { U8(4); M.Write(BitConverter.GetBytes(Convert.ToSingle(v))); } break;
            case TdsKind.Guid: if (nul) U8(0); else { var gb = (v is Guid g ? g : Guid.Parse(v.ToString())).ToByteArray(); U8(16); M.Write(gb); } break;
            case TdsKind.DateTime:
                {
                    if (nul) { U8(0); break; }
                    var d = Conv.ToDate(v); if (d < new DateTime(1753, 1, 1)) d = new DateTime(1753, 1, 1);
                    int days = (d.Date - Base1900).Days; uint ticks = (uint)Math.Round(d.TimeOfDay.Ticks / 10000.0 * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    U8(8); I32(days); U32(ticks); break;
                }
            case TdsKind.Dec:
                {
                    if (nul) { U8(0); break; }
                    decimal m = Math.Round(Convert.ToDecimal(v), Math.Min(c.Scale, 28));
                    var bits = decimal.GetBits(m); int sc = (bits[3] >> 16) & 0xFF;
                    var mant = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
                    if (sc < c.Scale) mant *= BigInteger.Pow(10, c.Scale - sc); else if (sc > c.Scale) mant /= BigInteger.Pow(10, sc - c.Scale);
                    var b = new byte[16]; var mb = mant.ToByteArray(); Array.Copy(mb, b, Math.Min(16, mb.Length));
                    U8(17); U8(m < 0 ? 0 : 1); Bytes(b); break;
                }
            case TdsKind.NVar:
                {
                    if (nul) { if (c.Max) I64(-1); else U16(0xFFFF); break; }
                    var b = Encoding.Unicode.GetBytes(Conv.ToStr(v));
                    if (c.Max) Plp(b); else { U16(b.Length); Bytes(b); }
                    break;
                }
            case TdsKind.VarBin:
                {
                    if (nul) { if (c.Max) I64(-1); else U16(0xFFFF); break; }
                    var b = v as byte[] ?? Encoding.UTF8.GetBytes(v.ToString());
                    if (c.Max) Plp(b); else { U16(b.Length); Bytes(b); }
                    break;
                }
        }
    }

    void Plp(byte[] b)
    {
        I64(b.Length);
        if (b.Length > 0) { I32(b.Length); Bytes(b); }
        I32(0);
    }
}

/// <summary>Reads request payloads.</summary>
class TdsReader
{
    public readonly byte[] B; public int P;
    public TdsReader(byte[] b, int p = 0) { B = b; P = p; }
    public bool Eof => P >= B.Length;
    public byte U8() => B[P++];
    public int U16() { int v = B[P] | (B[P + 1] << 8); P += 2; return v; }
    public uint U32() { uint v = BitConverter.ToUInt32(B, P); P += 4; return v; }
    public int I32() { int v = BitConverter.ToInt32(B, P); P += 4; return v; }
    public long I64() { long v = BitConverter.ToInt64(B, P); P += 8; return v; }
    public byte[] Take(int n) { var r = new byte[n]; Buffer.BlockCopy(B, P, r, 0, n); P += n; return r; }
    public string Uni(int chars) { var s = Encoding.Unicode.GetString(B, P, chars * 2); P += chars * 2; return s; }
    public string BVarChar() => Uni(U8());
    public string USVarChar() => Uni(U16());

    /// <summary>Skips ALL_HEADERS (TDS 7.2+) at the start of batch, RPC and transaction requests.</summary>
    public void SkipAllHeaders() { int total = BitConverter.ToInt32(B, P); P += total; }

    byte[] ReadPlp()
    {
        ulong total = (ulong)I64(); if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true) { int n = I32(); if (n == 0) break; ms.Write(B, P, n); P += n; }
        return ms.ToArray();
    }

    static readonly DateTime Base1900 = new(1900, 1, 1);

    /// <summary>Reads TYPE_INFO and the value of an RPC parameter.</summary>
    public TdsParam Param()
    {
        var p = new TdsParam { Name = BVarChar() };
        p.Output = (U8() & 1) != 0;
        int t = U8();
        switch (t)
        {
            case 0x26: { int ml = U8(); int l = U8(); p.SqlType = ml == 1 ? "tinyint" : ml == 2 ? "smallint" : ml == 8 ? "bigint" : "int";
                p.Col = new Col(p.Name, ml == 1 ? TdsKind.Int1 : ml == 2 ? TdsKind.Int2 : ml == 8 ? TdsKind.Int8 : TdsKind.Int4);
                p.Value = l switch { 0 => null, 1 => (object)B[P], 2 => BitConverter.ToInt16(B, P), 4 => BitConverter.ToInt32(B, P), _ => BitConverter.ToInt64(B, P) }; P += l; break; }
            case 0x68: { U8(); int l = U8(); p.SqlType = "bit"; p.Col = new Col(p.Name, TdsKind.Bit); p.Value = l == 0 ? null : B[P] != 0; P += l; break; }
            case 0x6A: case 0x6C:
                {
                    U8(); int prec = U8(), sc = U8(); int l = U8(); p.SqlType = "decimal"; p.Col = new Col(p.Name, TdsKind.Dec) { Scale = sc, Prec = prec };
                    if (l == 0) break;
                    bool pos = U8() == 1; var mb = Take(l - 1); var mant = new BigInteger(mb.Concat(new byte[] { 0 }).ToArray());
                    p.Value = (decimal)mant / (decimal)Math.Pow(10, sc) * (pos ? 1 : -1);
                    p.Value = decimal.Round((decimal)p.Value, sc); break;
                }
            case 0x6D: { U8(); int l = U8(); p.SqlType = l == 4 ? "real" : "float"; p.Col = new Col(p.Name, TdsKind.Flt8);
                p.Value = l == 0 ? null : l == 4 ? (object)(double)BitConverter.ToSingle(B, P) : BitConverter.ToDouble(B, P); P += l; break; }
            case 0x6E: { U8(); int l = U8(); p.SqlType = "money"; p.Col = new Col(p.Name, TdsKind.Dec) { Scale = 4, Prec = 19 };
                if (l == 4) p.Value = I32() / 10000m; else if (l == 8) { long hi = I32(); long lo = U32(); p.Value = ((hi << 32) | lo) / 10000m; } break; }
            case 0x6F: { U8(); int l = U8(); p.SqlType = "datetime"; p.Col = new Col(p.Name, TdsKind.DateTime);
                if (l == 4) { int d = U16(), m = U16(); p.Value = Base1900.AddDays(d).AddMinutes(m); }
                else if (l == 8) { int d = I32(); uint tk = U32(); p.Value = Base1900.AddDays(d).AddMilliseconds(Math.Round(tk / 0.3)); } break; }
            case 0x24: { U8(); int l = U8(); p.SqlType = "uniqueidentifier"; p.Col = new Col(p.Name, TdsKind.Guid); if (l == 16) p.Value = new Guid(Take(16)); else P += l; break; }
            case 0x28: { int l = U8(); p.SqlType = "date"; p.Col = new Col(p.Name, TdsKind.DateTime); if (l == 3) p.Value = DateTime.MinValue.AddDays(B[P] | B[P + 1] << 8 | B[P + 2] << 16); P += l; break; }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int sc = U8(); int l = U8(); p.SqlType = t == 0x29 ? "time" : "datetime2"; p.Col = new Col(p.Name, TdsKind.DateTime);
                    if (l == 0) break;
                    int tl = t == 0x29 ? l : t == 0x2A ? l - 3 : l - 5; long tv = 0;
                    for (int i = tl - 1; i >= 0; i--) tv = (tv << 8) | B[P + i];
                    P += tl; long ticks = tv * (long)Math.Pow(10, 7 - sc);
                    if (t == 0x29) { p.Value = new TimeSpan(ticks); break; }
                    int days = B[P] | B[P + 1] << 8 | B[P + 2] << 16; P += 3; if (t == 0x2B) P += 2;
                    p.Value = DateTime.MinValue.AddDays(days).AddTicks(ticks); break;
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    int ml = U16(); P += 5; bool uni = t == 0xE7 || t == 0xEF; p.SqlType = uni ? "nvarchar" : "varchar"; p.Col = new Col(p.Name, TdsKind.NVar) { Max = ml == 0xFFFF };
                    byte[] b; if (ml == 0xFFFF) b = ReadPlp(); else { int l = U16(); b = l == 0xFFFF ? null : Take(l); }
                    p.Value = b == null ? null : uni ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b); break;
                }
            case 0xA5: case 0xAD:
                {
                    int ml = U16(); p.SqlType = "varbinary"; p.Col = new Col(p.Name, TdsKind.VarBin) { Max = ml == 0xFFFF };
                    if (ml == 0xFFFF) p.Value = ReadPlp(); else { int l = U16(); p.Value = l == 0xFFFF ? null : Take(l); } break;
                }
            case 0x63: case 0x23: case 0x22:
                {
                    U32(); if (t != 0x22) P += 5;
                    p.SqlType = t == 0x22 ? "image" : t == 0x63 ? "ntext" : "text"; p.Col = new Col(p.Name, t == 0x22 ? TdsKind.VarBin : TdsKind.NVar) { Max = true };
                    int l = I32(); if (l == -1) break; var b = Take(l);
                    p.Value = t == 0x22 ? b : t == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b); break;
                }
            case 0xF1: { U8(); p.SqlType = "xml"; p.Col = new Col(p.Name, TdsKind.NVar) { Max = true }; var b = ReadPlp(); p.Value = b == null ? null : Encoding.Unicode.GetString(b).TrimStart((char)0xFEFF); break; }
            case 0x38: p.SqlType = "int"; p.Col = new Col(p.Name, TdsKind.Int4); p.Value = I32(); break;
            case 0x34: p.SqlType = "smallint"; p.Col = new Col(p.Name, TdsKind.Int2); p.Value = (short)U16(); break;
            case 0x30: p.SqlType = "tinyint"; p.Col = new Col(p.Name, TdsKind.Int1); p.Value = U8(); break;
            case 0x32: p.SqlType = "bit"; p.Col = new Col(p.Name, TdsKind.Bit); p.Value = U8() != 0; break;
            case 0x7F: p.SqlType = "bigint"; p.Col = new Col(p.Name, TdsKind.Int8); p.Value = I64(); break;
            case 0x3E: p.SqlType = "float"; p.Col = new Col(p.Name, TdsKind.Flt8); p.Value = BitConverter.ToDouble(Take(8)); break;
            default: throw new NotSupportedException("parameter type 0x" + t.ToString("X2"));
        }
        return p;
    }
}

/// <summary>Value conversions between SQL Server's and .NET's views of a value.</summary>
static class Conv
{
    public static bool ToBool(object v) => v switch
    {
        bool b => b, string s => s.Trim() == "1" || s.Trim().Equals("true", StringComparison.OrdinalIgnoreCase),
        _ => Convert.ToInt64(v) != 0
    };
    public static DateTime ToDate(object v) => v switch
    {
        DateTime d => d, DateTimeOffset o => o.DateTime, DateOnly d => d.ToDateTime(TimeOnly.MinValue),
        _ => DateTime.Parse(v.ToString(), System.Globalization.CultureInfo.InvariantCulture)
    };
    public static string ToStr(object v) => v switch
    {
        string s => s, bool b => b ? "1" : "0",
        DateTime d => d.ToString(d.TimeOfDay.Ticks == 0 ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss.fff"),
        IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
        byte[] b => Convert.ToHexString(b), _ => v.ToString()
    };
}
