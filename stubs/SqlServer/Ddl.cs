// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// DDL: databases, schemas, tables, constraints, indexes, modules, synonyms, rules, queues, event notifications, full-text catalogs,
// remote service bindings, XML schema collections, principals, GRANT on objects and services; fills the catalog.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using static SqlServerStandIn.Store;

namespace SqlServerStandIn;

public sealed partial class Engine
{
    string Text(ExecContext c, TSqlFragment f)
    {
        if (c.BatchText == null || f.StartOffset < 0 || f.StartOffset + f.FragmentLength > c.BatchText.Length)
        {
            var sb = new StringBuilder();
            for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++) sb.Append(f.ScriptTokenStream[i].Text);
            return sb.ToString();
        }
        return c.BatchText.Substring(f.StartOffset, f.FragmentLength);
    }
    /// <summary>SQL Server keeps a default as "((0))" for a number and "(expr)" otherwise.</summary>
    string DefaultText(ExecContext c, ScalarExpression e)
    {
        var x = e; while (x is ParenthesisExpression p) x = p.Expression;
        string t = Text(c, x);
        if (x is IntegerLiteral or NumericLiteral or RealLiteral or MoneyLiteral || x is UnaryExpression u && u.Expression is IntegerLiteral or NumericLiteral) return "((" + t + "))";
        return "(" + t + ")";
    }
    static string Hex(int n) => ((uint)n).ToString("X8");
    static string Trunc(string s, int n) => s.Length > n ? s.Substring(0, n) : s;

    Schema SchemaFor(ExecContext c, Database db, SchemaObjectName so)
    {
        string name = so.SchemaIdentifier?.Value ?? DefaultSchema(c, db);
        return db.Schema(name) ?? throw new SqlError(2760, $"The specified schema name \"{name}\" either does not exist or you do not have permission to use it.");
    }
    Database DbFor(ExecContext c, SchemaObjectName so)
    {
        if (so.DatabaseIdentifier == null || so.DatabaseIdentifier.Value.Equals(c.Db.Name, StringComparison.OrdinalIgnoreCase)) return c.Db;
        throw new SqlError(166, $"'CREATE/ALTER' does not allow specifying the database name as a prefix to the object name.");
    }
    void CheckFree(Database db, Schema s, string name)
    {
        if (db.Objects.Any(o => o.SchemaId == s.Id && o.ParentClass != 0 && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
            throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
    }
    /// <summary>Adds a schema-scoped object under the name and schema of its statement, once the name is free there.</summary>
    void AddSchemaObject(ExecContext c, SchemaObjectName so, DbObject o)
    {
        var db = DbFor(c, so); var sc = SchemaFor(c, db, so);
        CheckFree(db, sc, so.BaseIdentifier.Value);
        o.Name = so.BaseIdentifier.Value; o.SchemaId = sc.Id;
        AddObject(db, o);
    }
    DbObject AddObject(Database db, DbObject o)
    {
        o.Id = db.NewObjectId();
        o.MsShipped |= Booting;
        db.Objects.Add(o);
        db.Touch();
        return o;
    }

    bool Ddl(ExecContext c, TSqlStatement s)
    {
        switch (s)
        {
            case CreateDatabaseStatement cd:
                {
                    if (cd.DatabaseSnapshot != null || cd.AttachMode != AttachMode.None) throw SqlError.NotSupported("CREATE DATABASE with snapshot or attach");
                    var nd = Server.CreateDatabase(cd.DatabaseName.Value);
                    if (!Server.IsSysAdmin(c.Session.Login)) nd.Principal(1).LoginName = c.Session.Login.Name;
                    return true;
                }
            case DropDatabaseStatement dd:
                foreach (var n in dd.Databases)
                {
                    var d = Server.FindDatabase(n.Value) ?? throw new SqlError(3701, $"Cannot drop the database '{n.Value}', because it does not exist or you do not have permission.");
                    Server.DropDatabase(d);
                }
                return true;
            case CreateSchemaStatement cs:
                {
                    var db = c.Db;
                    if (db.Schema(cs.Name.Value) != null) throw new SqlError(2714, $"There is already an object named '{cs.Name.Value}' in the database.");
                    var owner = cs.Owner != null ? db.Principal(cs.Owner.Value) ?? throw new SqlError(15151, $"Cannot find the user '{cs.Owner.Value}', because it does not exist or you do not have permission.") : db.Principal(1);
                    db.Schemas.Add(new Schema { Id = db.NewSchemaId(), Name = cs.Name.Value, PrincipalId = owner.Id });
                    db.Touch();
                    if (cs.StatementList != null)
                    {
                        c.SchemaOverride = cs.Name.Value;   // schema elements are created in the new schema
                        try { ExecList(c, cs.StatementList); } finally { c.SchemaOverride = null; }
                    }
                    return true;
                }
            case DropSchemaStatement ds:
                {
                    var db = c.Db; var sc = db.Schema(ds.Schema.BaseIdentifier.Value) ?? throw new SqlError(3701, $"Cannot drop the schema '{ds.Schema.BaseIdentifier.Value}', because it does not exist or you do not have permission.");
                    if (sc.Id < 5 || sc.Id >= 16384) throw new SqlError(15150, $"Cannot drop the schema '{sc.Name}'.");
                    string user = db.Objects.FirstOrDefault(o => o.SchemaId == sc.Id)?.Name ?? db.Types.FirstOrDefault(t => t.SchemaId == sc.Id)?.Name;
                    if (user != null) throw new SqlError(3729, $"Cannot drop schema '{sc.Name}' because it is being referenced by object '{user}'.");
                    db.Schemas.Remove(sc); db.ExtProps.RemoveAll(p => p.Class == 3 && p.Major == sc.Id); db.Touch();
                    return true;
                }
            case CreateTableStatement ct: CreateTable(c, ct); return true;
            case AlterTableAddTableElementStatement at: AlterAdd(c, at); return true;
            case AlterTableDropTableElementStatement adt: AlterDrop(c, adt); return true;
            case AlterTableConstraintModificationStatement acm:
                {
                    var t = ResolveTable(c, acm.SchemaObjectName, out var db);
                    foreach (var k in ConstraintsOf(db, t).Where(k => k.Type is "F" or "C" && (acm.All || acm.ConstraintNames.Any(n => n.Value.Equals(k.Name, StringComparison.OrdinalIgnoreCase)))))
                        k.Disabled = acm.ConstraintEnforcement == ConstraintEnforcement.NoCheck;
                    Rebuild(c, db, t); db.Touch();
                    return true;
                }
            case AlterTableAlterColumnStatement aac:
                {
                    var t = ResolveTable(c, aac.SchemaObjectName, out var db);
                    var col = t.Col(aac.ColumnIdentifier.Value) ?? throw SqlError.InvalidColumn(aac.ColumnIdentifier.Value);
                    if (aac.DataType == null) throw SqlError.NotSupported("ALTER COLUMN without a data type");
                    var (oldType, oldNull) = (col.Type, col.Nullable);
                    col.Type = SqlType.From(aac.DataType, n => AliasType(db, n));
                    col.Nullable = aac.AlterTableAlterColumnOption != AlterTableAlterColumnOption.NotNull;
                    try { Rebuild(c, db, t); } catch { col.Type = oldType; col.Nullable = oldNull; Rebuild(c, db, t); throw; }
                    t.Modified = DateTime.Now; db.Touch();
                    return true;
                }
            case AlterTableTriggerModificationStatement atm:
                {
                    var t = ResolveTable(c, atm.SchemaObjectName, out var db);
                    foreach (var tr in db.Objects.Where(o => o.Type == "TR" && o.ParentId == t.Id && (atm.All || atm.TriggerNames.Any(n => n.Value.Equals(o.Name, StringComparison.OrdinalIgnoreCase)))))
                        tr.Disabled = atm.TriggerEnforcement == TriggerEnforcement.Disable;
                    db.Touch();
                    return true;
                }
            case EnableDisableTriggerStatement edt:
                {
                    var db = c.Db;
                    foreach (var n in edt.TriggerNames)
                    {
                        var tr = db.Objects.FirstOrDefault(o => o.Type == "TR" && o.Name.Equals(n.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase))
                            ?? throw new SqlError(3701, $"Cannot find the object \"{n.BaseIdentifier.Value}\" because it does not exist or you do not have permissions.");
                        tr.Disabled = edt.TriggerEnforcement == TriggerEnforcement.Disable;
                    }
                    db.Touch();
                    return true;
                }
            case CreateIndexStatement ci: CreateIndex(c, ci); return true;
            case DropIndexStatement di:
                foreach (var cl in di.DropIndexClauses)
                {
                    string ix; SchemaObjectName on;
                    if (cl is DropIndexClause d) { ix = d.Index.Value; on = d.Object; }
                    else if (cl is BackwardsCompatibleDropIndexClause b) { ix = b.Index.BaseIdentifier.Value; on = new SchemaObjectName(); foreach (var id in b.Index.Identifiers.Take(b.Index.Identifiers.Count - 1)) on.Identifiers.Add(id); }
                    else throw SqlError.NotSupported("DROP INDEX form");
                    var t = ResolveTable(c, on, out var db);
                    var index = t.Indexes.FirstOrDefault(i => i.Name != null && i.Name.Equals(ix, StringComparison.OrdinalIgnoreCase))
                        ?? throw new SqlError(3701, $"Cannot drop the index '{Trunc(string.Join(".", on.Identifiers.Select(i => i.Value)), 200)}.{ix}', because it does not exist or you do not have permission.");
                    if (index.PrimaryKey || index.UniqueConstraint) throw new SqlError(3723, $"An explicit DROP INDEX is not allowed on index '{t.Name}.{ix}'. It is being used for {(index.PrimaryKey ? "PRIMARY KEY" : "UNIQUE KEY")} constraint enforcement.");
                    t.Indexes.Remove(index);
                    db.ExtProps.RemoveAll(p => p.Class == 7 && p.Major == t.Id && p.Minor == index.Id);
                    Server.Store.TryExec($"DROP INDEX IF EXISTS {Alias(db)}.{Q(t.SqliteName + "." + index.Name)}");
                    db.Touch();
                }
                return true;
            case CreateViewStatement cv: CreateModule(c, cv, cv.SchemaObjectName, "V", false); return true;
            case AlterViewStatement av: CreateModule(c, av, av.SchemaObjectName, "V", true); return true;
            case CreateProcedureStatement cp: CreateModule(c, cp, cp.ProcedureReference.Name, "P", false); return true;
            case AlterProcedureStatement ap: CreateModule(c, ap, ap.ProcedureReference.Name, "P", true); return true;
            case CreateFunctionStatement cf: CreateModule(c, cf, cf.Name, FunctionType(cf), false); return true;
            case AlterFunctionStatement af: CreateModule(c, af, af.Name, FunctionType(af), true); return true;
            case CreateTriggerStatement ctr: CreateTrigger(c, ctr, false); return true;
            case AlterTriggerStatement atr: CreateTrigger(c, atr, true); return true;
            case CreateSynonymStatement syn:
                {
                    string baseName = string.Join(".", syn.ForName.Identifiers.Select(i => "[" + i.Value.Replace("]", "]]") + "]"));
                    AddSchemaObject(c, syn.Name, new DbObject { Type = "SN", BaseObjectName = baseName });
                    return true;
                }
            case CreateRuleStatement rule: AddSchemaObject(c, rule.Name, new DbObject { Type = "R", Definition = Text(c, rule) }); return true;
            case CreateQueueStatement queue:
                if (queue.QueueOptions.Count > 0 || queue.OnFileGroup != null) throw SqlError.NotSupported("queue options");
                AddSchemaObject(c, queue.Name, new DbObject { Type = "SQ" });
                return true;
            case CreateEventNotificationStatement en:
                {
                    var db = c.Db; string name = en.Name.Value;
                    if (en.Scope.Target != EventNotificationTarget.Database) throw SqlError.NotSupported("event notifications on the server or a queue");
                    if (db.Objects.Any(o => o.Type == "EN" && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
                        throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
                    AddObject(db, new DbObject { Name = name, Type = "EN", ParentClass = 0, Events = en.EventTypeGroups.Select(EventName).ToList(), BaseObjectName = en.BrokerService.Value, Definition = en.BrokerInstanceSpecifier?.Value });
                    return true;
                }
            case CreateFullTextCatalogStatement ftc:
                {
                    var db = c.Db; string name = ftc.Name.Value;
                    if (ftc.Options.Count > 0 || ftc.Path != null || ftc.FileGroup != null || ftc.Owner != null) throw SqlError.NotSupported("full-text catalog options");
                    if (db.FullTextCatalogs.Any(f => f.Name.Equals(name, StringComparison.OrdinalIgnoreCase))) throw new SqlError(7689, $"Full-text catalog '{name}' already exists in this database. Use a different catalog name.");
                    if (ftc.IsDefault) db.FullTextCatalogs = db.FullTextCatalogs.Select(f => f with { IsDefault = false }).ToList();
                    db.FullTextCatalogs.Add((5 + db.FullTextCatalogs.Count, name, ftc.IsDefault, true));
                    db.Touch();
                    return true;
                }
            case CreateRemoteServiceBindingStatement rsb:
                {
                    var db = c.Db; string name = rsb.Name.Value;
                    if (db.RemoteServiceBindings.Any(b => b.Name.Equals(name, StringComparison.OrdinalIgnoreCase))) throw new SqlError(15575, $"There is already a remote service binding named '{name}' in the database.");
                    var user = rsb.Options.OfType<UserRemoteServiceBindingOption>().FirstOrDefault()?.User.Value ?? throw new SqlError(102, "A remote service binding needs WITH USER.");
                    var principal = db.Principal(user) ?? throw new SqlError(15151, $"Cannot find the user '{user}', because it does not exist or you do not have permission.");
                    bool anonymous = rsb.Options.OfType<OnOffRemoteServiceBindingOption>().Any(o => o.OptionState == OptionState.On);
                    db.RemoteServiceBindings.Add((65536 + db.RemoteServiceBindings.Count, name, rsb.Service.Value, principal.Id, anonymous));
                    db.Touch();
                    return true;
                }
            case CreateXmlSchemaCollectionStatement xsc:
                {
                    var db = DbFor(c, xsc.Name); var sc = SchemaFor(c, db, xsc.Name); string name = xsc.Name.BaseIdentifier.Value;
                    if (db.XmlSchemaCollectionId(sc.Id, name) != 0)
                        throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
                    var schema = System.Xml.Linq.XElement.Parse(SqlType.Str(Eval(c, xsc.Expression)));
                    db.XmlSchemaCollections.Add((65535 + db.XmlSchemaCollections.Count, sc.Id, name, (string)schema.Attribute("targetNamespace") ?? "", DateTime.Now));
                    db.Touch();
                    return true;
                }
            case GrantStatement g: Grant(c, g); return true;
            case DropObjectsStatement dos: DropObjects(c, dos); return true;
            case CreateTypeUddtStatement or CreateTypeTableStatement: CreateType(c, (CreateTypeStatement)s); return true;
            case DropTypeStatement dt: DropType(c, dt); return true;
            case CreateUserStatement cu:
                {
                    var db = c.Db; string name = cu.Name.Value;
                    if (db.Principal(name) != null) throw new SqlError(15023, $"User, group, or role '{name}' already exists in the current database.");
                    Login login = null;
                    if (cu.UserLoginOption == null || cu.UserLoginOption.UserLoginOptionType == UserLoginOptionType.Login)
                    {
                        string ln = cu.UserLoginOption?.Identifier?.Value ?? name;
                        login = Server.FindLogin(ln) ?? throw new SqlError(15007, $"'{ln}' is not a valid login or you do not have permission.");
                        if (db.Principals.Any(p => p.LoginName != null && p.LoginName.Equals(login.Name, StringComparison.OrdinalIgnoreCase)))
                            throw new SqlError(15063, "The login already has an account under a different user name.");
                    }
                    else if (cu.UserLoginOption.UserLoginOptionType != UserLoginOptionType.WithoutLogin) throw SqlError.NotSupported("CREATE USER for certificates or keys");
                    string schema = "dbo";
                    foreach (var o in cu.UserOptions)
                        if (o.OptionKind == PrincipalOptionKind.DefaultSchema && o is IdentifierPrincipalOption ip) schema = ip.Identifier.Value;
                    db.Principals.Add(new Principal { Id = db.NewPrincipalId(), Name = name, Type = "S", DefaultSchema = schema, LoginName = login?.Name, Sid = login?.Sid ?? Guid.NewGuid().ToByteArray() });
                    db.Touch();
                    return true;
                }
            case CreateRoleStatement cr:
                {
                    var db = c.Db; string name = cr.Name.Value;
                    if (db.Principal(name) != null) throw new SqlError(15023, $"User, group, or role '{name}' already exists in the current database.");
                    var owner = cr.Owner != null ? db.Principal(cr.Owner.Value) ?? throw new SqlError(15151, $"Cannot find the user '{cr.Owner.Value}', because it does not exist or you do not have permission.") : db.Principal(1);
                    db.Principals.Add(new Principal { Id = db.NewPrincipalId(), Name = name, Type = "R", OwnerId = owner.Id, Sid = Guid.NewGuid().ToByteArray() });
                    db.Touch();
                    return true;
                }
            case DropUserStatement du: DropPrincipal(c.Db, du.Name.Value, "S"); return true;
            case DropRoleStatement dr: DropPrincipal(c.Db, dr.Name.Value, "R"); return true;
            case CreateLoginStatement cl:
                {
                    if (Server.FindLogin(cl.Name.Value) != null) throw new SqlError(15025, $"The server principal '{cl.Name.Value}' already exists.");
                    if (cl.Source is not PasswordCreateLoginSource ps) throw SqlError.NotSupported("logins other than SQL Server logins with a password");
                    string defDb = "master";
                    foreach (var o in ps.Options) if (o.OptionKind == PrincipalOptionKind.DefaultDatabase && o is IdentifierPrincipalOption ip) defDb = ip.Identifier.Value;
                    Server.AddLogin(cl.Name.Value, SqlType.Str(Eval(c, ps.Password)), defDb);
                    return true;
                }
            case DropLoginStatement dl:
                {
                    var l = Server.FindLogin(dl.Name.Value) ?? throw new SqlError(15151, $"Cannot drop the login '{dl.Name.Value}', because it does not exist or you do not have permission.");
                    Server.Logins.Remove(l); Server.Version++;
                    return true;
                }
        }
        return false;
    }

    static string FunctionType(FunctionStatementBody f) => f.ReturnType switch
    {
        ScalarFunctionReturnType => "FN", SelectFunctionReturnType => "IF", TableValuedFunctionReturnType => "TF",
        _ => throw SqlError.NotSupported("CLR or other function kinds")
    };

    void DropPrincipal(Database db, string name, string type)
    {
        var p = db.Principal(name);
        if (p == null || (type == "R" ? p.Type != "R" : p.Type == "R"))
            throw new SqlError(15151, $"Cannot drop the {(type == "R" ? "role" : "user")} '{name}', because it does not exist or you do not have permission.");
        if (p.Id < 5 || p.Fixed) throw new SqlError(15150, $"Cannot drop the {(type == "R" ? "role" : "user")} '{name}'.");
        if (db.Schemas.Any(s => s.PrincipalId == p.Id)) throw new SqlError(15138, $"The database principal owns a schema in the database, and cannot be dropped.");
        if (type == "R" && db.RoleMembers.Any(m => m.Role == p.Id)) throw new SqlError(15144, "The role has members. It must be empty before it can be dropped.");
        db.Principals.Remove(p); db.RoleMembers.RemoveAll(m => m.Member == p.Id); db.ExtProps.RemoveAll(x => x.Class == 4 && x.Major == p.Id);
        db.Permissions.RemoveAll(x => x.Grantee == p.Id);
        db.Touch();
    }

    /// <summary>The codes sys.database_permissions gives the permissions GRANT takes here.</summary>
    static readonly Dictionary<string, string> permissionCodes = new(StringComparer.OrdinalIgnoreCase)
    {
        ["SELECT"] = "SL  ", ["INSERT"] = "IN  ", ["UPDATE"] = "UP  ", ["DELETE"] = "DL  ", ["REFERENCES"] = "RF  ", ["EXECUTE"] = "EX  ", ["RECEIVE"] = "RC  ", ["SEND"] = "SN  ",
        ["ALTER"] = "AL  ", ["CONTROL"] = "CL  ", ["TAKE OWNERSHIP"] = "TO  ", ["VIEW DEFINITION"] = "VW  ", ["VIEW CHANGE TRACKING"] = "VWCT"
    };
    /// <summary>GRANT of permissions on a table, view, synonym or queue, or on a system service, to database principals.</summary>
    void Grant(ExecContext c, GrantStatement g)
    {
        var db = c.Db; var t = g.SecurityTargetObject;
        if (t == null || t.Columns.Count > 0 || g.AsClause != null || g.Permissions.Any(p => p.Columns.Count > 0)) throw SqlError.NotSupported("GRANT other than on a whole object or a service");
        var ids = t.ObjectName.MultiPartIdentifier.Identifiers; string name = ids[^1].Value;
        byte cls; int major; string allowed;
        if (t.ObjectKind == SecurityObjectKind.Service)
        {
            int i = Array.IndexOf(CatalogViews.services, name);
            if (ids.Count > 1 || i < 0) throw new SqlError(15151, $"Cannot find the service '{name}', because it does not exist or you do not have permission.");
            (cls, major, allowed) = (17, i + 1, "SN AL CL TO VW");
        }
        else if (t.ObjectKind is SecurityObjectKind.NotSpecified or SecurityObjectKind.Object)
        {
            var o = (ids.Count > 2 ? null : Resolve(db, ids.Count == 2 ? ids[0].Value : null, name, c)) ?? throw new SqlError(15151, $"Cannot find the object '{name}', because it does not exist or you do not have permission.");
            allowed = o.Type switch { "U" or "V" => "SL IN UP DL RF AL CL TO VW VWCT", "SN" => "SL IN UP DL EX CL TO VW", "SQ" => "SL RC AL CL TO VW", _ => throw SqlError.NotSupported("GRANT on an object of type " + o.TypeDesc) };
            (cls, major) = (1, o.Id);
        }
        else throw SqlError.NotSupported("GRANT on " + t.ObjectKind);
        int grantor = db.Principal(UserName(c, db)).Id;
        foreach (var sp in g.Principals)
        {
            var grantee = sp.PrincipalType == PrincipalType.Public ? db.Principal(0) : db.Principal(sp.Identifier.Value) ?? throw new SqlError(15151, $"Cannot find the user '{sp.Identifier.Value}', because it does not exist or you do not have permission.");
            if (grantee.Id is 1 or 3 or 4 || grantee.Id == grantor) throw new SqlError(15150, "Cannot grant, deny, or revoke permissions to sa, dbo, entity owner, information_schema, sys, or yourself.");
            foreach (var p in g.Permissions)
            {
                string perm = string.Join(" ", p.Identifiers.Select(x => x.Value.ToUpperInvariant()));
                if (!permissionCodes.TryGetValue(perm, out var code) || !allowed.Split(' ').Contains(code.Trim())) throw new SqlError(4606, $"Granted or revoked privilege {perm} is not compatible with object.");
                int i = db.Permissions.FindIndex(x => x.Class == cls && x.Major == major && x.Grantee == grantee.Id && x.Type == code);
                var row = (cls, major, grantee.Id, grantor, code, perm, g.WithGrantOption || i >= 0 && db.Permissions[i].WithGrant);
                if (i >= 0) db.Permissions[i] = row; else db.Permissions.Add(row);
            }
        }
        db.Touch();
    }

    // ---------------- user-defined types ----------------
    void CreateType(ExecContext c, CreateTypeStatement s)
    {
        var db = DbFor(c, s.Name); var sc = SchemaFor(c, db, s.Name); string name = s.Name.BaseIdentifier.Value;
        if (db.Types.Any(t => t.SchemaId == sc.Id && t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
            throw new SqlError(219, $"The type '{sc.Name}.{name}' already exists, or you do not have permission to create it.");
        var ut = new UserType { Name = name, SchemaId = sc.Id };
        if (s is CreateTypeUddtStatement u) { ut.Base = SqlType.From(u.DataType); ut.Nullable = u.NullableConstraint?.Nullable ?? true; }
        else
        {
            var def = ((CreateTypeTableStatement)s).Definition;
            if (def.TableConstraints.Count > 0 || def.ColumnDefinitions.Any(cd => cd.DefaultConstraint != null || cd.Constraints.Any(k => k is not NullableConstraintDefinition)))
                throw SqlError.NotSupported("constraints and defaults in table types");
            var tt = new DbObject { SchemaId = sc.Id, Type = "TT", MsShipped = Booting };
            tt.Id = db.NewObjectId(); tt.Name = $"TT_{name}_{Hex(tt.Id)}";
            BuildColumns(c, db, tt, def, new List<DbObject>());
            ut.Table = tt;
            db.Objects.Add(tt);
        }
        ut.Id = db.NewTypeId();
        db.Types.Add(ut);
        db.Touch();
    }

    void DropType(ExecContext c, DropTypeStatement dt)
    {
        var db = DbFor(c, dt.Name); var sc = db.Schema(dt.Name.SchemaIdentifier?.Value ?? DefaultSchema(c, db)); string name = dt.Name.BaseIdentifier.Value;
        var ut = db.Types.FirstOrDefault(t => t.SchemaId == sc?.Id && t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            ?? throw new SqlError(218, $"Could not find the type '{name}'. Either it does not exist or you do not have the necessary permission.");
        var user = db.Objects.FirstOrDefault(o => o.Columns.Any(x => x.Type.Alias == ut) || o.Params.Any(p => p.Type.Alias == ut));
        if (user != null) throw new SqlError(3732, $"Cannot drop type '{name}' because it is being referenced by object '{user.Name}'. There may be other objects that reference this type.");
        db.Types.Remove(ut);
        if (ut.Table != null) db.Objects.Remove(ut.Table);
        db.ExtProps.RemoveAll(p => p.Class == 6 && p.Major == ut.Id);
        db.Touch();
    }

    // ---------------- tables ----------------
    public IEnumerable<DbObject> ConstraintsOf(Database db, DbObject t) =>
        t.Local ?? db.Objects.Where(o => o.ParentId == t.Id && o.Type is "PK" or "UQ" or "F" or "C" or "D");

    void CreateTable(ExecContext c, CreateTableStatement ct)
    {
        if (ct.AsFileTable || ct.FederationScheme != null) throw SqlError.NotSupported("FileTable / federations");
        string name = ct.SchemaObjectName.BaseIdentifier.Value;
        if (name.StartsWith('#'))
        {
            if (c.Session.TempTables.ContainsKey(name)) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var tt = new DbObject { Name = name, Type = "U", SqliteName = $"tt_{c.Session.Spid}_{++tempCounter}", Local = new List<DbObject>() };
            BuildColumns(c, c.Db, tt, ct.Definition, null);
            Server.Store.Exec($"CREATE TABLE temp.{Q(tt.SqliteName)} ({SqliteTableBody(c.Db, tt)})");
            c.Session.TempTables[name] = tt;
            return;
        }
        var db = DbFor(c, ct.SchemaObjectName); var sc = SchemaFor(c, db, ct.SchemaObjectName);
        CheckFree(db, sc, name);
        var t = new DbObject { Name = name, SchemaId = sc.Id, Type = "U", MsShipped = Booting };
        t.Id = db.NewObjectId();
        t.SqliteName = sc.Name + "." + name;
        var cons = new List<DbObject>();
        BuildColumns(c, db, t, ct.Definition, cons);
        db.Objects.Add(t);
        foreach (var k in cons) { if (k.Id == 0) k.Id = db.NewObjectId(); db.Objects.Add(k); }
        try
        {
            Server.Store.Attach(db);
            RunExec(c, $"CREATE TABLE {Alias(db)}.{Q(t.SqliteName)} ({SqliteTableBody(db, t)})", null);
            CreateSqliteIndexes(db, t);
        }
        catch
        {
            db.Objects.Remove(t); db.Objects.RemoveAll(o => cons.Contains(o));
            throw;
        }
        db.Touch();
    }

    /// <summary>Fills columns and constraints from a table definition. cons == null: table variable or temp table.</summary>
    void BuildColumns(ExecContext c, Database db, DbObject t, TableDefinition def, List<DbObject> cons)
    {
        var local = t.Local ?? (cons == null ? (t.Local = new List<DbObject>()) : cons);
        foreach (var cd in def.ColumnDefinitions) AddColumn(c, db, t, cd, local);
        foreach (var k in def.TableConstraints) AddConstraint(c, db, t, k, null, local);
    }

    void AddColumn(ExecContext c, Database db, DbObject t, ColumnDefinition cd, List<DbObject> cons)
    {
        if (t.Col(cd.ColumnIdentifier.Value) != null) throw new SqlError(2705, $"Column names in each table must be unique. Column name '{cd.ColumnIdentifier.Value}' in table '{t.Name}' is specified more than once.");
        var col = new ColumnDef { Id = t.Columns.Count == 0 ? 1 : t.Columns.Max(x => x.Id) + 1, Name = cd.ColumnIdentifier.Value };
        if (cd.ComputedColumnExpression != null)
        {
            col.Computed = "(" + Text(c, cd.ComputedColumnExpression) + ")"; col.Persisted = cd.IsPersisted;
            var tr = new Translator(c, db);
            col.Type = tr.TypeOf(cd.ComputedColumnExpression) ?? SqlType.Int;
        }
        else col.Type = SqlType.From(cd.DataType, n => AliasType(db, n));
        if (col.Type.Alias != null) col.Nullable = col.Type.Alias.Nullable;
        if (cd.DataType is XmlDataTypeReference { XmlSchemaCollection: { } xs })
        {
            var sc = SchemaFor(c, db, xs);
            col.XmlCollectionId = db.XmlSchemaCollectionId(sc.Id, xs.BaseIdentifier.Value);
            if (col.XmlCollectionId == 0) throw new SqlError(15151, $"Cannot find the XML schema collection '{xs.BaseIdentifier.Value}', because it does not exist or you do not have permission.");
        }
        if (cd.IdentityOptions != null)
        {
            if (!col.Type.IsInteger && col.Type.Name is not ("decimal" or "numeric")) throw new SqlError(2749, $"Identity column '{col.Name}' must be of data type int, bigint, smallint, tinyint, or decimal or numeric with a scale of 0, and constrained to be nonnullable.");
            col.Identity = true; col.Nullable = false;
            if (cd.IdentityOptions.IdentitySeed != null) col.Seed = Convert.ToInt64(SqlType.BigInt.Convert(Eval(c, cd.IdentityOptions.IdentitySeed)));
            if (cd.IdentityOptions.IdentityIncrement != null) col.Increment = Convert.ToInt64(SqlType.BigInt.Convert(Eval(c, cd.IdentityOptions.IdentityIncrement)));
        }
        col.RowGuid = cd.IsRowGuidCol;
        t.Columns.Add(col);
        if (cd.DefaultConstraint != null)
        {
            var d = cd.DefaultConstraint;
            string dn = d.ConstraintIdentifier?.Value;
            var k = new DbObject { Name = dn ?? $"DF__{Trunc(t.Name, 9)}__{Trunc(col.Name, 9)}__{Hex(Random.Shared.Next())}", SystemNamed = dn == null, SchemaId = t.SchemaId, Type = "D", ParentId = t.Id, ParentColumnId = col.Id, Definition = DefaultText(c, d.Expression), MsShipped = Booting };
            if (cons != t.Local) k.Id = db.NewObjectId();
            col.DefaultObjectId = k.Id;
            cons.Add(k);
        }
        foreach (var k in cd.Constraints)
        {
            if (k is NullableConstraintDefinition n) { col.Nullable = n.Nullable && !col.Identity; continue; }
            AddConstraint(c, db, t, k, col, cons);
        }
        if (cd.Constraints.Any(k => k is UniqueConstraintDefinition u && u.IsPrimaryKey)) col.Nullable = false;
    }

    DbObject AddConstraint(ExecContext c, Database db, DbObject t, ConstraintDefinition k, ColumnDef col, List<DbObject> cons)
    {
        string name = k.ConstraintIdentifier?.Value;
        bool local = cons == t.Local;
        if (name != null && !local && (db.Objects.Any(o => o.SchemaId == t.SchemaId && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) || cons.Any(o => o.Name.Equals(name, StringComparison.OrdinalIgnoreCase))))
            throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        ColumnDef Col(string n) => t.Col(n) ?? throw new SqlError(1911, $"Column name '{n}' does not exist in the target table or view.");
        DbObject o;
        switch (k)
        {
            case UniqueConstraintDefinition u:
                {
                    var cols = u.Columns.Count > 0 ? u.Columns.Select(x => (Col(x.Column.MultiPartIdentifier.Identifiers[^1].Value), x.SortOrder == SortOrder.Descending)).ToList() : new() { (col, false) };
                    if (u.IsPrimaryKey)
                    {
                        if (ConstraintsOf(db, t).Any(x => x.Type == "PK") || cons.Any(x => x.Type == "PK"))
                            throw new SqlError(8111, $"Cannot add multiple PRIMARY KEY constraints to table '{t.Name}'.");
                        foreach (var (cc, _) in cols)
                            if (cc.Nullable && u.Columns.Count > 0 && cols.Count > 0 && !cc.Identity) cc.Nullable = false;
                    }
                    string prefix = u.IsPrimaryKey ? "PK" : "UQ";
                    o = new DbObject { Name = name ?? $"{prefix}__{Trunc(t.Name, 8)}__{Hex(Random.Shared.Next())}{Hex(Random.Shared.Next())}", SystemNamed = name == null, Type = prefix };
                    bool clustered = u.Clustered ?? (u.IsPrimaryKey && !t.Indexes.Any(i => i.Type == 1));
                    if (clustered && t.Indexes.Any(i => i.Type == 1)) throw new SqlError(1902, $"Cannot create more than one clustered index on table '{t.Name}'. Drop the existing clustered index '{t.Indexes.First(i => i.Type == 1).Name}' before creating another.");
                    var ix = new IndexDef { Id = clustered ? 1 : Math.Max(2, t.Indexes.Count == 0 ? 2 : t.Indexes.Max(i => i.Id) + 1), Name = o.Name, Type = (byte)(clustered ? 1 : 2), Unique = true, PrimaryKey = u.IsPrimaryKey, UniqueConstraint = !u.IsPrimaryKey };
                    foreach (var (cc, desc) in cols) ix.Columns.Add((cc.Id, desc, false));
                    t.Indexes.Add(ix);
                    o.IndexId = ix.Id;
                    break;
                }
            case ForeignKeyConstraintDefinition f:
                {
                    var cols = f.Columns.Count > 0 ? f.Columns.Select(x => Col(x.Value)).ToList() : new() { col };
                    var refT = f.ReferenceTableName.BaseIdentifier.Value.Equals(t.Name, StringComparison.OrdinalIgnoreCase) && (f.ReferenceTableName.SchemaIdentifier == null || db.Schema(f.ReferenceTableName.SchemaIdentifier.Value)?.Id == t.SchemaId)
                        ? t : ResolveTable(c, f.ReferenceTableName, out var rdb);
                    List<ColumnDef> refCols;
                    if (f.ReferencedTableColumns.Count > 0) refCols = f.ReferencedTableColumns.Select(x => refT.Col(x.Value) ?? throw new SqlError(1770, $"Foreign key '{name}' references invalid column '{x.Value}' in referenced table '{refT.Name}'.")).ToList();
                    else
                    {
                        var pk = refT.Indexes.FirstOrDefault(i => i.PrimaryKey) ?? throw new SqlError(1773, $"Foreign key '{name}' has implicit reference to object '{refT.Name}' on which there is no primary key defined.");
                        refCols = pk.Columns.Select(x => refT.Columns.First(cc => cc.Id == x.ColumnId)).ToList();
                    }
                    var key = refT.Indexes.FirstOrDefault(i => i.Unique && i.Columns.Count == refCols.Count && i.Columns.All(x => refCols.Any(r => r.Id == x.ColumnId)))
                        ?? throw new SqlError(1776, $"There are no primary or candidate keys in the referenced table '{db.SchemaName(refT.SchemaId)}.{refT.Name}' that match the referencing column list in the foreign key '{name ?? "FK"}'.");
                    o = new DbObject
                    {
                        Name = name ?? $"FK__{Trunc(t.Name, 9)}__{Trunc(cols[0].Name, 9)}__{Hex(Random.Shared.Next())}", SystemNamed = name == null, Type = "F", RefObjectId = refT.Id, IndexId = key.Id,
                        DeleteAction = Action(f.DeleteAction), UpdateAction = Action(f.UpdateAction)
                    };
                    for (int i = 0; i < cols.Count; i++) o.FkColumns.Add((cols[i].Id, refCols[i].Id));
                    break;
                }
            case CheckConstraintDefinition ck:
                o = new DbObject { Name = name ?? $"CK__{Trunc(t.Name, 9)}__{Trunc(col?.Name ?? "", 9)}__{Hex(Random.Shared.Next())}", SystemNamed = name == null, Type = "C", ParentColumnId = col?.Id ?? 0, Definition = "(" + Text(c, ck.CheckCondition) + ")" };
                if (col == null)
                {
                    // A table-level check on one column reports that column as its parent column.
                    var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                    ck.CheckCondition.Accept(new ColumnNameCollector(names));
                    if (names.Count == 1 && t.Col(names.First()) is ColumnDef pc) o.ParentColumnId = pc.Id;
                }
                break;
            case DefaultConstraintDefinition d:
                {
                    var dc = t.Col(d.Column?.Value ?? col?.Name ?? "") ?? throw new SqlError(1752, "Column for DEFAULT is not specified.");
                    if (dc.DefaultObjectId != 0) throw new SqlError(1781, $"Column already has a DEFAULT bound to it.");
                    o = new DbObject { Name = name ?? $"DF__{Trunc(t.Name, 9)}__{Trunc(dc.Name, 9)}__{Hex(Random.Shared.Next())}", SystemNamed = name == null, Type = "D", ParentColumnId = dc.Id, Definition = DefaultText(c, d.Expression) };
                    if (!local) o.Id = db.NewObjectId();
                    dc.DefaultObjectId = o.Id;
                    break;
                }
            default: throw SqlError.NotSupported("constraint " + k.GetType().Name);
        }
        o.SchemaId = t.SchemaId; o.ParentId = t.Id; o.MsShipped = Booting;
        if (!local && o.Id == 0) o.Id = db.NewObjectId();
        cons.Add(o);
        return o;
    }
    static byte Action(DeleteUpdateAction a) => a switch { DeleteUpdateAction.Cascade => 1, DeleteUpdateAction.SetNull => 2, DeleteUpdateAction.SetDefault => 3, _ => 0 };

    sealed class ColumnNameCollector : TSqlFragmentVisitor
    {
        readonly HashSet<string> names; public ColumnNameCollector(HashSet<string> n) { names = n; }
        public override void Visit(ColumnReferenceExpression node) { if (node.MultiPartIdentifier != null) names.Add(node.MultiPartIdentifier.Identifiers[^1].Value); }
    }

    /// <summary>SQLite column and constraint list of a table, generated from the catalog.</summary>
    public string SqliteTableBody(Database db, DbObject t)
    {
        var parts = new List<string>();
        var c = new ExecContext { Engine = this, Session = null, Db = db };
        foreach (var col in t.Columns)
        {
            var sb = new StringBuilder(Q(col.Name) + " " + StorageDecl(col.Type));
            if (col.Type.IsString) sb.Append(" COLLATE TSQL_CI");
            if (col.Computed != null)
            {
                var tr = new Translator(c, db);
                string expr = tr.E(ParseExpression(col.Computed));
                if (tr.Args.Count > 0) throw SqlError.NotSupported("variables in a computed column");
                sb.Append(" GENERATED ALWAYS AS (" + expr + ") VIRTUAL");
            }
            else if (!col.Nullable) sb.Append(" NOT NULL");
            parts.Add(sb.ToString());
        }
        string Cols(IEnumerable<int> ids) => string.Join(", ", ids.Select(id => Q(t.Columns.First(x => x.Id == id).Name)));
        foreach (var k in ConstraintsOf(db, t))
        {
            if (k.Disabled) continue;
            switch (k.Type)
            {
                case "PK": case "UQ":
                    {
                        var ix = t.Indexes.First(i => i.Id == k.IndexId);
                        parts.Add($"CONSTRAINT {Q(k.Name)} {(k.Type == "PK" ? "PRIMARY KEY" : "UNIQUE")} ({Cols(ix.Columns.Select(x => x.ColumnId))})");
                        break;
                    }
                case "F":
                    {
                        var rt = t.Local != null ? null : db.Obj(k.RefObjectId);
                        if (rt == null) break;
                        string act(byte a, string w) => a switch { 1 => $" ON {w} CASCADE", 2 => $" ON {w} SET NULL", 3 => $" ON {w} SET DEFAULT", _ => "" };
                        parts.Add($"CONSTRAINT {Q(k.Name)} FOREIGN KEY ({Cols(k.FkColumns.Select(x => x.Col))}) REFERENCES {Q(rt.SqliteName)} ({string.Join(", ", k.FkColumns.Select(x => Q(rt.Columns.First(cc => cc.Id == x.RefCol).Name)))}){act(k.DeleteAction, "DELETE")}{act(k.UpdateAction, "UPDATE")}");
                        break;
                    }
                case "C":
                    {
                        var tr = new Translator(c, db);
                        string expr = tr.Bool(ParseCondition(k.Definition));
                        if (tr.Args.Count > 0) throw SqlError.NotSupported("variables in a CHECK constraint");
                        parts.Add($"CONSTRAINT {Q(k.Name)} CHECK ({expr})");
                        break;
                    }
            }
        }
        return string.Join(", ", parts);
    }

    public static ScalarExpression ParseExpression(string text)
    {
        var e = new TSql100Parser(true).ParseExpression(new StringReader(text), out var errs);
        if (errs.Count > 0) throw new SqlError(102, errs[0].Message, 15);
        return e;
    }
    public static BooleanExpression ParseCondition(string text)
    {
        var frag = new TSql100Parser(true).Parse(new StringReader("SELECT 1 WHERE " + text), out var errs);
        if (errs.Count > 0) throw new SqlError(102, errs[0].Message, 15);
        var sel = (SelectStatement)((TSqlScript)frag).Batches[0].Statements[0];
        return ((QuerySpecification)sel.QueryExpression).WhereClause.SearchCondition;
    }

    void CreateSqliteIndexes(Database db, DbObject t)
    {
        foreach (var ix in t.Indexes.Where(i => !i.PrimaryKey && !i.UniqueConstraint))
        {
            var keyCols = ix.Columns.Where(x => !x.Included).Select(x => Q(t.Columns.First(cc => cc.Id == x.ColumnId).Name) + (x.Desc ? " DESC" : ""));
            Server.Store.Exec($"CREATE {(ix.Unique ? "UNIQUE " : "")}INDEX IF NOT EXISTS {Alias(db)}.{Q(t.SqliteName + "." + ix.Name)} ON {Q(t.SqliteName)} ({string.Join(", ", keyCols)})");
        }
    }

    /// <summary>Recreates the SQLite table from the catalog (SQLite cannot add or drop constraints in place).</summary>
    void Rebuild(ExecContext c, Database db, DbObject t)
    {
        var store = Server.Store;
        if (store.Active > 0) throw SqlError.NotSupported("altering a table while a query runs");
        store.Attach(db);
        string a = Alias(db), old = Q(t.SqliteName), tmp = Q(t.SqliteName + "__new");
        var existing = store.Query($"SELECT name FROM pragma_table_xinfo({Lit(t.SqliteName)}, {Lit(a)})").Rows.Select(r => (string)r[0]).ToHashSet(StringComparer.OrdinalIgnoreCase);
        var copy = t.Columns.Where(x => x.Computed == null && existing.Contains(x.Name)).Select(x => Q(x.Name)).ToList();
        store.Exec("PRAGMA foreign_keys = OFF");
        try
        {
            store.Exec($"DROP TABLE IF EXISTS {a}.{tmp}");
            RunExec(c, $"CREATE TABLE {a}.{tmp} ({SqliteTableBody(db, t)})", null);
            try
            {
                RunExec(c, $"INSERT INTO {a}.{tmp} ({string.Join(", ", copy)}) SELECT {string.Join(", ", copy)} FROM {a}.{old}", null, m => MapConstraintError(db, t, m, "ALTER TABLE"));
                var bad = store.Query($"SELECT * FROM {a}.pragma_foreign_key_check({Lit(t.SqliteName + "__new")})");
                if (bad.Rows.Count > 0)
                {
                    var fk = ConstraintsOf(db, t).FirstOrDefault(k => k.Type == "F" && !k.Disabled);
                    throw FkError(db, fk, "ALTER TABLE");
                }
            }
            catch { store.TryExec($"DROP TABLE IF EXISTS {a}.{tmp}"); throw; }
            store.Exec($"DROP TABLE {a}.{old}");
            store.Exec($"ALTER TABLE {a}.{tmp} RENAME TO {old}");
            CreateSqliteIndexes(db, t);
        }
        finally { store.Exec("PRAGMA foreign_keys = ON"); }
    }
    static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    void AlterAdd(ExecContext c, AlterTableAddTableElementStatement at)
    {
        var t = ResolveTable(c, at.SchemaObjectName, out var db);
        var added = new List<DbObject>(); var cols = new List<ColumnDef>();
        var idxBefore = t.Indexes.ToList();
        try
        {
            foreach (var cd in at.Definition.ColumnDefinitions)
            {
                int n = t.Columns.Count;
                AddColumn(c, db, t, cd, added);
                cols.AddRange(t.Columns.Skip(n));
                var col = t.Columns[^1];
                if (!col.Nullable && !col.Identity && col.DefaultObjectId == 0 && col.Computed == null && RunQuery(c, $"SELECT count(*) FROM {Alias(db)}.{Q(t.SqliteName)}", new()).Rows[0][0] is long cnt && cnt > 0)
                    throw new SqlError(4901, $"ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied the table must be empty to allow addition of this column. Column '{col.Name}' cannot be added to non-empty table '{t.Name}' because it does not satisfy these conditions.");
            }
            foreach (var k in at.Definition.TableConstraints) AddConstraint(c, db, t, k, null, added);
            if (at.ExistingRowsCheckEnforcement == ConstraintEnforcement.NoCheck) foreach (var k in added.Where(k => k.Type is "F" or "C")) k.Disabled = false;
            foreach (var k in added) db.Objects.Add(k);
            Rebuild(c, db, t);
            // new columns get their defaults (or identity values) in existing rows
            foreach (var col in cols)
            {
                if (col.DefaultObjectId != 0 && !col.Nullable || col.DefaultObjectId != 0 && at.Definition.ColumnDefinitions.Any(cd => cd.ColumnIdentifier.Value == col.Name && cd.DefaultConstraint?.WithValues == true))
                {
                    var v = col.Type.Convert(Eval(c, ParseExpression(db.Obj(col.DefaultObjectId).Definition), db));
                    RunExec(c, $"UPDATE {Alias(db)}.{Q(t.SqliteName)} SET {Q(col.Name)} = ?1", new() { v });
                }
                if (col.Identity)
                {
                    var ids = RunQuery(c, $"SELECT rowid FROM {Alias(db)}.{Q(t.SqliteName)} ORDER BY rowid", new()).Rows;
                    foreach (var r in ids) { long next = NextIdentity(col); RunExec(c, $"UPDATE {Alias(db)}.{Q(t.SqliteName)} SET {Q(col.Name)} = ?1 WHERE rowid = ?2", new() { next, r[0] }); }
                }
            }
        }
        catch
        {
            foreach (var k in added) db.Objects.Remove(k);
            foreach (var col in cols) t.Columns.Remove(col);
            t.Indexes.Clear(); t.Indexes.AddRange(idxBefore);
            foreach (var col in t.Columns) if (added.Any(k => k.Id == col.DefaultObjectId)) col.DefaultObjectId = 0;
            try { Rebuild(c, db, t); } catch (SqlError) { }
            throw;
        }
        t.Modified = DateTime.Now; db.Touch();
    }

    void AlterDrop(ExecContext c, AlterTableDropTableElementStatement adt)
    {
        var t = ResolveTable(c, adt.SchemaObjectName, out var db);
        foreach (var e in adt.AlterTableDropTableElements)
        {
            string n = e.Name.Value;
            if (e.TableElementType == TableElementType.Column)
            {
                var col = t.Col(n) ?? throw new SqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{n}' does not exist in table '{t.Name}'.");
                var dep = ConstraintsOf(db, t).FirstOrDefault(k => k.ParentColumnId == col.Id || k.FkColumns.Any(f => f.Col == col.Id) || (k.IndexId > 0 && k.Type is "PK" or "UQ" && t.Indexes.First(i => i.Id == k.IndexId).Columns.Any(x => x.ColumnId == col.Id)));
                if (dep != null) throw new SqlError(5074, $"The object '{dep.Name}' is dependent on column '{col.Name}'.");
                var ix = t.Indexes.FirstOrDefault(i => i.Columns.Any(x => x.ColumnId == col.Id));
                if (ix != null) throw new SqlError(5074, $"The index '{ix.Name}' is dependent on column '{col.Name}'.");
                t.Columns.Remove(col);
                db.ExtProps.RemoveAll(p => p.Class == 1 && p.Major == t.Id && p.Minor == col.Id);
            }
            else
            {
                var k = ConstraintsOf(db, t).FirstOrDefault(x => x.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                    ?? throw new SqlError(3728, $"'{n}' is not a constraint.");
                if (k.Type is "PK" or "UQ" && db.Objects.Any(f => f.Type == "F" && f.RefObjectId == t.Id && f.IndexId == k.IndexId && f.ParentId != t.Id))
                    throw new SqlError(3725, $"The constraint '{k.Name}' is being referenced by table '{db.Obj(db.Objects.First(f => f.Type == "F" && f.RefObjectId == t.Id && f.IndexId == k.IndexId).ParentId).Name}', foreign key constraint '{db.Objects.First(f => f.Type == "F" && f.RefObjectId == t.Id && f.IndexId == k.IndexId).Name}'.");
                db.Objects.Remove(k);
                db.ExtProps.RemoveAll(p => p.Class == 1 && p.Major == k.Id);
                if (k.Type is "PK" or "UQ") t.Indexes.RemoveAll(i => i.Id == k.IndexId);
                if (k.Type == "D") foreach (var col in t.Columns.Where(x => x.DefaultObjectId == k.Id)) col.DefaultObjectId = 0;
            }
        }
        Rebuild(c, db, t);
        t.Modified = DateTime.Now; db.Touch();
    }

    void CreateIndex(ExecContext c, CreateIndexStatement ci)
    {
        var t = ResolveTable(c, ci.OnName, out var db);
        string name = ci.Name.Value;
        if (t.Indexes.Any(i => i.Name != null && i.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
            throw new SqlError(1913, $"The operation failed because an index or statistics with name '{name}' already exists on table '{db.QualifiedName(t)}'.");
        bool clustered = ci.Clustered == true;
        if (clustered && t.Indexes.Any(i => i.Type == 1)) throw new SqlError(1902, $"Cannot create more than one clustered index on table '{db.QualifiedName(t)}'. Drop the existing clustered index '{t.Indexes.First(i => i.Type == 1).Name}' before creating another.");
        var ix = new IndexDef { Name = name, Unique = ci.Unique, Type = (byte)(clustered ? 1 : 2), Id = clustered ? 1 : Math.Max(2, t.Indexes.Count == 0 ? 2 : t.Indexes.Max(i => i.Id) + 1) };
        foreach (var col in ci.Columns)
        {
            string cn = col.Column.MultiPartIdentifier.Identifiers[^1].Value;
            var cd = t.Col(cn) ?? throw new SqlError(1911, $"Column name '{cn}' does not exist in the target table or view.");
            ix.Columns.Add((cd.Id, col.SortOrder == SortOrder.Descending, false));
        }
        foreach (var col in ci.IncludeColumns)
        {
            string cn = col.MultiPartIdentifier.Identifiers[^1].Value;
            var cd = t.Col(cn) ?? throw new SqlError(1911, $"Column name '{cn}' does not exist in the target table or view.");
            ix.Columns.Add((cd.Id, false, true));
        }
        if (ci.FilterPredicate != null) ix.Filter = "(" + Text(c, ci.FilterPredicate) + ")";
        t.Indexes.Add(ix);
        try { CreateSqliteIndexes(db, t); }
        catch (SqlError e) when (e.Message.Contains("UNIQUE"))
        {
            t.Indexes.Remove(ix);
            throw new SqlError(1505, $"The CREATE UNIQUE INDEX statement terminated because a duplicate key was found for the object name '{db.QualifiedName(t)}' and the index name '{name}'.");
        }
        db.Touch();
    }

    // ---------------- modules ----------------
    void CreateModule(ExecContext c, TSqlStatement s, SchemaObjectName so, string type, bool alter)
    {
        var db = DbFor(c, so); var sc = SchemaFor(c, db, so);
        string name = so.BaseIdentifier.Value;
        string text = Text(c, s);
        if (alter) text = System.Text.RegularExpressions.Regex.Replace(text, @"^\s*ALTER\b", "CREATE", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        DbObject o = db.Find(sc.Name, name);
        if (alter)
        {
            if (o == null || (type == "P" ? o.Type != "P" : type == "V" ? o.Type != "V" : o.Type is not ("FN" or "IF" or "TF")))
                throw new SqlError(208, $"Invalid object name '{name}'.");
        }
        else
        {
            CheckFree(db, sc, name);
            o = new DbObject { Name = name, SchemaId = sc.Id };
        }
        var old = (o.Type, o.Definition, o.Columns, o.Params);
        o.Type = type; o.Definition = text; o.Columns = new List<ColumnDef>(); o.Params = new List<ParamDef>();
        o.Modified = DateTime.Now;
        try
        {
            var plist = (s as ProcedureStatementBody)?.Parameters ?? (s as FunctionStatementBody)?.Parameters;
            if (plist != null)
            {
                int i = 1;
                foreach (var p in plist)
                    o.Params.Add(new ParamDef { Id = i++, Name = p.VariableName.Value, Type = SqlType.From(p.DataType, n => AliasType(db, n)), Output = p.Modifier.HasFlag(ParameterModifier.Output), HasDefault = p.Value != null, ReadOnly = p.Modifier.HasFlag(ParameterModifier.ReadOnly) });
            }
            switch (s)
            {
                case ViewStatementBody v:
                    {
                        var child = c.Child(db, null);
                        var tr = new Translator(child, db);
                        string sql = tr.Select(v.SelectStatement);
                        var d = Server.Store.Describe(sql);
                        var rs = ToResultSet(new QueryResult { Names = d.Names, DeclTypes = d.DeclTypes }, tr.HasStar ? null : tr.StaticTypes);
                        for (int i = 0; i < rs.Columns.Count; i++)
                            o.Columns.Add(new ColumnDef { Id = i + 1, Name = i < v.Columns.Count ? v.Columns[i].Value : rs.Columns[i].Name, Type = rs.Columns[i].Type });
                        o.SchemaBound = v.ViewOptions.Any(x => x.OptionKind == ViewOptionKind.SchemaBinding);
                        o.Encrypted = v.ViewOptions.Any(x => x.OptionKind == ViewOptionKind.Encryption);
                        DropTemps(child);
                        break;
                    }
                case FunctionStatementBody f:
                    {
                        o.SchemaBound = f.Options.Any(x => x.OptionKind == FunctionOptionKind.SchemaBinding);
                        o.Encrypted = f.Options.Any(x => x.OptionKind == FunctionOptionKind.Encryption);
                        if (f.ReturnType is ScalarFunctionReturnType sr)
                            o.Params.Insert(0, new ParamDef { Id = 0, Name = "", Type = SqlType.From(sr.DataType, n => AliasType(db, n)), Output = true });
                        else if (f.ReturnType is TableValuedFunctionReturnType tv)
                        {
                            var tmp = new DbObject { Name = name };
                            BuildColumns(c, db, tmp, tv.DeclareTableVariableBody.Definition, null);
                            o.Columns = tmp.Columns;
                        }
                        else if (f.ReturnType is SelectFunctionReturnType sf)
                        {
                            var child = c.Child(db, null);
                            foreach (var p in o.Params) child.Vars[p.Name] = new Variable { Name = p.Name, Type = p.Type };
                            var tr = new Translator(child, db);
                            string sql = tr.Select(sf.SelectStatement);
                            var d = Server.Store.Describe(sql);
                            var rs = ToResultSet(new QueryResult { Names = d.Names, DeclTypes = d.DeclTypes }, tr.HasStar ? null : tr.StaticTypes);
                            for (int i = 0; i < rs.Columns.Count; i++) o.Columns.Add(new ColumnDef { Id = i + 1, Name = rs.Columns[i].Name, Type = rs.Columns[i].Type });
                            DropTemps(child);
                        }
                        break;
                    }
                case ProcedureStatementBody pb:
                    o.Encrypted = (pb as ProcedureStatementBody) is CreateProcedureStatement cp && cp.Options.Any(x => x.OptionKind == ProcedureOptionKind.Encryption)
                        || pb is AlterProcedureStatement ap && ap.Options.Any(x => x.OptionKind == ProcedureOptionKind.Encryption);
                    break;
            }
        }
        catch
        {
            if (alter) (o.Type, o.Definition, o.Columns, o.Params) = old;
            throw;
        }
        if (!alter) AddObject(db, o); else db.Touch();
        moduleCache.Remove((db.Id, o.Id));
    }

    void CreateTrigger(ExecContext c, TriggerStatementBody s, bool alter)
    {
        string name = s.Name.BaseIdentifier.Value;
        string text = Text(c, s);
        if (alter) text = System.Text.RegularExpressions.Regex.Replace(text, @"^\s*ALTER\b", "CREATE", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        var events = s.TriggerActions.Select(a => a.TriggerActionType == TriggerActionType.Event
            ? EventName(a.EventTypeGroup)
            : a.TriggerActionType.ToString().ToUpperInvariant()).ToList();
        if (s.TriggerObject.TriggerScope == TriggerScope.AllServer)
        {
            var existing = Server.ServerTriggers.FirstOrDefault(t => t.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (existing != null && !alter) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var st = existing ?? new DbObject { Id = 1000000 + Server.ServerTriggers.Count * 7919 + 3, Name = name, Type = "TR", ParentClass = 100 };
            st.Definition = text; st.Events = events; st.Modified = DateTime.Now;
            if (existing == null) Server.ServerTriggers.Add(st);
            Server.Version++;
            return;
        }
        var db = c.Db;
        if (s.TriggerObject.TriggerScope == TriggerScope.Database)
        {
            var existing = db.Objects.FirstOrDefault(o => o.Type == "TR" && o.ParentClass == 0 && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (alter && existing == null) throw new SqlError(3701, $"Cannot alter trigger '{name}', because it does not exist or you do not have permission.");
            if (!alter && existing != null) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var o = existing ?? new DbObject { Name = name, Type = "TR", ParentClass = 0, SchemaId = 0 };
            o.Definition = text; o.Events = events; o.Modified = DateTime.Now;
            if (existing == null) AddObject(db, o); else db.Touch();
            return;
        }
        var table = s.TriggerObject.Name;
        var tdb = c.Db;
        var target = Resolve(tdb, table.SchemaIdentifier?.Value, table.BaseIdentifier.Value, c);
        if (target == null || target.Type is not ("U" or "V")) throw SqlError.InvalidObject(string.Join(".", table.Identifiers.Select(i => i.Value)));
        var trg = db.Objects.FirstOrDefault(o => o.Type == "TR" && o.ParentClass == 1 && o.SchemaId == target.SchemaId && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        if (alter && trg == null) throw new SqlError(3701, $"Cannot alter trigger '{name}', because it does not exist or you do not have permission.");
        if (!alter) CheckFree(db, db.Schema(target.SchemaId), name);
        trg ??= new DbObject { Name = name, Type = "TR", SchemaId = target.SchemaId, ParentId = target.Id };
        trg.Definition = text; trg.Events = events; trg.InsteadOf = s.TriggerType == TriggerType.InsteadOf; trg.Modified = DateTime.Now;
        trg.Encrypted = s.Options.Any(o => o.OptionKind == TriggerOptionKind.Encryption);
        if (!alter) AddObject(db, trg); else db.Touch();
    }
    static string EventName(EventTypeGroupContainer g) =>
        g is EventTypeContainer et ? EventName(et.EventType.ToString()) : g is EventGroupContainer eg ? EventName(eg.EventGroup.ToString()) : "EVENT";
    static string EventName(string e) => System.Text.RegularExpressions.Regex.Replace(e, "(?<=[a-z])(?=[A-Z])", "_").ToUpperInvariant();

    void DropObjects(ExecContext c, DropObjectsStatement dos)
    {
        foreach (var so in dos.Objects)
        {
            string display = string.Join(".", so.Identifiers.Select(i => i.Value));
            string kind = dos switch { DropTableStatement => "table", DropViewStatement => "view", DropProcedureStatement => "procedure", DropFunctionStatement => "function", DropTriggerStatement => "trigger", DropSynonymStatement => "synonym", _ => "object" };
            SqlError Missing() => new SqlError(3701, $"Cannot drop the {kind} '{display}', because it does not exist or you do not have permission.");
            if (dos is DropTableStatement && so.BaseIdentifier.Value.StartsWith('#'))
            {
                if (!c.Session.TempTables.Remove(so.BaseIdentifier.Value, out var tt)) throw Missing();
                Server.Store.Exec($"DROP TABLE temp.{Q(tt.SqliteName)}");
                continue;
            }
            var db = so.DatabaseIdentifier != null ? Server.FindDatabase(so.DatabaseIdentifier.Value) ?? throw Missing() : c.Db;
            if (dos is DropTriggerStatement dt && dt.TriggerScope != TriggerScope.Normal)
            {
                if (dt.TriggerScope == TriggerScope.AllServer) { if (Server.ServerTriggers.RemoveAll(t => t.Name.Equals(so.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase)) == 0) throw Missing(); Server.Version++; continue; }
                var ddl = db.Objects.FirstOrDefault(o => o.Type == "TR" && o.ParentClass == 0 && o.Name.Equals(so.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase)) ?? throw Missing();
                db.Objects.Remove(ddl); db.ExtProps.RemoveAll(p => p.Major == ddl.Id); db.Touch();
                continue;
            }
            var o = Resolve(db, so.SchemaIdentifier?.Value, so.BaseIdentifier.Value, c);
            bool ok = o != null && dos switch
            {
                DropTableStatement => o.Type == "U", DropViewStatement => o.Type == "V", DropProcedureStatement => o.Type == "P",
                DropFunctionStatement => o.Type is "FN" or "IF" or "TF", DropTriggerStatement => o.Type == "TR", DropSynonymStatement => o.Type == "SN", _ => false
            };
            if (!ok) throw Missing();
            if (o.Type == "U")
            {
                var fk = db.Objects.FirstOrDefault(f => f.Type == "F" && f.RefObjectId == o.Id && f.ParentId != o.Id);
                if (fk != null) throw new SqlError(3726, $"Could not drop object '{display}' because it is referenced by a FOREIGN KEY constraint.");
                Server.Store.Attach(db);
                Server.Store.Exec($"DROP TABLE {Alias(db)}.{Q(o.SqliteName)}");
                var owned = db.Objects.Where(x => x.ParentId == o.Id).ToList();
                foreach (var x in owned) { db.Objects.Remove(x); db.ExtProps.RemoveAll(p => p.Class == 1 && p.Major == x.Id); }
            }
            db.Objects.Remove(o);
            db.ExtProps.RemoveAll(p => p.Class is 1 or 2 or 7 && p.Major == o.Id);
            db.Permissions.RemoveAll(p => p.Class == 1 && p.Major == o.Id);
            db.Touch();
        }
    }
}
