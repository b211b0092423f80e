// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// Translates parsed T-SQL queries and expressions into SQLite SQL over the stand-in's storage.
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using static SqlServerStandIn.Store;

namespace SqlServerStandIn;

public sealed class Translator
{
    readonly ExecContext ctx; readonly Engine eng;
    public readonly List<object> Args;
    Database db;
    readonly Dictionary<string, string> cteNames = new(StringComparer.OrdinalIgnoreCase);
    int noname;
    public const string NoName = "__noname_";
    // Column types of the table sources seen so far (by alias), for the types of expressions.
    readonly List<(string Alias, Dictionary<string, SqlType> Cols)> scopes = new();
    IEnumerable<(string, SqlType)> lastCols;
    void Register(string alias, IEnumerable<(string, SqlType)> cols)
    {
        if (cols == null) return;
        var d = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
        foreach (var (n, t) in cols) d.TryAdd(n, t);
        scopes.Add((alias, d));
    }
    static IEnumerable<(string, SqlType)> ColsOf(IEnumerable<ColumnDef> cols) => cols.Select(c => (c.Name, c.Type));
    SqlType ColType(ColumnReferenceExpression c)
    {
        if (c.ColumnType != ColumnType.Regular) return null;
        var ids = c.MultiPartIdentifier.Identifiers; string col = ids[^1].Value;
        if (ids.Count > 1)
            return scopes.LastOrDefault(s => s.Alias.Equals(ids[^2].Value, StringComparison.OrdinalIgnoreCase)).Cols?.GetValueOrDefault(col);
        var found = scopes.Select(s => s.Cols.GetValueOrDefault(col)).Where(t => t != null).ToList();
        return found.Count > 0 && found.All(t => t.Decl == found[0].Decl) ? found[0] : null;
    }

    public Translator(ExecContext c, Database database = null, List<object> args = null)
    { ctx = c; eng = c.Engine; db = database ?? c.Db; Args = args ?? new List<object>(); }

    string Param(object v) { Args.Add(SqlType.ToStorage(v)); return "?" + Args.Count; }
    static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    // ---------------- queries ----------------
    public string Select(SelectStatement s) => With(s.WithCtesAndXmlNamespaces) + Query(s.QueryExpression, true);

    string With(WithCtesAndXmlNamespaces w)
    {
        if (w == null) return "";
        if (w.XmlNamespaces != null) throw SqlError.NotSupported("WITH XMLNAMESPACES");
        var parts = new List<string>();
        foreach (var cte in w.CommonTableExpressions)
        {
            cteNames[cte.ExpressionName.Value] = cte.ExpressionName.Value;
            string cols = cte.Columns.Count > 0 ? "(" + string.Join(", ", cte.Columns.Select(c => Q(c.Value))) + ")" : "";
            parts.Add(Q(cte.ExpressionName.Value) + cols + " AS (" + Nested(() => Query(cte.QueryExpression, false)) + ")");
        }
        return "WITH RECURSIVE " + string.Join(", ", parts) + " ";
    }

    public string Query(QueryExpression q, bool top)
    {
        if (q.ForClause is XmlForClause x && x.Options.Count == 1 && x.Options[0].OptionKind == XmlForClauseOptions.Path && (x.Options[0].Value?.Value ?? "") == ""
            && q is QuerySpecification xs && xs.SelectElements.Count == 1 && xs.SelectElements[0] is SelectScalarExpression { ColumnName: null })
        {
            // The string-concatenation idiom (SELECT ',' + name FROM ... FOR XML PATH('')).
            int k = noname; q.ForClause = null;
            try { return $"SELECT group_concat(tsql_xmlescape({Q(NoName + k)}), '') FROM ({Spec(xs)})"; }
            finally { q.ForClause = x; }
        }
        if (q.ForClause != null) throw SqlError.NotSupported("FOR XML / FOR BROWSE (other than FOR XML PATH('') string concatenation)");
        if (q.OffsetClause != null) throw SqlError.NotSupported("OFFSET/FETCH");
        switch (q)
        {
            case QuerySpecification qs: return Spec(qs);
            case QueryParenthesisExpression p:
                {
                    string inner = Query(p.QueryExpression, false);
                    return p.OrderByClause != null ? "SELECT * FROM (" + inner + ")" + OrderBy(p.OrderByClause) : inner;
                }
            case BinaryQueryExpression b:
                {
                    string op = b.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => b.All ? "UNION ALL" : "UNION",
                        BinaryQueryExpressionType.Except => "EXCEPT",
                        _ => "INTERSECT"
                    };
                    string l = Operand(b.FirstQueryExpression), r = Operand(b.SecondQueryExpression);
                    return l + " " + op + " " + r + OrderBy(b.OrderByClause);
                }
        }
        throw SqlError.NotSupported("query expression " + q.GetType().Name);
    }
    string Operand(QueryExpression q)
    {
        bool simple = q is QuerySpecification qs && qs.OrderByClause == null && qs.TopRowFilter == null;
        if (q is BinaryQueryExpression bq && bq.OrderByClause == null) return Query(q, false);
        string s = Query(q, false);
        return simple ? s : "SELECT * FROM (" + s + ")";
    }

    string Spec(QuerySpecification q)
    {
        var sb = new StringBuilder("SELECT ");
        if (q.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
        // FROM first, so that view and table names resolve before the select list refers to them.
        string from = q.FromClause != null ? " FROM " + string.Join(", ", q.FromClause.TableReferences.Select(Table)) : "";
        sb.Append(string.Join(", ", q.SelectElements.Select(SelectElement)));
        sb.Append(from);
        if (q.WhereClause != null) sb.Append(" WHERE ").Append(Where(q.WhereClause));
        if (q.GroupByClause != null)
        {
            if (q.GroupByClause.GroupByOption != GroupByOption.None) throw SqlError.NotSupported("GROUP BY WITH ROLLUP/CUBE");
            sb.Append(" GROUP BY ").Append(string.Join(", ", q.GroupByClause.GroupingSpecifications.Select(g =>
                g is ExpressionGroupingSpecification eg ? E(eg.Expression) : throw SqlError.NotSupported("grouping " + g.GetType().Name))));
        }
        if (q.HavingClause != null) sb.Append(" HAVING ").Append(Bool(q.HavingClause.SearchCondition));
        sb.Append(OrderBy(q.OrderByClause));
        if (q.TopRowFilter != null)
        {
            var te = q.TopRowFilter.Expression; while (te is ParenthesisExpression pe) te = pe.Expression;
            if (q.TopRowFilter.WithTies) throw SqlError.NotSupported("TOP ... WITH TIES");
            if (!q.TopRowFilter.Percent) sb.Append(" LIMIT ").Append(E(q.TopRowFilter.Expression));
            else if (!(te is IntegerLiteral il && il.Value == "100")) throw SqlError.NotSupported("TOP ... PERCENT other than 100 PERCENT");
        }
        return sb.ToString();
    }
    public string Where(WhereClause w)
    {
        if (w.Cursor != null) throw SqlError.NotSupported("WHERE CURRENT OF");
        return Bool(w.SearchCondition);
    }
    string OrderBy(OrderByClause o)
    {
        if (o == null) return "";
        return " ORDER BY " + string.Join(", ", o.OrderByElements.Select(e =>
            (e.Expression is IntegerLiteral ? E(e.Expression) : "(" + E(e.Expression) + ") COLLATE TSQL_CI") + (e.SortOrder == SortOrder.Descending ? " DESC" : "")));
    }

    public List<SqlType> StaticTypes = new();
    public bool HasStar;
    /// <summary>Translates a nested query (CTE, derived table, subquery) without adding its select list to the statement's column types.</summary>
    string Nested(Func<string> translate)
    {
        var types = StaticTypes; bool star = HasStar;
        StaticTypes = new(); HasStar = false;
        try { return translate(); }
        finally { StaticTypes = types; HasStar = star; }
    }
    string SelectElement(SelectElement se)
    {
        switch (se)
        {
            case SelectStarExpression star:
                HasStar = true;
                return star.Qualifier != null ? Q(star.Qualifier.Identifiers[^1].Value) + ".*" : "*";
            case SelectScalarExpression sc:
                {
                    string e = E(sc.Expression);
                    StaticTypes.Add(TypeOf(sc.Expression));
                    if (sc.ColumnName != null) return e + " AS " + Q(sc.ColumnName.Value);
                    if (sc.Expression is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular) return e + " AS " + Q(cr.MultiPartIdentifier.Identifiers[^1].Value);
                    return e + " AS " + Q(NoName + (noname++));
                }
            case SelectSetVariable sv:
                StaticTypes.Add(null);
                return E(sv.Expression) + " AS " + Q(NoName + (noname++));
        }
        throw SqlError.NotSupported("select element " + se.GetType().Name);
    }

    // ---------------- tables ----------------
    string Table(TableReference t)
    {
        switch (t)
        {
            case NamedTableReference n:
                {
                    var so = n.SchemaObject;
                    string alias = n.Alias?.Value ?? so.BaseIdentifier.Value;
                    if (n.TableSampleClause != null) throw SqlError.NotSupported("TABLESAMPLE");
                    lastCols = null;
                    string src = Source(so);
                    Register(alias, lastCols);
                    return src + " AS " + Q(alias);
                }
            case QualifiedJoin j:
                {
                    string type = j.QualifiedJoinType switch
                    {
                        QualifiedJoinType.Inner => "INNER JOIN", QualifiedJoinType.LeftOuter => "LEFT JOIN",
                        QualifiedJoinType.RightOuter => "RIGHT JOIN", _ => "FULL JOIN"
                    };
                    return Table(j.FirstTableReference) + " " + type + " " + Table(j.SecondTableReference) + " ON " + Bool(j.SearchCondition);
                }
            case UnqualifiedJoin u:
                if (u.UnqualifiedJoinType != UnqualifiedJoinType.CrossJoin) throw SqlError.NotSupported("CROSS APPLY / OUTER APPLY");
                return Table(u.FirstTableReference) + " CROSS JOIN " + Table(u.SecondTableReference);
            case JoinParenthesisTableReference jp:
                return "(" + Table(jp.Join) + ")";
            case QueryDerivedTable d:
                {
                    string q = Nested(() => Query(d.QueryExpression, false));
                    if (d.Columns.Count > 0)
                        q = "WITH " + Q("__dt") + "(" + string.Join(", ", d.Columns.Select(c => Q(c.Value))) + ") AS (" + q + ") SELECT * FROM " + Q("__dt");
                    return "(" + q + ") AS " + Q(d.Alias?.Value ?? "__derived");
                }
            case InlineDerivedTable v:
                {
                    string rows = string.Join(", ", v.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(E)) + ")"));
                    string cols = v.Columns.Count > 0 ? "(" + string.Join(", ", v.Columns.Select(c => Q(c.Value))) + ")" : "";
                    return "(WITH " + Q("__v") + cols + " AS (VALUES " + rows + ") SELECT * FROM " + Q("__v") + ") AS " + Q(v.Alias?.Value ?? "__values");
                }
            case VariableTableReference vt:
                {
                    var v = ctx.Var(vt.Variable.Name);
                    if (v?.Table == null) throw new SqlError(1087, $"Must declare the table variable \"{vt.Variable.Name}\".");
                    Register(vt.Alias?.Value ?? vt.Variable.Name, ColsOf(v.Table.Columns));
                    return "temp." + Q(v.Table.SqliteName) + " AS " + Q(vt.Alias?.Value ?? vt.Variable.Name);
                }
            case SchemaObjectFunctionTableReference f:
                return Tvf(f.SchemaObject, f.Parameters, f.Alias?.Value ?? f.SchemaObject.BaseIdentifier.Value);
            case BuiltInFunctionTableReference bf:
                return Tvf(new SchemaObjectName { Identifiers = { new Identifier { Value = "sys" }, bf.Name } }, bf.Parameters, bf.Alias?.Value ?? bf.Name.Value);
        }
        throw SqlError.NotSupported("table source " + t.GetType().Name);
    }

    static string Display(SchemaObjectName so) => string.Join(".", so.Identifiers.Select(i => i.Value));

    /// <summary>SQL text for a named table, view, synonym or catalog view.</summary>
    public string Source(SchemaObjectName so)
    {
        if (so.ServerIdentifier != null) throw SqlError.NotSupported("four-part names (linked servers)");
        string name = so.BaseIdentifier.Value, schema = so.SchemaIdentifier?.Value, dbName = so.DatabaseIdentifier?.Value;
        if (dbName == null && schema == null && cteNames.ContainsKey(name)) return Q(name);
        if (dbName == null && schema == null && ctx.TriggerTables != null && ctx.TriggerTables.TryGetValue(name, out var tt0)) return "temp." + Q(tt0);
        if (name.StartsWith('#'))
        {
            if (ctx.Session.TempTables.TryGetValue(name, out var tt)) { lastCols = ColsOf(tt.Columns); return "temp." + Q(tt.SqliteName); }
            throw SqlError.InvalidObject(name);
        }
        var target = db;
        if (dbName != null) target = eng.Server.FindDatabase(dbName) ?? throw SqlError.InvalidObject(Display(so));
        var view = CatalogViews.Find(schema, name);
        if (view != null)
        {
            var vdb = view.ServerScope ? eng.Server.FindDatabase("master") : target;
            eng.Views.Ensure(vdb, view);
            lastCols = view.Shape.Columns.Select(c => (c.Name, c.Type));
            return Alias(vdb) + "." + Q(view.SqliteName);
        }
        var obj = eng.Resolve(target, schema, name, ctx);
        if (obj == null) throw SqlError.InvalidObject(Display(so));
        return ObjectSource(target, obj, Display(so));
    }

    string ObjectSource(Database target, DbObject obj, string display)
    {
        if (obj.Type is "U" or "V") lastCols = ColsOf(obj.Columns);
        switch (obj.Type)
        {
            case "U":
                eng.Server.Store.Attach(target);
                return Alias(target) + "." + Q(obj.SqliteName);
            case "V":
                {
                    var cv = eng.ParseModule(target, obj) as CreateViewStatement;
                    var inner = new Translator(ctx, target, Args);
                    string q = inner.Select(cv.SelectStatement);
                    if (cv.Columns.Count > 0)
                        q = "WITH " + Q("__view") + "(" + string.Join(", ", cv.Columns.Select(c => Q(c.Value))) + ") AS (" + q + ") SELECT * FROM " + Q("__view");
                    return "(" + q + ")";
                }
            case "SN":
                {
                    var parts = Engine.SplitName(obj.BaseObjectName);
                    var so = new SchemaObjectName();
                    foreach (var p in parts) so.Identifiers.Add(new Identifier { Value = p });
                    var saved = db; db = target;
                    try { return Source(so); } finally { db = saved; }
                }
            case "IF": case "TF":
                throw new SqlError(216, $"Parameters were not supplied for the function '{display}'.");
        }
        throw SqlError.InvalidObject(display);
    }

    string Tvf(SchemaObjectName so, IList<ScalarExpression> ps, string alias)
    {
        var args = ps.Select(p => p is DefaultLiteral ? Engine.DefaultMarker : eng.Eval(ctx, p, db)).ToList();
        string name = so.BaseIdentifier.Value, schema = so.SchemaIdentifier?.Value;
        var target = so.DatabaseIdentifier != null ? eng.Server.FindDatabase(so.DatabaseIdentifier.Value) ?? throw SqlError.InvalidObject(Display(so)) : db;
        ResultSet rs;
        if ((schema == null || schema.Equals("sys", StringComparison.OrdinalIgnoreCase)) && SystemProcs.TableFunctions.TryGetValue(name, out var f))
            rs = f(eng, ctx, target, args);
        else
        {
            var obj = eng.Resolve(target, schema, name, ctx);
            if (obj == null || obj.Type is not ("IF" or "TF")) throw SqlError.InvalidObject(Display(so));
            rs = eng.RunTableFunction(ctx, target, obj, args);
        }
        Register(alias, rs.Columns.Select(c => (c.Name, c.Type)));
        return "temp." + Q(eng.Materialize(ctx, rs)) + " AS " + Q(alias);
    }

    // ---------------- boolean expressions ----------------
    public string Bool(BooleanExpression b)
    {
        switch (b)
        {
            case BooleanComparisonExpression c:
                {
                    string op = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => "=", BooleanComparisonType.NotEqualToBrackets => "<>", BooleanComparisonType.NotEqualToExclamation => "<>",
                        BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<", BooleanComparisonType.GreaterThanOrEqualTo => ">=",
                        BooleanComparisonType.LessThanOrEqualTo => "<=", BooleanComparisonType.NotLessThan => ">=", BooleanComparisonType.NotGreaterThan => "<=",
                        _ => throw SqlError.NotSupported("comparison " + c.ComparisonType)
                    };
                    return "(" + E(c.FirstExpression) + " " + op + " (" + E(c.SecondExpression) + ") COLLATE TSQL_CI)";
                }
            case BooleanBinaryExpression bb:
                return "(" + Bool(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression) + ")";
            case BooleanNotExpression n: return "(NOT " + Bool(n.Expression) + ")";
            case BooleanParenthesisExpression p: return "(" + Bool(p.Expression) + ")";
            case BooleanIsNullExpression isn: return "(" + E(isn.Expression) + (isn.IsNot ? " IS NOT NULL)" : " IS NULL)");
            case LikePredicate l:
                {
                    string s = "tsql_like(" + E(l.FirstExpression) + ", " + E(l.SecondExpression) + (l.EscapeExpression != null ? ", " + E(l.EscapeExpression) : "") + ")";
                    return l.NotDefined ? "(NOT " + s + ")" : s;
                }
            case InPredicate i:
                {
                    string rhs = i.Subquery != null ? Nested(() => Query(i.Subquery.QueryExpression, false)) : string.Join(", ", i.Values.Select(E));
                    return "((" + E(i.Expression) + ") COLLATE TSQL_CI" + (i.NotDefined ? " NOT IN (" : " IN (") + rhs + "))";
                }
            case ExistsPredicate ex: return "EXISTS (" + Nested(() => Query(ex.Subquery.QueryExpression, false)) + ")";
            case BooleanTernaryExpression t:
                return "((" + E(t.FirstExpression) + ") COLLATE TSQL_CI" + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
                    + E(t.SecondExpression) + " AND " + E(t.ThirdExpression) + ")";
            case SubqueryComparisonPredicate sq:
                {
                    string q = Nested(() => Query(sq.Subquery.QueryExpression, false)), e = E(sq.Expression);
                    if (sq.ComparisonType == BooleanComparisonType.Equals && sq.SubqueryComparisonPredicateType != SubqueryComparisonPredicateType.All)
                        return "((" + e + ") COLLATE TSQL_CI IN (" + q + "))";
                    if (sq.ComparisonType is BooleanComparisonType.NotEqualToBrackets or BooleanComparisonType.NotEqualToExclamation && sq.SubqueryComparisonPredicateType == SubqueryComparisonPredicateType.All)
                        return "((" + e + ") COLLATE TSQL_CI NOT IN (" + q + "))";
                    throw SqlError.NotSupported("ANY/ALL comparison " + sq.ComparisonType);
                }
        }
        throw SqlError.NotSupported("condition " + b.GetType().Name);
    }

    // ---------------- scalar expressions ----------------
    public string E(ScalarExpression e)
    {
        switch (e)
        {
            case ColumnReferenceExpression c:
                {
                    if (c.ColumnType == ColumnType.Wildcard) return "*";
                    if (c.ColumnType != ColumnType.Regular) throw SqlError.NotSupported("column reference " + c.ColumnType);
                    var ids = c.MultiPartIdentifier.Identifiers;
                    return ids.Count == 1 ? Q(ids[0].Value) : Q(ids[^2].Value) + "." + Q(ids[^1].Value);
                }
            case IntegerLiteral i: return i.Value;
            case NumericLiteral n: return n.Value;
            case RealLiteral r: return double.Parse(r.Value, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture);
            case MoneyLiteral m: return m.Value.TrimStart('$');
            case StringLiteral s: return Lit(s.Value);
            case NullLiteral: return "NULL";
            case BinaryLiteral b: return "X'" + (b.Value.Length > 2 ? b.Value.Substring(2) : "") + (b.Value.Length % 2 == 1 ? "0" : "") + "'";
            case DefaultLiteral: throw new SqlError(156, "Incorrect syntax near the keyword 'DEFAULT'.");
            case VariableReference v:
                {
                    var var = ctx.Var(v.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{v.Name}\".");
                    return Param(var.Value);
                }
            case GlobalVariableExpression g: return Param(eng.GlobalVariable(ctx, g.Name));
            case ParenthesisExpression p: return "(" + E(p.Expression) + ")";
            case UnaryExpression u:
                return u.UnaryExpressionType switch
                {
                    UnaryExpressionType.Negative => "(-" + E(u.Expression) + ")",
                    UnaryExpressionType.Positive => E(u.Expression),
                    _ => "(~" + E(u.Expression) + ")"
                };
            case BinaryExpression b:
                {
                    string l = E(b.FirstExpression), r = E(b.SecondExpression);
                    return b.BinaryExpressionType switch
                    {
                        BinaryExpressionType.Add => $"tsql_add({l}, {r})",
                        BinaryExpressionType.Subtract => $"tsql_sub({l}, {r})",
                        BinaryExpressionType.Multiply => $"({l} * {r})",
                        BinaryExpressionType.Divide => $"tsql_div({l}, {r})",
                        BinaryExpressionType.Modulo => $"tsql_mod({l}, {r})",
                        BinaryExpressionType.BitwiseAnd => $"({l} & {r})",
                        BinaryExpressionType.BitwiseOr => $"({l} | {r})",
                        _ => $"(({l} | {r}) - ({l} & {r}))"
                    };
                }
            case CastCall cc: return Cast(cc.Parameter, cc.DataType, null, cc.Collation);
            case ConvertCall cv: return Cast(cv.Parameter, cv.DataType, cv.Style, cv.Collation);
            case CoalesceExpression co:
                return co.Expressions.Count == 1 ? E(co.Expressions[0]) : "coalesce(" + string.Join(", ", co.Expressions.Select(E)) + ")";
            case NullIfExpression ni: return "nullif(" + E(ni.FirstExpression) + ", " + E(ni.SecondExpression) + ")";
            case SearchedCaseExpression sc:
                return "CASE " + string.Join(" ", sc.WhenClauses.Select(w => "WHEN " + Bool(w.WhenExpression) + " THEN " + E(w.ThenExpression)))
                    + (sc.ElseExpression != null ? " ELSE " + E(sc.ElseExpression) : "") + " END";
            case SimpleCaseExpression sc:
                return "CASE (" + E(sc.InputExpression) + ") COLLATE TSQL_CI " + string.Join(" ", sc.WhenClauses.Select(w => "WHEN " + E(w.WhenExpression) + " THEN " + E(w.ThenExpression)))
                    + (sc.ElseExpression != null ? " ELSE " + E(sc.ElseExpression) : "") + " END";
            case ScalarSubquery sq: return "(" + Nested(() => Query(sq.QueryExpression, false)) + ")";
            case ParameterlessCall pc:
                return pc.ParameterlessCallType switch
                {
                    ParameterlessCallType.CurrentTimestamp => "tsql_getdate()",
                    ParameterlessCallType.SystemUser => Param(ctx.Session.Login.Name),
                    _ => Param(eng.UserName(ctx, db))
                };
            case LeftFunctionCall lf: return "tsql_left(" + string.Join(", ", lf.Parameters.Select(E)) + ")";
            case RightFunctionCall rf: return "tsql_right(" + string.Join(", ", rf.Parameters.Select(E)) + ")";
            case FunctionCall f: return Func(f);
        }
        throw SqlError.NotSupported("expression " + e.GetType().Name);
    }

    string Cast(ScalarExpression value, DataTypeReference dt, ScalarExpression style, Identifier collation)
    {
        var t = SqlType.From(dt, n => eng.AliasType(db, n));
        if (dt is SqlDataTypeReference sd && sd.Parameters.Count == 0 && t.TI.HasLength) t.Length = 30;
        var src = TypeOf(value);
        string s = "tsql_convert(" + Lit(t.Decl) + ", " + E(value) + ", " + (style != null ? E(style) : "NULL") + (src != null ? ", " + Lit(src.Decl) : "") + ")";
        if (collation != null) s += " COLLATE " + Collation(collation.Value);
        return s;
    }
    static string Collation(string name) => name.Contains("_CS", StringComparison.OrdinalIgnoreCase) || name.EndsWith("_BIN", StringComparison.OrdinalIgnoreCase) || name.EndsWith("_BIN2", StringComparison.OrdinalIgnoreCase) ? "TSQL_CS" : "TSQL_CI";

    static readonly HashSet<string> aggregates = new(StringComparer.OrdinalIgnoreCase) { "COUNT", "COUNT_BIG", "SUM", "AVG", "MIN", "MAX", "STDEV", "VAR" };
    static readonly HashSet<string> windowOnly = new(StringComparer.OrdinalIgnoreCase) { "ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE" };
    static readonly HashSet<string> dateParts = new(StringComparer.OrdinalIgnoreCase) { "DATEADD", "DATEDIFF", "DATEPART", "DATENAME" };

    string Func(FunctionCall f)
    {
        string name = f.FunctionName.Value;
        if (f.CallTarget != null)
        {
            if (f.CallTarget is not MultiPartIdentifierCallTarget mt) throw SqlError.NotSupported("method calls on values");
            var ids = mt.MultiPartIdentifier.Identifiers;
            var target = ids.Count > 1 ? eng.Server.FindDatabase(ids[0].Value) : db;
            string schema = ids[^1].Value;
            var obj = target == null ? null : eng.Resolve(target, schema, name, ctx);
            if (obj == null || obj.Type != "FN")
                throw new SqlError(4121, $"Cannot find either column \"{ids[^1].Value}\" or the user-defined function or aggregate \"{string.Join(".", ids.Select(i => i.Value))}.{name}\", or the name is ambiguous.");
            return "tsql_udf(" + target.Id + ", " + obj.Id + string.Concat(f.Parameters.Select(p => ", " + (p is DefaultLiteral ? Param(Engine.DefaultMarker) : E(p)))) + ")";
        }
        string over = "";
        if (f.OverClause != null)
        {
            var parts = new List<string>();
            if (f.OverClause.Partitions.Count > 0) parts.Add("PARTITION BY " + string.Join(", ", f.OverClause.Partitions.Select(E)));
            if (f.OverClause.OrderByClause != null) parts.Add(OrderBy(f.OverClause.OrderByClause).Trim());
            over = " OVER (" + string.Join(" ", parts) + ")";
        }
        if (aggregates.Contains(name))
        {
            string fn = name.ToUpperInvariant() switch { "COUNT_BIG" => "count", "STDEV" => "tsql_stdev", "VAR" => "tsql_var", var x => x.ToLowerInvariant() };
            string distinct = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
            string a = string.Join(", ", f.Parameters.Select(E));
            if (fn == "avg") return $"tsql_avg(avg({distinct}{a}){over}, sum({distinct}{a}){over})";
            return $"{fn}({distinct}{a}){over}";
        }
        if (windowOnly.Contains(name))
        {
            if (f.OverClause == null) throw new SqlError(10753, $"The function '{name}' must have an OVER clause.");
            return name.ToLowerInvariant() + "(" + string.Join(", ", f.Parameters.Select(E)) + ")" + over;
        }
        if (over != "") throw SqlError.NotSupported("OVER clause on " + name);
        var args = new List<string>();
        for (int i = 0; i < f.Parameters.Count; i++)
        {
            var p = f.Parameters[i];
            if (i == 0 && dateParts.Contains(name) && p is ColumnReferenceExpression cr && cr.MultiPartIdentifier.Count == 1)
                args.Add(Lit(cr.MultiPartIdentifier.Identifiers[0].Value));
            else if (p is DefaultLiteral) args.Add(Param(Engine.DefaultMarker));
            else args.Add(E(p));
        }
        string upper = name.ToUpperInvariant();
        if (upper == "ISNULL") return args.Count == 2 ? "ifnull(" + args[0] + ", " + args[1] + ")" : throw new SqlError(174, "The isnull function requires 2 argument(s).");
        if (Functions.Context.Contains(upper)) args.Insert(0, db.Id.ToString());
        if (!Functions.Has(upper)) throw new SqlError(195, $"'{name}' is not a recognized built-in function name.");
        Functions.CheckArgs(upper, args.Count);
        return "tsql_" + upper.ToLowerInvariant() + "(" + string.Join(", ", args) + ")";
    }

    // ---------------- static types of select-list expressions ----------------
    public SqlType TypeOf(ScalarExpression e)
    {
        switch (e)
        {
            case CastCall c: return SafeType(c.DataType, c.DataType is SqlDataTypeReference sd1 && sd1.Parameters.Count == 0);
            case ConvertCall c: return SafeType(c.DataType, c.DataType is SqlDataTypeReference sd2 && sd2.Parameters.Count == 0);
            case IntegerLiteral i: return long.TryParse(i.Value, out var lv) && lv > int.MaxValue ? SqlType.BigInt : SqlType.Int;
            case StringLiteral s: return s.IsNational ? SqlType.NVarChar(Math.Max(1, s.Value.Length)) : SqlType.VarChar(Math.Max(1, s.Value.Length));
            case RealLiteral: return SqlType.Float;
            case NumericLiteral n:
                {
                    var v = n.Value.TrimStart('-', '+'); int dot = v.IndexOf('.');
                    byte scale = (byte)(dot < 0 ? 0 : v.Length - dot - 1), prec = (byte)Math.Max(scale + 1, v.Replace(".", "").TrimStart('0').Length);
                    return new SqlType("numeric", 0, Math.Max(prec, scale), scale);
                }
            case VariableReference v: return ctx.Var(v.Name)?.Type;
            case ColumnReferenceExpression cr: return ColType(cr);
            case ScalarSubquery sq when sq.QueryExpression is QuerySpecification sqs && sqs.SelectElements.Count == 1 && sqs.SelectElements[0] is SelectScalarExpression sse:
                return TypeOf(sse.Expression);
            case ParenthesisExpression p: return TypeOf(p.Expression);
            case GlobalVariableExpression g:
                return g.Name.ToUpperInvariant() switch
                {
                    "@@VERSION" => SqlType.NVarChar(300), "@@SERVERNAME" or "@@SERVICENAME" or "@@LANGUAGE" => SqlType.SysName,
                    "@@SPID" or "@@NESTLEVEL" or "@@TRANCOUNT" or "@@ERROR" or "@@ROWCOUNT" or "@@FETCH_STATUS" or "@@PROCID" or "@@MAX_PRECISION" or "@@OPTIONS" or "@@DATEFIRST" or "@@TEXTSIZE" or "@@LOCK_TIMEOUT" or "@@MICROSOFTVERSION" => SqlType.Int,
                    "@@IDENTITY" => new SqlType("numeric", 0, 38, 0),
                    _ => null
                };
            case SearchedCaseExpression sc: return sc.WhenClauses.Select(w => TypeOf(w.ThenExpression)).FirstOrDefault(t => t != null);
            case SimpleCaseExpression sc: return sc.WhenClauses.Select(w => TypeOf(w.ThenExpression)).FirstOrDefault(t => t != null);
            case LeftFunctionCall or RightFunctionCall: return SqlType.NVarChar4000;
            case ParameterlessCall pc: return pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? SqlType.DateTime : SqlType.SysName;
            case BinaryExpression b:
                {
                    var l = TypeOf(b.FirstExpression); var r = TypeOf(b.SecondExpression);
                    if (l != null && r != null && l.IsString && r.IsString) return l.Length == -1 || r.Length == -1 || l.Length + r.Length > 4000 ? SqlType.NVarCharMax : SqlType.NVarChar(l.Length + r.Length);
                    if (l != null && r != null && l.IsNumeric && r.IsNumeric)
                    {
                        if (l.Name is "float" or "real" || r.Name is "float" or "real") return SqlType.Float;
                        if (l.Name is "decimal" or "numeric" or "money" || r.Name is "decimal" or "numeric" or "money")
                            return new SqlType("decimal", 0, 38, Math.Max(l.IsInteger ? (byte)0 : l.CatalogScale, r.IsInteger ? (byte)0 : r.CatalogScale));
                        return l.Name == "bigint" || r.Name == "bigint" ? SqlType.BigInt : SqlType.Int;
                    }
                    if (l != null && r == null && b.SecondExpression is NullLiteral) return l;
                    if (r != null && l == null && b.FirstExpression is NullLiteral) return r;
                    return null;
                }
            case FunctionCall f:
                {
                    if (f.CallTarget != null)
                    {
                        if (f.CallTarget is not MultiPartIdentifierCallTarget mt) return null;
                        var ids = mt.MultiPartIdentifier.Identifiers;
                        var target = ids.Count > 1 ? eng.Server.FindDatabase(ids[0].Value) : db;
                        var fo = target == null ? null : eng.Resolve(target, ids[^1].Value, f.FunctionName.Value, ctx);
                        return fo?.Params.FirstOrDefault(p => p.Id == 0)?.Type;
                    }
                    string n = f.FunctionName.Value.ToUpperInvariant();
                    switch (n)
                    {
                        case "COUNT": case "LEN": case "CHARINDEX": case "DATALENGTH": case "PATINDEX": case "OBJECT_ID": case "SCHEMA_ID": case "OBJECTPROPERTY": case "COLUMNPROPERTY":
                        case "TYPE_ID": case "DATEDIFF": case "DATEPART": case "YEAR": case "MONTH": case "DAY": case "ISNUMERIC": case "ISDATE": case "ROW_NUMBER": case "RANK": case "DENSE_RANK":
                        case "ASCII": case "UNICODE": case "INDEXPROPERTY": case "IS_MEMBER": case "IS_SRVROLEMEMBER": case "HAS_DBACCESS": case "USER_ID": case "DATABASE_PRINCIPAL_ID": case "NTILE": case "CHECKSUM":
                            return SqlType.Int;
                        case "DB_ID": case "SIGN": return n == "DB_ID" ? SqlType.SmallInt : null;
                        case "COUNT_BIG": return SqlType.BigInt;
                        case "SCHEMA_NAME": case "OBJECT_NAME": case "OBJECT_SCHEMA_NAME": case "DB_NAME": case "USER_NAME": case "SUSER_SNAME": case "SUSER_NAME": case "TYPE_NAME": case "COL_NAME": case "HOST_NAME": case "APP_NAME": case "QUOTENAME":
                            return n == "QUOTENAME" ? SqlType.NVarChar(258) : SqlType.SysName;
                        case "GETDATE": case "GETUTCDATE": case "SYSDATETIME": case "SYSUTCDATETIME": case "DATEADD": return SqlType.DateTime;
                        case "SERVERPROPERTY": case "DATABASEPROPERTYEX": case "OBJECTPROPERTYEX": return SqlType.Variant;
                        case "OBJECT_DEFINITION": return SqlType.NVarCharMax;
                        case "NEWID": return new SqlType("uniqueidentifier");
                        case "UPPER": case "LOWER": case "LTRIM": case "RTRIM": case "REPLACE": case "SUBSTRING": case "STUFF": case "REVERSE": case "REPLICATE": case "SPACE": case "DATENAME": case "STR": case "CHAR": case "NCHAR":
                            {
                                var at = f.Parameters.Count > 0 ? TypeOf(f.Parameters[0]) : null;
                                return at != null && at.IsString && n is "UPPER" or "LOWER" or "LTRIM" or "RTRIM" ? at : SqlType.NVarChar4000;
                            }
                        case "ISNULL": case "COALESCE": case "MIN": case "MAX": case "ABS": case "ROUND": case "FLOOR": case "CEILING":
                            return f.Parameters.Count > 0 ? TypeOf(f.Parameters[0]) : null;
                        case "SUM": case "AVG":
                            {
                                var at = f.Parameters.Count > 0 ? TypeOf(f.Parameters[0]) : null;
                                if (at == null) return null;
                                if (at.Name is "decimal" or "numeric") return new SqlType("decimal", 0, 38, at.Scale);
                                return at.Name is "tinyint" or "smallint" or "bit" ? SqlType.Int : at;
                            }
                    }
                    return null;
                }
            case CoalesceExpression co: return co.Expressions.Select(TypeOf).FirstOrDefault(t => t != null);
            case NullIfExpression ni: return TypeOf(ni.FirstExpression);
        }
        return null;
    }
    SqlType SafeType(DataTypeReference dt, bool defaultLength)
    {
        try
        {
            var t = SqlType.From(dt, n => eng.AliasType(db, n));
            if (defaultLength && t.TI.HasLength) t.Length = 30;
            return t;
        }
        catch (SqlError) { return null; }
    }
}
