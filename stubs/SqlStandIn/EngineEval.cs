// SQL Server stand-in (test and example use only): the T-SQL engine's expressions. Each scalar
// expression compiles to a closure over a Frame plus its static T-SQL type; predicates compile to
// closures giving true, false or null (unknown) for three-valued logic.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using BT = Microsoft.SqlServer.TransactSql.ScriptDom.BinaryExpressionType;

namespace SqlStandIn
{
    delegate object? Fn(Frame f);
    readonly record struct E(Fn F, T T);

    sealed partial class Batch
    {
        static readonly CultureInfo IC = CultureInfo.InvariantCulture;
        static E Const(object? v, T t) => new(_ => v, t);

        /// <summary>The value of a constant expression (identity seed and step).</summary>
        public static object? Const(ScalarExpression e) => e switch
        {
            IntegerLiteral i => long.Parse(i.Value, IC),
            NumericLiteral n => decimal.Parse(n.Value, IC),
            ParenthesisExpression p => Const(p.Expression),
            UnaryExpression { UnaryExpressionType: UnaryExpressionType.Negative } u => -V.ToDec(Const(u.Expression)!),
            _ => throw V.Err(40000, "A constant is required here.")
        };

        E Cx(ScalarExpression e, Scope sc)
        {
            switch (e)
            {
                case IntegerLiteral il:
                    if (int.TryParse(il.Value, NumberStyles.None, IC, out var i)) return Const(i, new T(K.Int, i.ToString(IC).Length));
                    if (long.TryParse(il.Value, NumberStyles.None, IC, out var l)) return Const(l, T.BigInt);
                    return Const(decimal.Parse(il.Value, IC), T.Dec(il.Value.Length, 0));
                case NumericLiteral nl:
                    {
                        var d = decimal.Parse(nl.Value, NumberStyles.Float, IC);
                        return Const(d, T.Dec(nl.Value.Count(char.IsDigit), d.Scale));
                    }
                case RealLiteral rl: return Const(double.Parse(rl.Value, NumberStyles.Float, IC), T.Float);
                case MoneyLiteral ml: return Const(V.Scale(decimal.Parse(ml.Value.TrimStart('$'), NumberStyles.Float, IC), 4), T.Dec(19, 4));
                case StringLiteral sl: return Const(sl.Value, T.Str);
                case NullLiteral: return Const(null, T.Null);
                case VariableReference vr: { var v = GetVar(vr.Name); return new E(_ => v.Value, v.T); }
                case GlobalVariableExpression g:
                    switch (g.Name.ToUpperInvariant())
                    {
                        case "@@IDENTITY": return new E(_ => ses.LastIdentity, T.Dec(38, 0));
                        case "@@ROWCOUNT": return new E(_ => rowCount, T.Int);
                        // Gives only 0 or 1 because Begin does not nest; SQL Server gives the
                        // nesting depth.
                        case "@@TRANCOUNT": return new E(_ => ses.InTransaction ? 1 : 0, T.Int);
                        case "@@ERROR": return Const(0, T.Int);
                    }
                    break;
                case ColumnReferenceExpression cr: return Column(cr, sc, out _);
                case ParenthesisExpression p: return Cx(p.Expression, sc);
                case UnaryExpression u:
                    {
                        var a = Cx(u.Expression, sc);
                        if (u.UnaryExpressionType == UnaryExpressionType.Positive) return a;
                        if (a.T.K is K.Str or K.Date)
                            throw V.Err(8117, $"Operand data type {a.T.Name} is invalid for minus operator.");
                        var fa = a.F;
                        return new E(f => fa(f) switch
                        {
                            null => null, int x => -x, long x => -x, decimal x => -x, double x => -x, var x => -(V.ToBit(x) ? 1 : 0)
                        }, a.T.K == K.Bit ? T.Int : a.T);
                    }
                case BinaryExpression b:
                    {
                        var a = Cx(b.FirstExpression, sc); var c = Cx(b.SecondExpression, sc);
                        var rt = ArithType(b.BinaryExpressionType, a.T, c.T);
                        Fn fa = a.F, fc = c.F; var op = b.BinaryExpressionType;
                        return new E(f =>
                        {
                            var x = fa(f); if (x == null) return null;
                            var y = fc(f); return y == null ? null : Op(op, x, y, rt);
                        }, rt);
                    }
                case FunctionCall fc:
                    {
                        // Windowed calls with OVER and method-style calls are refused, while SQL
                        // Server supports ranking functions and windowed aggregates.
                        if (fc.CallTarget != null || fc.OverClause != null) throw V.Err(40000, "The stand-in does not support this function call form.");
                        var name = fc.FunctionName.Value.ToUpperInvariant();
                        return name is "COUNT" or "SUM" or "MAX" or "MIN" or "AVG" ? Agg(name, fc, sc) : Fun(name, fc.Parameters, sc);
                    }
                case LeftFunctionCall lf: return Fun("LEFT", lf.Parameters, sc);
                case RightFunctionCall rf: return Fun("RIGHT", rf.Parameters, sc);
                case CastCall cc: { var t = T.From(cc.DataType, 30); var a = Cx(cc.Parameter, sc).F; return new E(f => V.To(a(f), t), t); }
                case ConvertCall cv:
                    {
                        var t = T.From(cv.DataType, 30); var a = Cx(cv.Parameter, sc).F;
                        int style = cv.Style == null ? -1 : (int)V.ToLong(Cx(cv.Style, sc).F(new Frame(0, null))!, "int");
                        return new E(f => V.To(a(f), t, style), t);
                    }
                case SearchedCaseExpression s:
                    {
                        var whens = s.WhenClauses.Select(w => (c: Cb(w.WhenExpression, sc), v: Cx(w.ThenExpression, sc))).ToList();
                        var els = s.ElseExpression != null ? Cx(s.ElseExpression, sc) : Const(null, T.Null);
                        var rt = whens.Aggregate(els.T, (t, w) => T.Merge(t, w.v.T));
                        return new E(f =>
                        {
                            foreach (var (c, v) in whens) if (c(f) == true) return V.Coerce(v.F(f), rt);
                            return V.Coerce(els.F(f), rt);
                        }, rt);
                    }
                case SimpleCaseExpression s:
                    {
                        var input = Cx(s.InputExpression, sc).F;
                        var whens = s.WhenClauses.Select(w => (c: Cx(w.WhenExpression, sc).F, v: Cx(w.ThenExpression, sc))).ToList();
                        var els = s.ElseExpression != null ? Cx(s.ElseExpression, sc) : Const(null, T.Null);
                        var rt = whens.Aggregate(els.T, (t, w) => T.Merge(t, w.v.T));
                        return new E(f =>
                        {
                            var x = input(f);
                            if (x != null)
                                foreach (var (c, v) in whens) { var w = c(f); if (w != null && V.Compare(x, w) == 0) return V.Coerce(v.F(f), rt); }
                            return V.Coerce(els.F(f), rt);
                        }, rt);
                    }
                case CoalesceExpression co:
                    {
                        var args = co.Expressions.Select(x => Cx(x, sc)).ToList();
                        var rt = args.Aggregate(T.Null, (t, a) => T.Merge(t, a.T));
                        return new E(f => { foreach (var a in args) { var v = a.F(f); if (v != null) return V.Coerce(v, rt); } return null; }, rt);
                    }
                case ScalarSubquery sq:
                    {
                        var cq = CompileQuery(sq.QueryExpression, sc);
                        if (cq.Names.Length != 1) throw V.Err(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.");
                        var run = Cached(cq);
                        return new E(f =>
                        {
                            var rows = run(f, 2);
                            if (rows.Count > 1) throw V.Err(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.");
                            return rows.Count == 0 ? null : rows[0][0];
                        }, cq.Types[0]);
                    }
                case ParameterlessCall { ParameterlessCallType: ParameterlessCallType.CurrentTimestamp }:
                    return new E(_ => Now(), T.Date);
            }
            // Expression forms not handled above, such as NULLIF or IIF, fail with error 40000
            // here, though SQL Server evaluates them.
            throw V.Err(40000, $"The stand-in does not support the expression {e.GetType().Name}.");
        }

        /// <summary>
        /// Truncates the clock to whole milliseconds. SQL Server's datetime from GETDATE and
        /// CURRENT_TIMESTAMP is rounded to steps of .000, .003 or .007 seconds, so values stored by
        /// the two can differ by a few milliseconds.
        /// </summary>
        static DateTime Now() { var n = DateTime.Now; return new DateTime(n.Ticks - n.Ticks % TimeSpan.TicksPerMillisecond); }

        /// <summary>A column reference, resolved in this query level or an enclosing one.</summary>
        E Column(ColumnReferenceExpression cr, Scope sc, out string name)
        {
            if (cr.ColumnType == ColumnType.Wildcard || cr.MultiPartIdentifier == null) throw V.Err(40000, "'*' is not allowed here.");
            var ids = cr.MultiPartIdentifier.Identifiers;
            string col = ids[^1].Value; string? qual = ids.Count >= 2 ? ids[^2].Value : null;
            int depth = 0;
            for (var s = sc; s != null; s = s.Up, depth++)
            {
                int found = -1, fc = -1; bool qualSeen = false;
                for (int i = 0; i < s.Srcs.Count; i++)
                {
                    var src = s.Srcs[i];
                    if (qual != null && !src.Alias.Equals(qual, StringComparison.OrdinalIgnoreCase)) continue;
                    qualSeen = true;
                    int ci = Array.FindIndex(src.Cols, c => c.Equals(col, StringComparison.OrdinalIgnoreCase));
                    if (ci < 0) continue;
                    if (found >= 0) throw V.Err(209, $"Ambiguous column name '{col}'.");
                    found = i; fc = ci;
                }
                if (found < 0)
                {
                    if (qualSeen && qual != null) throw V.Err(207, $"Invalid column name '{col}'.");
                    continue;
                }
                var hit = s.Srcs[found];
                s.MaxItem = Math.Max(s.MaxItem, hit.Item);
                for (var x = sc; x != s; x = x.Up!) x.Correlated = true;
                int d = depth, si = found, cix = fc;
                name = hit.Cols[fc];
                Fn fn = d == 0 ? f => (f.Rows[si]?[cix]) : f => { for (int k = 0; k < d; k++) f = f.Up!; return f.Rows[si]?[cix]; };
                return new E(fn, hit.Types[fc]);
            }
            throw qual != null
                ? V.Err(4104, $"The multi-part identifier \"{string.Join(".", ids.Select(x => x.Value))}\" could not be bound.")
                : V.Err(207, $"Invalid column name '{col}'.");
        }

        /// <summary>A subquery's runner; one that reads no enclosing level runs once per statement.</summary>
        static Func<Frame, int, List<object?[]>> Cached(CQ cq)
        {
            if (cq.Correlated) return (f, lim) => cq.Run(f, lim);
            List<object?[]>? cache = null; int got = 0;
            return (f, lim) =>
            {
                if (cache == null || (got < lim && cache.Count >= got)) { cache = cq.Run(f, lim); got = lim; }
                return cache;
            };
        }

        /// <summary>The static type of an arithmetic result (T-SQL precedence and decimal precision rules).</summary>
        static T ArithType(BT op, T a, T b)
        {
            if (a.K == K.Null) return b.K == K.Null ? T.Int : b;
            if (b.K == K.Null) return a;
            if (a.K == K.Str && b.K == K.Str) return T.Str;
            if (a.K == K.Str) a = b; else if (b.K == K.Str) b = a;
            var k = a.K > b.K ? a.K : b.K;
            if (k == K.Bit) return T.Int;
            if (k != K.Dec) return k == a.K ? new T(k) : new T(b.K);
            T x = a.AsDec, y = b.AsDec;
            switch (op)
            {
                case BT.Add: case BT.Subtract: { int s = Math.Max(x.S, y.S); return T.Dec(Math.Max(x.P - x.S, y.P - y.S) + s + 1, s); }
                case BT.Multiply: return T.Dec(x.P + y.P + 1, x.S + y.S);
                case BT.Divide: { int s = Math.Max(6, x.S + y.P + 1); return T.Dec(x.P - x.S + y.S + s, s); }
                default: { int s = Math.Max(x.S, y.S); return T.Dec(Math.Min(x.P - x.S, y.P - y.S) + s, s); }
            }
        }

        static SqlErrorException DivZero() => V.Err(8134, "Divide by zero error encountered.");

        /// <summary>Arithmetic on two non-null values: strings concatenate, numbers combine at the higher kind.</summary>
        static object Op(BT op, object x, object y, T rt)
        {
            K kx = V.KindOf(x), ky = V.KindOf(y);
            string opName = op.ToString().ToLowerInvariant();
            if (kx == K.Str && ky == K.Str)
                return op == BT.Add ? (string)x + (string)y : throw V.Err(8117, $"Operand data type varchar is invalid for {opName} operator.");
            var k = kx > ky ? kx : ky;
            try
            {
                switch (k)
                {
                    case K.Date:
                        if (kx == K.Date && ky == K.Date && op == BT.Subtract) return V.Base + (V.ToDate(x) - V.ToDate(y));
                        if (op == BT.Add) return kx == K.Date ? V.ToDate(x).AddDays(V.ToDouble(y)) : V.ToDate(y).AddDays(V.ToDouble(x));
                        if (op == BT.Subtract && kx == K.Date) return V.ToDate(x).AddDays(-V.ToDouble(y));
                        throw V.Err(8117, $"Operand data type datetime is invalid for {opName} operator.");
                    case K.Float:
                        {
                            double a = V.ToDouble(x), b = V.ToDouble(y);
                            if (b == 0 && op is BT.Divide or BT.Modulo) throw DivZero();
                            return op switch
                            {
                                BT.Add => a + b, BT.Subtract => a - b, BT.Multiply => a * b, BT.Divide => a / b, BT.Modulo => a % b,
                                _ => throw V.Err(8117, $"Operand data type float is invalid for {opName} operator.")
                            };
                        }
                    case K.Dec:
                        {
                            // Decimal arithmetic uses .NET decimal, which holds about 28 to 29
                            // significant digits. Results that SQL Server keeps within 38 digits
                            // can therefore overflow here into error 8115, or lose their lowest
                            // digits.
                            decimal a = V.ToDec(x), b = V.ToDec(y);
                            if (b == 0 && op is BT.Divide or BT.Modulo) throw DivZero();
                            decimal r = op switch
                            {
                                BT.Add => a + b, BT.Subtract => a - b, BT.Multiply => a * b, BT.Divide => a / b, BT.Modulo => a % b,
                                _ => throw V.Err(8117, $"Operand data type numeric is invalid for {opName} operator.")
                            };
                            return rt.K == K.Dec ? V.Scale(r, rt.S) : r;
                        }
                    default:
                        {
                            string tn = k == K.BigInt ? "bigint" : "int";
                            long a = V.ToLong(x, tn), b = V.ToLong(y, tn);
                            if (b == 0 && op is BT.Divide or BT.Modulo) throw DivZero();
                            long r = op switch
                            {
                                BT.Add => checked(a + b), BT.Subtract => checked(a - b), BT.Multiply => checked(a * b),
                                BT.Divide => a / b, BT.Modulo => a % b,
                                _ => throw V.Err(8117, $"Operand data type {tn} is invalid for {opName} operator.")
                            };
                            if (k == K.BigInt) return r;
                            if (r < int.MinValue || r > int.MaxValue) throw new OverflowException();
                            return (int)r;
                        }
                }
            }
            catch (OverflowException) { throw V.Err(8115, $"Arithmetic overflow error converting expression to data type {rt.Name}."); }
        }

        /// <summary>An aggregate over the rows of the current group (Frame.Group).</summary>
        E Agg(string name, FunctionCall fc, Scope sc)
        {
            if (!sc.AggOk) throw V.Err(147, "An aggregate may not appear in the WHERE clause unless it is in a subquery contained in a HAVING clause or a select list, and the column being aggregated is an outer reference.");
            sc.HasAgg = true;
            bool star = fc.Parameters.Count == 1 && fc.Parameters[0] is ColumnReferenceExpression { ColumnType: ColumnType.Wildcard };
            if (!star && fc.Parameters.Count != 1) throw V.Err(174, $"The {name.ToLowerInvariant()} function requires 1 argument(s).");
            sc.AggOk = false;
            var a = star ? Const(1, T.Int) : Cx(fc.Parameters[0], sc);
            sc.AggOk = true;
            bool distinct = fc.UniqueRowFilter == UniqueRowFilter.Distinct;
            T at = a.T, rt = name switch
            {
                "COUNT" => T.Int,
                "MAX" or "MIN" => at,
                _ => at.K switch
                {
                    K.Int or K.Bit or K.Null => T.Int, K.BigInt => T.BigInt, K.Float => T.Float,
                    K.Dec => T.Dec(38, name == "AVG" ? Math.Max((int)at.S, 6) : at.S),
                    _ => throw V.Err(8117, $"Operand data type {at.Name} is invalid for {name.ToLowerInvariant()} operator.")
                }
            };
            var fa = a.F;
            return new E(f =>
            {
                var g = f.Group ?? throw V.Err(40000, "Aggregate outside a grouped query.");
                var save = f.Rows;
                var seen = distinct ? new HashSet<string>() : null;
                int n = 0; object? acc = null; decimal dsum = 0; double fsum = 0; long lsum = 0;
                foreach (var r in g)
                {
                    f.Rows = r;
                    var v = fa(f);
                    if (v == null || (seen != null && !seen.Add(V.Key(v)))) continue;
                    n++;
                    switch (name)
                    {
                        case "MAX": if (acc == null || V.Compare(v, acc) > 0) acc = v; break;
                        case "MIN": if (acc == null || V.Compare(v, acc) < 0) acc = v; break;
                        case "SUM": case "AVG":
                            if (rt.K == K.Dec) dsum += V.ToDec(v);
                            else if (rt.K == K.Float) fsum += V.ToDouble(v);
                            else lsum = checked(lsum + V.ToLong(v, "bigint"));
                            break;
                    }
                }
                f.Rows = save;
                if (name == "COUNT") return n;
                if (name is "MAX" or "MIN") return acc;
                if (n == 0) return null;
                if (name == "AVG") { dsum /= n; fsum /= n; lsum /= n; }
                return rt.K switch { K.Dec => V.Scale(dsum, rt.S), K.Float => fsum, K.BigInt => lsum, _ => V.Coerce(lsum, T.Int) };
            }, rt);
        }

        /// <summary>Built-in scalar functions.</summary>
        E Fun(string name, IList<ScalarExpression> ps, Scope sc)
        {
            var a = ps.Select(p => Cx(p, sc)).ToArray();
            void N(int min, int max)
            {
                if (a.Length < min || a.Length > max) throw V.Err(174, $"The {name.ToLowerInvariant()} function requires {min} argument(s).");
            }
            E Str(int n, Func<string, object?[], object?> g)
            {
                N(n, n);
                return new E(f =>
                {
                    var v = new object?[a.Length];
                    for (int i = 0; i < v.Length; i++) { v[i] = a[i].F(f); if (v[i] == null) return null; }
                    return g(V.ToStr(v[0]!), v);
                }, name == "LEN" ? T.Int : T.Str);
            }
            int I(object? v) => (int)V.ToLong(v!, "int");
            switch (name)
            {
                case "ISNULL":
                    {
                        N(2, 2);
                        var rt = a[0].T.K == K.Null ? a[1].T : a[0].T;
                        Fn x = a[0].F, y = a[1].F;
                        return new E(f => x(f) ?? V.To(y(f), rt), rt);
                    }
                case "RTRIM": return Str(1, (s, _) => s.TrimEnd(' '));
                case "LTRIM": return Str(1, (s, _) => s.TrimStart(' '));
                case "TRIM": return Str(1, (s, _) => s.Trim(' '));
                case "UPPER": return Str(1, (s, _) => s.ToUpperInvariant());
                case "LOWER": return Str(1, (s, _) => s.ToLowerInvariant());
                case "LEN": return Str(1, (s, _) => s.TrimEnd(' ').Length);
                case "SUBSTRING":
                    return Str(3, (s, v) =>
                    {
                        long st = I(v[1]), len = I(v[2]);
                        if (len < 0) throw V.Err(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.");
                        long b = Math.Max(st, 1), e = Math.Min(st + len, s.Length + 1);
                        return e <= b ? "" : s.Substring((int)b - 1, (int)(e - b));
                    });
                case "LEFT":
                case "RIGHT":
                    return Str(2, (s, v) =>
                    {
                        int n = I(v[1]);
                        if (n < 0) throw V.Err(536, $"Invalid length parameter passed to the {name.ToLowerInvariant()} function.");
                        n = Math.Min(n, s.Length);
                        return name == "LEFT" ? s.Substring(0, n) : s.Substring(s.Length - n);
                    });
                case "REPLICATE":
                    return Str(2, (s, v) => { int n = I(v[1]); return n < 0 ? null : new StringBuilder().Insert(0, s, n).ToString(); });
                case "REPLACE":
                    // The search here is always case-insensitive and ordinal, whereas SQL Server's
                    // REPLACE follows the collation of its input, which may be case-sensitive.
                    return Str(3, (s, v) => { var x = V.ToStr(v[1]!); return x == "" ? s : s.Replace(x, V.ToStr(v[2]!), StringComparison.OrdinalIgnoreCase); });
                case "STR":
                    {
                        N(1, 3);
                        return new E(f =>
                        {
                            var x = a[0].F(f); if (x == null) return null;
                            int len = a.Length > 1 ? I(a[1].F(f)) : 10, dec = a.Length > 2 ? Math.Min(16, I(a[2].F(f))) : 0;
                            var s = Math.Round(V.ToDec(x), dec, MidpointRounding.AwayFromZero).ToString("F" + dec, IC);
                            return s.Length > len ? new string('*', len) : s.PadLeft(len);
                        }, T.Str);
                    }
                case "ROUND":
                    {
                        N(2, 3);
                        var rt = a[0].T.K == K.Str ? T.Float : a[0].T;
                        return new E(f =>
                        {
                            var x = a[0].F(f); var nv = a[1].F(f);
                            if (x == null || nv == null) return null;
                            int n = I(nv); bool trunc = a.Length == 3 && a[2].F(f) is { } t && V.ToLong(t, "int") != 0;
                            if (x is double or string) { double d = V.ToDouble(x), m = Math.Pow(10, n); return (trunc ? Math.Truncate(d * m) : Math.Round(d * m, MidpointRounding.AwayFromZero)) / m; }
                            decimal r = RoundDec(V.ToDec(x), n, trunc);
                            return x is decimal dx ? V.Scale(r, rt.K == K.Dec ? rt.S : dx.Scale) : V.Coerce(r, rt);
                        }, rt);
                    }
                case "ABS":
                    N(1, 1);
                    return new E(f => a[0].F(f) switch
                    {
                        null => null, int x => Math.Abs(x), long x => Math.Abs(x), decimal x => Math.Abs(x), var x => Math.Abs(V.ToDouble(x))
                    }, a[0].T.K == K.Str ? T.Float : a[0].T);
                case "GETDATE": N(0, 0); return new E(_ => Now(), T.Date);
                case "YEAR": case "MONTH": case "DAY":
                    N(1, 1);
                    return new E(f =>
                    {
                        var v = a[0].F(f); if (v == null) return null;
                        var d = V.ToDate(v);
                        return name == "YEAR" ? d.Year : name == "MONTH" ? d.Month : d.Day;
                    }, T.Int);
                case "SCOPE_IDENTITY": N(0, 0); return new E(_ => ses.LastIdentity, T.Dec(38, 0));
            }
            // Function names not matched above, for example CHARINDEX or DATEADD, give error 195
            // here, though SQL Server has them built in.
            throw V.Err(195, $"'{name}' is not a recognized built-in function name.");
        }

        static decimal RoundDec(decimal d, int n, bool trunc)
        {
            if (n >= 0)
            {
                if (n > 28) return d;
                var m = V.Pow10(n);
                return trunc ? decimal.Truncate(d * m) / m : Math.Round(d, n, MidpointRounding.AwayFromZero);
            }
            var p = V.Pow10(-n);
            return (trunc ? decimal.Truncate(d / p) : Math.Round(d / p, 0, MidpointRounding.AwayFromZero)) * p;
        }

        /// <summary>A predicate: true, false, or null for unknown.</summary>
        Func<Frame, bool?> Cb(BooleanExpression e, Scope sc)
        {
            switch (e)
            {
                case BooleanComparisonExpression c:
                    {
                        Fn fa = Cx(c.FirstExpression, sc).F, fb = Cx(c.SecondExpression, sc).F;
                        var t = c.ComparisonType;
                        return f =>
                        {
                            var x = fa(f); if (x == null) return null;
                            var y = fb(f); if (y == null) return null;
                            int r = V.Compare(x, y);
                            return t switch
                            {
                                BooleanComparisonType.Equals => r == 0,
                                BooleanComparisonType.GreaterThan => r > 0,
                                BooleanComparisonType.LessThan => r < 0,
                                BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => r >= 0,
                                BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => r <= 0,
                                _ => r != 0
                            };
                        };
                    }
                case BooleanBinaryExpression b:
                    {
                        var x = Cb(b.FirstExpression, sc); var y = Cb(b.SecondExpression, sc);
                        if (b.BinaryExpressionType == BooleanBinaryExpressionType.And)
                            return f => { var p = x(f); if (p == false) return false; var q = y(f); return q == false ? false : p == true && q == true ? true : null; };
                        return f => { var p = x(f); if (p == true) return true; var q = y(f); return q == true ? true : p == false && q == false ? false : null; };
                    }
                case BooleanNotExpression n: { var x = Cb(n.Expression, sc); return f => !x(f); }
                case BooleanParenthesisExpression p: return Cb(p.Expression, sc);
                case BooleanIsNullExpression i: { var a = Cx(i.Expression, sc).F; bool not = i.IsNot; return f => (a(f) == null) != not; }
                case InPredicate ip:
                    {
                        var a = Cx(ip.Expression, sc).F; bool not = ip.NotDefined;
                        Func<Frame, IEnumerable<object?>> vals;
                        if (ip.Subquery != null)
                        {
                            var cq = CompileQuery(ip.Subquery.QueryExpression, sc);
                            if (cq.Names.Length != 1) throw V.Err(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.");
                            var run = Cached(cq);
                            vals = f => run(f, int.MaxValue).Select(r => r[0]);
                        }
                        else
                        {
                            var list = ip.Values.Select(v => Cx(v, sc).F).ToArray();
                            vals = f => list.Select(g => g(f));
                        }
                        return f =>
                        {
                            var x = a(f); bool? r = false;
                            foreach (var v in vals(f))
                            {
                                if (v == null || x == null) { r = null; continue; }
                                if (V.Compare(x, v) == 0) { r = true; break; }
                            }
                            return not ? !r : r;
                        };
                    }
                case ExistsPredicate ex:
                    {
                        var run = Cached(CompileQuery(ex.Subquery.QueryExpression, sc));
                        return f => run(f, 1).Count > 0;
                    }
                case BooleanTernaryExpression bt:
                    {
                        Fn fx = Cx(bt.FirstExpression, sc).F, lo = Cx(bt.SecondExpression, sc).F, hi = Cx(bt.ThirdExpression, sc).F;
                        bool not = bt.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween;
                        return f =>
                        {
                            var x = fx(f); var l = lo(f); var h = hi(f);
                            bool? a = x == null || l == null ? null : V.Compare(x, l) >= 0, b = x == null || h == null ? null : V.Compare(x, h) <= 0;
                            bool? r = a == false || b == false ? false : a == true && b == true ? true : null;
                            return not ? !r : r;
                        };
                    }
            }
            // Conditions not handled above, LIKE among them, fail with error 40000 here, while SQL
            // Server evaluates them.
            throw V.Err(40000, $"The stand-in does not support the condition {e.GetType().Name}.");
        }

    }
}
