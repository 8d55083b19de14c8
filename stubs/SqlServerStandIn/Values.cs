// Stand-in for SQL Server, written for this project: SQL Server column types, conversion of SQLite
// values to them, and their TDS encoding (TYPE_INFO, ROW values, RPC parameter values).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn
{
    enum ST { Int, Bit, Decimal, Float, DateTime, Guid, NVarChar, VarBinary }

    /// <summary>A SQL Server column type. Size: bytes of an int; max chars/bytes of a string/binary, -1 for (max).</summary>
    sealed class ColType
    {
        public ST T; public int Size; public byte Prec, Scale;
        public ColType(ST t, int size = 0, int prec = 0, int scale = 0) { T = t; Size = size; Prec = (byte)prec; Scale = (byte)scale; }
        public static ColType Dec(int p, int s) => new ColType(ST.Decimal, 17, Math.Min(38, Math.Max(1, p)), Math.Min(s, Math.Min(38, Math.Max(1, p))));
    }

    static class Values
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // SQL_Latin1_General_CP1_CI_AS
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        static readonly string[] DateFormats =
        {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
            "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm", "dd MMM yyyy",
            "dd MMM yyyy HH:mm:ss", "d MMM yyyy", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "MMM d yyyy h:mmtt", "MMM d yyyy h:mm:sstt"
        };

        public static bool TryParseDate(string s, out DateTime d) =>
            DateTime.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, out d) && d.Year >= 1753;
        public static string Canonical(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

        static string BaseName(string decl, out List<string> args)
        {
            args = new List<string>();
            string d = decl.Trim().ToLowerInvariant();
            int p = d.IndexOf('(');
            if (p >= 0)
            {
                foreach (var a in d.Substring(p + 1).TrimEnd(')', ' ').Split(',')) args.Add(a.Trim());
                d = d.Substring(0, p);
            }
            return d.Trim().Trim('[', ']');
        }

        public static bool IsDateDecl(string decl)
        {
            string b = BaseName(decl ?? "", out _);
            return b == "datetime" || b == "date" || b == "smalldatetime" || b == "datetime2" || b == "datetimeoffset";
        }

        /// <summary>The SQL Server type of a declared SQLite column type (the decltype kept from the DDL), null if none.</summary>
        public static ColType FromDecl(string decl)
        {
            if (string.IsNullOrWhiteSpace(decl)) return null;
            string b = BaseName(decl, out var args);
            int Arg(int i, int def) => args.Count > i && int.TryParse(args[i], out var v) ? v : def;
            switch (b)
            {
                case "int": case "integer": return new ColType(ST.Int, 4);
                case "smallint": return new ColType(ST.Int, 2);
                case "tinyint": return new ColType(ST.Int, 1);
                case "bigint": return new ColType(ST.Int, 8);
                case "bit": return new ColType(ST.Bit, 1);
                case "decimal": case "numeric": case "dec": return ColType.Dec(Arg(0, 18), Arg(1, 0));
                // money and smallmoney come back as decimal, not as SQL Server's money types.
                case "money": return ColType.Dec(19, 4);
                case "smallmoney": return ColType.Dec(10, 4);
                // real is returned as an 8-byte float, where SQL Server returns it in 4 bytes.
                case "float": case "real": case "double": return new ColType(ST.Float, 8);
                // Every date and time type comes back as datetime, with 3.33 ms steps and years
                // from 1753. SQL Server returns date, datetime2 and datetimeoffset as their own
                // types, with their own range and precision.
                case "datetime": case "date": case "smalldatetime": case "datetime2": case "datetimeoffset": return new ColType(ST.DateTime, 8);
                case "uniqueidentifier": return new ColType(ST.Guid, 16);
                // char and varchar come back as nvarchar and time as a string. A missing length
                // defaults to 30, where a SQL Server column declared without a length gets 1.
                case "char": case "nchar": case "varchar": case "nvarchar": case "sysname": case "time":
                    int n = Arg(0, b == "sysname" ? 128 : 30);
                    return new ColType(ST.NVarChar, n > 4000 ? -1 : n);
                // xml is returned as nvarchar(max), not as SQL Server's xml type.
                case "text": case "ntext": case "xml": return new ColType(ST.NVarChar, -1);
                case "binary": case "varbinary": int m = Arg(0, 30); return new ColType(ST.VarBinary, m > 8000 ? -1 : m);
                case "image": case "blob": return new ColType(ST.VarBinary, -1);
                default: return null;
            }
        }

        /// <summary>Type of an expression column from all its values: integers -> int/bigint, any real -> float, text -> nvarchar.</summary>
        public static ColType Infer(IEnumerable<object> values)
        {
            bool anyDouble = false, anyText = false, anyBlob = false, big = false;
            int maxLen = 1;
            foreach (var v in values)
            {
                if (v is long l) { if (l < int.MinValue || l > int.MaxValue) big = true; }
                else if (v is double) anyDouble = true;
                else if (v is string s) { anyText = true; maxLen = Math.Max(maxLen, s.Length); }
                else if (v is byte[] b) { anyBlob = true; maxLen = Math.Max(maxLen, b.Length); }
            }
            if (anyBlob) return new ColType(ST.VarBinary, maxLen > 8000 ? -1 : 8000);
            if (anyText) return new ColType(ST.NVarChar, maxLen > 4000 ? -1 : 4000);
            if (anyDouble) return new ColType(ST.Float, 8);
            return new ColType(ST.Int, big ? 8 : 4);
        }

        /// <summary>Converts a raw SQLite value (null, long, double, string, byte[]) to the column type; false if it does not fit.</summary>
        public static bool TryConvert(ColType c, object raw, out object v)
        {
            v = null;
            if (raw == null) return true;
            switch (c.T)
            {
                case ST.Int:
                    long l;
                    if (raw is long x) l = x;
                    else if (raw is double d && d == Math.Floor(d) && Math.Abs(d) < 9.2e18) l = (long)d;
                    else if (!(raw is string s && long.TryParse(s.Trim(), NumberStyles.Integer, Inv, out l))) return false;
                    long max = c.Size == 1 ? byte.MaxValue : c.Size == 2 ? short.MaxValue : c.Size == 4 ? int.MaxValue : long.MaxValue;
                    long min = c.Size == 1 ? 0 : c.Size == 2 ? short.MinValue : c.Size == 4 ? int.MinValue : long.MinValue;
                    if (l < min || l > max) return false;
                    v = l; return true;
                case ST.Bit:
                    if (raw is long bl) v = bl != 0;
                    else if (raw is double bd) v = bd != 0;
                    else if (raw is string bs && (bs == "1" || bs == "0" || bool.TryParse(bs, out _))) v = bs == "1" || (bs != "0" && bool.Parse(bs));
                    return v != null;
                case ST.Decimal:
                    try
                    {
                        decimal m;
                        if (raw is long ml) m = ml;
                        else if (raw is double md) m = (decimal)md;
                        else if (!(raw is string ms && decimal.TryParse(ms.Trim(), NumberStyles.Float, Inv, out m))) return false;
                        v = Math.Round(m, Math.Min((int)c.Scale, 28), MidpointRounding.AwayFromZero);
                        return true;
                    }
                    catch (OverflowException) { return false; }
                case ST.Float:
                    if (raw is long fl) v = (double)fl;
                    else if (raw is double fd) v = fd;
                    else if (raw is string fs && double.TryParse(fs, NumberStyles.Float, Inv, out var fv)) v = fv;
                    return v != null;
                case ST.DateTime:
                    if (raw is string ds && TryParseDate(ds, out var dt)) v = dt;
                    return v != null;
                case ST.Guid:
                    if (raw is string gs && Guid.TryParse(gs, out var g)) v = g;
                    else if (raw is byte[] gb && gb.Length == 16) v = new Guid(gb);
                    return v != null;
                case ST.NVarChar:
                    if (raw is byte[]) return false;
                    v = raw is double sd ? sd.ToString("R", Inv) : Convert.ToString(raw, Inv);
                    return true;
                default:
                    v = raw as byte[] ?? (raw is string vs ? Encoding.UTF8.GetBytes(vs) : null);
                    return v != null;
            }
        }

        public static void WriteTypeInfo(TdsWriter w, ColType c)
        {
            switch (c.T)
            {
                case ST.Int: w.Byte(0x26); w.Byte((byte)c.Size); break;
                case ST.Bit: w.Byte(0x68); w.Byte(1); break;
                case ST.Decimal: w.Byte(0x6A); w.Byte(17); w.Byte(c.Prec); w.Byte(c.Scale); break;
                case ST.Float: w.Byte(0x6D); w.Byte(8); break;
                case ST.DateTime: w.Byte(0x6F); w.Byte(8); break;
                case ST.Guid: w.Byte(0x24); w.Byte(16); break;
                case ST.NVarChar: w.Byte(0xE7); w.UShort(c.Size < 0 ? 0xFFFF : c.Size * 2); w.Bytes(Collation); break;
                default: w.Byte(0xA5); w.UShort(c.Size < 0 ? 0xFFFF : c.Size); break;
            }
        }

        public static void WriteValue(TdsWriter w, ColType c, object v)
        {
            if (v == null)
            {
                if (c.T == ST.NVarChar || c.T == ST.VarBinary) { if (c.Size < 0) w.ULong(ulong.MaxValue); else w.UShort(0xFFFF); }
                else w.Byte(0);
                return;
            }
            switch (c.T)
            {
                case ST.Int:
                    w.Byte((byte)c.Size);
                    w.Bytes(BitConverter.GetBytes((long)v), c.Size);
                    break;
                case ST.Bit: w.Byte(1); w.Byte((bool)v ? (byte)1 : (byte)0); break;
                case ST.Float: w.Byte(8); w.Bytes(BitConverter.GetBytes((double)v)); break;
                case ST.Guid: w.Byte(16); w.Bytes(((Guid)v).ToByteArray()); break;
                case ST.DateTime:
                    var d = (DateTime)v;
                    int days = (d.Date - Base1900).Days;
                    long ticks = (long)Math.Round(d.TimeOfDay.Ticks / 10000.0 * 0.3);
                    if (ticks >= 25920000) { days++; ticks -= 25920000; }
                    w.Byte(8); w.Int(days); w.Int((int)ticks);
                    break;
                case ST.Decimal:
                    int[] bits = decimal.GetBits((decimal)v);
                    int e = (bits[3] >> 16) & 0xFF;
                    var mag = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
                    mag = e <= c.Scale ? mag * BigInteger.Pow(10, c.Scale - e) : mag / BigInteger.Pow(10, e - c.Scale);
                    byte[] mb = mag.ToByteArray();
                    int used = mb.Length; while (used > 1 && mb[used - 1] == 0) used--;
                    int len = c.Prec <= 9 ? 4 : c.Prec <= 19 ? 8 : c.Prec <= 28 ? 12 : 16;
                    if (used > len) len = 16;
                    w.Byte((byte)(len + 1)); w.Byte(bits[3] < 0 && !mag.IsZero ? (byte)0 : (byte)1);
                    for (int i = 0; i < len; i++) w.Byte(i < used ? mb[i] : (byte)0);
                    break;
                default:
                    byte[] data = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
                    if (c.Size < 0)
                    {
                        w.ULong((ulong)data.Length);
                        if (data.Length > 0) { w.Int(data.Length); w.Bytes(data); }
                        w.Int(0);
                    }
                    else { w.UShort(data.Length); w.Bytes(data); }
                    break;
            }
        }

        /// <summary>Reads one RPC parameter (TYPE_INFO and value) as a value SQLite can bind: long, double, string,
        /// byte[] or DBNull. Datetimes become canonical text, guids upper-case text, decimals double.</summary>
        public static object ReadParam(TdsReader r)
        {
            byte type = r.Byte();
            switch (type)
            {
                case 0x1F: return DBNull.Value;
                case 0x30: return (long)r.Byte();
                case 0x32: return (long)(r.Byte() != 0 ? 1 : 0);
                case 0x34: return (long)(short)r.UShort();
                case 0x38: return (long)r.Int();
                case 0x7F: return r.Long();
                case 0x3B: return (double)BitConverter.ToSingle(r.Bytes(4), 0);
                case 0x3E: return BitConverter.ToDouble(r.Bytes(8), 0);
                case 0x3D: return Fixed(0x6F, 8, r);
                case 0x3A: return Fixed(0x6F, 4, r);
                case 0x3C: return Fixed(0x6E, 8, r);
                case 0x7A: return Fixed(0x6E, 4, r);
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    r.Byte();
                    int len = r.Byte();
                    return len == 0 ? DBNull.Value : Fixed(type, len, r);
                case 0x6A: case 0x6C:
                {
                    r.Byte(); r.Byte(); int scale = r.Byte(); int n = r.Byte();
                    if (n == 0) return DBNull.Value;
                    bool positive = r.Byte() != 0;
                    var mag = new BigInteger(Concat(r.Bytes(n - 1), new byte[] { 0 }));
                    // Going through double keeps only about 15 to 17 significant digits, so longer
                    // decimal values lose digits, where SQL Server keeps the exact value.
                    double dv = (double)mag / Math.Pow(10, scale);
                    return positive ? dv : -dv;
                }
                case 0x28: { int n = r.Byte(); return n == 0 ? (object)DBNull.Value : Canonical(Date3(r)); }
                case 0x29: { int scale = r.Byte(); int n = r.Byte(); return n == 0 ? (object)DBNull.Value : Time(r, n, scale).ToString(@"hh\:mm\:ss\.fff"); }
                case 0x2A: case 0x2B:
                {
                    int scale = r.Byte(); int n = r.Byte();
                    if (n == 0) return DBNull.Value;
                    var time = Time(r, n - (type == 0x2A ? 3 : 5), scale);
                    var d = Date3(r) + time;
                    // The offset is folded into the time and then dropped, so the value no longer
                    // carries the offset that SQL Server's datetimeoffset keeps.
                    if (type == 0x2B) d = d.AddMinutes((short)r.UShort());   // stored as UTC plus offset
                    return Canonical(d);
                }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = r.UShort();
                    byte[] coll = type == 0xA5 || type == 0xAD ? null : r.Bytes(5);
                    byte[] data;
                    if (max == 0xFFFF) data = ReadPlp(r);
                    else { int n = r.UShort(); data = n == 0xFFFF ? null : r.Bytes(n); }
                    return Text(type, coll, data);
                }
                case 0x63: case 0x23: case 0x22:
                {
                    r.Int();
                    byte[] coll = type == 0x22 ? null : r.Bytes(5);
                    int n = r.Int();
                    return Text(type, coll, n < 0 ? null : r.Bytes(n));
                }
                // Table-valued parameters, sql_variant and the other types not listed are refused
                // with error 8016, while SQL Server accepts them.
                default: throw new SqlError(8016, "The stand-in does not support RPC parameter type 0x" + type.ToString("X2") + ".");
            }
        }

        static object Text(byte type, byte[] coll, byte[] data)
        {
            if (data == null) return DBNull.Value;
            if (coll == null) return data;
            if (type == 0xE7 || type == 0xEF || type == 0x63) return Encoding.Unicode.GetString(data);
            int cp = 1252;
            try { int lcid = coll[0] | (coll[1] << 8) | ((coll[2] & 0x0F) << 16); if (coll[4] == 0) cp = new CultureInfo(lcid).TextInfo.ANSICodePage; }
            catch (ArgumentException) { }
            return Encoding.GetEncoding(cp).GetString(data);
        }

        static object Fixed(byte type, int len, TdsReader r)
        {
            switch (type)
            {
                case 0x26: return len == 1 ? r.Byte() : len == 2 ? (short)r.UShort() : len == 4 ? (long)r.Int() : r.Long();
                case 0x68: return (long)(r.Byte() != 0 ? 1 : 0);
                case 0x6D: return len == 4 ? (double)BitConverter.ToSingle(r.Bytes(4), 0) : BitConverter.ToDouble(r.Bytes(8), 0);
                case 0x6E: return len == 4 ? r.Int() / 10000.0 : ((long)r.Int() << 32 | r.UInt()) / 10000.0;
                case 0x24: return new Guid(r.Bytes(16)).ToString().ToUpperInvariant();
                default:   // 0x6F datetime / smalldatetime
                    if (len == 4) return Canonical(Base1900.AddDays(r.UShort()).AddMinutes(r.UShort()));
                    int days = r.Int(); uint ticks = r.UInt();
                    return Canonical(Base1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)));
            }
        }

        static DateTime Date3(TdsReader r) { var b = r.Bytes(3); return new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16); }

        static TimeSpan Time(TdsReader r, int n, int scale)
        {
            var b = r.Bytes(n); long units = 0;
            for (int i = n - 1; i >= 0; i--) units = units << 8 | b[i];
            return TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - scale));
        }

        static byte[] ReadPlp(TdsReader r)
        {
            ulong total = r.ULong();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (int n = r.Int(); n != 0; n = r.Int()) ms.Write(r.Bytes(n), 0, n);
            return ms.ToArray();
        }

        static byte[] Concat(byte[] a, byte[] b) { var c = new byte[a.Length + b.Length]; a.CopyTo(c, 0); b.CopyTo(c, a.Length); return c; }
    }

    /// <summary>Little-endian reader over one TDS request message.</summary>
    sealed class TdsReader
    {
        readonly byte[] b;
        public int Pos;
        public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
        public int Remaining => b.Length - Pos;
        void Need(int n) { if (Pos + n > b.Length) throw new SqlError(4002, "The incoming tabular data stream (TDS) protocol stream is incorrect."); }
        public byte Byte() { Need(1); return b[Pos++]; }
        public ushort UShort() { Need(2); var v = BitConverter.ToUInt16(b, Pos); Pos += 2; return v; }
        public int Int() { Need(4); var v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
        public uint UInt() => unchecked((uint)Int());
        public long Long() { Need(8); var v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
        public ulong ULong() => unchecked((ulong)Long());
        public byte[] Bytes(int n) { Need(n); var r = new byte[n]; Buffer.BlockCopy(b, Pos, r, 0, n); Pos += n; return r; }
        public string Ucs2(int chars) => Encoding.Unicode.GetString(Bytes(chars * 2));
        public string Ucs2At(int offset, int chars) => offset + chars * 2 <= b.Length ? Encoding.Unicode.GetString(b, offset, chars * 2) : "";
    }

    /// <summary>Little-endian writer of TDS tokens.</summary>
    sealed class TdsWriter
    {
        readonly MemoryStream ms = new MemoryStream();
        public int Length => (int)ms.Length;
        public byte[] ToArray() => ms.ToArray();
        public void Byte(byte v) => ms.WriteByte(v);
        public void Bytes(byte[] v, int n = -1) => ms.Write(v, 0, n < 0 ? v.Length : n);
        public void UShort(int v) { Byte((byte)v); Byte((byte)(v >> 8)); }
        public void Int(int v) => Bytes(BitConverter.GetBytes(v));
        public void Long(long v) => Bytes(BitConverter.GetBytes(v));
        public void ULong(ulong v) => Bytes(BitConverter.GetBytes(v));
        public void BVarChar(string s) { Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void UsVarChar(string s) { UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        public const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
        public const ushort MORE = 0x1, ERROR = 0x2, COUNT = 0x10, ATTN = 0x20;
        public void Done(byte token, ushort status, ushort curCmd, long count)
        { Byte(token); UShort(status); UShort(curCmd); Long(count); }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Byte(0xE3); UShort(3 + 2 * newValue.Length + 2 * oldValue.Length);
            Byte(type); BVarChar(newValue); BVarChar(oldValue);
        }

        public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            Byte(0xE3); UShort(3 + newValue.Length + oldValue.Length);
            Byte(type); Byte((byte)newValue.Length); Bytes(newValue); Byte((byte)oldValue.Length); Bytes(oldValue);
        }

        public void Error(int number, byte cls, string message, string server)
        {
            if (message.Length > 4000) message = message.Substring(0, 4000);
            Byte(0xAA); UShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4);
            // State and line number are always 1, where SQL Server reports the actual line within
            // the batch.
            Int(number); Byte(1); Byte(cls); UsVarChar(message); BVarChar(server); BVarChar(""); Int(1);
        }
    }
}
