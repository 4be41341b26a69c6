// SQL Server stand-in (not SQL Server): TDS 7.4 packets, tokens and value encoding, as much as
// System.Data.SqlClient sends and reads; PostgreSQL does the database work (see Session.cs).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>TDS type of a column or parameter: the TYPE_INFO part of the protocol.</summary>
    class TypeInfo
    {
        public byte Type;
        public int MaxLen;
        public byte Precision, Scale;
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        public bool IsChar => Type is 0xA7 or 0xAF or 0xE7 or 0xEF or 0x23 or 0x63;
        public bool IsUnicode => Type is 0xE7 or 0xEF or 0x63;
        public bool IsBinary => Type is 0xA5 or 0xAD or 0x22;
        public bool IsPlp => Type == 0xF1 || (MaxLen == 0xFFFF && Type is 0xA7 or 0xAF or 0xE7 or 0xEF or 0xA5 or 0xAD);

        public static TypeInfo Of(byte type, int maxLen = 0, byte prec = 0, byte scale = 0) =>
            new TypeInfo { Type = type, MaxLen = maxLen, Precision = prec, Scale = scale };
        public static TypeInfo NVarChar(bool max) => Of(0xE7, max ? 0xFFFF : 8000);
        public static TypeInfo Xml() => Of(0xF1);
        public static TypeInfo Int() => Of(0x26, 4);
    }

    static class Enc
    {
        public static readonly Encoding Ansi;
        static Enc()
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            Ansi = Encoding.GetEncoding(1252);
        }
        public static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
    }

    /// <summary>Reads the fields of one client message.</summary>
    class TdsReader
    {
        readonly byte[] b;
        public int Pos;
        public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
        public bool Eof => Pos >= b.Length;
        public byte Byte() => b[Pos++];
        public ushort UShort() { var v = BitConverter.ToUInt16(b, Pos); Pos += 2; return v; }
        public int Int() { var v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
        public uint UInt() { var v = BitConverter.ToUInt32(b, Pos); Pos += 4; return v; }
        public long Long() { var v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var v = new byte[n]; Array.Copy(b, Pos, v, 0, n); Pos += n; return v; }
        public string Unicode(int chars) { var s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }
        public string BVarChar() => Unicode(Byte());
        public string UsVarChar() => Unicode(UShort());

        public void SkipAllHeaders() { var len = BitConverter.ToInt32(b, Pos); Pos += len; }

        public TypeInfo ReadTypeInfo()
        {
            var t = new TypeInfo { Type = Byte() };
            switch (t.Type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: t.MaxLen = Byte(); break;
                case 0x6A: case 0x6C: t.MaxLen = Byte(); t.Precision = Byte(); t.Scale = Byte(); break;
                case 0x29: case 0x2A: case 0x2B: t.Scale = Byte(); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: t.MaxLen = UShort(); Pos += 5; break;
                case 0xA5: case 0xAD: t.MaxLen = UShort(); break;
                case 0x23: case 0x63: t.MaxLen = Int(); Pos += 5; break;
                case 0x22: t.MaxLen = Int(); break;
                case 0xF1: if (Byte() != 0) { BVarChar(); BVarChar(); UsVarChar(); } break;
                case 0x30: t.MaxLen = 1; break;
                case 0x32: t.MaxLen = 1; break;
                case 0x34: t.MaxLen = 2; break;
                case 0x38: case 0x3A: case 0x3B: case 0x7A: t.MaxLen = 4; break;
                case 0x7F: case 0x3C: case 0x3D: case 0x3E: t.MaxLen = 8; break;
                case 0x1F: case 0x28: break;
                default: throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2"));
            }
            return t;
        }

        byte[] Plp()
        {
            var total = (ulong)Long();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (int n; (n = Int()) != 0;) ms.Write(Bytes(n), 0, n);
            return ms.ToArray();
        }

        /// <summary>Reads one value of the given type; DBNull.Value for NULL.</summary>
        public object ReadValue(TypeInfo t)
        {
            byte[] raw;
            switch (t.Type)
            {
                case 0x1F: return DBNull.Value;
                case 0x30: case 0x32: case 0x34: case 0x38: case 0x7F: case 0x3A: case 0x3B: case 0x3C: case 0x3D: case 0x3E: case 0x7A:
                    raw = Bytes(t.MaxLen); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD: case 0xF1:
                    if (t.IsPlp) raw = Plp();
                    else { int n = UShort(); raw = n == 0xFFFF ? null : Bytes(n); }
                    break;
                case 0x23: case 0x63: case 0x22:
                    { int n = Int(); raw = n == -1 ? null : Bytes(n); }
                    break;
                default:
                    { int n = Byte(); raw = n == 0 ? null : Bytes(n); }
                    break;
            }
            if (raw == null) return DBNull.Value;
            return Decode(t, raw);
        }

        static object Decode(TypeInfo t, byte[] r)
        {
            switch (t.Type)
            {
                case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                    return r.Length switch { 1 => (long)r[0], 2 => BitConverter.ToInt16(r, 0), 4 => BitConverter.ToInt32(r, 0), _ => BitConverter.ToInt64(r, 0) };
                case 0x32: case 0x68: return r[0] != 0;
                case 0x3B: case 0x3E: case 0x6D: return r.Length == 4 ? BitConverter.ToSingle(r, 0) : BitConverter.ToDouble(r, 0);
                case 0x3C: case 0x7A: case 0x6E:
                    return r.Length == 4 ? BitConverter.ToInt32(r, 0) / 10000m
                        : (((long)BitConverter.ToInt32(r, 0) << 32) | BitConverter.ToUInt32(r, 4)) / 10000m;
                case 0x3A: case 0x3D: case 0x6F:
                    if (r.Length == 4) return Enc.Base1900.AddDays(BitConverter.ToUInt16(r, 0)).AddMinutes(BitConverter.ToUInt16(r, 2));
                    return Enc.Base1900.AddDays(BitConverter.ToInt32(r, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(r, 4) * 10 / 3.0));
                case 0x6A: case 0x6C:
                    {
                        var mag = new BigInteger(r.Skip(1).ToArray(), isUnsigned: true);
                        var s = mag.ToString().PadLeft(t.Scale + 1, '0');
                        if (t.Scale > 0) s = s.Insert(s.Length - t.Scale, ".");
                        var d = decimal.Parse(s, CultureInfo.InvariantCulture);
                        return r[0] == 1 ? d : -d;
                    }
                case 0x24: return new Guid(r);
                case 0x28: return DateTime.MinValue.AddDays(r[0] | r[1] << 8 | r[2] << 16);
                case 0x29: return TimeSpan.FromTicks(TimeTicks(r, r.Length, t.Scale));
                case 0x2A: return DateTime.MinValue.AddDays(Days(r, r.Length - 3)).AddTicks(TimeTicks(r, r.Length - 3, t.Scale));
                case 0x2B:
                    {
                        int off = BitConverter.ToInt16(r, r.Length - 2);
                        var utc = DateTime.MinValue.AddDays(Days(r, r.Length - 5)).AddTicks(TimeTicks(r, r.Length - 5, t.Scale));
                        return new DateTimeOffset(utc.AddMinutes(off), TimeSpan.FromMinutes(off));
                    }
                case 0xA5: case 0xAD: case 0x22: return r;
                case 0xF1: case 0xE7: case 0xEF: case 0x63:
                    {
                        var s = Encoding.Unicode.GetString(r);
                        return s.Length > 0 && s[0] == '\uFEFF' ? s.Substring(1) : s;
                    }
                default: return Enc.Ansi.GetString(r);
            }
        }

        static int Days(byte[] r, int at) => r[at] | r[at + 1] << 8 | r[at + 2] << 16;
        static long TimeTicks(byte[] r, int len, int scale)
        {
            long v = 0;
            for (int i = len - 1; i >= 0; i--) v = v << 8 | r[i];
            for (int i = scale; i < 7; i++) v *= 10;
            return v;
        }
    }

    /// <summary>Builds the tokens of one server reply.</summary>
    class TdsWriter
    {
        public readonly MemoryStream Ms = new MemoryStream();
        public void Byte(int v) => Ms.WriteByte((byte)v);
        public void UShort(int v) { Byte(v); Byte(v >> 8); }
        public void Int(int v) => Ms.Write(BitConverter.GetBytes(v));
        public void Long(long v) => Ms.Write(BitConverter.GetBytes(v));
        public void Bytes(byte[] v) => Ms.Write(v);
        public void BVarChar(string s) { s ??= ""; Byte(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void UsVarChar(string s) { UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        public void EnvChange(byte type, byte[] newVal, byte[] oldVal)
        {
            Byte(0xE3); UShort(3 + newVal.Length + oldVal.Length);
            Byte(type); Byte(newVal.Length); Bytes(newVal); Byte(oldVal.Length); Bytes(oldVal);
        }
        public void EnvChange(byte type, string newVal, string oldVal)
        {
            Byte(0xE3); UShort(3 + 2 * (newVal.Length + oldVal.Length));
            Byte(type); BVarChar(newVal); BVarChar(oldVal);
        }

        public void Done(int token, int status, long count)
        {
            Byte(token); UShort(status); UShort(0xC1); Long(count);
        }

        public void Error(int number, byte cls, string msg, string proc = "", int line = 1)
        {
            var body = new TdsWriter();
            body.Int(number); body.Byte(1); body.Byte(cls); body.UsVarChar(msg);
            body.BVarChar("SQLSTANDIN"); body.BVarChar(proc); body.Int(line);
            Byte(0xAA); UShort((int)body.Ms.Length); Bytes(body.Ms.ToArray());
        }

        public void WriteTypeInfo(TypeInfo t)
        {
            Byte(t.Type);
            switch (t.Type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: Byte(t.MaxLen); break;
                case 0x6A: case 0x6C: Byte(t.MaxLen); Byte(t.Precision); Byte(t.Scale); break;
                case 0x29: case 0x2A: case 0x2B: Byte(t.Scale); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: UShort(t.MaxLen); Bytes(TypeInfo.Collation); break;
                case 0xA5: case 0xAD: UShort(t.MaxLen); break;
                case 0xF1: Byte(0); break;
                case 0x28: break;
                default: throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2"));
            }
        }

        public void ColMetadata(IList<(string name, TypeInfo type)> cols)
        {
            Byte(0x81); UShort(cols.Count);
            foreach (var (name, type) in cols)
            {
                Int(0); UShort(0x0009); WriteTypeInfo(type); BVarChar(name);
            }
        }

        void Plp(byte[] data)
        {
            Long(data.Length);
            if (data.Length > 0) { Int(data.Length); Bytes(data); }
            Int(0);
        }

        /// <summary>Writes a value in the given type (the type was chosen for it, or declared by the client).</summary>
        public void Value(TypeInfo t, object v)
        {
            bool isNull = v == null || v is DBNull;
            if (t.IsPlp)
            {
                if (isNull) { Long(-1); return; }
                Plp(t.IsBinary ? (byte[])v : t.IsUnicode || t.Type == 0xF1 ? Encoding.Unicode.GetBytes(Text(v)) : Enc.Ansi.GetBytes(Text(v)));
                return;
            }
            switch (t.Type)
            {
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
                    {
                        if (isNull) { UShort(0xFFFF); return; }
                        var data = t.IsBinary ? (byte[])v : t.IsUnicode ? Encoding.Unicode.GetBytes(Text(v)) : Enc.Ansi.GetBytes(Text(v));
                        if (data.Length > t.MaxLen) data = data.Take(t.MaxLen).ToArray();
                        UShort(data.Length); Bytes(data); return;
                    }
            }
            if (isNull) { Byte(0); return; }
            switch (t.Type)
            {
                case 0x26:
                    {
                        long n = Convert.ToInt64(v is bool bb ? (bb ? 1 : 0) : v, CultureInfo.InvariantCulture);
                        Byte(t.MaxLen); Bytes(BitConverter.GetBytes(n).Take(t.MaxLen).ToArray()); return;
                    }
                case 0x68: Byte(1); Byte(v is bool b ? (b ? 1 : 0) : Convert.ToInt64(v) != 0 ? 1 : 0); return;
                case 0x6D:
                    if (t.MaxLen == 4) { Byte(4); Bytes(BitConverter.GetBytes(Convert.ToSingle(v))); }
                    else { Byte(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); }
                    return;
                case 0x6E:
                    {
                        long m = (long)Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000m);
                        if (t.MaxLen == 4) { Byte(4); Int((int)m); }
                        else { Byte(8); Int((int)(m >> 32)); Int((int)m); }
                        return;
                    }
                case 0x6F:
                    {
                        var d = ToDateTime(v);
                        if (t.MaxLen == 4) { Byte(4); UShort((d - Enc.Base1900).Days); UShort((int)d.TimeOfDay.TotalMinutes); return; }
                        Byte(8); Int((d.Date - Enc.Base1900).Days); Int((int)Math.Round(d.TimeOfDay.Ticks / 10000.0 * 0.3)); return;
                    }
                case 0x6A: case 0x6C:
                    {
                        var d = Convert.ToDecimal(v, CultureInfo.InvariantCulture);
                        var mag = BigInteger.Parse(Math.Abs(decimal.Round(d, t.Scale)).ToString("F" + t.Scale, CultureInfo.InvariantCulture).Replace(".", ""));
                        var bytes = mag.ToByteArray(isUnsigned: true);
                        int len = t.MaxLen - 1;
                        Byte(t.MaxLen); Byte(d < 0 ? 0 : 1);
                        Bytes(bytes.Concat(new byte[Math.Max(0, len - bytes.Length)]).Take(len).ToArray());
                        return;
                    }
                case 0x24: Byte(16); Bytes((v is Guid g ? g : Guid.Parse(v.ToString())).ToByteArray()); return;
                case 0x28: Byte(3); Day3((ToDateTime(v).Date - DateTime.MinValue).Days); return;
                case 0x29: { var ts = v is TimeSpan s ? s : ToDateTime(v).TimeOfDay; Time(ts.Ticks, t.Scale, true); return; }
                case 0x2A:
                    {
                        var d = ToDateTime(v);
                        int tl = TimeLen(t.Scale); Byte(tl + 3); Time(d.TimeOfDay.Ticks, t.Scale, false); Day3((d.Date - DateTime.MinValue).Days); return;
                    }
                case 0x2B:
                    {
                        var o = v is DateTimeOffset dto ? dto : new DateTimeOffset(ToDateTime(v), TimeSpan.Zero);
                        var u = o.UtcDateTime; int tl = TimeLen(t.Scale);
                        Byte(tl + 5); Time(u.TimeOfDay.Ticks, t.Scale, false); Day3((u.Date - DateTime.MinValue).Days); UShort((int)o.Offset.TotalMinutes); return;
                    }
                default: throw new NotSupportedException("TDS type 0x" + t.Type.ToString("X2"));
            }
        }

        static int TimeLen(int scale) => scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
        void Time(long ticks, int scale, bool withLen)
        {
            for (int i = scale; i < 7; i++) ticks /= 10;
            int len = TimeLen(scale);
            if (withLen) Byte(len);
            for (int i = 0; i < len; i++) Byte((int)(ticks >> (8 * i)));
        }
        void Day3(int days) { Byte(days); Byte(days >> 8); Byte(days >> 16); }

        static DateTime ToDateTime(object v) => v switch
        {
            DateTime d => d,
            DateTimeOffset o => o.DateTime,
            DateOnly d => d.ToDateTime(TimeOnly.MinValue),
            _ => DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture)
        };

        public static string Text(object v) => v switch
        {
            string s => s,
            bool b => b ? "1" : "0",
            DateTime d => d.ToString(d.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
            IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
            _ => v.ToString()
        };
    }
}
