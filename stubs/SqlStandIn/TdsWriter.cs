// SQL Server stand-in for tests and the example: builds TDS response messages (tokens and typed
// values) and sends them split into packets of the negotiated size. Not part of the product.
using System;
using System.Globalization;
using System.IO;
using System.Numerics;
using System.Text;

namespace SqlStandIn
{
    public sealed class TdsWriter
    {
        public const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
        public const byte TokDone = 0xFD, TokDoneProc = 0xFE, TokDoneInProc = 0xFF;
        // SQL_Latin1_General_CP1_CI_AS (LCID 0x409, sort id 52: code page 1252).
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);

        readonly MemoryStream m = new MemoryStream();
        public long Position => m.Position;
        public void Truncate(long pos) => m.SetLength(pos);

        public void U8(int v) => m.WriteByte((byte)v);
        public void U16(int v) { U8(v); U8(v >> 8); }
        public void I32(int v) { U16(v); U16(v >> 16); }
        public void I64(long v) { I32((int)v); I32((int)(v >> 32)); }
        public void Bytes(byte[] b) => m.Write(b, 0, b.Length);
        public void BVarChar(string s) { U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void USVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        // A token with a 2-byte length: Open writes a placeholder, Close fills it in.
        int Open(byte token) { U8(token); int p = (int)m.Position; U16(0); return p; }
        void Close(int p) { int len = (int)m.Position - p - 2; var b = m.GetBuffer(); b[p] = (byte)len; b[p + 1] = (byte)(len >> 8); }

        public void Done(byte token, int status, int curCmd, long count)
        {
            U8(token); U16(status); U16(curCmd); I64(count);
        }

        public void EnvChange(int type, string newValue, string oldValue)
        {
            int p = Open(0xE3); U8(type); BVarChar(newValue); BVarChar(oldValue); Close(p);
        }

        public void EnvChangeBytes(int type, byte[]? newValue, byte[]? oldValue)
        {
            int p = Open(0xE3); U8(type);
            U8(newValue?.Length ?? 0); if (newValue != null) Bytes(newValue);
            U8(oldValue?.Length ?? 0); if (oldValue != null) Bytes(oldValue);
            Close(p);
        }

        public void LoginAck(uint tdsVersion)
        {
            int p = Open(0xAD); U8(1);
            U8((int)(tdsVersion >> 24)); U8((int)(tdsVersion >> 16)); U8((int)(tdsVersion >> 8)); U8((int)tdsVersion);
            // The program name and version bytes are fixed, where SQL Server reports its own
            // build; only the TDS version comes from the caller.
            BVarChar("Microsoft SQL Server"); U8(15); U8(0); U8(0x07); U8(0xD0);
            Close(p);
        }

        public void Error(int number, string message, byte cls = 16)
        {
            int p = Open(0xAA); I32(number); U8(1); U8(cls);
            USVarChar(message.Length > 4000 ? message.Substring(0, 4000) : message);
            BVarChar("SQLSTANDIN"); BVarChar(""); I32(1);
            Close(p);
        }

        public void ReturnStatus(int value) { U8(0x79); I32(value); }

        // One result set: COLMETADATA, ROW tokens (no DONE; the caller adds it).
        public void ResultSet(ResultSet rs)
        {
            int n = rs.Columns.Count;
            var prec = new byte[n]; var scale = new byte[n]; var max = new bool[n];
            for (int c = 0; c < n; c++)
            {
                var col = rs.Columns[c];
                if (col.Type == SqlType.Decimal)
                {
                    // Precision is widened to the digit count of the widest value in the column,
                    // unlike SQL Server, which reports the declared precision: a column declared
                    // with precision 5 and scale 2 that holds 12345.6 unscales to 1234560, seven
                    // digits, so it is sent with precision 7.
                    int s = Math.Min((int)col.Scale, 38), p = col.Precision == 0 ? 18 : col.Precision;
                    foreach (var row in rs.Rows)
                        if (row[c] != null) p = Math.Max(p, Digits(Unscaled(Convert.ToDecimal(row[c], CultureInfo.InvariantCulture), s)));
                    prec[c] = (byte)Math.Min(38, Math.Max(p, s)); scale[c] = (byte)s;
                }
                else if (col.Type == SqlType.NVarChar)
                    foreach (var row in rs.Rows)
                        if (row[c] != null && Text(row[c]!).Length > 4000) { max[c] = true; break; }
            }
            U8(0x81); U16(n);
            for (int c = 0; c < n; c++)
            {
                I32(0); U16(0x0001); // user type, flags: nullable
                switch (rs.Columns[c].Type)
                {
                    case SqlType.Int: U8(0x26); U8(4); break;
                    case SqlType.BigInt: U8(0x26); U8(8); break;
                    case SqlType.Decimal: U8(0x6C); U8(17); U8(prec[c]); U8(scale[c]); break;
                    // The length is 8000 bytes, or MAX when some value in the column exceeds 4000
                    // characters; it is chosen from the data, where SQL Server sends the declared
                    // length.
                    case SqlType.NVarChar: U8(0xE7); U16(max[c] ? 0xFFFF : 8000); Bytes(Collation); break;
                    case SqlType.DateTime: U8(0x6F); U8(8); break;
                    case SqlType.Float: U8(0x6D); U8(8); break;
                    case SqlType.Bit: U8(0x68); U8(1); break;
                }
                BVarChar(rs.Columns[c].Name);
            }
            foreach (var row in rs.Rows)
            {
                U8(0xD1);
                for (int c = 0; c < n; c++) Value(rs.Columns[c].Type, row[c], prec[c], scale[c], max[c]);
            }
        }

        void Value(SqlType t, object? v, byte prec, byte scale, bool max)
        {
            var ic = CultureInfo.InvariantCulture;
            if (v == null || v is DBNull)
            {
                if (t != SqlType.NVarChar) U8(0);
                else if (max) I64(-1);
                else U16(0xFFFF);
                return;
            }
            switch (t)
            {
                case SqlType.Int: U8(4); I32(Convert.ToInt32(v, ic)); break;
                case SqlType.BigInt: U8(8); I64(Convert.ToInt64(v, ic)); break;
                case SqlType.Float: U8(8); I64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v, ic))); break;
                case SqlType.Bit: U8(1); U8(Convert.ToBoolean(v, ic) ? 1 : 0); break;
                case SqlType.DateTime:
                    {
                        var d = Convert.ToDateTime(v, ic);
                        int days = (int)(d.Date - Base1900).TotalDays;
                        long ticks = (long)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond, MidpointRounding.AwayFromZero);
                        if (ticks >= 300L * 86400) { days++; ticks = 0; }
                        U8(8); I32(days); I32((int)ticks);
                        break;
                    }
                case SqlType.Decimal:
                    {
                        var u = Unscaled(Convert.ToDecimal(v, ic), scale);
                        int len = prec <= 9 ? 5 : prec <= 19 ? 9 : prec <= 28 ? 13 : 17;
                        var mag = BigInteger.Abs(u).ToByteArray(isUnsigned: true, isBigEndian: false);
                        U8(len); U8(u.Sign < 0 ? 0 : 1);
                        for (int i = 0; i < len - 1; i++) U8(i < mag.Length ? mag[i] : 0);
                        break;
                    }
                case SqlType.NVarChar:
                    {
                        var b = Encoding.Unicode.GetBytes(Text(v));
                        if (!max) { U16(b.Length); Bytes(b); break; }
                        I64(b.Length); if (b.Length > 0) { I32(b.Length); Bytes(b); } I32(0);
                        break;
                    }
            }
        }

        static string Text(object v) => v as string ?? Convert.ToString(v, CultureInfo.InvariantCulture) ?? "";

        // The value times 10^scale as an integer, rounded half away from zero as SQL Server does.
        static BigInteger Unscaled(decimal d, int scale)
        {
            if (scale <= 28) d = Math.Round(d, scale, MidpointRounding.AwayFromZero);
            int[] bits = decimal.GetBits(d);
            var mant = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
            int e = (bits[3] >> 16) & 0xFF;
            mant *= BigInteger.Pow(10, Math.Max(0, scale - e));
            return bits[3] < 0 ? -mant : mant;
        }

        static int Digits(BigInteger u) => u.IsZero ? 1 : BigInteger.Abs(u).ToString(CultureInfo.InvariantCulture).Length;

        // Sends the message as packets of at most packetSize bytes (8-byte header each); clears the buffer.
        public void Send(Stream s, int packetSize, byte type = 4)
        {
            var buf = m.GetBuffer(); int total = (int)m.Length, off = 0, id = 1, chunk = packetSize - 8;
            var pkt = new byte[packetSize];
            do
            {
                int n = Math.Min(chunk, total - off); bool last = off + n >= total;
                pkt[0] = type; pkt[1] = (byte)(last ? 1 : 0); pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
                pkt[4] = 0; pkt[5] = 0; pkt[6] = (byte)id++; pkt[7] = 0;
                Buffer.BlockCopy(buf, off, pkt, 8, n);
                s.Write(pkt, 0, n + 8);
                off += n;
            } while (off < total);
            s.Flush();
            m.SetLength(0);
        }
    }
}
