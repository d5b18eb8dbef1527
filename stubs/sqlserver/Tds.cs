// Stand-in for SQL Server: the TDS 7.4 wire layer (packets, the tokens the server sends, the types of
// columns and parameters) as System.Data.SqlClient speaks it. The SQL itself runs on PostgreSQL (Session.cs).
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>A column or parameter type as TDS describes it (TYPE_INFO).</summary>
class Col
{
    public const byte IntN = 0x26, BitN = 0x68, FltN = 0x6D, DecimalN = 0x6A, NumericN = 0x6C, MoneyN = 0x6E, DateTimeN = 0x6F,
        DateN = 0x28, TimeN = 0x29, DateTime2N = 0x2A, DateTimeOffsetN = 0x2B, Guid = 0x24, NVarChar = 0xE7, NChar = 0xEF,
        BigVarChar = 0xA7, BigChar = 0xAF, BigVarBinary = 0xA5, BigBinary = 0xAD;
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    public string Name = "";
    public byte Type;
    public int Len;
    public byte Prec, Scale;
    bool Plp => Len == 0xFFFF && Type is NVarChar or BigVarChar or BigVarBinary;

    public void WriteInfo(TdsWriter w)
    {
        w.U8(Type);
        switch (Type)
        {
            case DecimalN or NumericN: w.U8(17); w.U8(Prec); w.U8(Scale); break;
            case NVarChar or NChar or BigVarChar or BigChar: w.U16(Len); w.Bytes(Collation); break;
            case BigVarBinary or BigBinary: w.U16(Len); break;
            case DateN: break;
            case TimeN or DateTime2N or DateTimeOffsetN: w.U8(Scale); break;
            default: w.U8((byte)Len); break;
        }
    }

    public static Col ReadInfo(TdsReader r)
    {
        var c = new Col { Type = r.U8() };
        switch (c.Type)
        {
            case DecimalN or NumericN: c.Len = r.U8(); c.Prec = r.U8(); c.Scale = r.U8(); break;
            case NVarChar or NChar or BigVarChar or BigChar: c.Len = r.U16(); r.Skip(5); break;
            case BigVarBinary or BigBinary: c.Len = r.U16(); break;
            case DateN: break;
            case TimeN or DateTime2N or DateTimeOffsetN: c.Scale = r.U8(); break;
            case IntN or BitN or FltN or MoneyN or DateTimeN or Guid: c.Len = r.U8(); break;
            default: throw new NotSupportedException($"parameter type 0x{c.Type:X2}");
        }
        return c;
    }

    public object ReadValue(TdsReader r)
    {
        if (Plp) return ReadPlp(r);
        switch (Type)
        {
            case NVarChar or NChar or BigVarChar or BigChar or BigVarBinary or BigBinary:
                int n = r.U16();
                return n == 0xFFFF ? null : Decode(r.Take(n));
        }
        int len = r.U8();
        if (len == 0) return null;
        var b = r.Take(len);
        switch (Type)
        {
            case IntN: return len switch { 1 => (int)b[0], 2 => (int)BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
            case BitN: return b[0] != 0;
            case FltN: return len == 4 ? (double)BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
            case MoneyN: return len == 4 ? BitConverter.ToInt32(b) / 10000m : ((long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m;
            case DecimalN or NumericN:
                var v = (decimal)new BigInteger(b.AsSpan(1), true) / (decimal)BigInteger.Pow(10, Scale);
                return b[0] == 1 ? v : -v;
            case DateTimeN:
                return len == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                    : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * 1e7 / 300)); // 1/300 s, exact
            case DateN: return new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16);
            case TimeN or DateTime2N or DateTimeOffsetN:
                int tl = Scale <= 2 ? 3 : Scale <= 4 ? 4 : 5;
                long t = 0;
                for (int i = tl - 1; i >= 0; i--) t = t << 8 | b[i];
                var time = TimeSpan.FromTicks(t * (long)Math.Pow(10, 7 - Scale));
                if (Type == TimeN) return time;
                var dt = new DateTime(1, 1, 1).AddDays(b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16) + time;
                return Type == DateTime2N ? dt : dt.AddMinutes(BitConverter.ToInt16(b, tl + 3));
            case Guid: return new Guid(b);
        }
        throw new NotSupportedException($"parameter type 0x{Type:X2}");
    }

    object ReadPlp(TdsReader r)
    {
        if (r.U64() == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (int n; (n = (int)r.U32()) != 0;) ms.Write(r.Take(n));
        return Decode(ms.ToArray());
    }

    object Decode(byte[] b) => Type switch
    {
        NVarChar or NChar => Encoding.Unicode.GetString(b),
        BigVarChar or BigChar => Encoding.Latin1.GetString(b),
        _ => b
    };

    public void WriteValue(TdsWriter w, object v)
    {
        if (v is DBNull) v = null;
        if (Plp)
        {
            if (v == null) { w.U64(ulong.MaxValue); return; }
            var p = Bytes(v);
            w.U64((ulong)p.Length);
            if (p.Length > 0) { w.U32((uint)p.Length); w.Bytes(p); }
            w.U32(0);
            return;
        }
        if (Type is NVarChar or BigVarBinary)
        {
            if (v == null) { w.U16(0xFFFF); return; }
            var p = Bytes(v);
            w.U16(p.Length); w.Bytes(p);
            return;
        }
        if (v == null) { w.U8(0); return; }
        switch (Type)
        {
            case IntN:
                long l = Convert.ToInt64(v);
                w.U8((byte)Len);
                if (Len == 1) w.U8((byte)l); else if (Len == 2) w.U16((int)l); else if (Len == 4) w.U32((uint)l); else w.U64((ulong)l);
                break;
            case BitN: w.U8(1); w.U8((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
            case FltN:
                w.U8((byte)Len);
                w.Bytes(Len == 4 ? BitConverter.GetBytes(Convert.ToSingle(v)) : BitConverter.GetBytes(Convert.ToDouble(v)));
                break;
            case DecimalN:
                var d = Math.Round(Convert.ToDecimal(v), Scale);
                var bits = decimal.GetBits(d);
                var m = (BigInteger)(uint)bits[0] | (BigInteger)(uint)bits[1] << 32 | (BigInteger)(uint)bits[2] << 64;
                m *= BigInteger.Pow(10, Scale - ((bits[3] >> 16) & 0xFF));
                var mb = new byte[16];
                m.ToByteArray(true).CopyTo(mb, 0);
                w.U8(17); w.U8((byte)(d < 0 ? 0 : 1)); w.Bytes(mb);
                break;
            case DateTimeN:
                var dt = v is DateTimeOffset o ? o.DateTime : v is TimeSpan ts ? new DateTime(1900, 1, 1) + ts : Convert.ToDateTime(v);
                int days = (int)(dt.Date - new DateTime(1900, 1, 1)).TotalDays;
                long ticks = (long)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3);
                if (ticks >= 300L * 86400) { days++; ticks = 0; }
                w.U8(8); w.U32((uint)days); w.U32((uint)ticks);
                break;
            case Guid: w.U8(16); w.Bytes(((Guid)v).ToByteArray()); break;
        }
    }

    public byte[] Bytes(object v) => v is byte[] b ? b : Encoding.Unicode.GetBytes(Text(v));

    public static string Text(object v) => v switch
    {
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff"),
        IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
        _ => v.ToString()
    };
}

class TdsReader(byte[] data, int pos = 0)
{
    public int Pos = pos;
    public bool More => Pos < data.Length;
    public byte U8() => data[Pos++];
    public int U16() { Pos += 2; return data[Pos - 2] | data[Pos - 1] << 8; }
    public uint U32() { Pos += 4; return BitConverter.ToUInt32(data, Pos - 4); }
    public ulong U64() { Pos += 8; return BitConverter.ToUInt64(data, Pos - 8); }
    public void Skip(int n) => Pos += n;
    public byte[] Take(int n) { Pos += n; return data[(Pos - n)..Pos]; }
    public string Chars(int n) => Encoding.Unicode.GetString(Take(2 * n));
    public string BVarChar() => Chars(U8());
}

class TdsWriter
{
    public MemoryStream Ms = new();
    public void U8(byte b) => Ms.WriteByte(b);
    public void U16(int v) { U8((byte)v); U8((byte)(v >> 8)); }
    public void U32(uint v) => Ms.Write(BitConverter.GetBytes(v));
    public void U64(ulong v) => Ms.Write(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => Ms.Write(b);
    public void BVarChar(string s) { U8((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    // tokens
    public void ColMetadata(List<Col> cols)
    {
        U8(0x81); U16(cols.Count);
        foreach (var c in cols) { U32(0); U16(0x0009); c.WriteInfo(this); BVarChar(c.Name); }
    }
    public void Row(List<Col> cols, object[] vals)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) cols[i].WriteValue(this, vals[i]);
    }
    public const int DoneMore = 1, DoneError = 2, DoneCount = 0x10, DoneAttn = 0x20;
    public void Done(byte token, int status, int curCmd, long count)
    {
        U8(token); U16(status); U16(curCmd); U64((ulong)count);
    }
    public void Error(string msg, int number = 50000, byte cls = 16)
    {
        var t = new TdsWriter();
        t.U32((uint)number); t.U8(1); t.U8(cls); t.USVarChar(msg.Length > 4000 ? msg[..4000] : msg); t.BVarChar("127.0.0.1"); t.BVarChar(""); t.U32(1);
        U8(0xAA); U16((int)t.Ms.Length); Bytes(t.Ms.ToArray());
    }
    public void EnvChange(byte type, byte[] newVal, byte[] oldVal)
    {
        U8(0xE3); U16(3 + newVal.Length + oldVal.Length); U8(type);
        U8((byte)newVal.Length); Bytes(newVal); U8((byte)oldVal.Length); Bytes(oldVal);
    }
    public void EnvChange(byte type, string newVal, string oldVal)
    {
        U8(0xE3); U16(3 + 2 * (newVal.Length + oldVal.Length)); U8(type); BVarChar(newVal); BVarChar(oldVal);
    }
    public void ReturnValue(int ordinal, string name, Col c, object v)
    {
        U8(0xAC); U16(ordinal); BVarChar(name); U8(1); U32(0); U16(0x0009); c.WriteInfo(this); c.WriteValue(this, v);
    }
    public void ReturnStatus(int v) { U8(0x79); U32((uint)v); }
}

/// <summary>Reads and writes TDS messages (one or more packets of up to PacketSize bytes).</summary>
class TdsStream(Stream s)
{
    public int PacketSize = 4096;
    byte packetId;

    public (byte type, byte status, byte[] data) Read()
    {
        var ms = new MemoryStream();
        byte type = 0, status = 0;
        for (bool first = true; ; first = false)
        {
            var h = Exact(8);
            if (h == null) return (0, 0, null);
            type = h[0];
            if (first) status = h[1];
            var body = Exact((h[2] << 8 | h[3]) - 8);
            if (body == null) return (0, 0, null);
            ms.Write(body);
            if ((h[1] & 1) != 0) return (type, status, ms.ToArray());
        }
    }

    byte[] Exact(int n)
    {
        var b = new byte[n];
        for (int got = 0, r; got < n; got += r)
            if ((r = s.Read(b, got, n - got)) == 0) return null;
        return b;
    }

    public void Send(byte type, byte[] data)
    {
        int max = PacketSize - 8, off = 0;
        do
        {
            int n = Math.Min(max, data.Length - off);
            bool last = off + n >= data.Length;
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = ++packetId;
            Array.Copy(data, off, p, 8, n);
            s.Write(p);
            off += n;
        } while (off < data.Length);
        s.Flush();
    }
}
