// SQL Server stand-in (test and example use only): the T-SQL engine's value types, conversions
// and comparisons. Values are int, long, decimal, string, DateTime, double, bool or null.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlStandIn
{
    /// <summary>Kinds of values, in T-SQL's type precedence order (a higher kind wins).</summary>
    enum K { Null, Str, Bit, Int, BigInt, Dec, Float, Date }

    /// <summary>A static T-SQL type: kind, precision/scale, and for strings a length (-1: unlimited).</summary>
    sealed class T
    {
        public K K; public byte P, S; public int Len = -1; public bool Fixed, Small, DateOnly;
        public T(K k, int p = 0, int s = 0) { K = k; P = (byte)p; S = (byte)s; }
        public static readonly T Null = new(K.Null), Str = new(K.Str), Bit = new(K.Bit), Int = new(K.Int),
            BigInt = new(K.BigInt), Float = new(K.Float), Date = new(K.Date);
        public static T Dec(int p, int s)
        {
            if (p > 38) { s = Math.Min(s, Math.Max(6, 38 - (p - s))); p = 38; }
            return new T(K.Dec, Math.Max(p, Math.Max(s, 1)), s);
        }
        /// <summary>As a decimal operand: int is decimal(10,0), an integer literal has its own digit count.</summary>
        public T AsDec => K switch { K.Dec => this, K.BigInt => Dec(19, 0), K.Bit => Dec(1, 0), _ => Dec(P > 0 ? P : 10, 0) };
        public string Name => K switch
        {
            K.Str => "varchar", K.Bit => "bit", K.Int => "int", K.BigInt => "bigint", K.Dec => "numeric",
            K.Float => "float", K.Date => "datetime", _ => "null"
        };

        /// <summary>The type two values combine to (UNION, CASE, COALESCE).</summary>
        public static T Merge(T a, T b)
        {
            if (a.K == K.Null) return b;
            if (b.K == K.Null || (a.K == b.K && a.K != K.Dec)) return a;
            var k = a.K > b.K ? a.K : b.K;
            if (k != K.Dec) return k == a.K ? a : b;
            T x = a.AsDec, y = b.AsDec; int s = Math.Max(x.S, y.S);
            return Dec(Math.Max(x.P - x.S, y.P - y.S) + s, s);
        }

        public ResultColumn Column(string name)
        {
            var c = new ResultColumn { Name = name };
            c.Type = K switch
            {
                K.Str => SqlType.NVarChar, K.Bit => SqlType.Bit, K.BigInt => SqlType.BigInt, K.Dec => SqlType.Decimal,
                K.Float => SqlType.Float, K.Date => SqlType.DateTime, _ => SqlType.Int
            };
            if (K == K.Dec) { c.Precision = P; c.Scale = S; }
            return c;
        }

        /// <summary>The type a data type reference names; strLen is the default length of (N)(VAR)CHAR.</summary>
        public static T From(DataTypeReference dt, int strLen = 1)
        {
            // A type reference that is not a built-in SQL type, such as a user-defined type name,
            // becomes an unlimited string in this stub. SQL Server would resolve it or raise error
            // 2715.
            if (dt is not SqlDataTypeReference r) return new T(K.Str);
            int Arg(int i, int d) => r.Parameters.Count <= i ? d : r.Parameters[i] is MaxLiteral ? -1 : int.Parse(r.Parameters[i].Value);
            switch (r.SqlDataTypeOption)
            {
                // Unlike SQL Server, smallint and tinyint are plain int here. Values outside their
                // ranges (tinyint 0 to 255, smallint -32768 to 32767) are kept with no overflow
                // error.
                case SqlDataTypeOption.Int: case SqlDataTypeOption.SmallInt: case SqlDataTypeOption.TinyInt: return Int;
                case SqlDataTypeOption.BigInt: return BigInt;
                case SqlDataTypeOption.Bit: return Bit;
                case SqlDataTypeOption.Decimal: case SqlDataTypeOption.Numeric: return Dec(Arg(0, 18), Arg(1, 0));
                case SqlDataTypeOption.Money: return Dec(19, 4);
                case SqlDataTypeOption.SmallMoney: return Dec(10, 4);
                // real becomes double-precision float here, while in SQL Server it is single
                // precision (float(24)).
                case SqlDataTypeOption.Float: case SqlDataTypeOption.Real: return Float;
                // datetime2 is treated as datetime here. Parsed strings are held to datetime's
                // year range starting at 1753, not datetime2's wider range and 100 ns precision.
                case SqlDataTypeOption.DateTime: case SqlDataTypeOption.DateTime2: return Date;
                case SqlDataTypeOption.SmallDateTime: return new T(K.Date) { Small = true };
                case SqlDataTypeOption.Date: return new T(K.Date) { DateOnly = true };
                case SqlDataTypeOption.Char: case SqlDataTypeOption.NChar: return new T(K.Str) { Len = Arg(0, 1), Fixed = true };
                case SqlDataTypeOption.VarChar: case SqlDataTypeOption.NVarChar: return new T(K.Str) { Len = Arg(0, strLen) };
                case SqlDataTypeOption.Text: case SqlDataTypeOption.NText: return Str;
            }
            throw V.Err(2715, $"Column, parameter, or variable: Cannot find data type {r.SqlDataTypeOption}.");
        }
    }

    /// <summary>Conversions and comparisons with T-SQL's rules (Spanish-language server: dates read dd/mm/yyyy).</summary>
    static class V
    {
        static readonly CultureInfo IC = CultureInfo.InvariantCulture;
        static readonly string[] Es = { "ene", "feb", "mar", "abr", "may", "jun", "jul", "ago", "sep", "oct", "nov", "dic" };
        static readonly string[] En = { "jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec" };
        public static readonly DateTime Base = new(1900, 1, 1);

        public static SqlErrorException Err(int n, string m) => new(n, m);

        public static K KindOf(object v) => v switch
        {
            string => K.Str, int => K.Int, long => K.BigInt, decimal => K.Dec, double => K.Float,
            DateTime => K.Date, bool => K.Bit, _ => K.Str
        };

        /// <summary>Converts to type t: strings are cut to t's length and CHAR padded; decimals get t's scale.</summary>
        public static object? To(object? v, T t, int style = -1)
        {
            if (v == null) return null;
            if (t.K != K.Str) return Coerce(v, t, style);
            string s = ToStr(v, style);
            if (t.Len > 0) { if (s.Length > t.Len) s = s.Substring(0, t.Len); if (t.Fixed) s = s.PadRight(t.Len); }
            return s;
        }

        /// <summary>Converts to t's kind (and a decimal to t's scale), leaving string lengths alone.</summary>
        public static object? Coerce(object? v, T t, int style = -1)
        {
            if (v == null) return null;
            switch (t.K)
            {
                case K.Str: return v as string ?? ToStr(v, style);
                case K.Bit: return ToBit(v);
                case K.Int:
                    long l = ToLong(v, "int");
                    if (l < int.MinValue || l > int.MaxValue) throw Err(8115, "Arithmetic overflow error converting expression to data type int.");
                    return (int)l;
                case K.BigInt: return ToLong(v, "bigint");
                case K.Dec: return Fit(ToDec(v), t);
                case K.Float: return ToDouble(v);
                case K.Date:
                    var d = ToDate(v, style);
                    // SQL Server rejects smalldatetime values outside its range, which is narrower
                    // than datetime's (years 1900 to 2079). This stub does not check that range.
                    if (t.DateOnly) d = d.Date;
                    else if (t.Small) d = new DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0).AddMinutes(d.Second >= 30 ? 1 : 0);
                    return d;
            }
            return v;
        }

        /// <summary>Rounds to t's scale and checks t's precision.</summary>
        public static decimal Fit(decimal d, T t)
        {
            d = Scale(d, t.S);
            if (t.P - t.S <= 28 && Math.Abs(d) >= Pow10(t.P - t.S))
                throw Err(8115, "Arithmetic overflow error converting numeric to data type numeric.");
            return d;
        }

        public static decimal Pow10(int n) { decimal r = 1; for (int i = 0; i < n; i++) r *= 10; return r; }

        /// <summary>Rounds half away from zero to s decimals and pads to exactly s decimals.</summary>
        public static decimal Scale(decimal d, int s)
        {
            // Scale is capped at 28, the most System.Decimal allows. SQL Server numeric allows up
            // to 38, so higher scales are rounded to 28 decimals here.
            s = Math.Min(s, 28);
            d = Math.Round(d, s, MidpointRounding.AwayFromZero);
            return d + new decimal(0, 0, 0, false, (byte)s);
        }

        public static string ToStr(object v, int style = -1) => v switch
        {
            string s => s,
            int or long => Convert.ToString(v, IC)!,
            decimal d => d.ToString(IC),
            double f => FloatStr(f),
            bool b => b ? "1" : "0",
            DateTime d => DateStr(d, style),
            _ => v.ToString() ?? ""
        };

        static string FloatStr(double f)
        {
            double a = Math.Abs(f);
            if (a != 0 && (a >= 1e6 || a < 1e-4))
            {
                var s = f.ToString("0.#####e+000", IC);
                return s;
            }
            return f.ToString("G6", IC);
        }

        public static string DateStr(DateTime d, int style)
        {
            string F(string f) => d.ToString(f, IC);
            // Styles other than those listed fall back to the default layout here. SQL Server has
            // further styles, such as 104 (dd.mm.yyyy) and 126 (ISO 8601).
            switch (style)
            {
                case 101: return F("MM/dd/yyyy");
                case 103: return F("dd/MM/yyyy");
                case 112: return F("yyyyMMdd");
                case 108: return F("HH:mm:ss");
                case 120: return F("yyyy-MM-dd HH:mm:ss");
                case 121: return F("yyyy-MM-dd HH:mm:ss.fff");
                case 23: return F("yyyy-MM-dd");
            }
            string mon = char.ToUpperInvariant(Es[d.Month - 1][0]) + Es[d.Month - 1].Substring(1);
            int h = d.Hour % 12 == 0 ? 12 : d.Hour % 12;
            return $"{mon} {d.Day,2} {d.Year} {h,2}:{d.Minute:00}{(d.Hour < 12 ? "AM" : "PM")}";
        }

        static readonly Regex Dmy = new(@"^(\d{1,2})[/.-](\d{1,2})[/.-](\d{4}|\d{2})(?:\s+(.*))?$"),
            Ymd = new(@"^(\d{4})[/.-](\d{1,2})[/.-](\d{1,2})(?:[T\s]+(.*))?$"),
            Compact = new(@"^(\d{4})(\d\d)(\d\d)(?:\s+(.*))?$"),
            Named = new(@"^([A-Za-z]+)\.?\s+(\d{1,2}),?\s+(\d{4})(?:\s+(.*))?$"),
            Time = new(@"^(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d{1,3}))?)?\s*([AaPp][Mm])?$"),
            Num = new(@"^[+-]?(\d+\.?\d*|\.\d+)$"), IntRx = new(@"^[+-]?\d+$");

        public static DateTime ToDate(object v, int style = -1)
        {
            switch (v)
            {
                case DateTime d: return d;
                case string s: return ParseDate(s.Trim(), style);
                case int or long or decimal or double: return Base.AddDays(ToDouble(v));
            }
            throw Err(529, $"Explicit conversion from data type {KindOf(v)} to datetime is not allowed.");
        }

        static DateTime ParseDate(string s, int style)
        {
            if (s == "") return Base;
            int y, m, d; string? time = null; Match x;
            if ((x = Dmy.Match(s)).Success)
            {
                int a = int.Parse(x.Groups[1].Value), b = int.Parse(x.Groups[2].Value);
                bool mdy = style is 1 or 101 or 10 or 110;
                (d, m) = mdy ? (b, a) : (a, b);
                y = int.Parse(x.Groups[3].Value); if (x.Groups[3].Length == 2) y += y < 50 ? 2000 : 1900;
                time = x.Groups[4].Value;
            }
            else if ((x = Ymd.Match(s)).Success || (x = Compact.Match(s)).Success)
            { y = int.Parse(x.Groups[1].Value); m = int.Parse(x.Groups[2].Value); d = int.Parse(x.Groups[3].Value); time = x.Groups[4].Value; }
            else if ((x = Named.Match(s)).Success)
            {
                string name = x.Groups[1].Value.ToLowerInvariant();
                name = name.Substring(0, Math.Min(3, name.Length));
                m = Array.IndexOf(Es, name) + 1; if (m == 0) m = Array.IndexOf(En, name) + 1;
                if (m == 0) throw BadDate();
                d = int.Parse(x.Groups[2].Value); y = int.Parse(x.Groups[3].Value); time = x.Groups[4].Value;
            }
            else if ((x = Time.Match(s)).Success) { y = 1900; m = 1; d = 1; time = s; }
            else throw BadDate();
            int hh = 0, mi = 0, ss = 0, ms = 0;
            if (!string.IsNullOrEmpty(time))
            {
                var t = Time.Match(time.Trim());
                if (!t.Success) throw BadDate();
                hh = int.Parse(t.Groups[1].Value); mi = int.Parse(t.Groups[2].Value);
                if (t.Groups[3].Success) ss = int.Parse(t.Groups[3].Value);
                if (t.Groups[4].Success) ms = int.Parse(t.Groups[4].Value.PadRight(3, '0'));
                if (t.Groups[5].Success) { bool pm = char.ToUpperInvariant(t.Groups[5].Value[0]) == 'P'; if (hh == 12) hh = 0; if (pm) hh += 12; }
            }
            if (y < 1753 || y > 9999 || m < 1 || m > 12 || d < 1 || d > DateTime.DaysInMonth(y, m) || hh > 23 || mi > 59 || ss > 59)
                throw Err(242, "The conversion of a varchar data type to a datetime data type resulted in an out-of-range value.");
            // Milliseconds are kept exactly here. SQL Server's datetime rounds them to increments
            // of .000, .003 or .007 seconds.
            return new DateTime(y, m, d, hh, mi, ss, ms);
        }

        static SqlErrorException BadDate() => Err(241, "Conversion failed when converting date and/or time from character string.");

        public static long ToLong(object v, string target)
        {
            try
            {
                switch (v)
                {
                    case int i: return i;
                    case long l: return l;
                    case decimal d: return (long)decimal.Truncate(d);
                    case double f: return checked((long)Math.Truncate(f));
                    case bool b: return b ? 1 : 0;
                    case DateTime t: return (long)(t - Base).TotalDays;
                    case string s:
                        var u = s.Trim();
                        if (u == "") return 0;
                        if (IntRx.IsMatch(u) && long.TryParse(u, NumberStyles.AllowLeadingSign, IC, out var r)) return r;
                        throw Err(245, $"Conversion failed when converting the varchar value '{s}' to data type {target}.");
                }
            }
            catch (OverflowException) { }
            throw Err(8115, $"Arithmetic overflow error converting expression to data type {target}.");
        }

        public static decimal ToDec(object v)
        {
            try
            {
                switch (v)
                {
                    case decimal d: return d;
                    case int i: return i;
                    case long l: return l;
                    case double f: return (decimal)f;
                    case bool b: return b ? 1 : 0;
                    case string s:
                        var u = s.Trim();
                        if (Num.IsMatch(u)) return decimal.Parse(u, NumberStyles.Number, IC);
                        throw Err(8114, "Error converting data type varchar to numeric.");
                }
            }
            catch (OverflowException) { }
            throw Err(8115, "Arithmetic overflow error converting expression to data type numeric.");
        }

        public static double ToDouble(object v)
        {
            switch (v)
            {
                case double f: return f;
                case int or long or decimal: return Convert.ToDouble(v, IC);
                case bool b: return b ? 1 : 0;
                case DateTime t: return (t - Base).TotalDays;
                case string s:
                    var u = s.Trim();
                    if (u == "") return 0;
                    if (double.TryParse(u, NumberStyles.Float, IC, out var r)) return r;
                    throw Err(8114, "Error converting data type varchar to float.");
            }
            throw Err(8114, "Error converting data type to float.");
        }

        public static bool ToBit(object v)
        {
            if (v is string s)
            {
                var u = s.Trim();
                if (u.Equals("true", StringComparison.OrdinalIgnoreCase)) return true;
                if (u.Equals("false", StringComparison.OrdinalIgnoreCase)) return false;
                return ToLong(v, "bit") != 0;
            }
            return v is bool b ? b : ToDouble(v) != 0;
        }

        /// <summary>Compares two non-null values, converting the lower-precedence one as T-SQL does.</summary>
        public static int Compare(object a, object b)
        {
            K ka = KindOf(a), kb = KindOf(b);
            // Strings are ordered by ordinal case-insensitive comparison, not by the collation's
            // linguistic order as in SQL Server. Accented letters and punctuation may therefore
            // sort differently.
            if (ka == K.Str && kb == K.Str) return CmpStr((string)a, (string)b);
            switch (ka > kb ? ka : kb)
            {
                case K.Date: return ToDate(a).CompareTo(ToDate(b));
                case K.Float: return ToDouble(a).CompareTo(ToDouble(b));
                case K.Dec: return ToDec(a).CompareTo(ToDec(b));
                default:
                    string t = (ka > kb ? ka : kb) == K.BigInt ? "bigint" : "int";
                    return ToLong(a, t).CompareTo(ToLong(b, t));
            }
        }

        /// <summary>Case-insensitive comparison that ignores trailing spaces (the server's collation).</summary>
        public static int CmpStr(string a, string b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);

        /// <summary>NULLs first, as ORDER BY sorts them.</summary>
        public static int CompareNull(object? a, object? b) => a == null ? (b == null ? 0 : -1) : b == null ? 1 : Compare(a, b);

        /// <summary>A key equal for values that compare equal (GROUP BY, DISTINCT, UNION).</summary>
        public static string Key(object? v) => v switch
        {
            null => "\u0001",
            string s => "s" + s.TrimEnd(' ').ToUpperInvariant(),
            DateTime d => "d" + d.Ticks,
            bool b => b ? "n1" : "n0",
            double f when Math.Abs(f) < 7.9e27 => "n" + Norm((decimal)f),
            double f => "f" + f.ToString("R", IC),
            _ => "n" + Norm(ToDec(v))
        };

        static string Norm(decimal d)
        {
            var s = d.ToString(IC);
            return s.Contains('.') ? s.TrimEnd('0').TrimEnd('.') : s;
        }

        public static string Key(object?[] vs)
        {
            var parts = new string[vs.Length];
            for (int i = 0; i < vs.Length; i++) parts[i] = Key(vs[i]);
            return string.Join("\u0002", parts);
        }
    }
}
