// SQL Server stand-in for tests and the example: reads a TDS request message, including the typed
// parameter values of an RPC request (TYPE_INFO followed by the value). Not part of the product.
using System;
using System.Numerics;
using System.Text;

namespace SqlStandIn
{
    public sealed class TdsReader
    {
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        readonly byte[] b;
        public int Pos;
        public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
        public bool More => Pos < b.Length;
        public byte Peek => b[Pos];

        public byte U8() => b[Pos++];
        public int U16() { int v = b[Pos] | b[Pos + 1] << 8; Pos += 2; return v; }
        public int I32() { int v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
        public long I64() { long v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var r = new byte[n]; Buffer.BlockCopy(b, Pos, r, 0, n); Pos += n; return r; }
        public string Unicode(int chars) { var s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }
        public string BVarChar() => Unicode(U8());

        /// <summary>Skips ALL_HEADERS (a 4-byte total length that counts itself) when present.</summary>
        public void SkipAllHeaders()
        {
            if (b.Length - Pos < 4) return;
            int total = BitConverter.ToInt32(b, Pos);
            if (total >= 4 && total <= b.Length - Pos) Pos += total;
        }

        /// <summary>Reads one parameter's TYPE_INFO and value: int, long, decimal, string, DateTime,
        /// double, bool or null.</summary>
        public object? TypedValue()
        {
            byte t = U8();
            switch (t)
            {
                case 0x1F: return null;                                            // NULLTYPE
                case 0x30: return (int)U8();                                       // TINYINT
                case 0x32: return U8() != 0;                                       // BIT
                case 0x34: return (int)(short)U16();                               // SMALLINT
                case 0x38: return I32();                                           // INT
                case 0x7F: return I64();                                           // BIGINT
                case 0x3B: return (double)BitConverter.Int32BitsToSingle(I32());   // REAL
                case 0x3E: return BitConverter.Int64BitsToDouble(I64());           // FLOAT
                case 0x3C: return Money(8);                                        // MONEY
                case 0x7A: return Money(4);                                        // SMALLMONEY
                case 0x3D: return DateTime(8);                                     // DATETIME
                case 0x3A: return DateTime(4);                                     // SMALLDATETIME
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: // INTN BITN FLTN MONEYN DATETIMN GUID
                    {
                        U8(); int len = U8();
                        if (len == 0) return null;
                        switch (t)
                        {
                            case 0x26: return len == 1 ? (int)U8() : len == 2 ? (int)(short)U16() : len == 4 ? (object)I32() : I64();
                            case 0x68: return U8() != 0;
                            case 0x6D: return len == 4 ? BitConverter.Int32BitsToSingle(I32()) : BitConverter.Int64BitsToDouble(I64());
                            case 0x6E: return Money(len);
                            case 0x6F: return DateTime(len);
                            default: return new Guid(Bytes(16)).ToString();
                        }
                    }
                case 0x6A: case 0x6C: case 0x37: case 0x3F:                        // DECIMALN NUMERICN DECIMAL NUMERIC
                    {
                        U8(); U8(); int scale = U8(); int len = U8();
                        if (len == 0) return null;
                        bool pos = U8() != 0;
                        var mag = new BigInteger(Bytes(len - 1), isUnsigned: true);
                        var d = (decimal)mag;
                        for (int i = 0; i < scale; i++) d /= 10;
                        return pos ? d : -d;
                    }
                case 0x28: { int len = U8(); return len == 0 ? null : (object)DateOnly(); }             // DATE
                case 0x29: case 0x2A: case 0x2B:                                    // TIME DATETIME2 DATETIMEOFFSET
                    {
                        int scale = U8(), len = U8();
                        if (len == 0) return null;
                        int tlen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        long units = 0;
                        for (int i = 0; i < tlen; i++) units |= (long)U8() << (8 * i);
                        long ticks = units * (long)Math.Pow(10, 7 - scale);
                        // TIME comes back as a DateTime on the first day of year 1 rather than a
                        // time of day; for DATETIMEOFFSET the offset minutes are added to the
                        // stored UTC time and then dropped, so only the local DateTime is
                        // returned, where SQL Server keeps the value and its offset together.
                        if (t == 0x29) return new DateTime(ticks);
                        var dt = DateOnly().AddTicks(ticks);
                        if (t == 0x2B) dt = dt.AddMinutes((short)U16());
                        return dt;
                    }
                case 0xA7: case 0xAF: case 0xE7: case 0xEF:                        // VARCHAR CHAR NVARCHAR NCHAR
                case 0xA5: case 0xAD:                                               // VARBINARY BINARY
                    {
                        int max = U16(); bool uni = t == 0xE7 || t == 0xEF, bin = t == 0xA5 || t == 0xAD;
                        // The collation is skipped unread, here and for TEXT below, so every
                        // non-Unicode character value is decoded as code page 1252 whatever
                        // collation the client sent, where SQL Server uses the collation's code
                        // page.
                        if (!bin) Pos += 5; // collation
                        byte[]? data;
                        if (max == 0xFFFF) data = Plp();
                        else { int len = U16(); data = len == 0xFFFF ? null : Bytes(len); }
                        return Decode(data, uni, bin);
                    }
                case 0x23: case 0x63: case 0x22:                                    // TEXT NTEXT IMAGE
                    {
                        I32(); if (t != 0x22) Pos += 5;
                        int len = I32();
                        return Decode(len < 0 ? null : Bytes(len), t == 0x63, t == 0x22);
                    }
                // Parameter types not listed, such as xml or sql_variant, end up here, where SQL
                // Server accepts them.
                default: throw new NotSupportedException($"Parameter data type 0x{t:X2} is not supported.");
            }
        }

        static object? Decode(byte[]? data, bool unicode, bool binary)
        {
            if (data == null) return null;
            if (binary) return Convert.ToHexString(data);
            return unicode ? Encoding.Unicode.GetString(data) : Encoding.GetEncoding(1252).GetString(data);
        }

        byte[]? Plp()
        {
            long total = I64();
            if (total == -1) return null;
            var ms = new System.IO.MemoryStream();
            for (int n; (n = I32()) != 0;) ms.Write(Bytes(n), 0, n);
            return ms.ToArray();
        }

        decimal Money(int len) => (len == 4 ? I32() : ((long)I32() << 32) | (uint)I32()) / 10000m;

        DateTime DateTime(int len)
        {
            if (len == 4) { int days = U16(), mins = U16(); return Base1900.AddDays(days).AddMinutes(mins); }
            int d = I32(); long t = (uint)I32();
            return Base1900.AddDays(d).AddMilliseconds((t * 20 + 3) / 6); // 1/300 s, to the nearest ms
        }

        DateTime DateOnly() { int days = U8() | U8() << 8 | U8() << 16; return new DateTime(1, 1, 1).AddDays(days); }
    }
}
