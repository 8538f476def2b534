// Stand-in for Microsoft SQL Server: the TDS 7.x side (MS-TDS) — packets, the tokens the server
// sends and the typed values clients send. Enough for System.Data.SqlClient (Mono's managed SNI).
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>A SQL Server column type as it goes on the wire (TYPE_INFO).</summary>
sealed class SqlType
{
    public char Kind;          // I int, B bit, F float, M money, D decimal, T datetime, G guid, S nvarchar, Y varbinary
    public int Size;           // bytes for I/F/M, characters for S, bytes for Y
    public byte Prec = 18, Scale;
    public bool Max => (Kind == 'S' && Size > 4000) || (Kind == 'Y' && Size > 8000);

    public static SqlType Of(char k, int size = 0) => new SqlType { Kind = k, Size = size };

    /// <summary>Maps a declared type such as "nvarchar(50)", "decimal(18,2)" or "smallint".</summary>
    public static SqlType FromDecl(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        var m = System.Text.RegularExpressions.Regex.Match(decl.Trim().ToLowerInvariant(), @"^(\w+)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\))?");
        int a = m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : -1, b = m.Groups[3].Success ? int.Parse(m.Groups[3].Value) : 0;
        switch (m.Groups[1].Value)
        {
            case "int": case "integer": return Of('I', 4);
            case "bigint": return Of('I', 8);
            case "smallint": return Of('I', 2);
            case "tinyint": return Of('I', 1);
            case "bit": return Of('B', 1);
            case "float": case "double": return Of('F', 8);
            case "real": return Of('F', 4);
            case "money": return Of('M', 8);
            case "smallmoney": return Of('M', 4);
            case "decimal": case "numeric": return new SqlType { Kind = 'D', Prec = (byte)(a > 0 ? a : 18), Scale = (byte)b };
            // date, smalldatetime and datetime2 all become the 8-byte datetime here. SQL Server
            // keeps them as separate types, each with its own size and range.
            case "datetime": case "smalldatetime": case "date": case "datetime2": return Of('T', 8);
            case "uniqueidentifier": return Of('G', 16);
            case "nvarchar": case "varchar": case "nchar": case "char": case "sysname": return Of('S', a > 0 ? a : 4000);
            // text, ntext and xml are sent as nvarchar(max) here. SQL Server reports them as their
            // own types.
            case "text": case "ntext": case "xml": return Of('S', int.MaxValue);
            case "binary": case "varbinary": return Of('Y', a > 0 ? a : 8000);
            case "image": return Of('Y', int.MaxValue);
            default: return null;
        }
    }

    /// <summary>For a column without a declared type: the type its values fit.</summary>
    public static SqlType Infer(IEnumerable<object> values)
    {
        bool any = false, real = false, big = false, text = false, blob = false, date = true, longText = false;
        foreach (var v in values)
        {
            if (v == null || v is DBNull) continue;
            any = true;
            if (v is long l) { date = false; if (l < int.MinValue || l > int.MaxValue) big = true; }
            else if (v is double) { date = false; real = true; }
            else if (v is byte[]) { date = false; blob = true; }
            else { var s = v.ToString(); text = true; if (s.Length > 4000) longText = true; if (!Tds.IsDateText(s)) date = false; }
        }
        if (!any) return Of('I', 4);
        if (blob) return Of('Y', int.MaxValue);
        if (text) return date ? Of('T', 8) : Of('S', longText ? int.MaxValue : 4000);
        return real ? Of('F', 8) : Of('I', big ? 8 : 4);
    }
}

/// <summary>Reads and writes TDS packets on one connection.</summary>
sealed class TdsStream
{
    readonly NetworkStream s;
    public int PacketSize = 4096;
    public int Spid;
    byte packetId;
    public TdsStream(NetworkStream s) { this.s = s; }

    /// <summary>One whole message (packets up to EOM): type, status of its first packet and data.</summary>
    public (byte Type, byte Status, byte[] Data)? Read()
    {
        var ms = new MemoryStream();
        byte type = 0, status = 0; bool first = true;
        while (true)
        {
            var h = ReadExact(8);
            if (h == null) return null;
            var body = ReadExact(((h[2] << 8) | h[3]) - 8);
            if (body == null) return null;
            if (first) { type = h[0]; status = h[1]; first = false; }
            ms.Write(body);
            if ((h[1] & 1) != 0) return (type, status, ms.ToArray());
        }
    }

    byte[] ReadExact(int n)
    {
        var b = new byte[n];
        for (int o = 0; o < n;)
        {
            int r = s.Read(b, o, n - o);
            if (r <= 0) return null;
            o += r;
        }
        return b;
    }

    public void Send(byte type, byte[] data)
    {
        int chunk = PacketSize - 8, o = 0;
        do
        {
            int n = Math.Min(chunk, data.Length - o);
            bool last = o + n >= data.Length;
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            p[4] = (byte)(Spid >> 8); p[5] = (byte)Spid; p[6] = ++packetId; p[7] = 0;
            Array.Copy(data, o, p, 8, n);
            s.Write(p);
            o += n;
        } while (o < data.Length);
    }
}

/// <summary>Builds a token stream (server to client).</summary>
sealed class TokenWriter
{
    /// <summary>
    /// Every nvarchar column carries this one fixed collation. SQL Server sends the collation of
    /// each column as it is defined.
    /// </summary>
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General CI_AS
    readonly MemoryStream m = new();
    public byte[] ToArray() => m.ToArray();
    public int Length => (int)m.Length;

    public void U8(int v) => m.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void I32(int v) { U16(v); U16(v >> 16); }
    public void I64(long v) { I32((int)v); I32((int)(v >> 32)); }
    public void Bytes(byte[] b) => m.Write(b);
    public void BVarChar(string s) { s ??= ""; U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    /// <summary>Writes a token whose body starts with a 2-byte length.</summary>
    void Sized(int token, Action<TokenWriter> body)
    {
        var t = new TokenWriter(); body(t);
        U8(token); U16(t.Length); Bytes(t.ToArray());
    }

    public void EnvChange(int type, string newV, string oldV) => Sized(0xE3, t => { t.U8(type); t.BVarChar(newV); t.BVarChar(oldV); });
    public void EnvChangeBin(int type, byte[] newV, byte[] oldV) => Sized(0xE3, t =>
    {
        t.U8(type); t.U8(newV.Length); t.Bytes(newV); t.U8(oldV.Length); t.Bytes(oldV);
    });

    public void Message(bool error, int number, int cls, string text, int state = 1) => Sized(error ? 0xAA : 0xAB, t =>
    {
        t.I32(number); t.U8(state); t.U8(cls); t.USVarChar(text); t.BVarChar("SqlServerStandIn"); t.BVarChar(""); t.I32(1);
    });

    public void LoginAck(uint tdsVersion) => Sized(0xAD, t =>
    {
        t.U8(1);
        t.U8((int)(tdsVersion >> 24)); t.U8((int)(tdsVersion >> 16)); t.U8((int)(tdsVersion >> 8)); t.U8((int)tdsVersion);
        // The login acknowledgement reports a fixed program name and program version whatever the
        // client asks. SQL Server reports the build it actually runs.
        t.BVarChar("Microsoft SQL Server"); t.U8(12); t.U8(0); t.U8(0x07); t.U8(0xD0);
    });

    public const int More = 1, Error = 2, Count = 0x10, Attn = 0x20;
    public void Done(int token, int status, int curCmd, long count) { U8(token); U16(status); U16(curCmd); I64(count); }
    public void ReturnStatus(int v) { U8(0x79); I32(v); }

    public void ColMetadata(IList<(string Name, SqlType Type)> cols)
    {
        U8(0x81); U16(cols.Count);
        foreach (var (name, t) in cols)
        {
            // Every column gets user type 0 and only the nullable flag. SQL Server sets the flags
            // from the column's definition, so a NOT NULL column goes out without the nullable
            // bit.
            I32(0); U16(1); // user type, flags: nullable
            switch (t.Kind)
            {
                case 'I': U8(0x26); U8(t.Size); break;
                case 'B': U8(0x68); U8(1); break;
                case 'F': U8(0x6D); U8(t.Size); break;
                case 'M': U8(0x6E); U8(t.Size); break;
                case 'D': U8(0x6A); U8(DecLen(t.Prec)); U8(t.Prec); U8(t.Scale); break;
                case 'T': U8(0x6F); U8(8); break;
                case 'G': U8(0x24); U8(16); break;
                case 'S': U8(0xE7); U16(t.Max ? 0xFFFF : t.Size * 2); Bytes(Collation); break;
                default: U8(0xA5); U16(t.Max ? 0xFFFF : t.Size); break;
            }
            BVarChar(name);
        }
    }

    static int DecLen(int p) => p <= 9 ? 5 : p <= 19 ? 9 : p <= 28 ? 13 : 17;

    public void Row(IList<(string Name, SqlType Type)> cols, object[] row)
    {
        U8(0xD1);
        for (int i = 0; i < cols.Count; i++) Value(cols[i].Type, row[i]);
    }

    void Value(SqlType t, object v)
    {
        bool nul = v == null || v is DBNull;
        if (!nul && t.Kind == 'T') { var d = Tds.ParseDate(v); if (d == null) nul = true; else v = d.Value; }
        if (!nul && t.Kind == 'G') { var g = v is byte[] gb && gb.Length == 16 ? new Guid(gb) : Guid.TryParse(v.ToString(), out var gg) ? gg : (Guid?)null; if (g == null) nul = true; else v = g.Value; }
        if (t.Kind == 'S' || t.Kind == 'Y')
        {
            byte[] b = nul ? null : t.Kind == 'S' ? Encoding.Unicode.GetBytes(v is byte[] vb ? Encoding.UTF8.GetString(vb) : Tds.Text(v)) : v as byte[] ?? Encoding.UTF8.GetBytes(Tds.Text(v));
            if (t.Max)
            {
                if (b == null) { I64(-1); return; }
                I64(b.Length);
                if (b.Length > 0) { I32(b.Length); Bytes(b); }
                I32(0);
            }
            else if (b == null) U16(0xFFFF);
            else { U16(b.Length); Bytes(b); }
            return;
        }
        if (nul) { U8(0); return; }
        switch (t.Kind)
        {
            case 'I':
                long l = Tds.ToLong(v); U8(t.Size);
                for (int i = 0; i < t.Size; i++) U8((int)(l >> (8 * i)));
                break;
            case 'B': U8(1); U8(Tds.ToLong(v) != 0 ? 1 : 0); break;
            case 'F':
                double d = Tds.ToDouble(v); U8(t.Size);
                Bytes(t.Size == 4 ? BitConverter.GetBytes((float)d) : BitConverter.GetBytes(d));
                break;
            case 'M':
                long mv = (long)Math.Round((decimal)Tds.ToDouble(v) * 10000m); U8(t.Size);
                if (t.Size == 4) I32((int)mv); else { I32((int)(mv >> 32)); I32((int)mv); }
                break;
            case 'D':
                decimal scaled = Math.Round(Convert.ToDecimal(Tds.ToDouble(v)) * (decimal)Math.Pow(10, t.Scale));
                var bits = decimal.GetBits(Math.Abs(scaled));
                int len = DecLen(t.Prec); U8(len); U8(scaled < 0 ? 0 : 1);
                for (int i = 0; i < (len - 1) / 4; i++) I32(i < 3 ? bits[i] : 0);
                break;
            case 'T':
                var dt = (DateTime)v; var day = dt.Date;
                long ticks = (long)Math.Round((dt - day).TotalMilliseconds * 0.3);
                if (ticks >= 25920000) { day = day.AddDays(1); ticks = 0; }
                U8(8); I32((day - new DateTime(1900, 1, 1)).Days); I32((int)ticks);
                break;
            case 'G': U8(16); Bytes(((Guid)v).ToByteArray()); break;
        }
    }
}

/// <summary>Reads what a client sends: LOGIN7 fields, RPC parameters, typed values.</summary>
sealed class TdsReader
{
    readonly byte[] b; public int Pos;
    public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
    public bool End => Pos >= b.Length;
    public int U8() => b[Pos++];
    public int U16() { int v = b[Pos] | b[Pos + 1] << 8; Pos += 2; return v; }
    public int I32() { int v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
    public long I64() { long v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
    public byte[] Bytes(int n) { var r = new byte[n]; Array.Copy(b, Pos, r, 0, n); Pos += n; return r; }
    public string Chars(int n) { var s = Encoding.Unicode.GetString(b, Pos, n * 2); Pos += n * 2; return s; }
    public string BVarChar() => Chars(U8());
    public void SkipAllHeaders() { if (b.Length >= 4) Pos += BitConverter.ToInt32(b, Pos); }

    /// <summary>
    /// Reads TYPE_INFO then the value of one RPC parameter, as a value SQLite binds. SqlClient sends
    /// the nullable (length-prefixed) types only, and the project sends no text, ntext, image or xml.
    /// </summary>
    public object TypedValue()
    {
        int type = U8();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    U8(); int n = U8();
                    if (n == 0) return DBNull.Value;
                    switch (type)
                    {
                        case 0x26: return n == 1 ? (long)U8() : n == 2 ? (long)(short)U16() : n == 4 ? (long)I32() : I64();
                        case 0x68: return (long)U8();
                        case 0x6D: return n == 4 ? (double)BitConverter.ToSingle(Bytes(4)) : BitConverter.ToDouble(Bytes(8));
                        case 0x6E: if (n == 4) return (double)(I32() / 10000m); { long hi = I32(); long lo = (uint)I32(); return (double)(((hi << 32) | lo) / 10000m); }
                        case 0x6F: return Tds.DateText(OldDateTime(n));
                        default: return new Guid(Bytes(16)).ToString().ToUpperInvariant();
                    }
                }
            case 0x6A: case 0x6C:
                {
                    U8(); U8(); int scale = U8(); int n = U8();
                    if (n == 0) return DBNull.Value;
                    int sign = U8(); var mag = Bytes(n - 1);
                    var bi = new System.Numerics.BigInteger(mag, isUnsigned: true);
                    return (double)bi / Math.Pow(10, scale) * (sign == 0 ? -1 : 1);
                }
            case 0x28: { int n = U8(); return n == 0 ? DBNull.Value : Tds.DateText(new DateTime(1, 1, 1).AddDays(U24())); }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = U8(); int n = U8();
                    if (n == 0) return DBNull.Value;
                    int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    var tb = Bytes(tl); long units = 0;
                    for (int i = tl - 1; i >= 0; i--) units = units << 8 | tb[i];
                    var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - scale));
                    if (type == 0x29) return time.ToString();
                    var dt = new DateTime(1, 1, 1).AddDays(U24()).Add(time);
                    if (type == 0x2B) { dt = dt.AddMinutes((short)U16()); }
                    return Tds.DateText(dt);
                }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
                {
                    int max = U16();
                    bool chars = type != 0xA5 && type != 0xAD;
                    if (chars) Bytes(5);
                    byte[] data;
                    if (max == 0xFFFF) data = Plp();
                    else { int n = U16(); data = n == 0xFFFF ? null : Bytes(n); }
                    if (data == null) return DBNull.Value;
                    if (!chars) return data;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                }
            default: throw new SqlError(8009, $"The parameter type 0x{type:X2} is not supported by this server.");
        }
    }

    int U24() { int v = b[Pos] | b[Pos + 1] << 8 | b[Pos + 2] << 16; Pos += 3; return v; }

    DateTime OldDateTime(int n)
    {
        if (n == 4) { int days = U16(), mins = U16(); return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins); }
        int d = I32(); uint t = (uint)I32();
        return new DateTime(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(t / 0.3));
    }

    byte[] Plp()
    {
        long total = I64();
        if (total == -1) return null;
        var ms = new MemoryStream();
        for (int n = I32(); n != 0; n = I32()) ms.Write(Bytes(n));
        return ms.ToArray();
    }
}

/// <summary>A failure that reaches the client as an ERROR token.</summary>
sealed class SqlError : Exception
{
    public int Number, Class;
    public SqlError(int number, string message, int cls = 16) : base(message) { Number = number; Class = cls; }
}

static class Tds
{
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    public static string DateText(DateTime d) => d.ToString(DateFormat, System.Globalization.CultureInfo.InvariantCulture);
    public static bool IsDateText(string s) => System.Text.RegularExpressions.Regex.IsMatch(s, @"^\d{4}-\d\d-\d\d[ T]\d\d:\d\d(:\d\d(\.\d+)?)?$");
    public static DateTime? ParseDate(object v)
    {
        if (v is DateTime d) return d;
        return DateTime.TryParse(Text(v), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var r) ? r : null;
    }
    public static string Text(object v) => v is double d ? d.ToString("R", System.Globalization.CultureInfo.InvariantCulture) : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
    public static long ToLong(object v) => v is long l ? l : v is double d ? (long)d : long.TryParse(Text(v), out var r) ? r : (long)ToDouble(v);
    public static double ToDouble(object v) => v is double d ? d : v is long l ? l : double.Parse(Text(v), System.Globalization.CultureInfo.InvariantCulture);
}
