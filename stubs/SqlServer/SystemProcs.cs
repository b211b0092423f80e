// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// System procedures answered from the catalog, extended properties, fn_listextendedproperty, and msdb's tables.
namespace SqlServerStandIn;

public sealed class ProcCall
{
    readonly List<ProcArg> args; public readonly string Proc;
    public ProcCall(List<ProcArg> a, string proc) { args = a; Proc = proc; }
    /// <summary>Value of the parameter at position pos or named name; null when absent or DEFAULT.</summary>
    public object Get(int pos, string name)
    {
        var a = args.FirstOrDefault(x => x.Name != null && x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        if (a == null && pos < args.Count && args[pos].Name == null) a = args[pos];
        return a == null || ReferenceEquals(a.Value, Engine.DefaultMarker) ? null : a.Value;
    }
    public string S(int pos, string name) => SqlType.Str(Get(pos, name));
    public void Check(params string[] names)
    {
        foreach (var a in args.Where(a => a.Name != null))
            if (!names.Contains(a.Name, StringComparer.OrdinalIgnoreCase)) throw new SqlError(8145, $"{a.Name} is not a parameter for procedure {Proc}.");
        if (args.Count(a => a.Name == null) > names.Length) throw new SqlError(8144, $"Procedure or function {Proc} has too many arguments specified.");
    }
}

public static class SystemProcs
{
    public delegate int Handler(Engine e, ExecContext c, ProcCall p);
    public static readonly Dictionary<string, Handler> Procs = new(StringComparer.OrdinalIgnoreCase);
    public static readonly Dictionary<string, Func<Engine, ExecContext, Database, List<object>, ResultSet>> TableFunctions = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>Real SQL Server system procedures that the stand-in does not implement (answered with "not supported", not error 2812).</summary>
    public static readonly HashSet<string> Known = new(StringComparer.OrdinalIgnoreCase) {
        "sp_help", "sp_helpdb", "sp_helpindex", "sp_columns", "sp_pkeys", "sp_fkeys", "sp_stored_procedures", "sp_sproc_columns", "sp_server_info", "sp_who", "sp_who2",
        "sp_configure", "sp_rename", "sp_depends", "sp_helpconstraint", "sp_helpfile", "sp_helpfilegroup", "sp_helprole", "sp_helprolemember", "sp_helpsrvrolemember",
        "sp_spaceused", "sp_statistics", "sp_special_columns", "sp_addlogin", "sp_droplogin", "sp_adduser", "sp_dropuser", "sp_grantdbaccess", "sp_addrole", "sp_droprole",
        "sp_addtype", "sp_droptype", "sp_bindrule", "sp_bindefault", "sp_lock", "sp_helpserver", "sp_addlinkedserver", "sp_dropserver", "sp_recompile", "sp_refreshview",
        "sp_settriggerorder", "sp_updatestats", "sp_prepare", "sp_execute", "sp_prepexec", "sp_unprepare", "sp_cursoropen", "sp_cursorfetch", "sp_cursorclose",
        "sp_helptrigger", "sp_helpstats", "sp_addumpdevice", "sp_dropdevice", "sp_changedbowner", "sp_start_job", "sp_help_job", "sp_help_jobstep", "sp_help_alert", "sp_help_operator" };

    static readonly string[] extParams = { "@name", "@value", "@level0type", "@level0name", "@level1type", "@level1name", "@level2type", "@level2name" };

    static SystemProcs()
    {
        Procs["sp_addextendedproperty"] = (e, c, p) => ExtProp(e, c, p, "add");
        Procs["sp_updateextendedproperty"] = (e, c, p) => ExtProp(e, c, p, "update");
        Procs["sp_dropextendedproperty"] = (e, c, p) => ExtProp(e, c, p, "drop");
        Procs["sp_tables"] = Tables;
        Procs["sp_helpuser"] = HelpUser;
        Procs["sp_datatype_info"] = DatatypeInfo;
        Procs["sp_helpdevice"] = (e, c, p) =>
        {
            p.Check("@devname");
            string name = p.S(0, "@devname");
            var rs = new ResultSet("device_name:sysname physical_name:nvarchar(260) description:nvarchar(255) status:int cntrltype:smallint size:int");
            if (name != null && true) throw new SqlError(15012, $"The device '{name}' does not exist. Use sys.backup_devices to show available devices.");
            e.Send(c, rs, 0xC1);
            return 0;
        };
        Procs["sp_linkedservers"] = (e, c, p) =>
        {
            p.Check();
            var rs = new ResultSet("SRV_NAME:sysname SRV_PROVIDERNAME:nvarchar(128) SRV_PRODUCT:nvarchar(128) SRV_DATASOURCE:nvarchar(4000) SRV_PROVIDERSTRING:nvarchar(4000) SRV_LOCATION:nvarchar(4000) SRV_CAT:sysname");
            rs.Add(e.Server.Name, "SQLNCLI", "SQL Server", e.Server.Name, null, null, null);
            e.Send(c, rs, 0xC1);
            return 0;
        };
        Procs["sp_helplogins"] = HelpLogins;
        Procs["sp_helpsrvrole"] = (e, c, p) =>
        {
            p.Check("@srvrolename");
            string name = p.S(0, "@srvrolename");
            var rs = new ResultSet("ServerRole:sysname Description:nvarchar(70)");
            foreach (var r in Server.ServerRoles.Where(r => name == null || r.Name.Equals(name, StringComparison.OrdinalIgnoreCase))) rs.Add(r.Name, r.Desc);
            if (name != null && rs.Rows.Count == 0) throw new SqlError(15412, $"'{name}' is not a known fixed role.");
            e.Send(c, rs, 0xC1);
            return 0;
        };
        Procs["sp_helptext"] = HelpText;
        Procs["sp_databases"] = (e, c, p) =>
        {
            p.Check();
            var rs = new ResultSet("DATABASE_NAME:sysname DATABASE_SIZE:int REMARKS:varchar(254)");
            foreach (var d in e.Server.Databases.Where(d => e.Server.HasAccess(c.Session.Login, d)).OrderBy(d => d.Name)) rs.Add(d.Name, 3072, null);
            e.Send(c, rs, 0xC1);
            return 0;
        };
        Procs["sp_addrolemember"] = (e, c, p) =>
        {
            p.Check("@rolename", "@membername");
            var db = c.Db; string role = p.S(0, "@rolename"), member = p.S(1, "@membername");
            var r = db.Principal(role ?? "");
            if (r == null || r.Type != "R") throw new SqlError(15014, $"The role '{role}' does not exist in the current database.");
            var m = db.Principal(member ?? "") ?? throw new SqlError(15410, $"User or role '{member}' does not exist in this database.");
            if (m.Id == 1 || m.Id == r.Id) throw new SqlError(15405, $"Cannot use the special principal '{member}'.");
            if (!db.RoleMembers.Contains((r.Id, m.Id))) db.RoleMembers.Add((r.Id, m.Id));
            db.Touch();
            return 0;
        };
        Procs["sp_droprolemember"] = (e, c, p) =>
        {
            p.Check("@rolename", "@membername");
            var db = c.Db; string role = p.S(0, "@rolename"), member = p.S(1, "@membername");
            var r = db.Principal(role ?? ""); var m = db.Principal(member ?? "");
            if (r == null || r.Type != "R") throw new SqlError(15014, $"The role '{role}' does not exist in the current database.");
            if (m == null) throw new SqlError(15410, $"User or role '{member}' does not exist in this database.");
            if (db.RoleMembers.Remove((r.Id, m.Id))) db.Touch();
            else throw new SqlError(15151, $"Cannot drop the principal '{member}', because it is not a member of the role '{role}'.");
            return 0;
        };
        Procs["sp_addsrvrolemember"] = (e, c, p) =>
        {
            p.Check("@loginame", "@rolename");
            var l = e.Server.FindLogin(p.S(0, "@loginame") ?? "") ?? throw new SqlError(15007, $"'{p.S(0, "@loginame")}' is not a valid login or you do not have permission.");
            var r = Server.ServerRoles.FirstOrDefault(x => x.Name.Equals(p.S(1, "@rolename") ?? "", StringComparison.OrdinalIgnoreCase));
            if (r.Name == null) throw new SqlError(15412, $"'{p.S(1, "@rolename")}' is not a known fixed role.");
            if (!e.Server.ServerRoleMembers.Contains((r.Id, l.Id))) e.Server.ServerRoleMembers.Add((r.Id, l.Id));
            e.Server.Version++;
            return 0;
        };
        TableFunctions["fn_listextendedproperty"] = ListExtProps;
    }

    // ---------------- extended properties ----------------
    // The level types SQL Server 2008 documents for sp_addextendedproperty (PLAN GUIDE: class 27 of sys.extended_properties).
    static readonly string[] level0Types = { "ASSEMBLY", "CONTRACT", "EVENT NOTIFICATION", "FILEGROUP", "MESSAGE TYPE", "PARTITION FUNCTION", "PARTITION SCHEME", "PLAN GUIDE", "REMOTE SERVICE BINDING", "ROUTE", "SCHEMA", "SERVICE", "USER", "TRIGGER", "TYPE" };
    static readonly string[] level1Types = { "AGGREGATE", "DEFAULT", "FUNCTION", "LOGICAL FILE NAME", "PROCEDURE", "QUEUE", "RULE", "SYNONYM", "TABLE", "TYPE", "VIEW", "XML SCHEMA COLLECTION" };
    static readonly string[] level2Types = { "COLUMN", "CONSTRAINT", "EVENT NOTIFICATION", "INDEX", "PARAMETER", "TRIGGER" };
    static readonly string[] level1Object = { "TABLE", "VIEW", "PROCEDURE", "FUNCTION", "SYNONYM", "DEFAULT", "RULE", "QUEUE", "AGGREGATE" };
    static bool TypeMatches(string level1, DbObject o) => level1 switch
    {
        "TABLE" => o.Type == "U", "VIEW" => o.Type == "V", "PROCEDURE" => o.Type == "P", "FUNCTION" => o.Type is "FN" or "IF" or "TF",
        "SYNONYM" => o.Type == "SN", "DEFAULT" => o.Type == "D" && o.ParentId == 0, "RULE" => o.Type == "R", "QUEUE" => o.Type == "SQ", "AGGREGATE" => o.Type == "AF", _ => false
    };
    static string U(string s) => s?.Trim().ToUpperInvariant();
    static bool Match(string want, string have) => want == null || want.Equals(have, StringComparison.OrdinalIgnoreCase);
    static readonly (int, string)[] none = Array.Empty<(int, string)>();

    /// <summary>The class and the catalog's (id, name) rows of a level-0 type; none for kinds the database holds none of
    /// (sys.event_notifications, sys.partition_functions, sys.partition_schemes, sys.plan_guides, sys.remote_service_bindings).</summary>
    static (byte cls, IEnumerable<(int id, string name)> items) Level0(Database db, string t0) => t0 switch
    {
        "SCHEMA" => (3, db.Schemas.Select(s => (s.Id, s.Name))),
        "USER" => (4, db.Principals.Select(p => (p.Id, p.Name))),
        "TYPE" => (6, db.Types.Select(t => (t.Id, t.Name))),
        "TRIGGER" => (1, db.Objects.Where(o => o.Type == "TR" && o.ParentClass == 0).Select(o => (o.Id, o.Name))),
        "ASSEMBLY" => (5, CatalogViews.assemblies.Select(a => (a.id, a.name))),
        "MESSAGE TYPE" => (15, CatalogViews.messageTypes.Select((m, i) => (i + 1, m.Item1))),
        "CONTRACT" => (16, CatalogViews.contracts.Select((n, i) => (i + 1, n))),
        "SERVICE" => (17, CatalogViews.services.Select((n, i) => (i + 1, n))),
        "ROUTE" => (19, CatalogViews.routes.Select(r => (r.id, r.name))),
        "FILEGROUP" => (20, new[] { (1, "PRIMARY") }),
        "EVENT NOTIFICATION" => (1, none), "REMOTE SERVICE BINDING" => (18, none), "PARTITION SCHEME" => (20, none), "PARTITION FUNCTION" => (21, none), "PLAN GUIDE" => (27, none),
        _ => (0, none)
    };

    /// <summary>The objects a level specification names: (class, major, minor, objtype, objname). Null names match all.</summary>
    static List<(byte cls, int major, int minor, string type, string name)> Targets(Database db, string t0, string n0, string t1, string n1, string t2, string n2)
    {
        var r = new List<(byte, int, int, string, string)>();
        t0 = U(t0); t1 = U(t1); t2 = U(t2);
        if (t0 == null) { if (t1 == null && t2 == null) r.Add((0, 0, 0, null, null)); return r; }
        var (cls, items) = Level0(db, t0);
        foreach (var (id, name) in items.Where(x => Match(n0, x.name)).ToList())
        {
            if (t1 == null) { if (t2 == null) r.Add((cls, id, 0, t0, name)); continue; }
            if (t0 == "FILEGROUP")
            {
                string data = CatalogViews.DataFile(db);
                if (t1 == "LOGICAL FILE NAME" && t2 == null && Match(n1, data)) r.Add((22, 1, 0, "LOGICAL FILE NAME", data));
                continue;
            }
            // Level 1 lives in a schema; USER as level 0 (deprecated) names the schema of the user's name.
            var s = t0 == "SCHEMA" ? db.Schema(id) : t0 == "USER" ? db.Schema(name) : null;
            if (s == null) continue;
            if (t1 == "TYPE")
            {
                if (t2 == null) foreach (var ut in db.Types.Where(x => x.SchemaId == s.Id && Match(n1, x.Name))) r.Add((6, ut.Id, 0, "TYPE", ut.Name));
                continue;
            }
            if (t1 == "XML SCHEMA COLLECTION")
            {
                if (t2 == null) foreach (var x in db.XmlSchemaCollections.Where(x => x.SchemaId == s.Id && Match(n1, x.Name))) r.Add((10, x.Id, 0, t1, x.Name));
                continue;
            }
            if (!level1Object.Contains(t1)) continue;
            foreach (var o in db.Objects.Where(o => o.SchemaId == s.Id && o.ParentClass != 0 && TypeMatches(t1, o) && Match(n1, o.Name)))
            {
                if (t2 == null) { r.Add((1, o.Id, 0, t1, o.Name)); continue; }
                switch (t2)
                {
                    case "COLUMN": foreach (var c in o.Columns.Where(c => Match(n2, c.Name))) r.Add((1, o.Id, c.Id, "COLUMN", c.Name)); break;
                    case "CONSTRAINT": foreach (var k in db.Objects.Where(k => k.ParentId == o.Id && k.Type is "PK" or "UQ" or "F" or "C" or "D" && Match(n2, k.Name))) r.Add((1, k.Id, 0, "CONSTRAINT", k.Name)); break;
                    case "INDEX": foreach (var ix in o.Indexes.Where(i => i.Name != null && Match(n2, i.Name))) r.Add((7, o.Id, ix.Id, "INDEX", ix.Name)); break;
                    case "TRIGGER": foreach (var tr in db.Objects.Where(k => k.ParentId == o.Id && k.Type == "TR" && Match(n2, k.Name))) r.Add((1, tr.Id, 0, "TRIGGER", tr.Name)); break;
                    case "PARAMETER": foreach (var p in o.Params.Where(p => p.Id > 0 && Match(n2, p.Name))) r.Add((2, o.Id, p.Id, "PARAMETER", p.Name)); break;
                    // EVENT NOTIFICATION (on a queue): the database holds none.
                }
            }
        }
        return r;
    }

    static int ExtProp(Engine e, ExecContext c, ProcCall p, string op)
    {
        p.Check(extParams);
        var db = c.Db;
        string name = p.S(0, "@name");
        object value = op == "drop" ? null : p.Get(1, "@value");
        int o = op == "drop" ? -1 : 0;
        string t0 = p.S(2 + o, "@level0type"), n0 = p.S(3 + o, "@level0name"), t1 = p.S(4 + o, "@level1type"), n1 = p.S(5 + o, "@level1name"), t2 = p.S(6 + o, "@level2type"), n2 = p.S(7 + o, "@level2name");
        string proc = "sp_" + op + "extendedproperty";
        if (name == null) throw new SqlError(15600, $"An invalid parameter or option was specified for procedure '{proc}'.");
        if (value is string vs && vs.Length > 3750) throw new SqlError(15600, $"An invalid parameter or option was specified for procedure '{proc}'.");
        bool badLevels = (t0 != null && n0 == null) || (t1 != null && (t0 == null || n1 == null)) || (t2 != null && (t1 == null || n2 == null));
        string display = string.Join(".", new[] { n0, n1, n2 }.Where(x => x != null));
        if (display.Length == 0) display = db.Name;
        bool Known(string t, string[] list) => t == null || list.Contains(U(t));
        if (!Known(t0, level0Types) || !Known(t1, level1Types) || !Known(t2, level2Types)) throw new SqlError(15600, $"An invalid parameter or option was specified for procedure '{proc}'.");
        var targets = badLevels ? new() : Targets(db, t0, n0, t1, n1, t2, n2);
        if (targets.Count != 1) throw new SqlError(15135, $"Object is invalid. Extended properties are not permitted on '{display}', or the object does not exist.");
        var (cls, major, minor, _, _) = targets[0];
        var existing = db.ExtProps.FirstOrDefault(x => x.Class == cls && x.Major == major && x.Minor == minor && x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        switch (op)
        {
            case "add":
                if (existing != null) throw new SqlError(15233, $"Property cannot be added. Property '{name}' already exists for '{display}'.");
                db.ExtProps.Add(new ExtProp { Class = cls, Major = major, Minor = minor, Name = name, Value = SqlType.ToStorage(value) });
                break;
            case "update":
                if (existing == null) throw new SqlError(15217, $"Property cannot be updated or deleted. Property '{name}' does not exist for '{display}'.");
                existing.Value = SqlType.ToStorage(value);
                break;
            default:
                if (existing == null) throw new SqlError(15217, $"Property cannot be updated or deleted. Property '{name}' does not exist for '{display}'.");
                db.ExtProps.Remove(existing);
                break;
        }
        db.Touch();
        return 0;
    }

    static ResultSet ListExtProps(Engine e, ExecContext c, Database db, List<object> a)
    {
        if (a.Count != 7) throw new SqlError(216, "Parameters were not supplied for the function 'fn_listextendedproperty'.");
        string S(int i) => ReferenceEquals(a[i], Engine.DefaultMarker) ? null : SqlType.Str(a[i]);
        string name = S(0);
        var rs = new ResultSet("objtype:sysname objname:sysname name:sysname value:sql_variant");
        foreach (var (cls, major, minor, type, oname) in Targets(db, S(1), S(2), S(3), S(4), S(5), S(6)))
            foreach (var p in db.ExtProps.Where(x => x.Class == cls && x.Major == major && x.Minor == minor && (name == null || x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))))
                rs.Rows.Add(new object[] { type, oname, p.Name, p.Value });
        return rs;
    }

    // ---------------- catalog procedures ----------------
    static IEnumerable<string> TypeList(string spec) => spec == null ? null : spec.Split(',').Select(x => x.Trim().Trim('\'', '"').Trim().ToUpperInvariant());

    static int Tables(Engine e, ExecContext c, ProcCall p)
    {
        p.Check("@table_name", "@table_owner", "@table_qualifier", "@table_type", "@fUsePattern");
        var db = c.Db;
        string name = p.S(0, "@table_name"), owner = p.S(1, "@table_owner"), qual = p.S(2, "@table_qualifier");
        var types = TypeList(p.S(3, "@table_type"))?.ToHashSet();
        bool pattern = p.Get(4, "@fUsePattern") is not long fp || fp != 0;
        if (qual != null && !qual.Equals(db.Name, StringComparison.OrdinalIgnoreCase))
            throw new SqlError(15250, "The database name component of the object qualifier must be the name of the current database.");
        bool M(string pat, string v) => pat == null || (pattern ? Functions.Like(v, pat, null) : pat.Equals(v, StringComparison.OrdinalIgnoreCase));
        var rows = new List<object[]>();
        foreach (var o in db.Objects.Where(o => o.Type is "U" or "V"))
            rows.Add(new object[] { db.Name, db.SchemaName(o.SchemaId), o.Name, o.Type == "V" ? "VIEW" : o.MsShipped ? "SYSTEM TABLE" : "TABLE", null });
        foreach (var v in CatalogViews.All)
            rows.Add(new object[] { db.Name, v.Schema, v.Name, v.Schema == "sys" ? "SYSTEM TABLE" : "VIEW", null });
        var rs = new ResultSet("TABLE_QUALIFIER:sysname TABLE_OWNER:sysname TABLE_NAME:sysname TABLE_TYPE:varchar(32) REMARKS:varchar(254)");
        foreach (var r in rows.Where(r => M(name, (string)r[2]) && M(owner, (string)r[1]) && (types == null || types.Contains((string)r[3])))
                     .OrderBy(r => (string)r[3], StringComparer.Ordinal).ThenBy(r => (string)r[1], StringComparer.OrdinalIgnoreCase).ThenBy(r => (string)r[2], StringComparer.OrdinalIgnoreCase))
            rs.Rows.Add(r);
        e.Send(c, rs, 0xC1);
        return 0;
    }

    static int HelpUser(Engine e, ExecContext c, ProcCall p)
    {
        p.Check("@name_in_db");
        var db = c.Db; string name = p.S(0, "@name_in_db");
        var target = name == null ? null : db.Principal(name);
        if (name != null && target == null) throw new SqlError(15198, $"The name supplied ({name}) is not a user, role, or aliased login.");
        if (target != null && target.Type == "R")
        {
            var rr = new ResultSet("Role_name:sysname Role_id:smallint Users_in_role:sysname Userid:smallint");
            foreach (var m in db.RoleMembers.Where(m => m.Role == target.Id)) rr.Add(target.Name, target.Id, db.Principal(m.Member)?.Name, m.Member);
            e.Send(c, rr, 0xC1);
            return 0;
        }
        var rs = new ResultSet("UserName:sysname RoleName:sysname LoginName:sysname DefDBName:sysname DefSchemaName:sysname UserID:smallint SID:varbinary(85)");
        foreach (var u in db.Principals.Where(x => x.Type != "R" && (target == null || x.Id == target.Id)).OrderBy(x => x.Name, StringComparer.OrdinalIgnoreCase))
        {
            var login = u.LoginName == null ? null : e.Server.FindLogin(u.LoginName);
            var roles = db.RoleMembers.Where(m => m.Member == u.Id).Select(m => db.Principal(m.Role)?.Name).Where(n => n != null).OrderBy(n => n).ToList();
            if (roles.Count == 0) roles.Add("public");
            bool special = u.Id is 3 or 4;
            foreach (var r in roles) rs.Add(u.Name, r, login?.Name, login?.DefaultDatabase, special ? null : u.DefaultSchema, u.Id, special ? null : u.Sid);
        }
        e.Send(c, rs, 0xC1);
        return 0;
    }

    static int DatatypeInfo(Engine e, ExecContext c, ProcCall p)
    {
        p.Check("@data_type", "@ODBCVer");
        var filter = p.Get(0, "@data_type");
        var rs = new ResultSet("TYPE_NAME:sysname DATA_TYPE:smallint PRECISION:int LITERAL_PREFIX:varchar(32) LITERAL_SUFFIX:varchar(32) CREATE_PARAMS:varchar(32) NULLABLE:smallint CASE_SENSITIVE:smallint SEARCHABLE:smallint UNSIGNED_ATTRIBUTE:smallint MONEY:smallint AUTO_INCREMENT:smallint LOCAL_TYPE_NAME:sysname MINIMUM_SCALE:smallint MAXIMUM_SCALE:smallint SQL_DATA_TYPE:smallint SQL_DATETIME_SUB:smallint NUM_PREC_RADIX:int INTERVAL_PRECISION:smallint USERTYPE:smallint");
        var rows = new List<object[]>();
        void Row(string name, TypeInfo t, bool identity = false)
        {
            string n = t.Name;
            int prec = n switch
            {
                "varchar" or "char" or "binary" or "varbinary" => 8000, "nvarchar" or "nchar" or "sysname" => n == "sysname" ? 128 : 4000, "text" or "image" => int.MaxValue, "ntext" => 1073741823,
                "uniqueidentifier" => 36, "sql_variant" => 8000, "xml" => 0, "timestamp" => 8, "hierarchyid" => 892, "geometry" or "geography" => 0, _ => t.Precision
            };
            bool chars = t.IsChar && n != "xml";
            string prefix = t.IsUnicode && chars ? "N'" : chars || n is "datetime" or "smalldatetime" or "date" or "time" or "datetime2" or "datetimeoffset" or "uniqueidentifier" ? "'" : t.IsBinary || n == "timestamp" ? "0x" : null;
            string suffix = prefix is "N'" or "'" ? "'" : null;
            string create = identity ? (n is "decimal" or "numeric" ? "precision" : null) : t.HasLength || n == "sysname" ? "max length" : t.HasPrecision ? "precision,scale" : n is "time" or "datetime2" or "datetimeoffset" ? "scale" : null;
            bool numeric = n is "tinyint" or "smallint" or "int" or "bigint" or "decimal" or "numeric" or "float" or "real" or "money" or "smallmoney" or "bit";
            bool date = n is "datetime" or "smalldatetime";
            rows.Add(new object[] { name, t.OdbcType, prec, prefix, suffix, create, identity ? 0 : 1, 0, n is "text" or "ntext" or "image" or "xml" ? 1 : chars ? 3 : 2,
                numeric ? (n is "tinyint" or "bit" ? 1 : 0) : null, n is "money" or "smallmoney" ? 1 : 0, identity ? 1 : numeric ? 0 : null, name,
                n is "decimal" or "numeric" or "money" or "smallmoney" or "datetime" or "datetime2" or "time" ? (n is "datetime" ? 3 : n is "money" or "smallmoney" ? 4 : 0) : (numeric ? 0 : null),
                n is "decimal" or "numeric" ? (identity ? 0 : 38) : n is "money" or "smallmoney" ? 4 : n == "datetime" ? 3 : n is "time" or "datetime2" or "datetimeoffset" ? 7 : numeric ? 0 : null,
                date ? 9 : t.OdbcType, date ? 3 : null, numeric ? (n is "float" or "real" ? 2 : 10) : null, null, n == "sysname" ? 18 : 0 });
        }
        foreach (var t in SqlType.All.Where(t => t.Name is not ("hierarchyid" or "geometry" or "geography")))
        {
            Row(t.Name, t);
            if (t.Name is "tinyint" or "smallint" or "int" or "bigint") Row(t.Name + " identity", t, true);
            if (t.Name is "decimal" or "numeric") Row(t.Name + "() identity", t, true);
        }
        foreach (var r in rows.Where(r => filter == null || Convert.ToInt64(r[1]) == Convert.ToInt64(SqlType.Int.Convert(filter))).OrderBy(r => Convert.ToInt32(r[1])).ThenBy(r => (string)r[0], StringComparer.Ordinal))
            rs.Rows.Add(r.Select(SqlType.ToStorage).ToArray());
        e.Send(c, rs, 0xC1);
        return 0;
    }

    static int HelpLogins(Engine e, ExecContext c, ProcCall p)
    {
        p.Check("@LoginNamePattern");
        string pat = p.S(0, "@LoginNamePattern");
        var logins = e.Server.Logins.Where(l => pat == null || Functions.Like(l.Name, pat, null)).OrderBy(l => l.Name, StringComparer.OrdinalIgnoreCase).ToList();
        if (pat != null && logins.Count == 0) throw new SqlError(15007, $"'{pat}' is not a valid login or you do not have permission.");
        var rs1 = new ResultSet("LoginName:sysname SID:varbinary(85) DefDBName:sysname DefLangName:sysname AUser:char(5) ARemote:char(7)");
        var rs2 = new ResultSet("LoginName:sysname DBName:sysname UserName:sysname UserOrAlias:char(8)");
        foreach (var l in logins)
        {
            bool any = false;
            foreach (var d in e.Server.Databases.OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase))
            {
                var u = d.Principals.FirstOrDefault(x => x.LoginName != null && x.LoginName.Equals(l.Name, StringComparison.OrdinalIgnoreCase));
                if (u == null) continue;
                any = true;
                foreach (var m in d.RoleMembers.Where(m => m.Member == u.Id)) rs2.Add(l.Name, d.Name, d.Principal(m.Role)?.Name, "MemberOf");
                rs2.Add(l.Name, d.Name, u.Name, "User");
            }
            rs1.Add(l.Name, l.Sid, l.DefaultDatabase, "us_english", any ? "yes" : "NO", "no");
        }
        e.Send(c, rs1, 0xC1);
        e.Send(c, rs2, 0xC1);
        return 0;
    }

    static int HelpText(Engine e, ExecContext c, ProcCall p)
    {
        p.Check("@objname", "@columnname");
        string name = p.S(0, "@objname");
        var db = c.Db;
        if (name == null) throw new SqlError(201, "Procedure or function 'sp_helptext' expects parameter '@objname', which was not supplied.");
        var parts = Engine.SplitName(name);
        if (parts.Count > 2 && !parts[^3].Equals(db.Name, StringComparison.OrdinalIgnoreCase))
            throw new SqlError(15250, "The database name component of the object qualifier must be the name of the current database.");
        var o = e.Resolve(db, parts.Count > 1 ? parts[^2] : null, parts[^1], c)
            ?? db.Objects.FirstOrDefault(x => x.Type == "TR" && x.ParentClass == 0 && x.Name.Equals(parts[^1], StringComparison.OrdinalIgnoreCase));
        if (o == null) throw new SqlError(15009, $"The object '{name}' does not exist in database '{db.Name}' or is invalid for this operation.");
        if (o.Encrypted) throw new SqlError(15471, $"The text for object '{name}' is encrypted.");
        string text = o.Definition;
        if (o.Type is "C" or "D") text = o.Definition;
        if (text == null) throw new SqlError(15197, $"There is no text for object '{name}'.");
        var rs = new ResultSet("Text:nvarchar(255)");
        int i = 0;
        while (i < text.Length)
        {
            int nl = text.IndexOf('\n', i);
            int end = nl < 0 ? text.Length : nl + 1;
            if (end - i > 255) end = i + 255;
            rs.Rows.Add(new object[] { text.Substring(i, end - i) });
            i = end;
        }
        e.Send(c, rs, 0xC1);
        return 0;
    }

    // ---------------- msdb ----------------
    public const string MsdbScript = @"
USE msdb
CREATE TABLE dbo.syscategories (category_id int IDENTITY NOT NULL, category_class int NOT NULL, category_type tinyint NOT NULL, name sysname NOT NULL)
CREATE TABLE dbo.sysjobs (job_id uniqueidentifier NOT NULL, originating_server_id int NOT NULL, name sysname NOT NULL, enabled tinyint NOT NULL,
  description nvarchar(512) NULL, start_step_id int NOT NULL, category_id int NOT NULL, owner_sid varbinary(85) NOT NULL, notify_level_eventlog int NOT NULL,
  notify_level_email int NOT NULL, notify_level_netsend int NOT NULL, notify_level_page int NOT NULL, notify_email_operator_id int NOT NULL,
  notify_netsend_operator_id int NOT NULL, notify_page_operator_id int NOT NULL, delete_level int NOT NULL, date_created datetime NOT NULL,
  date_modified datetime NOT NULL, version_number int NOT NULL)
CREATE TABLE dbo.sysjobsteps (job_id uniqueidentifier NOT NULL, step_id int NOT NULL, step_name sysname NOT NULL, subsystem nvarchar(40) NOT NULL,
  command nvarchar(max) NULL, flags int NOT NULL, additional_parameters ntext NULL, cmdexec_success_code int NOT NULL, on_success_action tinyint NOT NULL,
  on_success_step_id int NOT NULL, on_fail_action tinyint NOT NULL, on_fail_step_id int NOT NULL, server sysname NULL, database_name sysname NULL,
  database_user_name sysname NULL, retry_attempts int NOT NULL, retry_interval int NOT NULL, os_run_priority int NOT NULL, output_file_name nvarchar(200) NULL,
  last_run_outcome int NOT NULL, last_run_duration int NOT NULL, last_run_retries int NOT NULL, last_run_date int NOT NULL, last_run_time int NOT NULL,
  proxy_id int NULL, step_uid uniqueidentifier NULL)
CREATE TABLE dbo.sysschedules (schedule_id int IDENTITY NOT NULL, schedule_uid uniqueidentifier NOT NULL, originating_server_id int NOT NULL, name sysname NOT NULL,
  owner_sid varbinary(85) NOT NULL, enabled int NOT NULL, freq_type int NOT NULL, freq_interval int NOT NULL, freq_subday_type int NOT NULL,
  freq_subday_interval int NOT NULL, freq_relative_interval int NOT NULL, freq_recurrence_factor int NOT NULL, active_start_date int NOT NULL,
  active_end_date int NOT NULL, active_start_time int NOT NULL, active_end_time int NOT NULL, date_created datetime NOT NULL, date_modified datetime NOT NULL,
  version_number int NOT NULL)
CREATE TABLE dbo.sysjobschedules (schedule_id int NULL, job_id uniqueidentifier NULL, next_run_date int NOT NULL, next_run_time int NOT NULL)
CREATE TABLE dbo.sysjobhistory (instance_id int IDENTITY NOT NULL, job_id uniqueidentifier NOT NULL, step_id int NOT NULL, step_name sysname NOT NULL,
  sql_message_id int NOT NULL, sql_severity int NOT NULL, message nvarchar(4000) NULL, run_status int NOT NULL, run_date int NOT NULL, run_time int NOT NULL,
  run_duration int NOT NULL, operator_id_emailed int NOT NULL, operator_id_netsent int NOT NULL, operator_id_paged int NOT NULL, retries_attempted int NOT NULL,
  server sysname NOT NULL)
CREATE TABLE dbo.sysalerts (id int IDENTITY NOT NULL, name sysname NOT NULL, event_source nvarchar(100) NOT NULL, event_category_id int NULL, event_id int NULL,
  message_id int NOT NULL, severity int NOT NULL, enabled tinyint NOT NULL, delay_between_responses int NOT NULL, last_occurrence_date int NOT NULL,
  last_occurrence_time int NOT NULL, last_response_date int NOT NULL, last_response_time int NOT NULL, notification_message nvarchar(512) NULL,
  include_event_description tinyint NOT NULL, database_name nvarchar(512) NULL, event_description_keyword nvarchar(100) NULL, occurrence_count int NOT NULL,
  count_reset_date int NOT NULL, count_reset_time int NOT NULL, job_id uniqueidentifier NOT NULL, has_notification int NOT NULL, flags int NOT NULL,
  performance_condition nvarchar(512) NULL, category_id int NOT NULL)
CREATE TABLE dbo.sysoperators (id int IDENTITY NOT NULL, name sysname NOT NULL, enabled tinyint NOT NULL, email_address nvarchar(100) NULL, last_email_date int NOT NULL,
  last_email_time int NOT NULL, pager_address nvarchar(100) NULL, last_pager_date int NOT NULL, last_pager_time int NOT NULL, weekday_pager_start_time int NOT NULL,
  weekday_pager_end_time int NOT NULL, saturday_pager_start_time int NOT NULL, saturday_pager_end_time int NOT NULL, sunday_pager_start_time int NOT NULL,
  sunday_pager_end_time int NOT NULL, pager_days tinyint NOT NULL, netsend_address nvarchar(100) NULL, last_netsend_date int NOT NULL, last_netsend_time int NOT NULL,
  category_id int NOT NULL)
CREATE TABLE dbo.backupset (backup_set_id int IDENTITY NOT NULL, backup_set_uuid uniqueidentifier NOT NULL, media_set_id int NOT NULL, position int NULL,
  expiration_date datetime NULL, name nvarchar(128) NULL, description nvarchar(255) NULL, user_name nvarchar(128) NULL, software_major_version tinyint NULL,
  first_lsn numeric(25,0) NULL, last_lsn numeric(25,0) NULL, checkpoint_lsn numeric(25,0) NULL, database_backup_lsn numeric(25,0) NULL, database_creation_date datetime NULL,
  backup_start_date datetime NULL, backup_finish_date datetime NULL, type char(1) NULL, compatibility_level tinyint NULL, database_version int NULL,
  backup_size numeric(20,0) NULL, database_name nvarchar(128) NULL, server_name nvarchar(128) NULL, machine_name nvarchar(128) NULL, collation_name nvarchar(128) NULL,
  recovery_model nvarchar(60) NULL, is_copy_only bit NULL, database_guid uniqueidentifier NULL, compressed_backup_size numeric(20,0) NULL)
CREATE TABLE dbo.backupmediafamily (media_set_id int NOT NULL, family_sequence_number tinyint NOT NULL, media_family_id uniqueidentifier NULL,
  media_count int NULL, logical_device_name nvarchar(128) NULL, physical_device_name nvarchar(260) NULL, device_type tinyint NULL,
  physical_block_size int NULL, mirror tinyint NOT NULL)
SET IDENTITY_INSERT dbo.syscategories ON
INSERT INTO dbo.syscategories (category_id, category_class, category_type, name) VALUES
  (0, 1, 1, '[Uncategorized (Local)]'), (1, 1, 1, 'Jobs from MSX'), (2, 1, 2, '[Uncategorized (Multi-Server)]'), (3, 1, 1, 'Database Maintenance'),
  (98, 2, 3, '[Uncategorized]'), (99, 3, 3, '[Uncategorized]')
SET IDENTITY_INSERT dbo.syscategories OFF
USE master
";
}
