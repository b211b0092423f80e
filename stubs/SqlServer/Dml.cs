// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// DML on user tables, temporary tables and table variables: INSERT, UPDATE, DELETE, TRUNCATE, SELECT INTO.
using Microsoft.SqlServer.TransactSql.ScriptDom;
using static SqlServerStandIn.Store;

namespace SqlServerStandIn;

public sealed partial class Engine
{
    /// <summary>The table a DML statement writes to, and the SQLite name that reaches it.</summary>
    (DbObject t, Database db, string sqlite) Target(ExecContext c, TableReference tr)
    {
        switch (tr)
        {
            case NamedTableReference n:
                {
                    var t = ResolveTable(c, n.SchemaObject, out var db);
                    if (t.Local != null) return (t, c.Db, "temp." + Q(t.SqliteName));
                    Server.Store.Attach(db);
                    return (t, db, Alias(db) + "." + Q(t.SqliteName));
                }
            case VariableTableReference v:
                {
                    var var = c.Var(v.Variable.Name);
                    if (var?.Table == null) throw new SqlError(1087, $"Must declare the table variable \"{v.Variable.Name}\".");
                    return (var.Table, c.Db, "temp." + Q(var.Table.SqliteName));
                }
        }
        throw SqlError.NotSupported("DML target " + tr.GetType().Name);
    }

    // ---------------- DML triggers ----------------
    List<DbObject> Triggers(Database db, DbObject t, string ev)
    {
        if (t.Local != null) return new();
        var l = db.Objects.Where(o => o.Type == "TR" && o.ParentId == t.Id && !o.Disabled && o.Events.Contains(ev)).ToList();
        if (l.Any(o => o.InsteadOf)) throw SqlError.NotSupported("INSTEAD OF triggers (on " + db.QualifiedName(t) + ")");
        return l;
    }
    QueryResult RowsById(ExecContext c, string sqlite, List<long> ids) =>
        RunQuery(c, $"SELECT * FROM {sqlite} WHERE rowid IN ({string.Join(",", ids)})", new());

    /// <summary>Runs AFTER triggers with the inserted and deleted rows as the tables of those names.</summary>
    void FireTriggers(ExecContext c, Database db, DbObject t, List<DbObject> trigs, QueryResult inserted, QueryResult deleted)
    {
        if (trigs.Count == 0) return;
        var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var (n, rows) in new[] { ("inserted", inserted), ("deleted", deleted) })
        {
            var rs = new ResultSet();
            foreach (var col in t.Columns) rs.Columns.Add(new Column(col.Name, col.Type));
            if (rows != null) rs.Rows = rows.Rows;
            names[n] = Materialize(c, rs);
        }
        foreach (var trg in trigs)
        {
            var body = (TriggerStatementBody)ParseModule(db, trg);
            var child = c.Child(db, trg.Name);
            child.TriggerTables = names; child.Capture = c.Capture; child.InTrigger = true;
            try { ExecList(child, body.StatementList); }
            catch (ReturnSignal) { }
            finally { EndScope(child); }
        }
    }
    /// <summary>Runs one DML statement (with its triggers) atomically: on an error its changes are undone.</summary>
    T Atomic<T>(Func<T> f)
    {
        string sp = "dml" + (++tempCounter);
        Server.Store.Exec("SAVEPOINT " + sp);
        try { var r = f(); Server.Store.Exec("RELEASE " + sp); return r; }
        catch { Server.Store.TryExec("ROLLBACK TO " + sp); Server.Store.TryExec("RELEASE " + sp); throw; }
    }

    public static long NextIdentity(ColumnDef col)
    {
        long v = col.LastIdentity == null ? col.Seed : col.LastIdentity.Value + col.Increment;
        col.LastIdentity = v;
        return v;
    }

    SqlError MapConstraintError(Database db, DbObject t, string msg, string verb)
    {
        string tname = t.Local != null ? t.Name : db.QualifiedName(t);
        if (msg.Contains("NOT NULL constraint failed"))
        {
            string col = msg.Substring(msg.LastIndexOf('.') + 1).TrimEnd('\'', '.', ' ');
            return new SqlError(515, $"Cannot insert the value NULL into column '{col}', table '{db.Name}.{tname}'; column does not allow nulls. {verb} fails.");
        }
        if (msg.Contains("UNIQUE constraint failed") || msg.Contains("PRIMARY KEY"))
        {
            var cols = msg.Substring(msg.LastIndexOf("failed:") + 7).Trim().TrimEnd('\'', '.').Split(',').Select(x => x.Trim().Split('.')[^1]).ToList();
            var ix = t.Indexes.FirstOrDefault(i => i.Unique && i.Columns.Count(x => !x.Included) == cols.Count && i.Columns.All(x => x.Included || cols.Contains(t.Columns.First(cc => cc.Id == x.ColumnId).Name, StringComparer.OrdinalIgnoreCase)));
            if (ix != null && (ix.PrimaryKey || ix.UniqueConstraint))
                return new SqlError(2627, $"Violation of {(ix.PrimaryKey ? "PRIMARY KEY" : "UNIQUE KEY")} constraint '{ix.Name}'. Cannot insert duplicate key in object '{tname}'.", 14);
            return new SqlError(2601, $"Cannot insert duplicate key row in object '{tname}' with unique index '{ix?.Name}'.", 14);
        }
        if (msg.Contains("CHECK constraint failed"))
        {
            string name = msg.Substring(msg.LastIndexOf("failed:") + 7).Trim().TrimEnd('\'', '.');
            var k = ConstraintsOf(db, t).FirstOrDefault(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            string col = k != null && k.ParentColumnId > 0 ? $", column '{t.Columns.FirstOrDefault(x => x.Id == k.ParentColumnId)?.Name}'" : "";
            return new SqlError(547, $"The {verb} statement conflicted with the CHECK constraint \"{name}\". The conflict occurred in database \"{db.Name}\", table \"{tname}\"{col}.");
        }
        if (msg.Contains("FOREIGN KEY constraint failed"))
        {
            if (verb == "DELETE")
            {
                var fk = db.Objects.FirstOrDefault(f => f.Type == "F" && f.RefObjectId == t.Id && !f.Disabled);
                if (fk != null)
                {
                    var child = db.Obj(fk.ParentId);
                    return new SqlError(547, $"The DELETE statement conflicted with the REFERENCE constraint \"{fk.Name}\". The conflict occurred in database \"{db.Name}\", table \"{db.QualifiedName(child)}\", column '{child.Columns.First(x => x.Id == fk.FkColumns[0].Col).Name}'.");
                }
            }
            return FkError(db, ConstraintsOf(db, t).FirstOrDefault(k => k.Type == "F" && !k.Disabled), verb);
        }
        return null;
    }
    SqlError FkError(Database db, DbObject fk, string verb)
    {
        if (fk == null) return new SqlError(547, $"The {verb} statement conflicted with a FOREIGN KEY constraint.");
        var rt = db.Obj(fk.RefObjectId);
        return new SqlError(547, $"The {verb} statement conflicted with the FOREIGN KEY constraint \"{fk.Name}\". The conflict occurred in database \"{db.Name}\", table \"{db.QualifiedName(rt)}\", column '{rt.Columns.First(x => x.Id == fk.FkColumns[0].RefCol).Name}'.");
    }

    // ---------------- INSERT ----------------
    void Insert(ExecContext c, InsertStatement ins)
    {
        var spec = ins.InsertSpecification;
        if (spec.OutputClause != null || spec.OutputIntoClause != null) throw SqlError.NotSupported("INSERT ... OUTPUT");
        if (spec.TopRowFilter != null) throw SqlError.NotSupported("INSERT TOP");
        var (t, db, sqlite) = Target(c, spec.Target);
        List<ColumnDef> targetCols;
        if (spec.Columns.Count > 0)
            targetCols = spec.Columns.Select(cr => t.Col(cr.MultiPartIdentifier.Identifiers[^1].Value) ?? throw SqlError.InvalidColumn(cr.MultiPartIdentifier.Identifiers[^1].Value)).ToList();
        else
            targetCols = t.Columns.Where(x => x.Computed == null && !x.Identity && x.Type.Name != "timestamp").ToList();
        foreach (var col in targetCols)
        {
            if (col.Computed != null) throw new SqlError(271, $"The column \"{col.Name}\" cannot be modified because it is either a computed column or is the result of a UNION operator.");
            if (col.Identity && !c.Session.IdentityInsert.Contains(t.Id))
                throw new SqlError(544, $"Cannot insert explicit value for identity column in table '{t.Name}' when IDENTITY_INSERT is set to OFF.");
        }
        var rows = new List<object[]>();
        switch (spec.InsertSource)
        {
            case ValuesInsertSource vs when vs.IsDefaultValues: rows.Add(Array.Empty<object>()); targetCols = new(); break;
            case ValuesInsertSource vs:
                foreach (var rv in vs.RowValues)
                {
                    if (rv.ColumnValues.Count != targetCols.Count)
                        throw new SqlError(rv.ColumnValues.Count > targetCols.Count ? 110 : 109, rv.ColumnValues.Count > targetCols.Count
                            ? "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement."
                            : "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
                    var tr = new Translator(c);
                    var exprs = rv.ColumnValues.Select(v => v is DefaultLiteral ? tr.E(new StringLiteral { Value = (string)DefaultMarker }) : tr.E(v)).ToList();
                    var r = RunQuery(c, "SELECT " + string.Join(", ", exprs), tr.Args);
                    rows.Add(r.Rows[0]);
                }
                break;
            case SelectInsertSource ss:
                {
                    var rs = Query(c, new SelectStatement { QueryExpression = ss.Select }, out _);
                    if (rs.Columns.Count != targetCols.Count) throw new SqlError(120, "The select list for the INSERT statement contains fewer items than the insert list. The number of SELECT values must match the number of INSERT columns.");
                    rows.AddRange(rs.Rows);
                    break;
                }
            case ExecuteInsertSource es:
                {
                    var capture = new List<ResultSet>();
                    var saved = c.Capture; c.Capture = capture;
                    try { Execute(c, new ExecuteStatement { ExecuteSpecification = es.Execute }); }
                    finally { c.Capture = saved; }
                    foreach (var rs in capture)
                    {
                        if (rs.Columns.Count != targetCols.Count) throw new SqlError(213, "Column name or number of supplied values does not match table definition.");
                        rows.AddRange(rs.Rows);
                    }
                    break;
                }
            default: throw SqlError.NotSupported("INSERT source " + spec.InsertSource.GetType().Name);
        }
        var trigs = Triggers(db, t, "INSERT");
        var ids = new List<long>();
        var writeCols = t.Columns.Where(x => x.Computed == null).ToList();
        string sql = $"INSERT INTO {sqlite} ({string.Join(", ", writeCols.Select(x => Q(x.Name)))}) VALUES ({string.Join(", ", writeCols.Select((_, i) => "?" + (i + 1)))})";
        long count = 0;
        Atomic(() => { foreach (var row in rows)
        {
            var values = new object[writeCols.Count];
            for (int i = 0; i < writeCols.Count; i++)
            {
                var col = writeCols[i];
                int k = targetCols.IndexOf(col);
                object v;
                if (k >= 0 && !ReferenceEquals(row[k], DefaultMarker) && !(row[k] is string s && s == (string)DefaultMarker)) v = col.Type.Assign(row[k]);
                else if (col.Identity) { v = NextIdentity(col); c.Session.Identity = (long)v; }
                else if (col.DefaultObjectId != 0)
                {
                    var dk = t.Local?.FirstOrDefault(x => x.Id == col.DefaultObjectId && x.Type == "D") ?? (t.Local == null ? db.Obj(col.DefaultObjectId) : t.Local.FirstOrDefault(x => x.Type == "D" && x.ParentColumnId == col.Id));
                    v = col.Type.Convert(Eval(c, ParseExpression(dk.Definition), db));
                }
                else if (col.Type.Name == "timestamp") v = BitConverter.GetBytes(DateTime.Now.Ticks).Reverse().ToArray();
                else v = null;
                if (col.Identity && k >= 0 && v is long lv && (col.LastIdentity == null || lv > col.LastIdentity)) { col.LastIdentity = lv; c.Session.Identity = lv; }
                values[i] = v;
            }
            RunExec(c, sql, values.ToList(), m => MapConstraintError(db, t, m, "INSERT"));
            if (trigs.Count > 0) ids.Add((long)Server.Store.Query("SELECT last_insert_rowid()").Rows[0][0]);
            count++;
        }
        if (trigs.Count > 0) FireTriggers(c, db, t, trigs, RowsById(c, sqlite, ids), null);
        return 0; });
        if (t.Local == null) db.Touch();
        DoneCount(c, 0xC3, count);
    }

    // ---------------- UPDATE / DELETE ----------------
    /// <summary>The FROM clause of UPDATE/DELETE: returns the alias that names the target and the SQL of the whole FROM.</summary>
    void FromWithTarget(ExecContext c, Translator tr, FromClause from, TableReference target, DbObject t, out string targetAlias)
    {
        targetAlias = null;
        string want = target is NamedTableReference n ? (n.SchemaObject.SchemaIdentifier == null && n.SchemaObject.DatabaseIdentifier == null ? n.SchemaObject.BaseIdentifier.Value : null) : null;
        foreach (var named in Named(from.TableReferences))
        {
            string alias = named.Alias?.Value ?? named.SchemaObject.BaseIdentifier.Value;
            if (want != null && alias.Equals(want, StringComparison.OrdinalIgnoreCase)) { targetAlias = alias; break; }
            try { if (ReferenceEquals(ResolveTable(c, named.SchemaObject, out _), t)) { targetAlias = alias; } } catch (SqlError) { }
            if (targetAlias != null) break;
        }
        if (targetAlias == null) throw SqlError.NotSupported("UPDATE/DELETE ... FROM whose target is not in the FROM clause");
    }
    static IEnumerable<NamedTableReference> Named(IEnumerable<TableReference> refs)
    {
        foreach (var r in refs)
            switch (r)
            {
                case NamedTableReference n: yield return n; break;
                case JoinTableReference j: foreach (var x in Named(new[] { j.FirstTableReference, j.SecondTableReference })) yield return x; break;
                case JoinParenthesisTableReference p: foreach (var x in Named(new[] { p.Join })) yield return x; break;
            }
    }

    /// <summary>WHERE rowid IN (...) selecting the target rows; handles FROM/joins and TOP.</summary>
    string RowFilter(ExecContext c, Translator tr, TableReference target, DbObject t, string sqlite, FromClause from, WhereClause where, TopRowFilter top)
    {
        if (top != null && top.Percent) throw SqlError.NotSupported("TOP ... PERCENT");
        string limit = top != null ? " LIMIT " + tr.E(top.Expression) : "";
        if (from == null)
        {
            if (where == null && top == null) return "";
            string alias = target is NamedTableReference nt ? nt.SchemaObject.BaseIdentifier.Value : target is VariableTableReference vt ? vt.Variable.Name : "t";
            string inner = $"SELECT {Q(alias)}.rowid FROM {sqlite} AS {Q(alias)}" + (where != null ? " WHERE " + tr.Where(where) : "") + limit;
            return $" WHERE rowid IN ({inner})";
        }
        FromWithTarget(c, tr, from, target, t, out string ta);
        var q = new QuerySpecification { FromClause = from, WhereClause = where };
        q.SelectElements.Add(new SelectScalarExpression { Expression = new ColumnReferenceExpression { MultiPartIdentifier = Mpi(ta, "rowid") } });
        string sql = tr.Query(q, false) + limit;
        return $" WHERE rowid IN ({sql})";
    }
    static MultiPartIdentifier Mpi(params string[] parts)
    {
        var m = new MultiPartIdentifier();
        foreach (var p in parts) m.Identifiers.Add(new Identifier { Value = p });
        return m;
    }

    void Update(ExecContext c, UpdateStatement u)
    {
        var spec = u.UpdateSpecification;
        if (spec.OutputClause != null || spec.OutputIntoClause != null) throw SqlError.NotSupported("UPDATE ... OUTPUT");
        if (u.WithCtesAndXmlNamespaces != null) throw SqlError.NotSupported("UPDATE with a common table expression");
        var (t, db, sqlite) = TargetOf(c, spec.Target, spec.FromClause);
        var tr = new Translator(c);
        string alias = spec.FromClause != null ? null : spec.Target is NamedTableReference nt ? nt.SchemaObject.BaseIdentifier.Value : "t";
        var sets = new List<string>();
        foreach (var sc in spec.SetClauses)
        {
            if (sc is not AssignmentSetClause a) throw SqlError.NotSupported("SET clause " + sc.GetType().Name);
            if (a.Column == null) throw SqlError.NotSupported("UPDATE SET @variable = ...");
            string cn = a.Column.MultiPartIdentifier.Identifiers[^1].Value;
            var col = t.Col(cn) ?? throw SqlError.InvalidColumn(cn);
            if (col.Identity) throw new SqlError(8102, $"Cannot update identity column '{col.Name}'.");
            if (col.Computed != null) throw new SqlError(271, $"The column \"{col.Name}\" cannot be modified because it is either a computed column or is the result of a UNION operator.");
            string val = a.NewValue is DefaultLiteral
                ? (col.DefaultObjectId != 0 ? tr.E(ParseExpression(db.Obj(col.DefaultObjectId).Definition)) : "NULL")
                : tr.E(a.NewValue);
            if (a.AssignmentKind != AssignmentKind.Equals)
            {
                string op = a.AssignmentKind switch { AssignmentKind.AddEquals => "tsql_add", AssignmentKind.SubtractEquals => "tsql_sub", AssignmentKind.DivideEquals => "tsql_div", AssignmentKind.ModEquals => "tsql_mod", _ => null };
                val = op != null ? $"{op}({Q(cn)}, {val})" : $"({Q(cn)} * {val})";
            }
            sets.Add($"{Q(col.Name)} = tsql_assign({Lit(col.Type.Decl)}, {val})");
        }
        string sql;
        if (spec.FromClause == null)
        {
            string where = spec.TopRowFilter != null ? RowFilter(c, tr, spec.Target, t, sqlite, null, spec.WhereClause, spec.TopRowFilter)
                : spec.WhereClause != null ? " WHERE " + tr.Where(spec.WhereClause) : "";
            sql = $"UPDATE {sqlite} AS {Q(alias)} SET {string.Join(", ", sets)}{where}";
            var utr = Triggers(db, t, "UPDATE");
            if (utr.Count > 0)
            {
                var tw = new Translator(c);
                string w2 = spec.TopRowFilter != null ? RowFilter(c, tw, spec.Target, t, sqlite, null, spec.WhereClause, spec.TopRowFilter)
                    : spec.WhereClause != null ? " WHERE " + tw.Where(spec.WhereClause) : "";
                var uids = RunQuery(c, $"SELECT {Q(alias)}.rowid FROM {sqlite} AS {Q(alias)}{w2}", tw.Args).Rows.Select(r => (long)r[0]).ToList();
                int uc = Atomic(() =>
                {
                    var before = RowsById(c, sqlite, uids);
                    int n = RunExec(c, sql, tr.Args, m => MapConstraintError(db, t, m, "UPDATE"));
                    FireTriggers(c, db, t, utr, RowsById(c, sqlite, uids), before);
                    return n;
                });
                db.Touch(); DoneCount(c, 0xC5, uc);
                return;
            }
        }
        else
        {
            // UPDATE x SET ... FROM <joins>: SQLite's UPDATE ... FROM cannot name the target again, so the
            // target's rows are matched by rowid through a copy of the FROM clause.
            FromWithTarget(c, tr, spec.FromClause, spec.Target, t, out string ta);
            var q = new QuerySpecification { FromClause = spec.FromClause, WhereClause = spec.WhereClause };
            q.SelectElements.Add(new SelectScalarExpression { Expression = new ColumnReferenceExpression { MultiPartIdentifier = Mpi(ta, "rowid") }, ColumnName = new IdentifierOrValueExpression { Identifier = new Identifier { Value = "__rid" } } });
            foreach (var (sc, i) in spec.SetClauses.Select((x, i) => (x, i)))
                q.SelectElements.Add(new SelectScalarExpression { Expression = ((AssignmentSetClause)sc).NewValue is DefaultLiteral ? new NullLiteral() : ((AssignmentSetClause)sc).NewValue, ColumnName = new IdentifierOrValueExpression { Identifier = new Identifier { Value = "__v" + i } } });
            var tr3 = new Translator(c);
            string src = tr3.Query(q, false);
            var rowsQ = RunQuery(c, src, tr3.Args);
            long n = 0;
            var seen = new HashSet<long>();
            var ftr = Triggers(db, t, "UPDATE");
            var fids = rowsQ.Rows.Select(r => (long)r[0]).Distinct().ToList();
            Atomic(() => {
            var before = ftr.Count > 0 ? RowsById(c, sqlite, fids) : null;
            foreach (var row in rowsQ.Rows)
            {
                if (!seen.Add((long)row[0])) continue;
                var args = new List<object>();
                var parts = new List<string>();
                int i = 0;
                foreach (AssignmentSetClause a in spec.SetClauses)
                {
                    var col = t.Col(a.Column.MultiPartIdentifier.Identifiers[^1].Value);
                    object v = row[1 + i++];
                    args.Add(col.Type.Assign(v));
                    parts.Add($"{Q(col.Name)} = ?{args.Count}");
                }
                args.Add(row[0]);
                RunExec(c, $"UPDATE {sqlite} SET {string.Join(", ", parts)} WHERE rowid = ?{args.Count}", args, m => MapConstraintError(db, t, m, "UPDATE"));
                n++;
            }
            if (ftr.Count > 0) FireTriggers(c, db, t, ftr, RowsById(c, sqlite, fids), before);
            return 0; });
            if (t.Local == null) db.Touch();
            DoneCount(c, 0xC5, n);
            return;
        }
        int count = Atomic(() => RunExec(c, sql, tr.Args, m => MapConstraintError(db, t, m, "UPDATE")));
        if (t.Local == null) db.Touch();
        DoneCount(c, 0xC5, count);
    }

    (DbObject, Database, string) TargetOf(ExecContext c, TableReference target, FromClause from)
    {
        // UPDATE alias SET ... FROM tbl alias: the target names an alias of the FROM clause.
        if (from != null && target is NamedTableReference n && n.SchemaObject.SchemaIdentifier == null && n.SchemaObject.DatabaseIdentifier == null)
        {
            foreach (var named in Named(from.TableReferences))
                if ((named.Alias?.Value ?? "").Equals(n.SchemaObject.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase))
                    return Target(c, named);
        }
        return Target(c, target);
    }

    void Delete(ExecContext c, DeleteStatement d)
    {
        var spec = d.DeleteSpecification;
        if (spec.OutputClause != null || spec.OutputIntoClause != null) throw SqlError.NotSupported("DELETE ... OUTPUT");
        var (t, db, sqlite) = TargetOf(c, spec.Target, spec.FromClause);
        var tr = new Translator(c);
        string sql;
        if (spec.FromClause == null && spec.TopRowFilter == null)
        {
            string alias = spec.Target is NamedTableReference nt ? nt.SchemaObject.BaseIdentifier.Value : "t";
            sql = $"DELETE FROM {sqlite} AS {Q(alias)}" + (spec.WhereClause != null ? " WHERE " + tr.Where(spec.WhereClause) : "");
        }
        else sql = $"DELETE FROM {sqlite}" + RowFilter(c, tr, spec.Target, t, sqlite, spec.FromClause, spec.WhereClause, spec.TopRowFilter);
        var dtr = Triggers(db, t, "DELETE");
        int count = Atomic(() =>
        {
            if (dtr.Count == 0) return RunExec(c, sql, tr.Args, m => MapConstraintError(db, t, m, "DELETE"));
            // The rows to delete, found with the same filter, are kept for the triggers' deleted table.
            string sel = "SELECT rowid FROM " + sql.Substring("DELETE FROM ".Length);
            var dids = RunQuery(c, sel, tr.Args).Rows.Select(r => (long)r[0]).ToList();
            var before = RowsById(c, sqlite, dids);
            int n = RunExec(c, $"DELETE FROM {sqlite} WHERE rowid IN ({string.Join(",", dids)})", new(), m => MapConstraintError(db, t, m, "DELETE"));
            FireTriggers(c, db, t, dtr, null, before);
            return n;
        });
        if (t.Local == null) db.Touch();
        DoneCount(c, 0xC4, count);
    }

    void Truncate(ExecContext c, TruncateTableStatement tr)
    {
        var t = ResolveTable(c, tr.TableName, out var db);
        if (db.Objects.Any(f => f.Type == "F" && f.RefObjectId == t.Id))
            throw new SqlError(4712, $"Cannot truncate table '{db.QualifiedName(t)}' because it is being referenced by a FOREIGN KEY constraint.");
        string sqlite = t.Local != null ? "temp." + Q(t.SqliteName) : Alias(db) + "." + Q(t.SqliteName);
        RunExec(c, $"DELETE FROM {sqlite}", null);
        foreach (var col in t.Columns.Where(x => x.Identity)) col.LastIdentity = null;
        db.Touch();
    }

    void SelectInto(ExecContext c, SelectStatement s)
    {
        var into = s.Into;
        var copy = new SelectStatement { QueryExpression = s.QueryExpression, WithCtesAndXmlNamespaces = s.WithCtesAndXmlNamespaces };
        var rs = Query(c, copy, out int count);
        string name = into.BaseIdentifier.Value;
        var t = new DbObject { Name = name, Type = "U" };
        for (int i = 0; i < rs.Columns.Count; i++)
        {
            if (string.IsNullOrEmpty(rs.Columns[i].Name)) throw new SqlError(1038, "An object or column name is missing or empty. For SELECT INTO statements, verify each column has a name.");
            t.Columns.Add(new ColumnDef { Id = i + 1, Name = rs.Columns[i].Name, Type = rs.Columns[i].Type });
        }
        string sqlite;
        Database db = c.Db;
        if (name.StartsWith('#'))
        {
            if (c.Session.TempTables.ContainsKey(name)) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            t.SqliteName = $"tt_{c.Session.Spid}_{++tempCounter}"; t.Local = new List<DbObject>();
            Server.Store.Exec($"CREATE TABLE temp.{Q(t.SqliteName)} ({SqliteTableBody(db, t)})");
            c.Session.TempTables[name] = t;
            sqlite = "temp." + Q(t.SqliteName);
        }
        else
        {
            db = DbFor(c, into); var sc = SchemaFor(c, db, into);
            CheckFree(db, sc, name);
            t.SchemaId = sc.Id; t.SqliteName = sc.Name + "." + name;
            AddObject(db, t);
            Server.Store.Attach(db);
            Server.Store.Exec($"CREATE TABLE {Alias(db)}.{Q(t.SqliteName)} ({SqliteTableBody(db, t)})");
            sqlite = Alias(db) + "." + Q(t.SqliteName);
        }
        string ins = $"INSERT INTO {sqlite} VALUES ({string.Join(", ", t.Columns.Select((_, i) => "?" + (i + 1)))})";
        foreach (var row in rs.Rows) Server.Store.Exec(ins, row);
        DoneCount(c, 0xC1, count);
    }
}
