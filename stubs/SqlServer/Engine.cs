// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// The T-SQL engine: batches, RPC calls, control flow, variables, SELECT, EXEC, modules.
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using static SqlServerStandIn.Store;

namespace SqlServerStandIn;

public sealed class Variable { public string Name; public SqlType Type; public object Value; public DbObject Table; }

public sealed class ExecContext
{
    public Engine Engine; public Session Session; public TokenWriter Out; public Database Db;
    public Dictionary<string, Variable> Vars = new(StringComparer.OrdinalIgnoreCase);
    public int Depth; public string ProcName; public SqlError CaughtError; public string BatchText;
    public List<string> TempNames = new(); public List<DbObject> TableVars = new();
    public List<ResultSet> Capture;   // INSERT ... EXEC collects results here
    public Dictionary<string, string> TriggerTables; public bool InTrigger; public string SchemaOverride;   // inserted/deleted inside a DML trigger
    public Variable Var(string name) => Vars.TryGetValue(name, out var v) ? v : null;
    public ExecContext Child(Database db, string proc) => new()
    {
        Engine = Engine, Session = Session, Out = Out, Db = db, Depth = Depth + 1, ProcName = proc, BatchText = null, Capture = Capture
    };
}

/// <summary>The client sent an attention (cancel) while the request ran.</summary>
public sealed class AttentionSignal : Exception { }
sealed class ReturnSignal : Exception { public object Value; public ReturnSignal(object v) { Value = v; } }
sealed class LoopSignal : Exception { public bool Break; public LoopSignal(bool b) { Break = b; } }

public sealed class ProcArg { public string Name; public object Value; public bool Output; public VariableReference OutVar; public SqlType Type; public bool IsDefault; }

public sealed partial class Engine
{
    public readonly Server Server;
    public readonly CatalogViews Views;
    public readonly CatalogFunctions Catalog;
    public static readonly object DefaultMarker = "\u0001DEFAULT\u0001";
    int tempCounter;
    public bool Booting;

    public Engine(Server s)
    {
        Server = s; Views = new CatalogViews(this); Catalog = new CatalogFunctions(this);
        Functions.Eng = this;
        Functions.Register(s.Store.Conn);
        s.Store.Exec("PRAGMA foreign_keys = ON");
    }

    static TSqlParser NewParser() => new TSql100Parser(true);

    // ---------------- entry points ----------------
    public void Bootstrap()
    {
        foreach (var (name, id) in new[] { ("master", 1), ("tempdb", 2), ("model", 3), ("msdb", 4) }) Server.CreateDatabase(name, id);
        Booting = true;
        RunScript(SystemProcs.MsdbScript, "msdb setup");
        Booting = false;
    }

    /// <summary>Runs a script batch by batch (split on GO lines) as sa; errors go to stderr.</summary>
    public void RunScript(string text, string name)
    {
        var sa = Server.FindLogin("sa");
        var session = Server.OpenSession(sa, Server.FindDatabase("master"), "stand-in", "localhost");
        int line = 1;
        foreach (var batch in Regex.Split(text, @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (batch.Trim().Length > 0)
            {
                var w = new TokenWriter { ServerName = Server.Name };
                ExecuteBatch(session, batch, w, e => Console.Error.WriteLine($"{name} (batch near line {line}): error {e.Number}: {e.Message}"));
            }
            line += batch.Count(ch => ch == '\n');
        }
        session.Close();
    }

    public void ExecuteBatch(Session session, string text, TokenWriter w, Action<SqlError> onError = null)
    {
        lock (Server.Lock)
        {
            var script = NewParser().Parse(new StringReader(text), out var errors);
            if (errors.Count > 0)
            {
                var e = errors[0];
                var err = new SqlError(102, e.Message.StartsWith("Incorrect syntax") ? e.Message : "Incorrect syntax: " + e.Message, 15);
                onError?.Invoke(err);
                w.Error(err.Number, 1, 15, err.Message, "", e.Line);
                w.Finish(error: true);
                return;
            }
            var c = new ExecContext { Engine = this, Session = session, Out = w, Db = session.Db, BatchText = text };
            bool failed = false;
            try
            {
                foreach (var b in ((TSqlScript)script).Batches)
                    foreach (var st in b.Statements) Exec(c, st);
            }
            catch (ReturnSignal) { }
            catch (LoopSignal) { }
            catch (Exception x) when (x is SqlErrorAt or SqlError)
            {
                var e = x as SqlErrorAt ?? new SqlErrorAt((SqlError)x, null, 1);
                failed = true; onError?.Invoke(e.Error);
                w.Error(e.Error.Number, e.Error.State, e.Error.Class, e.Error.Message, e.Proc ?? "", e.Line); w.Done(0x02, 0, 0);
            }
            catch (Exception x) when (x is not AttentionSignal)
            {
                failed = true; Console.Error.WriteLine("stand-in SQL Server internal error: " + x);
                w.Error(50000, 1, 16, "stand-in SQL Server: internal error: " + x.Message); w.Done(0x02, 0, 0);
            }
            finally { EndScope(c); }
            w.Finish(error: failed);
        }
    }

    public void ExecuteRpc(Session session, string name, List<TdsConnection.RpcParam> ps, TokenWriter w)
    {
        lock (Server.Lock)
        {
            var c = new ExecContext { Engine = this, Session = session, Out = w, Db = session.Db, Depth = 1 };
            var args = ps.Select(p => new ProcArg { Name = string.IsNullOrEmpty(p.Name) ? null : p.Name, Value = p.Value, Output = p.Output, Type = p.Type }).ToList();
            try
            {
                int rc = CallProcedure(c, SplitName(name), name, args, 1);
                int ordinal = 0;
                foreach (var (p, a) in ps.Zip(args))
                {
                    if (p.Output) w.ReturnValue(ordinal, p.Name, p.Type, a.Value);
                    ordinal++;
                }
                w.ReturnStatus(rc);
                w.Done(0, 0, 0, 0xFE);
                w.Finish(0xFE);
            }
            catch (Exception x) when (x is SqlErrorAt or SqlError)
            {
                var e = x as SqlErrorAt ?? new SqlErrorAt((SqlError)x, null, 1);
                w.Error(e.Error.Number, e.Error.State, e.Error.Class, e.Error.Message, e.Proc ?? "", e.Line);
                w.Done(0x02, 0, 0, 0xFE);
                w.Finish(0xFE, true);
            }
            catch (ReturnSignal) { w.ReturnStatus(0); w.Done(0, 0, 0, 0xFE); w.Finish(0xFE); }
            catch (Exception x) when (x is not AttentionSignal)
            {
                Console.Error.WriteLine("stand-in SQL Server internal error: " + x);
                w.Error(50000, 1, 16, "stand-in SQL Server: internal error: " + x.Message); w.Done(0x02, 0, 0, 0xFE); w.Finish(0xFE, true);
            }
            finally { EndScope(c); }
        }
    }

    /// <summary>An error with the place it happened; raised once per failing statement.</summary>
    public sealed class SqlErrorAt : Exception
    {
        public SqlError Error; public string Proc; public int Line;
        public SqlErrorAt(SqlError e, string proc, int line) : base(e.Message) { Error = e; Proc = proc; Line = line; }
    }

    void EndScope(ExecContext c)
    {
        foreach (var t in c.TableVars) Server.Store.TryExec("DROP TABLE IF EXISTS temp." + Q(t.SqliteName));
        c.TableVars.Clear();
        DropTemps(c);
    }
    void DropTemps(ExecContext c)
    {
        foreach (var t in c.TempNames) Server.Store.TryExec("DROP TABLE IF EXISTS temp." + Q(t));
        c.TempNames.Clear();
    }

    // ---------------- statements ----------------
    public void ExecList(ExecContext c, StatementList list)
    {
        if (list == null) return;
        foreach (var s in list.Statements) Exec(c, s);
    }

    public void Exec(ExecContext c, TSqlStatement s)
    {
        if (c.Session.AttentionPending?.Invoke() == true) throw new AttentionSignal();
        var prevCtx = Functions.Ctx;
        Functions.Ctx = c;
        try { ExecInner(c, s); }
        catch (SqlError e)
        {
            c.Session.LastError = e.Number;
            throw new SqlErrorAt(e, c.ProcName, s.StartLine);
        }
        catch (OverflowException) { throw new SqlErrorAt(new SqlError(8115, "Arithmetic overflow error converting expression to data type int."), c.ProcName, s.StartLine); }
        finally { DropTemps(c); Functions.Ctx = prevCtx; }
    }

    void ExecInner(ExecContext c, TSqlStatement s)
    {
        switch (s)
        {
            case SelectStatement sel: Select(c, sel); return;
            case BeginEndBlockStatement be: ExecList(c, be.StatementList); return;
            case IfStatement ifs:
                if (Truth(c, ifs.Predicate)) Exec(c, ifs.ThenStatement);
                else if (ifs.ElseStatement != null) Exec(c, ifs.ElseStatement);
                return;
            case WhileStatement ws:
                {
                    int n = 0;
                    while (Truth(c, ws.Predicate))
                    {
                        if (++n > 1_000_000) throw SqlError.NotSupported("a WHILE loop of more than 1,000,000 iterations");
                        try { Exec(c, ws.Statement); }
                        catch (LoopSignal ls) { if (ls.Break) break; }
                    }
                    return;
                }
            case BreakStatement: throw new LoopSignal(true);
            case ContinueStatement: throw new LoopSignal(false);
            case ReturnStatement rs: throw new ReturnSignal(rs.Expression == null ? null : Eval(c, rs.Expression));
            case DeclareVariableStatement dv:
                foreach (var d in dv.Declarations)
                {
                    var t = SqlType.From(d.DataType, n => AliasType(c.Db, n));
                    var v = new Variable { Name = d.VariableName.Value, Type = t };
                    if (d.Value != null) v.Value = t.Convert(Eval(c, d.Value));
                    c.Vars[v.Name] = v;
                }
                return;
            case DeclareTableVariableStatement dt: DeclareTable(c, dt.Body); return;
            case SetVariableStatement sv:
                {
                    if (sv.CursorDefinition != null || sv.Identifier != null) throw SqlError.NotSupported("cursor variables and property assignment");
                    var v = c.Var(sv.Variable.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{sv.Variable.Name}\".");
                    Assign(v, sv.AssignmentKind, Eval(c, sv.Expression));
                    c.Session.RowCount = 1;
                    return;
                }
            case PrintStatement ps:
                c.Out.Info(0, SqlType.Str(Eval(c, ps.Expression)) ?? "", c.ProcName ?? "", ps.StartLine);
                return;
            case RaiseErrorStatement re: RaiseError(c, re); return;
            case TryCatchStatement tc:
                try { ExecList(c, tc.TryStatements); }
                catch (SqlErrorAt e) when (e.Error.Class > 10)
                {
                    c.CaughtError = e.Error;
                    ExecList(c, tc.CatchStatements);
                    c.CaughtError = null;
                }
                return;
            case UseStatement us:
                {
                    if (c.Depth > 0) throw new SqlError(154, "a USE database statement is not allowed in a procedure, function or trigger.");
                    var d = Server.FindDatabase(us.DatabaseName.Value) ?? throw new SqlError(911, $"Database '{us.DatabaseName.Value}' does not exist. Make sure that the name is entered correctly.");
                    if (!Server.HasAccess(c.Session.Login, d)) throw new SqlError(916, $"The server principal \"{c.Session.Login.Name}\" is not able to access the database \"{d.Name}\" under the current security context.", 14);
                    string old = c.Session.Db.Name;
                    c.Session.Db = d; c.Db = d;
                    c.Out.EnvChange(1, d.Name, old);
                    c.Out.Info(5701, $"Changed database context to '{d.Name}'.", "", us.StartLine);
                    return;
                }
            case ExecuteStatement es: Execute(c, es); return;
            case PredicateSetStatement pss:
                if ((pss.Options & SetOptions.NoCount) != 0) c.Session.NoCount = pss.IsOn;
                return;
            case SetIdentityInsertStatement sii:
                {
                    var t = ResolveTable(c, sii.Table, out _);
                    if (sii.IsOn) c.Session.IdentityInsert.Add(t.Id); else c.Session.IdentityInsert.Remove(t.Id);
                    return;
                }
            case SetRowCountStatement src:
                if (Eval(c, src.NumberRows) is long l && l != 0) throw SqlError.NotSupported("SET ROWCOUNT other than 0");
                return;
            case SetTransactionIsolationLevelStatement: case SetCommandStatement: case SetStatisticsStatement: case SetTextSizeStatement:
            case SetErrorLevelStatement: case SetOffsetsStatement:
                return;
            case BeginTransactionStatement: c.Session.TranCount++; return;
            case CommitTransactionStatement: if (c.Session.TranCount > 0) c.Session.TranCount--; return;
            case SaveTransactionStatement: return;
            case RollbackTransactionStatement:
                // Inside a trigger the statement's changes are undone (each DML statement runs in a savepoint).
                if (c.InTrigger) throw new SqlError(3609, "The transaction ended in the trigger. The batch has been aborted.");
                throw SqlError.NotSupported("ROLLBACK TRANSACTION outside a trigger (changes are kept as they are made)");
            case InsertStatement ins: Insert(c, ins); return;
            case UpdateStatement upd: Update(c, upd); return;
            case DeleteStatement del: Delete(c, del); return;
            case TruncateTableStatement tr: Truncate(c, tr); return;
        }
        if (Ddl(c, s)) return;
        throw SqlError.NotSupported("statement type " + s.GetType().Name.Replace("Statement", "").ToUpperInvariant() + " (" + s.GetType().Name + ")");
    }

    public static void Assign(Variable v, AssignmentKind kind, object value)
    {
        if (kind != AssignmentKind.Equals)
        {
            char op = kind switch { AssignmentKind.AddEquals => '+', AssignmentKind.SubtractEquals => '-', AssignmentKind.MultiplyEquals => '*', AssignmentKind.DivideEquals => '/', _ => '%' };
            if (op == '+' && v.Value is string s1 && value != null) value = s1 + SqlType.Str(value);
            else if (v.Value == null || value == null) value = null;
            else
            {
                double a = Convert.ToDouble(v.Value), b = Convert.ToDouble(SqlType.Float.Convert(value));
                double r = op switch { '+' => a + b, '-' => a - b, '*' => a * b, '/' => a / b, _ => a % b };
                value = v.Type.IsInteger ? (object)(long)r : r;
            }
        }
        v.Value = v.Type.Convert(value);
    }

    void RaiseError(ExecContext c, RaiseErrorStatement re)
    {
        var first = Eval(c, re.FirstParameter);
        int sev = (int)(long)SqlType.Int.Convert(Eval(c, re.SecondParameter));
        int state = (int)(long)SqlType.Int.Convert(Eval(c, re.ThirdParameter));
        var args = re.OptionalParameters.Select(p => Eval(c, p)).ToList();
        int number = 50000; string msg;
        if (first is long n) { number = (int)n; msg = $"Error {n}, severity {sev}, state {state} was raised, but no message with that error number was found in sys.messages."; }
        else
        {
            msg = SqlType.Str(first) ?? ""; int ai = 0;
            msg = Regex.Replace(msg, @"%[-+ 0#]*(\d+|\*)?(\.\d+)?(h|l)?([sdiuxXo%])", m =>
                m.Value == "%%" ? "%" : ai < args.Count ? SqlType.Str(args[ai++]) ?? "(null)" : "(null)");
        }
        if (sev <= 10) { c.Out.Info(number, msg, c.ProcName ?? "", re.StartLine, (byte)sev); return; }
        throw new SqlError(number, msg, (byte)Math.Min(sev, 25), (byte)state);
    }

    void DeclareTable(ExecContext c, DeclareTableVariableBody body)
    {
        var t = new DbObject { Name = body.VariableName.Value, Type = "U", SqliteName = "tv_" + (++tempCounter) };
        BuildColumns(c, c.Db, t, body.Definition, null);
        Server.Store.Exec($"CREATE TABLE temp.{Q(t.SqliteName)} ({SqliteTableBody(c.Db, t)})");
        c.TableVars.Add(t);
        c.Vars[body.VariableName.Value] = new Variable { Name = body.VariableName.Value, Table = t };
    }

    // ---------------- evaluation ----------------
    public object Eval(ExecContext c, ScalarExpression e, Database db = null)
    {
        switch (e)
        {
            case IntegerLiteral i: return long.Parse(i.Value);
            case StringLiteral s: return s.Value;
            case NullLiteral: return null;
            case VariableReference v: return (c.Var(v.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{v.Name}\".")).Value;
        }
        var tr = new Translator(c, db ?? c.Db);
        string sql = "SELECT " + tr.E(e);
        var r = RunQuery(c, sql, tr.Args);
        return r.Rows.Count > 0 ? r.Rows[0][0] : null;
    }
    bool Truth(ExecContext c, BooleanExpression b)
    {
        var tr = new Translator(c);
        var r = RunQuery(c, "SELECT CASE WHEN " + tr.Bool(b) + " THEN 1 ELSE 0 END", tr.Args);
        return r.Rows.Count > 0 && r.Rows[0][0] is long l && l == 1;
    }
    public QueryResult RunQuery(ExecContext c, string sql, List<object> args)
    {
        var prev = Functions.Ctx; Functions.Ctx = c;
        try
        {
            if (Server.Trace) Console.Error.WriteLine("SQLITE: " + sql);
            return Server.Store.Query(sql, args);
        }
        finally { Functions.Ctx = prev; }
    }
    public int RunExec(ExecContext c, string sql, List<object> args, Func<string, SqlError> map = null)
    {
        var prev = Functions.Ctx; Functions.Ctx = c;
        try
        {
            if (Server.Trace) Console.Error.WriteLine("SQLITE: " + sql);
            return Server.Store.Exec(sql, args);
        }
        catch (SqlError e) when (map != null && e.Number == 50000 && e.Message.Contains("storage engine failed"))
        {
            throw map(e.Message) ?? e;
        }
        finally { Functions.Ctx = prev; }
    }

    public object GlobalVariable(ExecContext c, string name) => name.ToUpperInvariant() switch
    {
        "@@VERSION" => Server.VersionText,
        "@@SERVERNAME" => Server.Name,
        "@@SERVICENAME" => "MSSQLSERVER",
        "@@SPID" => (long)c.Session.Spid,
        "@@ROWCOUNT" => c.Session.RowCount,
        "@@ERROR" => (long)c.Session.LastError,
        "@@IDENTITY" => c.Session.Identity,
        "@@TRANCOUNT" => (long)c.Session.TranCount,
        "@@NESTLEVEL" => (long)c.Depth,
        "@@LANGUAGE" => "us_english",
        "@@LANGID" => 0L,
        "@@MAX_PRECISION" => 38L,
        "@@DATEFIRST" => 7L,
        "@@TEXTSIZE" => 2147483647L,
        "@@LOCK_TIMEOUT" => -1L,
        "@@OPTIONS" => 5496L,
        "@@FETCH_STATUS" => -1L,
        "@@PROCID" => 0L,
        "@@MICROSOFTVERSION" => (10L << 24) + Server.Build,
        "@@DBTS" => BitConverter.GetBytes(2000L).Reverse().ToArray(),
        _ => throw SqlError.NotSupported("global variable " + name)
    };

    public string UserName(ExecContext c, Database db)
    {
        db ??= c.Db;
        if (Server.IsSysAdmin(c.Session.Login)) return "dbo";
        var p = db.Principals.FirstOrDefault(x => x.LoginName != null && x.LoginName.Equals(c.Session.Login.Name, StringComparison.OrdinalIgnoreCase));
        return p?.Name ?? "guest";
    }
    public string DefaultSchema(ExecContext c, Database db)
    {
        if (c.SchemaOverride != null) return c.SchemaOverride;
        var p = db.Principal(UserName(c, db));
        return p?.DefaultSchema ?? "dbo";
    }

    /// <summary>A user-defined alias type by name, as its base type marked with the alias; null when there is none.</summary>
    public SqlType AliasType(Database db, string name)
    {
        var ut = db.Types.FirstOrDefault(t => t.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        if (ut == null) return null;
        if (ut.Table != null) throw SqlError.NotSupported($"the table type {name} as the type of a column, variable or parameter");
        var b = ut.Base;
        return new SqlType(b.Name, b.Length, b.Precision, b.Scale) { IsSysname = b.IsSysname, Alias = ut };
    }

    public object ServerProperty(ExecContext c, string p) => p?.ToLowerInvariant() switch
    {
        "productversion" => Server.ProductVersion,
        "productlevel" => "SP1",
        "edition" => "Developer Edition (64-bit)",
        "editionid" => (long)-2117995310,
        "engineedition" => 3L,
        "servername" => Server.Name,
        "machinename" => Server.Name,
        "instancename" => null,
        "collation" => "SQL_Latin1_General_CP1_CI_AS",
        "collationid" => 872468488L,
        "isclustered" => 0L,
        "isfulltextinstalled" => 0L,
        "isintegratedsecurityonly" => 0L,
        "issingleuser" => 0L,
        "lcid" => 1033L,
        "processid" => (long)Environment.ProcessId,
        "licensetype" => "DISABLED",
        "buildclrversion" => "v2.0.50727",
        "comparisonstyle" => 196609L,
        "resourceversion" => Server.ProductVersion,
        "sqlcharset" => 1L, "sqlcharsetname" => "iso_1", "sqlsortorder" => 52L, "sqlsortordername" => "nocase_iso",
        _ => null
    };
    public object DatabaseProperty(Database d, string p)
    {
        if (d == null) return null;
        return p?.ToLowerInvariant() switch
        {
            "collation" => "SQL_Latin1_General_CP1_CI_AS",
            "status" => "ONLINE",
            "updateability" => "READ_WRITE",
            "useraccess" => "MULTI_USER",
            "recovery" => d.Name is "master" or "msdb" or "tempdb" ? "SIMPLE" : "FULL",
            "version" => 655L,
            "isautoclose" => 0L, "isautoshrink" => 0L, "isfulltextenabled" => 0L, "isansinullsenabled" => 0L, "isarithmeticabortenabled" => 0L,
            "isautocreatestatistics" => 1L, "isautoupdatestatistics" => 1L, "isinstandby" => 0L, "ispublished" => 0L, "issubscribed" => 0L,
            "sqlsortorder" => 52L, "lcid" => 1033L, "comparisonstyle" => 196609L,
            _ => null
        };
    }
    public object LoginBySid(object sid)
    {
        if (sid is not byte[] b) return null;
        return Server.Logins.FirstOrDefault(l => l.Sid.SequenceEqual(b))?.Name;
    }

    // ---------------- name resolution ----------------
    /// <summary>Splits "[db].[schema].[name]" style names into parts.</summary>
    public static List<string> SplitName(string name)
    {
        var parts = new List<string>(); var sb = new StringBuilder(); bool br = false, q = false;
        for (int i = 0; i < name.Length; i++)
        {
            char ch = name[i];
            if (br) { if (ch == ']') { if (i + 1 < name.Length && name[i + 1] == ']') { sb.Append(']'); i++; } else br = false; } else sb.Append(ch); }
            else if (q) { if (ch == '"') q = false; else sb.Append(ch); }
            else if (ch == '[') br = true;
            else if (ch == '"') q = true;
            else if (ch == '.') { parts.Add(sb.ToString().Trim()); sb.Clear(); }
            else sb.Append(ch);
        }
        parts.Add(sb.ToString().Trim());
        return parts;
    }

    public DbObject Resolve(Database db, string schema, string name, ExecContext c)
    {
        if (schema != null) return db.Find(schema, name);
        return db.Find(DefaultSchema(c, db), name) ?? db.Find("dbo", name);
    }

    public DbObject ResolveTable(ExecContext c, SchemaObjectName so, out Database db)
    {
        db = c.Db;
        string name = so.BaseIdentifier.Value;
        string display = string.Join(".", so.Identifiers.Select(i => i.Value));
        if (name.StartsWith('#'))
            return c.Session.TempTables.TryGetValue(name, out var tt) ? tt : throw SqlError.InvalidObject(display);
        if (so.DatabaseIdentifier != null) db = Server.FindDatabase(so.DatabaseIdentifier.Value) ?? throw SqlError.InvalidObject(display);
        if (so.SchemaIdentifier != null && CatalogViews.Find(so.SchemaIdentifier.Value, name) != null)
            throw new SqlError(259, "Ad hoc updates to system catalogs are not allowed.");
        var o = Resolve(db, so.SchemaIdentifier?.Value, name, c);
        if (o != null && o.Type == "SN")
        {
            var parts = SplitName(o.BaseObjectName);
            var sn = new SchemaObjectName();
            foreach (var p in parts) sn.Identifiers.Add(new Identifier { Value = p });
            var saved = c.Db; c.Db = db;
            try { return ResolveTable(c, sn, out db); } finally { c.Db = saved; }
        }
        if (o == null || o.Type != "U") throw SqlError.InvalidObject(display);
        return o;
    }

    readonly Dictionary<(int, int), (DateTime, TSqlStatement)> moduleCache = new();
    public TSqlStatement ParseModule(Database db, DbObject o)
    {
        if (moduleCache.TryGetValue((db.Id, o.Id), out var cached) && cached.Item1 == o.Modified) return cached.Item2;
        var frag = NewParser().Parse(new StringReader(o.Definition), out var errors);
        if (errors.Count > 0) throw new SqlError(102, $"stand-in SQL Server: the stored definition of '{o.Name}' does not parse: {errors[0].Message}");
        var st = ((TSqlScript)frag).Batches[0].Statements[0];
        moduleCache[(db.Id, o.Id)] = (o.Modified, st);
        return st;
    }

    // ---------------- SELECT ----------------
    void Select(ExecContext c, SelectStatement s)
    {
        if (s.Into != null) { SelectInto(c, s); return; }
        var qs = First(s.QueryExpression);
        bool assign = qs != null && qs.SelectElements.Count > 0 && qs.SelectElements.All(e => e is SelectSetVariable);
        if (!assign && qs != null && qs.SelectElements.Any(e => e is SelectSetVariable))
            throw new SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
        var rs = Query(c, s, out int count);
        c.Session.RowCount = count;
        if (assign)
        {
            if (rs.Rows.Count > 0)
            {
                var last = rs.Rows[^1];
                for (int i = 0; i < qs.SelectElements.Count; i++)
                {
                    var sv = (SelectSetVariable)qs.SelectElements[i];
                    var v = c.Var(sv.Variable.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{sv.Variable.Name}\".");
                    Assign(v, sv.AssignmentKind, last[i]);
                }
            }
            return;
        }
        Send(c, rs, 0xC1);
    }
    static QuerySpecification First(QueryExpression q) => q switch
    {
        QuerySpecification qs => qs, BinaryQueryExpression b => First(b.FirstQueryExpression), QueryParenthesisExpression p => First(p.QueryExpression), _ => null
    };

    public void Send(ExecContext c, ResultSet rs, ushort curCmd)
    {
        if (c.Capture != null) { c.Capture.Add(rs); return; }
        c.Out.Result(rs);
        c.Out.Done((ushort)(c.Session.NoCount ? 0 : 0x10), curCmd, rs.Rows.Count, (byte)(c.Depth > 0 ? 0xFF : 0xFD));
    }
    public void DoneCount(ExecContext c, ushort curCmd, long count)
    {
        c.Session.RowCount = count;
        if (c.Capture != null) return;
        if (!c.Session.NoCount) c.Out.Done(0x10, curCmd, count, (byte)(c.Depth > 0 ? 0xFF : 0xFD));
    }

    public ResultSet Query(ExecContext c, SelectStatement s, out int count, Database db = null)
    {
        var tr = new Translator(c, db);
        string sql = tr.Select(s);
        var qr = RunQuery(c, sql, tr.Args);
        count = qr.Rows.Count;
        return ToResultSet(qr, tr.HasStar ? null : tr.StaticTypes);
    }

    public static ResultSet ToResultSet(QueryResult qr, List<SqlType> statics)
    {
        var rs = new ResultSet { Rows = qr.Rows };
        for (int i = 0; i < qr.Names.Count; i++)
        {
            string name = qr.Names[i].StartsWith(Translator.NoName) ? "" : qr.Names[i];
            var t = SqlType.Parse(qr.DeclTypes[i]);
            if (t == null && statics != null && i < statics.Count) t = statics[i];
            if (t == null)
            {
                foreach (var row in qr.Rows)
                {
                    var vt = SqlType.OfValue(row[i]);
                    if (vt == null) continue;
                    if (t == null || (t.Name == "int" && vt.Name is "bigint" or "float") || (t.IsNumeric && vt.IsString)) t = vt;
                }
                t ??= SqlType.Int;
            }
            if (t.IsString && !t.IsMax)
            {
                int max = 0;
                foreach (var row in qr.Rows) if (row[i] != null) max = Math.Max(max, (SqlType.Str(row[i]) ?? "").Length);
                if (max > t.Length) t = max > 4000 ? SqlType.NVarCharMax : new SqlType(t.Name is "char" or "varchar" ? "varchar" : "nvarchar", Math.Max(max, Math.Min(4000, Math.Max(t.Length, 1))));
            }
            rs.Columns.Add(new Column(name, t));
        }
        return rs;
    }

    /// <summary>Puts a computed result into a temporary SQLite table for the current statement.</summary>
    public string Materialize(ExecContext c, ResultSet rs)
    {
        string name = "tvf_" + (++tempCounter);
        var cols = rs.Columns.Select((col, i) => Q(string.IsNullOrEmpty(col.Name) ? "col" + i : col.Name) + " " + StorageDecl(col.Type) + (col.Type.IsString ? " COLLATE TSQL_CI" : ""));
        Server.Store.Exec($"CREATE TABLE temp.{Q(name)} ({string.Join(", ", cols)})");
        string ins = $"INSERT INTO temp.{Q(name)} VALUES ({string.Join(", ", rs.Columns.Select((_, i) => "?" + (i + 1)))})";
        foreach (var row in rs.Rows) Server.Store.Exec(ins, row);
        c.TempNames.Add(name);
        return name;
    }

    public static string StorageDecl(SqlType t) => t.IsSysname ? "nvarchar(128)" : t.Name switch
    {
        "sql_variant" => "sql_variant_blob",
        "xml" => "xml_text",
        _ => t.Length == -1 && t.TI.HasLength ? t.Name + "_max" : t.Decl
    };

    // ---------------- EXEC and modules ----------------
    void Execute(ExecContext c, ExecuteStatement es)
    {
        var spec = es.ExecuteSpecification;
        if (spec.ExecuteContext != null) throw SqlError.NotSupported("EXECUTE AS in EXEC");
        if (spec.LinkedServer != null) throw SqlError.NotSupported("EXEC ... AT linked server");
        switch (spec.ExecutableEntity)
        {
            case ExecutableStringList sl:
                {
                    var text = string.Concat(sl.Strings.Select(x => SqlType.Str(Eval(c, x))));
                    RunDynamic(c, text, null, new List<ProcArg>());
                    return;
                }
            case ExecutableProcedureReference pr:
                {
                    List<string> parts; string display;
                    if (pr.ProcedureReference.ProcedureVariable != null)
                    {
                        display = SqlType.Str(Eval(c, pr.ProcedureReference.ProcedureVariable));
                        parts = SplitName(display);
                    }
                    else
                    {
                        var so = pr.ProcedureReference.ProcedureReference.Name;
                        if (so.ServerIdentifier != null) throw SqlError.NotSupported("remote procedure calls");
                        parts = so.Identifiers.Select(i => i.Value).ToList();
                        display = string.Join(".", parts);
                    }
                    var args = pr.Parameters.Select(p => new ProcArg
                    {
                        Name = p.Variable?.Name,
                        IsDefault = p.ParameterValue is DefaultLiteral,
                        Value = p.ParameterValue is DefaultLiteral ? DefaultMarker
                            : p.ParameterValue is ColumnReferenceExpression cr && cr.MultiPartIdentifier?.Count == 1 ? cr.MultiPartIdentifier.Identifiers[0].Value
                            : Eval(c, p.ParameterValue),
                        Output = p.IsOutput,
                        OutVar = p.IsOutput ? p.ParameterValue as VariableReference : null
                    }).ToList();
                    int rc = CallProcedure(c, parts, display, args, c.Depth + 1);
                    if (c.Capture == null && c.Depth == 0) { c.Out.ReturnStatus(rc); c.Out.Done(0, 0xE0, 0, 0xFE); }
                    foreach (var a in args.Where(a => a.OutVar != null))
                    {
                        var v = c.Var(a.OutVar.Name);
                        if (v != null) v.Value = v.Type.Convert(a.Value);
                    }
                    if (spec.Variable != null) { var v = c.Var(spec.Variable.Name); if (v != null) v.Value = (long)rc; }
                    return;
                }
        }
        throw SqlError.NotSupported("EXEC of " + spec.ExecutableEntity.GetType().Name);
    }

    /// <summary>Calls a procedure by name (system procedure, sp_executesql or user procedure); returns its return status.</summary>
    public int CallProcedure(ExecContext c, List<string> parts, string display, List<ProcArg> args, int depth)
    {
        string name = parts[^1], schema = parts.Count > 1 ? parts[^2] : null, dbName = parts.Count > 2 ? parts[^3] : null;
        var db = c.Db;
        if (!string.IsNullOrEmpty(dbName)) db = Server.FindDatabase(dbName) ?? throw new SqlError(2812, $"Could not find stored procedure '{display}'.");
        if (string.IsNullOrEmpty(schema)) schema = null;
        bool sysSchema = schema == null || schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) || schema.Equals("sys", StringComparison.OrdinalIgnoreCase);
        if (sysSchema && name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var stmt = args.Count > 0 ? SqlType.Str(args[0].Value) : null;
            if (stmt == null) throw new SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
            RunDynamic(c, stmt, args.Count > 1 ? SqlType.Str(args[1].Value) : null, args.Skip(2).ToList(), db);
            return 0;
        }
        if (sysSchema && SystemProcs.Procs.TryGetValue(name, out var handler))
        {
            var child = c.Child(db, name); child.Depth = depth;
            if (child.Capture == null && c.Capture != null) child.Capture = c.Capture;
            return handler(this, child, new ProcCall(args, name));
        }
        var obj = Resolve(db, schema, name, c);
        if (obj != null && obj.Type == "P") return RunProcedure(c, db, obj, args, depth);
        if (sysSchema && SystemProcs.Known.Contains(name)) throw SqlError.NotSupported("system procedure " + name);
        throw new SqlError(2812, $"Could not find stored procedure '{display}'.");
    }

    void RunDynamic(ExecContext c, string text, string paramDecl, List<ProcArg> args, Database db = null)
    {
        var child = c.Child(db ?? c.Db, null);
        child.Depth = Math.Max(c.Depth, 1);
        child.BatchText = text;
        child.ProcName = null;
        if (!string.IsNullOrWhiteSpace(paramDecl))
        {
            var decl = Regex.Replace(paramDecl, @"(?<![@\w])(OUTPUT|OUT)\b", "", RegexOptions.IgnoreCase);
            var frag = NewParser().Parse(new StringReader("DECLARE " + decl), out var errs);
            if (errs.Count > 0) throw new SqlError(102, "Incorrect syntax in the parameter list of sp_executesql: " + errs[0].Message);
            var dv = (DeclareVariableStatement)((TSqlScript)frag).Batches[0].Statements[0];
            int pos = 0;
            foreach (var d in dv.Declarations)
            {
                var v = new Variable { Name = d.VariableName.Value, Type = SqlType.From(d.DataType, n => AliasType(c.Db, n)) };
                var a = args.FirstOrDefault(x => x.Name != null && x.Name.Equals(v.Name, StringComparison.OrdinalIgnoreCase)) ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null);
                pos++;
                if (a != null && !ReferenceEquals(a.Value, DefaultMarker)) v.Value = v.Type.Convert(a.Value);
                else if (d.Value != null) v.Value = v.Type.Convert(Eval(c, d.Value));
                else throw new SqlError(8178, $"The parameterized query '({paramDecl})' expects the parameter '{v.Name}', which was not supplied.");
                child.Vars[v.Name] = v;
            }
        }
        var script = NewParser().Parse(new StringReader(text), out var errors);
        if (errors.Count > 0) throw new SqlError(102, errors[0].Message, 15);
        try
        {
            foreach (var b in ((TSqlScript)script).Batches) foreach (var st in b.Statements) Exec(child, st);
        }
        catch (ReturnSignal) { }
        finally { EndScope(child); }
        foreach (var a in args.Where(a => a.Output && a.Name != null))
            if (child.Vars.TryGetValue(a.Name, out var v)) a.Value = v.Value;
    }

    List<Variable> BindParams(ExecContext c, DbObject obj, IList<ProcedureParameter> decl, List<ProcArg> args, bool function)
    {
        var vars = new List<Variable>();
        foreach (var a in args.Where(a => a.Name != null))
            if (!decl.Any(p => p.VariableName.Value.Equals(a.Name, StringComparison.OrdinalIgnoreCase)))
                throw new SqlError(8145, $"{a.Name} is not a parameter for procedure {obj.Name}.");
        for (int i = 0; i < decl.Count; i++)
        {
            var p = decl[i];
            var v = new Variable { Name = p.VariableName.Value, Type = SqlType.From(p.DataType, n => AliasType(c.Db, n)) };
            ProcArg a = function ? (i < args.Count ? args[i] : null)
                : args.FirstOrDefault(x => x.Name != null && x.Name.Equals(v.Name, StringComparison.OrdinalIgnoreCase)) ?? (i < args.Count && args[i].Name == null ? args[i] : null);
            if (a != null && !ReferenceEquals(a.Value, DefaultMarker)) v.Value = v.Type.Convert(a.Value);
            else if (p.Value != null) v.Value = v.Type.Convert(Eval(c, p.Value));
            else if (function && a == null) throw new SqlError(313, $"An insufficient number of arguments were supplied for the procedure or function {obj.Name}.");
            else if (!function || a != null) throw new SqlError(201, $"Procedure or function '{obj.Name}' expects parameter '{v.Name}', which was not supplied.");
            vars.Add(v);
        }
        if (function && args.Count > decl.Count) throw new SqlError(8144, $"Procedure or function {obj.Name} has too many arguments specified.");
        if (!function && args.Count(a => a.Name == null) > decl.Count) throw new SqlError(8144, $"Procedure or function {obj.Name} has too many arguments specified.");
        return vars;
    }

    int RunProcedure(ExecContext c, Database db, DbObject obj, List<ProcArg> args, int depth)
    {
        var st = ParseModule(db, obj);
        var body = st as ProcedureStatementBody ?? throw new SqlError(2812, $"Could not find stored procedure '{obj.Name}'.");
        var child = c.Child(db, obj.Name); child.Depth = depth;
        var vars = BindParams(child, obj, body.Parameters, args, false);
        foreach (var v in vars) child.Vars[v.Name] = v;
        int rc = 0;
        try { ExecList(child, body.StatementList); }
        catch (ReturnSignal r) { rc = r.Value == null ? 0 : (int)(long)SqlType.Int.Convert(r.Value); }
        finally { EndScope(child); }
        for (int i = 0; i < body.Parameters.Count; i++)
        {
            if (!body.Parameters[i].Modifier.HasFlag(ParameterModifier.Output)) continue;
            var a = args.FirstOrDefault(x => x.Name != null && x.Name.Equals(vars[i].Name, StringComparison.OrdinalIgnoreCase)) ?? (i < args.Count && args[i].Name == null ? args[i] : null);
            if (a != null && a.Output) a.Value = vars[i].Value;
        }
        return rc;
    }

    public object CallScalarFunction(ExecContext c, int dbId, int objId, object[] args)
    {
        var db = Server.FindDatabase(dbId); var obj = db.Obj(objId);
        var fn = (FunctionStatementBody)ParseModule(db, obj);
        var child = c.Child(db, obj.Name);
        child.Capture = new List<ResultSet>();
        var vars = BindParams(child, obj, fn.Parameters, args.Select(a => new ProcArg { Value = a }).ToList(), true);
        foreach (var v in vars) child.Vars[v.Name] = v;
        var rt = SqlType.From(((ScalarFunctionReturnType)fn.ReturnType).DataType, n => AliasType(db, n));
        try { ExecList(child, fn.StatementList); }
        catch (ReturnSignal r) { return rt.Convert(r.Value); }
        catch (SqlErrorAt e) { throw e.Error; }
        finally { EndScope(child); }
        throw new SqlError(50000, $"stand-in SQL Server: function {obj.Name} ended without RETURN");
    }

    public ResultSet RunTableFunction(ExecContext c, Database db, DbObject obj, List<object> args)
    {
        var fn = (FunctionStatementBody)ParseModule(db, obj);
        var child = c.Child(db, obj.Name);
        child.Capture = new List<ResultSet>();
        var vars = BindParams(child, obj, fn.Parameters, args.Select(a => new ProcArg { Value = a }).ToList(), true);
        foreach (var v in vars) child.Vars[v.Name] = v;
        try
        {
            if (fn.ReturnType is SelectFunctionReturnType sr)
                return Query(child, sr.SelectStatement, out _, db);
            if (fn.ReturnType is TableValuedFunctionReturnType tv)
            {
                DeclareTable(child, tv.DeclareTableVariableBody);
                try { ExecList(child, fn.StatementList); } catch (ReturnSignal) { }
                var t = child.Var(tv.DeclareTableVariableBody.VariableName.Value).Table;
                var qr = RunQuery(child, $"SELECT * FROM temp.{Q(t.SqliteName)}", new List<object>());
                var rs = ToResultSet(qr, null);
                for (int i = 0; i < rs.Columns.Count && i < t.Columns.Count; i++) rs.Columns[i].Type = t.Columns[i].Type;
                return rs;
            }
        }
        catch (SqlErrorAt e) { throw e.Error; }
        finally { EndScope(child); }
        throw SqlError.NotSupported("table function kind of " + obj.Name);
    }
}
