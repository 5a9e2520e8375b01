// SQL Server stand-in (test and example use only): the T-SQL engine's queries. A query is compiled
// into closures over a Frame (the current row of each source); joins are nested loops, and each
// WHERE conjunct is tested as soon as the sources it reads are bound.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlStandIn
{
    /// <summary>Run-time state of one query level: the current row of each source, the group being
    /// aggregated, and the frame of the enclosing query (for correlated subqueries).</summary>
    sealed class Frame
    {
        public object?[]?[] Rows; public List<object?[]?[]>? Group; public readonly Frame? Up;
        public Frame(int n, Frame? up) { Rows = new object?[]?[n]; Up = up; }
    }

    /// <summary>A row source of a query level: a table or a derived table, under its alias.</summary>
    sealed class Src { public string Alias = ""; public string[] Cols = Array.Empty<string>(); public T[] Types = Array.Empty<T>(); public Table? Table; public int Item; }

    /// <summary>Compile-time view of one query level. MaxItem records the last FROM item an expression
    /// reads; Correlated is set when something inside reads an enclosing level.</summary>
    sealed class Scope { public List<Src> Srcs = new(); public Scope? Up; public int MaxItem = -1; public bool Correlated, HasAgg, AggOk; }

    /// <summary>Binds the rows of some sources in turn, calling k for each; false from k stops the scan.</summary>
    delegate bool Join(Frame f, Func<bool> k);

    /// <summary>A compiled query: output names and types, and a runner (outer frame, row limit).</summary>
    sealed class CQ
    {
        public string[] Names = Array.Empty<string>(); public T[] Types = Array.Empty<T>(); public bool Correlated;
        public Func<Frame?, int, List<object?[]>> Run = (_, _) => new();
    }

    sealed partial class Batch
    {
        Join CompileFrom(TableReference tr, Scope sc, int item)
        {
            switch (tr)
            {
                case NamedTableReference n:
                    {
                        var t = TableOf(n);
                        int idx = sc.Srcs.Count;
                        sc.Srcs.Add(new Src { Alias = n.Alias?.Value ?? t.Name, Cols = t.Cols.Select(c => c.Name).ToArray(), Types = t.Cols.Select(c => c.T).ToArray(), Table = t, Item = item });
                        return (f, k) =>
                        {
                            var rows = t.Rows;
                            for (int i = 0; i < rows.Count; i++) { f.Rows[idx] = rows[i]; if (!k()) return false; }
                            return true;
                        };
                    }
                case QueryDerivedTable d:
                    {
                        var cq = CompileQuery(d.QueryExpression, sc.Up);
                        int idx = sc.Srcs.Count;
                        sc.Srcs.Add(new Src { Alias = d.Alias?.Value ?? "", Cols = cq.Names, Types = cq.Types, Item = item });
                        return (f, k) =>
                        {
                            foreach (var r in cq.Run(f.Up, int.MaxValue)) { f.Rows[idx] = r; if (!k()) return false; }
                            return true;
                        };
                    }
                case QualifiedJoin j:
                    {
                        int start = sc.Srcs.Count;
                        var l = CompileFrom(j.FirstTableReference, sc, item);
                        int mid = sc.Srcs.Count;
                        var r = CompileFrom(j.SecondTableReference, sc, item);
                        int end = sc.Srcs.Count;
                        var on = Cb(j.SearchCondition, sc);
                        // FULL OUTER JOIN falls to the default arm and throws error 40000 in this
                        // stub, unlike SQL Server, which supports it.
                        return j.QualifiedJoinType switch
                        {
                            QualifiedJoinType.Inner => (f, k) => l(f, () => r(f, () => on(f) != true || k())),
                            QualifiedJoinType.LeftOuter => Outer(l, r, mid, end, on),
                            QualifiedJoinType.RightOuter => Outer(r, l, start, mid, on),
                            _ => throw V.Err(40000, "The stand-in does not support FULL OUTER JOIN.")
                        };
                    }
                case UnqualifiedJoin u:
                    {
                        // CROSS APPLY and OUTER APPLY are rejected with error 40000 in this stub,
                        // unlike SQL Server, which supports both.
                        if (u.UnqualifiedJoinType != UnqualifiedJoinType.CrossJoin) throw V.Err(40000, "The stand-in does not support APPLY.");
                        var l = CompileFrom(u.FirstTableReference, sc, item);
                        var r = CompileFrom(u.SecondTableReference, sc, item);
                        return (f, k) => l(f, () => r(f, k));
                    }
                case JoinParenthesisTableReference p: return CompileFrom(p.Join, sc, item);
            }
            throw V.Err(40000, $"The stand-in does not support the table source {tr.GetType().Name}.");
        }

        /// <summary>Outer join: each row of a with its matches in b, or with b's sources [bs, be) null.</summary>
        static Join Outer(Join a, Join b, int bs, int be, Func<Frame, bool?> on) => (f, k) => a(f, () =>
        {
            bool m = false;
            if (!b(f, () => on(f) != true || (m = true) && k())) return false;
            if (m) return true;
            for (int i = bs; i < be; i++) f.Rows[i] = null;
            return k();
        });

        static IEnumerable<BooleanExpression> Conjuncts(BooleanExpression? e)
        {
            if (e is BooleanParenthesisExpression p) e = p.Expression;
            if (e is BooleanBinaryExpression { BinaryExpressionType: BooleanBinaryExpressionType.And } b)
                return Conjuncts(b.FirstExpression).Concat(Conjuncts(b.SecondExpression));
            return e == null ? Enumerable.Empty<BooleanExpression>() : new[] { e };
        }

        /// <summary>The FROM items as nested loops, with the WHERE conjuncts placed after the last item they read.</summary>
        Join Scanner(Scope sc, List<Join> items, BooleanExpression? where)
        {
            var filters = new List<Func<Frame, bool?>>[items.Count + 1];
            for (int i = 0; i <= items.Count; i++) filters[i] = new();
            foreach (var c in Conjuncts(where))
            {
                sc.MaxItem = -1;
                var fn = Cb(c, sc);
                filters[sc.MaxItem + 1].Add(fn);
            }
            bool Pass(Frame f, int lvl) { foreach (var c in filters[lvl]) if (c(f) != true) return false; return true; }
            bool Step(Frame f, int i, Func<bool> k) => i == items.Count ? k() : items[i](f, () => !Pass(f, i + 1) || Step(f, i + 1, k));
            return (f, k) => !Pass(f, 0) || Step(f, 0, k);
        }

        CQ CompileQuery(QueryExpression qe, Scope? up)
        {
            switch (qe)
            {
                case QuerySpecification q: return CompileSpec(q, up);
                case QueryParenthesisExpression p: return CompileQuery(p.QueryExpression, up);
                case BinaryQueryExpression b:
                    {
                        var l = CompileQuery(b.FirstQueryExpression, up);
                        var r = CompileQuery(b.SecondQueryExpression, up);
                        if (l.Names.Length != r.Names.Length)
                            throw V.Err(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.");
                        var types = l.Types.Zip(r.Types, T.Merge).ToArray();
                        var order = new List<(int idx, bool desc)>();
                        foreach (var el in b.OrderByClause?.OrderByElements ?? new List<ExpressionWithSortOrder>())
                        {
                            int idx = el.Expression switch
                            {
                                IntegerLiteral il => int.Parse(il.Value) - 1,
                                ColumnReferenceExpression c => Array.FindIndex(l.Names, n => n.Equals(c.MultiPartIdentifier.Identifiers.Last().Value, StringComparison.OrdinalIgnoreCase)),
                                _ => -1
                            };
                            if (idx < 0 || idx >= l.Names.Length)
                                throw V.Err(104, "ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.");
                            order.Add((idx, el.SortOrder == SortOrder.Descending));
                        }
                        // INTERSECT and EXCEPT throw error 40000 here, unlike SQL Server, which
                        // runs them. The select-list count check and the ORDER BY check above
                        // still run first, so those errors (205, 104) take precedence over this
                        // one.
                        if (b.BinaryQueryExpressionType != BinaryQueryExpressionType.Union) throw V.Err(40000, "The stand-in supports only UNION.");
                        bool all = b.All;
                        return new CQ
                        {
                            Names = l.Names, Types = types, Correlated = l.Correlated || r.Correlated,
                            Run = (o, lim) =>
                            {
                                var a = l.Run(o, int.MaxValue); var c = r.Run(o, int.MaxValue);
                                foreach (var row in a.Concat(c))
                                    for (int i = 0; i < row.Length; i++) row[i] = V.Coerce(row[i], types[i]);
                                a.AddRange(c);
                                var res = all ? a : Distinct(a);
                                return order.Count == 0 ? res : Sort(res, res.Select(x => order.Select(ob => x[ob.idx]).ToArray()).ToList(), order.Select(x => x.desc).ToArray());
                            }
                        };
                    }
            }
            throw V.Err(40000, $"The stand-in does not support the query {qe.GetType().Name}.");
        }

        static List<object?[]> Distinct(IEnumerable<object?[]> rows)
        {
            var seen = new HashSet<string>();
            return rows.Where(r => seen.Add(V.Key(r))).ToList();
        }

        static List<object?[]> Sort(List<object?[]> rows, List<object?[]> keys, bool[] desc)
        {
            var idx = Enumerable.Range(0, rows.Count).ToList();
            int Cmp(int a, int b)
            {
                for (int i = 0; i < desc.Length; i++)
                {
                    int c = V.CompareNull(keys[a][i], keys[b][i]);
                    if (c != 0) return desc[i] ? -c : c;
                }
                return a.CompareTo(b);
            }
            idx.Sort(Cmp);
            return idx.Select(i => rows[i]).ToList();
        }

        CQ CompileSpec(QuerySpecification q, Scope? up)
        {
            var sc = new Scope { Up = up };
            var items = new List<Join>();
            if (q.FromClause != null)
                foreach (var tr in q.FromClause.TableReferences) items.Add(CompileFrom(tr, sc, items.Count));
            var scan = Scanner(sc, items, q.WhereClause?.SearchCondition);
            // ROLLUP, CUBE, GROUPING SETS and other non-plain grouping specifications throw error
            // 40000 in this stub, unlike SQL Server, which supports them.
            var keys = q.GroupByClause?.GroupingSpecifications.Select(g => g is ExpressionGroupingSpecification eg
                ? Cx(eg.Expression, sc).F : throw V.Err(40000, "The stand-in supports only plain GROUP BY.")).ToList();
            sc.AggOk = true;
            var names = new List<string>(); var cols = new List<Fn>(); var types = new List<T>();
            foreach (var el in q.SelectElements)
                switch (el)
                {
                    case SelectScalarExpression s:
                        string nm = "";
                        var e = s.Expression is ColumnReferenceExpression cr ? Column(cr, sc, out nm) : Cx(s.Expression, sc);
                        cols.Add(e.F); types.Add(e.T); names.Add(s.ColumnName?.Value ?? nm);
                        break;
                    case SelectSetVariable sv:
                        var ev = Cx(sv.Expression, sc);
                        cols.Add(ev.F); types.Add(ev.T); names.Add(sv.Variable.Name);
                        break;
                    case SelectStarExpression star:
                        var qual = star.Qualifier?.Identifiers.Last().Value;
                        bool any = false;
                        for (int si = 0; si < sc.Srcs.Count; si++)
                        {
                            var src = sc.Srcs[si];
                            if (qual != null && !src.Alias.Equals(qual, StringComparison.OrdinalIgnoreCase)) continue;
                            any = true;
                            for (int ci = 0; ci < src.Cols.Length; ci++)
                            {
                                int a = si, b = ci;
                                cols.Add(f => f.Rows[a]?[b]); types.Add(src.Types[ci]); names.Add(src.Cols[ci]);
                            }
                        }
                        if (!any) throw V.Err(qual == null ? 263 : 4104, qual == null ? "Must specify table to select from." : $"The multi-part identifier \"{qual}\" could not be bound.");
                        break;
                    default: throw V.Err(40000, $"The stand-in does not support the select element {el.GetType().Name}.");
                }
            var having = q.HavingClause != null ? Cb(q.HavingClause.SearchCondition, sc) : null;
            var order = new List<(int idx, Fn? fn)>();
            var desc = new List<bool>();
            foreach (var el in q.OrderByClause?.OrderByElements ?? new List<ExpressionWithSortOrder>())
            {
                desc.Add(el.SortOrder == SortOrder.Descending);
                if (el.Expression is IntegerLiteral il)
                {
                    int i = int.Parse(il.Value) - 1;
                    if (i < 0 || i >= cols.Count) throw V.Err(108, $"The ORDER BY position number {i + 1} is out of range of the number of items in the select list.");
                    order.Add((i, null));
                    continue;
                }
                int ai = el.Expression is ColumnReferenceExpression { MultiPartIdentifier.Count: 1 } c1
                    ? names.FindIndex(n => n.Equals(c1.MultiPartIdentifier.Identifiers[0].Value, StringComparison.OrdinalIgnoreCase)) : -1;
                // An ORDER BY expression that is not in the select list is accepted here even with
                // SELECT DISTINCT, unlike SQL Server, which raises error 145. Its sort key is then
                // taken from the first row kept for each distinct value.
                order.Add(ai >= 0 ? (ai, null) : (-1, Cx(el.Expression, sc).F));
            }
            sc.AggOk = false;
            bool grouped = keys != null || sc.HasAgg, distinct = q.UniqueRowFilter == UniqueRowFilter.Distinct;
            // TOP … PERCENT throws error 40000 in this stub, unlike SQL Server, which returns that
            // share of the rows.
            if (q.TopRowFilter is { Percent: true }) throw V.Err(40000, "The stand-in does not support TOP PERCENT.");
            var top = q.TopRowFilter != null ? Cx(q.TopRowFilter.Expression, sc).F : null;
            int nsrc = sc.Srcs.Count;
            var descs = desc.ToArray();
            return new CQ
            {
                Names = names.ToArray(), Types = types.ToArray(), Correlated = sc.Correlated,
                Run = (outer, limit) =>
                {
                    var f = new Frame(nsrc, outer);
                    if (top != null) { var tv = top(f); limit = Math.Min(limit, tv == null ? 0 : (int)V.ToLong(tv, "bigint")); }
                    bool early = !grouped && order.Count == 0 && !distinct;
                    var rows = new List<object?[]>(); var sortKeys = new List<object?[]>();
                    void Emit()
                    {
                        var v = new object?[cols.Count];
                        for (int i = 0; i < v.Length; i++) v[i] = cols[i](f);
                        rows.Add(v);
                        if (order.Count > 0) sortKeys.Add(order.Select(o => o.fn == null ? v[o.idx] : o.fn(f)).ToArray());
                    }
                    if (limit <= 0) return rows;
                    if (!grouped) scan(f, () => { Emit(); return !early || rows.Count < limit; });
                    else
                    {
                        var groups = new Dictionary<string, List<object?[]?[]>>(); var list = new List<List<object?[]?[]>>();
                        scan(f, () =>
                        {
                            var key = keys == null ? "" : V.Key(keys.Select(k => k(f)).ToArray());
                            if (!groups.TryGetValue(key, out var g)) { groups[key] = g = new(); list.Add(g); }
                            g.Add((object?[]?[])f.Rows.Clone());
                            return true;
                        });
                        if (keys == null && list.Count == 0) list.Add(new());
                        foreach (var g in list)
                        {
                            f.Group = g; f.Rows = g.Count > 0 ? g[0] : new object?[]?[nsrc];
                            if (having == null || having(f) == true) Emit();
                        }
                        f.Group = null;
                    }
                    if (distinct)
                    {
                        var seen = new HashSet<string>(); var keep = new List<int>();
                        for (int i = 0; i < rows.Count; i++) if (seen.Add(V.Key(rows[i]))) keep.Add(i);
                        rows = keep.Select(i => rows[i]).ToList();
                        if (order.Count > 0) sortKeys = keep.Select(i => sortKeys[i]).ToList();
                    }
                    if (order.Count > 0) rows = Sort(rows, sortKeys, descs);
                    return rows.Count > limit ? rows.GetRange(0, limit) : rows;
                }
            };
        }
    }
}
