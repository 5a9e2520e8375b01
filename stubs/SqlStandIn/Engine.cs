// SQL Server stand-in (test and example use only): the T-SQL engine. Tables live in memory, created
// from the schema script; batches are parsed with ScriptDom and evaluated here statement by statement.
// This file: database, tables, sessions with their transactions, and the statements of a batch.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlStandIn
{
    sealed class Column
    {
        public string Name = ""; public T T = T.Str; public bool NotNull, Identity;
        public long Next = 1, Step = 1; public ScalarExpression? Default;
    }

    sealed class Table
    {
        public string Name = ""; public List<Column> Cols = new(); public List<object?[]> Rows = new();
        public int[] Pk = Array.Empty<int>();
        public int Find(string col) => Cols.FindIndex(c => c.Name.Equals(col, StringComparison.OrdinalIgnoreCase));
    }

    public sealed class Database
    {
        internal readonly object Lock = new();
        internal readonly Dictionary<string, Table> Tables = new(StringComparer.OrdinalIgnoreCase);
        internal bool AllowSnapshot; // set by the script's ALTER DATABASE ... SET ALLOW_SNAPSHOT_ISOLATION

        /// <summary>Creates the tables of the script's CREATE TABLE statements and runs its other statements.</summary>
        public Database(string schemaScript)
        {
            var s = OpenSession();
            // CREATE INDEX, ALTER TABLE, SET and USE statements in the schema script are skipped.
            // Indexes and constraints that ALTER TABLE would add are therefore never created or
            // enforced here, whereas SQL Server applies them.
            foreach (var b in Batch.Parse(schemaScript).Batches)
                foreach (var st in b.Statements)
                {
                    if (st is CreateTableStatement ct) AddTable(ct);
                    else if (st is AlterDatabaseSetStatement ad)
                        foreach (var o in ad.Options.OfType<OnOffDatabaseOption>().Where(o => o.OptionKind == DatabaseOptionKind.AllowSnapshotIsolation))
                            AllowSnapshot = o.OptionState == OptionState.On;
                    else if (st is not (CreateIndexStatement or AlterTableStatement or PredicateSetStatement or UseStatement))
                        lock (Lock) new Batch(this, s, new List<BatchItem>()).Exec(st);
                }
        }

        public Session OpenSession() => new Session(this);

        void AddTable(CreateTableStatement ct)
        {
            var t = new Table { Name = ct.SchemaObjectName.BaseIdentifier.Value };
            var pk = new List<string>();
            foreach (var cd in ct.Definition.ColumnDefinitions)
            {
                var c = new Column { Name = cd.ColumnIdentifier.Value, T = T.From(cd.DataType), Default = cd.DefaultConstraint?.Expression };
                if (cd.IdentityOptions is { } io)
                {
                    c.Identity = c.NotNull = true;
                    if (io.IdentitySeed != null) c.Next = V.ToLong(Batch.Const(io.IdentitySeed)!, "bigint");
                    if (io.IdentityIncrement != null) c.Step = V.ToLong(Batch.Const(io.IdentityIncrement)!, "bigint");
                }
                // Only NULL, NOT NULL and PRIMARY KEY constraints are kept, both on columns and at
                // table level. UNIQUE, CHECK and FOREIGN KEY constraints are read past and never
                // enforced, while SQL Server rejects rows that break them.
                foreach (var k in cd.Constraints)
                    if (k is NullableConstraintDefinition n) c.NotNull = !n.Nullable;
                    else if (k is UniqueConstraintDefinition { IsPrimaryKey: true }) { c.NotNull = true; pk.Add(c.Name); }
                t.Cols.Add(c);
            }
            foreach (var k in ct.Definition.TableConstraints)
                if (k is UniqueConstraintDefinition { IsPrimaryKey: true } u)
                    pk.AddRange(u.Columns.Select(x => x.Column.MultiPartIdentifier.Identifiers.Last().Value));
            t.Pk = pk.Select(t.Find).ToArray();
            foreach (var i in t.Pk) t.Cols[i].NotNull = true;
            Tables[t.Name] = t;
        }
    }

    /// <summary>One connection: runs batches, and keeps an undo log of its changes while a transaction is open.</summary>
    public sealed class Session
    {
        readonly Database db;
        readonly List<Action> undo = new();
        bool inTran, snapshot;
        internal object? LastIdentity;
        internal Session(Database db) { this.db = db; }

        public bool InTransaction => inTran;

        public void Execute(string sql, IList<BatchParameter> parameters, List<BatchItem> output)
        {
            if (inTran && snapshot && !db.AllowSnapshot)
                throw V.Err(3952, "Snapshot isolation transaction failed accessing the database because snapshot isolation is not allowed in this database. Use ALTER DATABASE to allow snapshot isolation.");
            // One lock held for the whole batch makes sessions wait for each other's batches, but
            // there is no row locking or isolation between open transactions: every session sees
            // the others' uncommitted changes at once, which SQL Server under its default READ
            // COMMITTED would not show.
            lock (db.Lock) new Batch(db, this, output).Run(sql, parameters);
        }

        public void Begin(string name, bool snapshot = false) { lock (db.Lock) { inTran = true; this.snapshot = snapshot; } }
        public void Commit() { lock (db.Lock) { undo.Clear(); inTran = false; } }
        public void Rollback() { lock (db.Lock) { UndoTo(0); inTran = false; } }

        internal int Mark => undo.Count;
        internal void Log(Action a) => undo.Add(a);
        internal void UndoTo(int mark)
        {
            for (int i = undo.Count - 1; i >= mark; i--) undo[i]();
            undo.RemoveRange(mark, undo.Count - mark);
        }
        /// <summary>Outside a transaction each statement commits at once.</summary>
        internal void EndStatement() { if (!inTran) undo.Clear(); }
    }

    sealed class Var { public T T; public object? Value; public Var(T t, object? v = null) { T = t; Value = v; } }

    /// <summary>One batch being run: its variables, and the statements' execution.</summary>
    sealed partial class Batch
    {
        readonly Database db; readonly Session ses; readonly List<BatchItem> output;
        readonly Dictionary<string, Var> vars = new(StringComparer.OrdinalIgnoreCase);
        int rowCount;
        sealed class Break : Exception { public bool Continue; }

        public Batch(Database db, Session ses, List<BatchItem> output) { this.db = db; this.ses = ses; this.output = output; }

        public static TSqlScript Parse(string sql)
        {
            var frag = new TSql160Parser(true).Parse(new StringReader(sql), out var errs);
            if (errs.Count > 0) throw V.Err(102, errs[0].Message + $" (line {errs[0].Line})");
            return (TSqlScript)frag;
        }

        public void Run(string sql, IList<BatchParameter> ps)
        {
            try
            {
                foreach (var p in ps)
                    vars[p.Name.StartsWith("@") ? p.Name : "@" + p.Name] = new Var(TypeOfValue(p.Value), p.Value);
                foreach (var b in Parse(sql).Batches)
                    foreach (var st in b.Statements) Exec(st);
            }
            catch (SqlErrorException) { throw; }
            catch (Exception ex) { throw V.Err(50000, "Stand-in engine failure: " + ex.Message); }
        }

        static T TypeOfValue(object? v) => v switch
        {
            null => T.Null,
            decimal d => T.Dec(Math.Max(18, d.Scale + 1), d.Scale),
            _ => new T(V.KindOf(v))
        };

        public void Exec(TSqlStatement st)
        {
            switch (st)
            {
                case DeclareVariableStatement d:
                    foreach (var el in d.Declarations)
                    {
                        var name = el.VariableName.Value;
                        if (vars.ContainsKey(name))
                            throw V.Err(134, $"The variable name '{name}' has already been declared. Variable names must be unique within a query batch or stored procedure.");
                        var v = vars[name] = new Var(T.From(el.DataType));
                        if (el.Value != null) v.Value = V.To(Eval(el.Value), v.T);
                    }
                    break;
                case SetVariableStatement s:
                    {
                        var v = GetVar(s.Variable.Name);
                        if (s.AssignmentKind != AssignmentKind.Equals) throw V.Err(40000, "The stand-in supports only SET @v = expression.");
                        v.Value = V.To(Eval(s.Expression), v.T);
                        break;
                    }
                case IfStatement i:
                    if (Cond(i.Predicate) == true) Exec(i.ThenStatement);
                    else if (i.ElseStatement != null) Exec(i.ElseStatement);
                    break;
                case WhileStatement w:
                    while (Cond(w.Predicate) == true)
                        try { Exec(w.Statement); } catch (Break b) { if (!b.Continue) break; }
                    break;
                case BreakStatement: throw new Break();
                case ContinueStatement: throw new Break { Continue = true };
                case BeginEndBlockStatement b:
                    foreach (var x in b.StatementList.Statements) Exec(x);
                    break;
                // SET options and SET TRANSACTION ISOLATION LEVEL are accepted and have no effect,
                // while SQL Server changes the session's settings.
                case PredicateSetStatement: case SetTransactionIsolationLevelStatement: break;
                case ExecuteStatement: throw V.Err(2812, "The stand-in runs no stored procedures (or the statement is misspelt).");
                case SelectStatement or InsertStatement or UpdateStatement or DeleteStatement:
                    // An error undoes only this statement's changes and then ends the whole batch,
                    // leaving any open transaction open. SQL Server ends only the statement for
                    // errors such as a duplicate key and runs the rest of the batch unless
                    // XACT_ABORT is on.
                    int mark = ses.Mark;
                    try
                    {
                        if (st is SelectStatement sel) Select(sel);
                        else if (st is InsertStatement ins) Insert(ins.InsertSpecification);
                        else if (st is UpdateStatement upd) Update(upd.UpdateSpecification);
                        else Delete(((DeleteStatement)st).DeleteSpecification);
                    }
                    catch (Exception) { ses.UndoTo(mark); throw; }
                    ses.EndStatement();
                    break;
                default: throw V.Err(40000, $"The stand-in does not support the statement {st.GetType().Name}.");
            }
        }

        Var GetVar(string name) =>
            vars.TryGetValue(name, out var v) ? v : throw V.Err(137, $"Must declare the scalar variable \"{name}\".");

        object? Eval(ScalarExpression e) { var c = Cx(e, new Scope()); return c.F(new Frame(0, null)); }
        bool? Cond(BooleanExpression e) => Cb(e, new Scope())(new Frame(0, null));

        void Select(SelectStatement s)
        {
            if (s.Into != null) throw V.Err(40000, "The stand-in does not support SELECT INTO.");
            if (s.QueryExpression is QuerySpecification q && q.SelectElements.Any(e => e is SelectSetVariable))
            {
                if (!q.SelectElements.All(e => e is SelectSetVariable))
                    throw V.Err(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                var targets = q.SelectElements.Cast<SelectSetVariable>().Select(x => GetVar(x.Variable.Name)).ToList();
                var rows = CompileQuery(q, null).Run(null, int.MaxValue);
                foreach (var r in rows)
                    for (int i = 0; i < targets.Count; i++) targets[i].Value = V.To(r[i], targets[i].T);
                output.Add(new StatementDone { RowCount = rowCount = rows.Count });
                return;
            }
            var cq = CompileQuery(s.QueryExpression, null);
            var rs = new ResultSet();
            for (int i = 0; i < cq.Names.Length; i++) rs.Columns.Add(cq.Types[i].Column(cq.Names[i]));
            foreach (var r in cq.Run(null, int.MaxValue))
            {
                for (int i = 0; i < r.Length; i++)
                    if (r[i] != null && (V.KindOf(r[i]!) != cq.Types[i].K || cq.Types[i].K == K.Dec))
                        r[i] = V.Coerce(r[i], cq.Types[i].K == K.Null ? T.Int : cq.Types[i]);
                rs.Rows.Add(r);
            }
            rowCount = rs.Rows.Count;
            output.Add(rs);
        }

        Table TableOf(TableReference tr)
        {
            if (tr is not NamedTableReference n) throw V.Err(40000, "The stand-in supports only named tables as targets.");
            var name = n.SchemaObject.BaseIdentifier.Value;
            return db.Tables.TryGetValue(name, out var t) ? t : throw V.Err(208, $"Invalid object name '{name}'.");
        }

        int ColOf(Table t, ColumnReferenceExpression c)
        {
            var name = c.MultiPartIdentifier.Identifiers.Last().Value;
            int i = t.Find(name);
            return i >= 0 ? i : throw V.Err(207, $"Invalid column name '{name}'.");
        }

        /// <summary>A value converted for column i of t, with the column's checks.</summary>
        static object? Store(Table t, int i, object? v, string verb)
        {
            var c = t.Cols[i];
            if (v == null)
            {
                if (c.NotNull) throw V.Err(515, $"Cannot insert the value NULL into column '{c.Name}', table '{t.Name}'; column does not allow nulls. {verb} fails.");
                return null;
            }
            if (c.T.K == K.Str && c.T.Len > 0)
            {
                var s = V.ToStr(v);
                if (s.TrimEnd(' ').Length > c.T.Len)
                    throw V.Err(2628, $"String or binary data would be truncated in table '{t.Name}', column '{c.Name}'. Truncated value: '{s.Substring(0, c.T.Len)}'.");
            }
            return V.To(v, c.T);
        }

        static readonly object DefaultMark = new();

        void Insert(InsertSpecification sp)
        {
            var t = TableOf(sp.Target);
            int[] cols = sp.Columns.Count > 0 ? sp.Columns.Select(c => ColOf(t, c)).ToArray()
                : Enumerable.Range(0, t.Cols.Count).Where(i => !t.Cols[i].Identity).ToArray();
            foreach (var i in cols)
                if (t.Cols[i].Identity)
                    throw V.Err(544, $"Cannot insert explicit value for identity column in table '{t.Name}' when IDENTITY_INSERT is set to OFF.");
            var src = new List<object?[]>();
            if (sp.InsertSource is ValuesInsertSource vs)
                foreach (var rv in vs.RowValues)
                {
                    if (rv.ColumnValues.Count != cols.Length)
                        throw rv.ColumnValues.Count > cols.Length
                            ? V.Err(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
                            : V.Err(109, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
                    src.Add(rv.ColumnValues.Select(e => e is DefaultLiteral ? DefaultMark : Eval(e)).ToArray());
                }
            else if (sp.InsertSource is SelectInsertSource ss)
            {
                var cq = CompileQuery(ss.Select, null);
                if (cq.Names.Length != cols.Length)
                    throw V.Err(120, "The select list for the INSERT statement contains fewer or more items than the insert list. The number of SELECT values must match the number of INSERT columns.");
                src = cq.Run(null, int.MaxValue);
            }
            else throw V.Err(40000, "The stand-in does not support this INSERT source.");
            foreach (var vals in src)
            {
                var row = new object?[t.Cols.Count];
                var given = new bool[t.Cols.Count];
                for (int j = 0; j < cols.Length; j++)
                    if (vals[j] != DefaultMark) { row[cols[j]] = vals[j]; given[cols[j]] = true; }
                for (int i = 0; i < row.Length; i++)
                {
                    var c = t.Cols[i];
                    if (c.Identity) { row[i] = c.Next; ses.LastIdentity = (decimal)c.Next; c.Next += c.Step; }
                    else if (!given[i] && c.Default != null) row[i] = Eval(c.Default);
                    row[i] = Store(t, i, row[i], "INSERT");
                }
                // The message always names the key as 'PK_' plus the table, in schema dbo, while
                // SQL Server reports the constraint's real name and schema.
                if (t.Pk.Length > 0 && t.Rows.Any(r => t.Pk.All(i => V.CompareNull(r[i], row[i]) == 0)))
                    throw V.Err(2627, $"Violation of PRIMARY KEY constraint 'PK_{t.Name}'. Cannot insert duplicate key in object 'dbo.{t.Name}'. The duplicate key value is ({string.Join(", ", t.Pk.Select(i => row[i]))}).");
                t.Rows.Add(row);
                ses.Log(() => t.Rows.Remove(row));
            }
            output.Add(new StatementDone { RowCount = rowCount = src.Count });
        }

        /// <summary>The scope, FROM items and target source of an UPDATE or DELETE.</summary>
        (Scope sc, Join scan, int tgt, Table t) Target(TableReference target, FromClause? from, WhereClause? where)
        {
            var sc = new Scope();
            if (target is not NamedTableReference n) throw V.Err(40000, "The stand-in supports only named tables as targets.");
            var name = n.SchemaObject.BaseIdentifier.Value;
            var items = new List<Join>();
            int tgt; Table t;
            if (from != null)
            {
                foreach (var tr in from.TableReferences) items.Add(CompileFrom(tr, sc, items.Count));
                var m = sc.Srcs.Where(s => s.Alias.Equals(name, StringComparison.OrdinalIgnoreCase)).ToList();
                if (m.Count == 0) m = sc.Srcs.Where(s => s.Table?.Name.Equals(name, StringComparison.OrdinalIgnoreCase) == true).ToList();
                if (m.Count != 1) throw V.Err(8154, $"The table '{name}' is ambiguous.");
                tgt = sc.Srcs.IndexOf(m[0]);
                t = m[0].Table!;
            }
            else
            {
                items.Add(CompileFrom(n, sc, 0));
                tgt = 0; t = sc.Srcs[0].Table!;
            }
            return (sc, Scanner(sc, items, where?.SearchCondition), tgt, t);
        }

        void Update(UpdateSpecification sp)
        {
            var (sc, scan, tgt, t) = Target(sp.Target, sp.FromClause, sp.WhereClause);
            var sets = new List<(int col, E e)>();
            foreach (var c in sp.SetClauses)
            {
                if (c is not AssignmentSetClause a || a.Column == null || a.AssignmentKind != AssignmentKind.Equals)
                    throw V.Err(40000, "The stand-in supports only SET column = expression in UPDATE.");
                sets.Add((ColOf(t, a.Column), Cx(a.NewValue, sc)));
            }
            var seen = new HashSet<object?[]>(ReferenceEqualityComparer.Instance);
            var pending = new List<(object?[] row, object?[] vals)>();
            var f = new Frame(sc.Srcs.Count, null);
            scan(f, () =>
            {
                var row = f.Rows[tgt];
                if (row != null && seen.Add(row)) pending.Add((row, sets.Select(s => s.e.F(f)).ToArray()));
                return true;
            });
            foreach (var (row, vals) in pending)
            {
                var old = (object?[])row.Clone();
                var nv = (object?[])row.Clone();
                // UPDATE checks only NOT NULL and string length through Store, not the primary
                // key, so an update can leave two rows with the same key; SQL Server would reject
                // that with error 2627.
                for (int j = 0; j < sets.Count; j++) nv[sets[j].col] = Store(t, sets[j].col, vals[j], "UPDATE");
                Array.Copy(nv, row, row.Length);
                ses.Log(() => Array.Copy(old, row, old.Length));
            }
            output.Add(new StatementDone { RowCount = rowCount = pending.Count });
        }

        void Delete(DeleteSpecification sp)
        {
            var (sc, scan, tgt, t) = Target(sp.Target, sp.FromClause, sp.WhereClause);
            var doomed = new HashSet<object?[]>(ReferenceEqualityComparer.Instance);
            var f = new Frame(sc.Srcs.Count, null);
            scan(f, () => { if (f.Rows[tgt] is { } r) doomed.Add(r); return true; });
            for (int i = t.Rows.Count - 1; i >= 0; i--)
                if (doomed.Contains(t.Rows[i]))
                {
                    var row = t.Rows[i]; int at = i;
                    t.Rows.RemoveAt(i);
                    ses.Log(() => t.Rows.Insert(Math.Min(at, t.Rows.Count), row));
                }
            output.Add(new StatementDone { RowCount = rowCount = doomed.Count });
        }
    }
}
