// Stand-in for SQL Server's TDS data types: reads request values and writes result and output values.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn
{
    // Little-endian reader over one TDS message.
    sealed class Rd
    {
        public readonly byte[] B; public int Pos;
        public Rd(byte[] b, int pos = 0) { B = b; Pos = pos; }
        public bool More => Pos < B.Length;
        public byte U8() => B[Pos++];
        public ushort U16() { Pos += 2; return BitConverter.ToUInt16(B, Pos - 2); }
        public int I32() { Pos += 4; return BitConverter.ToInt32(B, Pos - 4); }
        public long I64() { Pos += 8; return BitConverter.ToInt64(B, Pos - 8); }
        public byte[] Bytes(int n) { var r = new byte[n]; Array.Copy(B, Pos, r, 0, n); Pos += n; return r; }
        public string Ucs(int chars) => Encoding.Unicode.GetString(Bytes(chars * 2));
        public string BVar() => Ucs(U8());
        public void SkipAllHeaders() => Pos += BitConverter.ToInt32(B, Pos);
    }

    sealed class Wr : BinaryWriter
    {
        public Wr() : base(new MemoryStream(), Encoding.Unicode) { }
        public byte[] ToArray() { Flush(); return ((MemoryStream)BaseStream).ToArray(); }
        public void BVar(string s) { Write((byte)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
        public void UsVar(string s) { Write((ushort)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
    }

    sealed class TdsType
    {
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        public byte Type; public int Len; public byte Prec, Scale;
        public List<(TdsType T, bool Default)> TvpCols;

        public TdsType(byte type, int len = 0, byte prec = 0, byte scale = 0) { Type = type; Len = len; Prec = prec; Scale = scale; }

        static int FixedLen(byte t) => t switch { 0x30 or 0x32 => 1, 0x34 => 2, 0x38 or 0x3A or 0x3B or 0x7A => 4, 0x7F or 0x3C or 0x3D or 0x3E => 8, 0x1F => 0, _ => -1 };
        bool Chars => Type is 0xA7 or 0xAF or 0xE7 or 0xEF or 0x23 or 0x63;
        bool Unicode => Type is 0xE7 or 0xEF or 0x63;
        bool UShortLen => Type is 0xA5 or 0xA7 or 0xAD or 0xAF or 0xE7 or 0xEF;
        bool LongLen => Type is 0x22 or 0x23 or 0x63;

        public static TdsType Read(Rd r)
        {
            var t = new TdsType(r.U8());
            int f = FixedLen(t.Type);
            if (f >= 0) t.Len = f;
            else if (t.Type is 0x24 or 0x26 or 0x68 or 0x6D or 0x6E or 0x6F) t.Len = r.U8();
            else if (t.Type is 0x6A or 0x6C or 0x37 or 0x3F) { t.Len = r.U8(); t.Prec = r.U8(); t.Scale = r.U8(); }
            else if (t.Type is 0x29 or 0x2A or 0x2B) t.Scale = r.U8();
            else if (t.UShortLen) t.Len = r.U16();
            else if (t.LongLen) t.Len = r.I32();
            else if (t.Type == 0xF3)
            {
                r.BVar(); r.BVar(); r.BVar();
                ushort n = r.U16();
                t.TvpCols = new List<(TdsType, bool)>();
                for (int i = 0; n != 0xFFFF && i < n; i++) { r.I32(); ushort fl = r.U16(); t.TvpCols.Add((Read(r), (fl & 0x200) != 0)); r.BVar(); }
                for (byte k; (k = r.U8()) != 0;) { int c = r.U16(); r.Pos += c * (k == 0x10 ? 3 : 2); }
            }
            else if (t.Type != 0x28) throw new NotSupportedException($"TDS type 0x{t.Type:X2}");
            if (t.Chars) r.Bytes(5);
            return t;
        }

        public object ReadValue(Rd r)
        {
            if (Type == 0xF3)
            {
                var ids = new List<string>();
                while (r.U8() == 0x01)
                    for (int i = 0; i < TvpCols.Count; i++)
                    {
                        if (TvpCols[i].Default) continue;
                        var v = TvpCols[i].T.ReadValue(r);
                        if (i == 0 && v != null) ids.Add(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                    }
                return string.Join(",", ids);
            }
            int n;
            if (FixedLen(Type) >= 0) n = Len;
            else if (UShortLen && Len == 0xFFFF) return Decode(ReadPlp(r));
            else if (UShortLen) { n = r.U16(); if (n == 0xFFFF) return null; return Decode(r.Bytes(n)); }
            else if (LongLen) { n = r.I32(); if (n == -1) return null; return Decode(r.Bytes(n)); }
            else n = r.U8();
            if (n == 0 && Type != 0x1F) return null;
            var b = r.Bytes(n);
            switch (Type)
            {
                case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                    return n switch { 1 => (object)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
                case 0x32: case 0x68: return b[0] != 0;
                case 0x3B: case 0x3E: case 0x6D: return n == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
                case 0x7A: case 0x3C: case 0x6E:
                    return (n == 4 ? BitConverter.ToInt32(b) : ((long)BitConverter.ToInt32(b) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m;
                case 0x3A: case 0x3D: case 0x6F:
                    return n == 4 ? Base1900.AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        : Base1900.AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * 10000000m / 300));
                case 0x6A: case 0x6C: case 0x37: case 0x3F:
                    var m = new int[3];
                    for (int i = 1; i < n && i <= 12; i++) m[(i - 1) / 4] |= b[i] << (8 * ((i - 1) % 4));
                    return new decimal(m[0], m[1], m[2], b[0] == 0, Scale);
                case 0x24: return new Guid(b);
                case 0x28: return Date(b, 0);
                case 0x29: return new TimeSpan(Time(b, 0, n));
                case 0x2A: return Date(b, n - 3).AddTicks(Time(b, 0, n - 3));
                case 0x2B: return Date(b, n - 5).AddTicks(Time(b, 0, n - 5)).AddMinutes(BitConverter.ToInt16(b, n - 2));
            }
            return null;
        }

        static DateTime Date(byte[] b, int at) => DateTime.MinValue.AddDays(b[at] | b[at + 1] << 8 | b[at + 2] << 16);
        long Time(byte[] b, int at, int n)
        {
            long v = 0;
            for (int i = n - 1; i >= 0; i--) v = v << 8 | b[at + i];
            for (int i = Scale; i < 7; i++) v *= 10;
            return v;
        }

        static byte[] ReadPlp(Rd r)
        {
            if (r.I64() == -1) return null;
            var ms = new MemoryStream();
            for (int c; (c = r.I32()) != 0;) ms.Write(r.Bytes(c));
            return ms.ToArray();
        }

        object Decode(byte[] b) => b == null ? null : !Chars ? b : Unicode ? Encoding.Unicode.GetString(b) : Ansi.GetString(b);

        // Output form of a request parameter's type: nullable variants and (max) types in place of fixed and text/image types.
        public TdsType ForOutput()
        {
            var t = (TdsType)MemberwiseClone();
            t.Type = Type switch { 0x30 or 0x34 or 0x38 or 0x7F => 0x26, 0x32 => 0x68, 0x3B or 0x3E => 0x6D, 0x7A or 0x3C => 0x6E, 0x3A or 0x3D => 0x6F,
                0x37 => 0x6A, 0x3F => 0x6C, 0x22 => 0xA5, 0x23 => 0xA7, 0x63 => 0xE7, 0x1F => 0xE7, _ => Type };
            if (LongLen || Type == 0x1F) t.Len = 0xFFFF;
            if (t.Type is 0x6A or 0x6C) { t.Len = 17; if (t.Prec == 0) t.Prec = 38; }
            return t;
        }

        public static TdsType For(DbColumn c, IEnumerable<object> values)
        {
            switch (((MySqlDbColumn)c).ProviderType)
            {
                case MySqlDbType.Bool: case MySqlDbType.Bit: return new TdsType(0x68, 1);
                case MySqlDbType.UByte: return new TdsType(0x26, 1);
                case MySqlDbType.Byte: case MySqlDbType.Int16: case MySqlDbType.Year: return new TdsType(0x26, 2);
                case MySqlDbType.UInt16: case MySqlDbType.Int24: case MySqlDbType.UInt24: case MySqlDbType.Int32: return new TdsType(0x26, 4);
                // COUNT/SUM of ints are int in T-SQL (MariaDB widens them to BIGINT, also through CAST and derived tables): values that fit go as int.
                case MySqlDbType.UInt32: case MySqlDbType.Int64: case MySqlDbType.UInt64:
                    return new TdsType(0x26, values.All(v => v == null || v is DBNull || Convert.ToDecimal(v) is >= int.MinValue and <= int.MaxValue) ? 4 : 8);
                case MySqlDbType.Decimal: case MySqlDbType.NewDecimal:
                    return c.NumericPrecision == 19 && c.NumericScale == 4 ? new TdsType(0x6E, 8)
                        : new TdsType(0x6A, 17, (byte)Math.Min(38, c.NumericPrecision ?? 38), (byte)Math.Min(38, c.NumericScale ?? 0));
                case MySqlDbType.Float: return new TdsType(0x6D, 4);
                case MySqlDbType.Double: return new TdsType(0x6D, 8);
                case MySqlDbType.DateTime: case MySqlDbType.Timestamp: case MySqlDbType.Date: case MySqlDbType.Newdate: return new TdsType(0x6F, 8);
                case MySqlDbType.Time: return new TdsType(0x29, 0, 0, 7);
                case MySqlDbType.Guid: return new TdsType(0x24, 16);
                case MySqlDbType.Binary: case MySqlDbType.VarBinary: case MySqlDbType.TinyBlob: case MySqlDbType.Blob: case MySqlDbType.MediumBlob: case MySqlDbType.LongBlob:
                    int bl = values.Select(v => v is byte[] b ? b.Length : 0).DefaultIfEmpty(0).Max();
                    return new TdsType(0xA5, Math.Max(bl, c.ColumnSize ?? 0) > 8000 ? 0xFFFF : 8000);
                default:
                    int sl = values.Select(v => v is string s ? s.Length : 0).DefaultIfEmpty(0).Max();
                    return new TdsType(0xE7, Math.Max(sl, c.ColumnSize ?? 0) > 4000 ? 0xFFFF : 8000);
            }
        }

        public void WriteInfo(Wr w)
        {
            w.Write(Type);
            if (FixedLen(Type) >= 0) return;
            if (Type is 0x6A or 0x6C) { w.Write((byte)Len); w.Write(Prec); w.Write(Scale); }
            else if (Type is 0x29 or 0x2A or 0x2B) w.Write(Scale);
            else if (UShortLen) w.Write((ushort)Len);
            else if (Type != 0x28) w.Write((byte)Len);
            if (Chars) w.Write(Collation);
        }

        public void WriteValue(Wr w, object v)
        {
            if (v is DBNull) v = null;
            var inv = System.Globalization.CultureInfo.InvariantCulture;
            if (UShortLen)
            {
                byte[] b = v == null ? null : !Chars ? (v as byte[] ?? (v is Guid g ? g.ToByteArray() : BitConverter.GetBytes(Convert.ToInt64(v))))
                    : (Unicode ? Encoding.Unicode : Ansi).GetBytes(v is byte[] vb ? Encoding.UTF8.GetString(vb) : Convert.ToString(v, inv));
                if (Len != 0xFFFF) { w.Write((ushort)(b == null ? 0xFFFF : b.Length)); if (b != null) w.Write(b); return; }
                if (b == null) { w.Write(-1L); return; }
                w.Write((long)b.Length);
                if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                w.Write(0);
                return;
            }
            if (v == null) { w.Write((byte)0); return; }
            switch (Type)
            {
                case 0x26:
                    long l = Convert.ToInt64(v);
                    w.Write((byte)Len);
                    if (Len == 1) w.Write((byte)l); else if (Len == 2) w.Write((short)l); else if (Len == 4) w.Write((int)l); else w.Write(l);
                    break;
                case 0x68: w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                case 0x6D: w.Write((byte)Len); if (Len == 4) w.Write(Convert.ToSingle(v)); else w.Write(Convert.ToDouble(v)); break;
                case 0x6E:
                    long m = (long)Math.Round(Convert.ToDecimal(v) * 10000m);
                    w.Write((byte)Len);
                    if (Len == 4) w.Write((int)m); else { w.Write((int)(m >> 32)); w.Write((uint)m); }
                    break;
                case 0x6F:
                    var d = ToDateTime(v);
                    w.Write((byte)Len);
                    if (Len == 4) { w.Write((ushort)(d - Base1900).Days); w.Write((ushort)d.TimeOfDay.TotalMinutes); break; }
                    long t = (long)Math.Round(d.TimeOfDay.Ticks * 300m / 10000000m);
                    int days = (d.Date - Base1900).Days;
                    if (t >= 25920000) { t -= 25920000; days++; }
                    w.Write(days); w.Write((uint)t);
                    break;
                case 0x6A: case 0x6C:
                    var bits = decimal.GetBits(Math.Round(Convert.ToDecimal(v), Scale) + new decimal(0, 0, 0, false, Scale));
                    w.Write((byte)17); w.Write((byte)(bits[3] < 0 ? 0 : 1)); w.Write(bits[0]); w.Write(bits[1]); w.Write(bits[2]); w.Write(0);
                    break;
                case 0x24: w.Write((byte)16); w.Write(v is Guid gg ? gg.ToByteArray() : Guid.Parse(Convert.ToString(v)).ToByteArray()); break;
                case 0x28: WriteDate(w, ToDateTime(v), true); break;
                case 0x29: WriteTime(w, v is TimeSpan ts ? ts.Ticks : ToDateTime(v).TimeOfDay.Ticks, 0); break;
                case 0x2A: var dt = ToDateTime(v); WriteTime(w, dt.TimeOfDay.Ticks, 3); WriteDate(w, dt, false); break;
                case 0x2B: var dto = ToDateTime(v); WriteTime(w, dto.TimeOfDay.Ticks, 5); WriteDate(w, dto, false); w.Write((short)0); break;
                default: throw new NotSupportedException($"TDS type 0x{Type:X2}");
            }
        }

        static DateTime ToDateTime(object v) => v is TimeSpan ts ? Base1900.Add(ts) : Convert.ToDateTime(v, System.Globalization.CultureInfo.InvariantCulture);
        static void WriteDate(Wr w, DateTime d, bool withLen) { if (withLen) w.Write((byte)3); int n = (d.Date - DateTime.MinValue).Days; w.Write((byte)n); w.Write((byte)(n >> 8)); w.Write((byte)(n >> 16)); }
        void WriteTime(Wr w, long ticks, int extra)
        {
            int n = Scale <= 2 ? 3 : Scale <= 4 ? 4 : 5;
            for (int i = Scale; i < 7; i++) ticks /= 10;
            w.Write((byte)(n + extra));
            for (int i = 0; i < n; i++) w.Write((byte)(ticks >> (8 * i)));
        }
    }
}
