// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// Catalog views (sys.*, INFORMATION_SCHEMA.*) served from the catalog model, and the catalog functions.
using static SqlServerStandIn.Store;

namespace SqlServerStandIn;

public sealed class ViewDef
{
    public string Schema, Name; public bool ServerScope; public ResultSet Shape; public Func<Database, IEnumerable<object[]>> Rows; public int Id;
    public string SqliteName => Schema.ToLowerInvariant() + "." + Name.ToLowerInvariant();
}

public sealed class CatalogViews
{
    readonly Engine eng;
    Server srv => eng.Server;
    static readonly Dictionary<string, ViewDef> views = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<(int, string), int> stamps = new();
    public static IEnumerable<ViewDef> All => views.Values;
    public static ViewDef Find(string schema, string name)
    {
        if (schema == null) return null;
        return views.TryGetValue(schema + "." + name, out var v) ? v : null;
    }

    public CatalogViews(Engine e) { eng = e; if (views.Count == 0) Define(); }

    /// <summary>Refreshes the SQLite table behind a catalog view when the catalog changed since the last refresh.</summary>
    public void Ensure(Database db, ViewDef v)
    {
        int stamp = v.ServerScope ? srv.Version * 7919 + srv.Databases.Count : db.Version;
        var key = (db.Id, v.SqliteName);
        srv.Store.Attach(db);
        if (stamps.TryGetValue(key, out var s) && s == stamp) return;
        string tbl = Alias(db) + "." + Q(v.SqliteName);
        if (!stamps.ContainsKey(key))
        {
            var cols = v.Shape.Columns.Select(c => Q(c.Name) + " " + Engine.StorageDecl(c.Type) + (c.Type.IsString ? " COLLATE TSQL_CI" : ""));
            srv.Store.Exec($"DROP TABLE IF EXISTS {tbl}");
            srv.Store.Exec($"CREATE TABLE {tbl} ({string.Join(", ", cols)})");
        }
        else srv.Store.Exec($"DELETE FROM {tbl}");
        string ins = $"INSERT INTO {tbl} VALUES ({string.Join(", ", v.Shape.Columns.Select((_, i) => "?" + (i + 1)))})";
        foreach (var row in v.Rows(db)) srv.Store.Exec(ins, row.Select(SqlType.ToStorage).ToArray());
        stamps[key] = stamp;
    }

    static int nextSysId = -101;
    static void V(string name, string spec, Func<Database, IEnumerable<object[]>> rows, bool server = false)
    {
        int dot = name.IndexOf('.');
        var v = new ViewDef { Schema = name.Substring(0, dot), Name = name.Substring(dot + 1), Shape = new ResultSet(spec), Rows = rows, ServerScope = server, Id = nextSysId };
        nextSysId -= 7;
        views[name] = v;
    }
    static object[] R(params object[] v) => v;
    static IEnumerable<object[]> None(Database d) => Array.Empty<object[]>();

    const string OBJ = "name:sysname object_id:int principal_id:int schema_id:int parent_object_id:int type:char(2) type_desc:nvarchar(60) create_date:datetime modify_date:datetime is_ms_shipped:bit is_published:bit is_schema_published:bit";
    static object[] ObjRow(DbObject o) => R(o.Name, o.Id, null, o.SchemaId, o.ParentId, o.Type.PadRight(2), o.TypeDesc, o.Created, o.Modified, o.MsShipped, false, false);
    static object[] Cat(object[] a, params object[] b) => a.Concat(b).ToArray();
    const string COL = "object_id:int name:sysname column_id:int system_type_id:tinyint user_type_id:int max_length:smallint precision:tinyint scale:tinyint collation_name:sysname is_nullable:bit is_ansi_padded:bit is_rowguidcol:bit is_identity:bit is_computed:bit is_filestream:bit is_replicated:bit is_non_sql_subscribed:bit is_merge_published:bit is_dts_replicated:bit is_xml_document:bit xml_collection_id:int default_object_id:int rule_object_id:int is_sparse:bit is_column_set:bit";
    const string TYPE = "name:sysname system_type_id:tinyint user_type_id:int schema_id:int principal_id:int max_length:smallint precision:tinyint scale:tinyint collation_name:sysname is_nullable:bit is_user_defined:bit is_assembly_type:bit default_object_id:int rule_object_id:int is_table_type:bit";
    static object[] TypeRow(TypeInfo t) => R(t.Name, t.SystemTypeId, t.UserTypeId, 4, null, t.MaxLength, t.Precision, t.Scale, t.IsChar && t.Name != "xml" ? "SQL_Latin1_General_CP1_CI_AS" : null, t.Name != "sysname", false, t.UserTypeId is 128 or 129 or 130, 0, 0, false);
    static object[] TypeRow(UserType u) => u.Table != null ? R(u.Name, 243, u.Id, u.SchemaId, null, -1, 0, 0, null, false, true, false, 0, 0, true)
        : R(u.Name, u.Base.TI.SystemTypeId, u.Id, u.SchemaId, null, u.Base.MaxLength, u.Base.CatalogPrecision, u.Base.CatalogScale, u.Base.IsString && u.Base.Name != "xml" ? "SQL_Latin1_General_CP1_CI_AS" : null, u.Nullable, true, false, 0, 0, false);
    static object[] ColRow(int objId, ColumnDef c) => R(objId, c.Name, c.Id, c.Type.TI.SystemTypeId, c.Type.UserTypeId, c.Type.MaxLength, c.Type.CatalogPrecision, c.Type.CatalogScale, c.Collation,
        c.Nullable, c.Type.IsString || c.Type.IsBinary, c.RowGuid, c.Identity, c.Computed != null, false, false, false, false, false, false, c.XmlCollectionId, c.DefaultObjectId, 0, false, false);

    // System objects that every database has.
    static readonly string[] queues = { "EventNotificationErrorsQueue", "QueryNotificationErrorsQueue", "ServiceBrokerQueue" };
    static int QueueId(int i) => 1003150619 + i * 32000114;
    static IEnumerable<DbObject> SystemObjects(Database d) => queues.Select((q, i) => new DbObject { Id = QueueId(i), Name = q, SchemaId = 1, Type = "SQ", MsShipped = true, Created = d.Created, Modified = d.Created });
    static IEnumerable<DbObject> Objects(Database d) => d.Objects.Where(o => o.ParentClass != 0).Concat(SystemObjects(d)).OrderBy(o => o.Id);
    // Catalog rows that every database has; the extended-property procedures look their targets up here too.
    internal static readonly string[] contracts = { "DEFAULT", "http://schemas.microsoft.com/SQL/Notifications/PostEventNotification", "http://schemas.microsoft.com/SQL/Notifications/PostQueryNotification",
        "http://schemas.microsoft.com/SQL/ServiceBroker/BrokerConfigurationNotice", "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceDiagnostic", "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceEcho" };
    internal static readonly (string, string)[] messageTypes = {
        ("DEFAULT", "N"), ("http://schemas.microsoft.com/SQL/Notifications/EventNotification", "X"), ("http://schemas.microsoft.com/SQL/Notifications/QueryNotification", "X"),
        ("http://schemas.microsoft.com/SQL/ServiceBroker/BrokerConfigurationNotice/MissingRemoteServiceBinding", "E"), ("http://schemas.microsoft.com/SQL/ServiceBroker/BrokerConfigurationNotice/MissingRoute", "E"),
        ("http://schemas.microsoft.com/SQL/ServiceBroker/DialogTimer", "E"), ("http://schemas.microsoft.com/SQL/ServiceBroker/EndDialog", "E"), ("http://schemas.microsoft.com/SQL/ServiceBroker/Error", "X"),
        ("http://schemas.microsoft.com/SQL/ServiceBroker/ServiceDiagnostic/Description", "X"), ("http://schemas.microsoft.com/SQL/ServiceBroker/ServiceDiagnostic/Query", "X"),
        ("http://schemas.microsoft.com/SQL/ServiceBroker/ServiceDiagnostic/Status", "X"), ("http://schemas.microsoft.com/SQL/ServiceBroker/ServiceEcho/Echo", "N") };
    internal static readonly (string name, int id)[] routes = { ("AutoCreatedLocal", 65536) };
    internal static readonly (string name, int id, string fullName)[] assemblies = { ("Microsoft.SqlServer.Types", 1, "Microsoft.SqlServer.Types, Version=10.0.0.0, Culture=neutral, PublicKeyToken=89845dcd8080cc91") };
    /// <summary>The CLR types of the system assembly: type name, class, is_binary_ordered.</summary>
    static readonly (string type, string cls, bool ordered)[] assemblyTypes = {
        ("hierarchyid", "Microsoft.SqlServer.Types.SqlHierarchyId", true), ("geometry", "Microsoft.SqlServer.Types.SqlGeometry", false), ("geography", "Microsoft.SqlServer.Types.SqlGeography", false) };
    internal static readonly string[] services = { "http://schemas.microsoft.com/SQL/Notifications/EventNotificationService", "http://schemas.microsoft.com/SQL/Notifications/QueryNotificationService", "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceBroker" };
    /// <summary>The message types of the system contracts (contract id, message type id, sent by initiator, sent by target), and the contracts of the system services (service id, contract id).</summary>
    static readonly (int contract, int message, bool initiator, bool target)[] contractMessages = {
        (1, 1, true, true), (2, 2, true, false), (3, 3, true, false), (4, 4, true, false), (4, 5, true, false), (5, 9, false, true), (5, 10, true, false), (5, 11, false, true), (6, 12, true, true) };
    static readonly (int service, int contract)[] serviceContracts = { (1, 2), (2, 3), (3, 5), (3, 6) };
    /// <summary>The endpoints every instance has: name, id, protocol, protocol_desc, state, state_desc, is_admin_endpoint.</summary>
    static readonly (string name, int id, byte protocol, string protocolDesc, byte state, string stateDesc, bool admin)[] endpoints = {
        ("Dedicated Admin Connection", 1, 2, "TCP", 0, "STARTED", true), ("TSQL Local Machine", 2, 4, "SHARED_MEMORY", 0, "STARTED", false),
        ("TSQL Named Pipes", 3, 3, "NAMED_PIPES", 0, "STARTED", false), ("TSQL Default TCP", 4, 2, "TCP", 0, "STARTED", false), ("TSQL Default VIA", 5, 5, "VIA", 1, "STOPPED", false) };

    static string ClassDesc(byte c) => c switch
    {
        0 => "DATABASE", 1 => "OBJECT_OR_COLUMN", 2 => "PARAMETER", 3 => "SCHEMA", 4 => "DATABASE_PRINCIPAL", 5 => "ASSEMBLY", 6 => "TYPE", 7 => "INDEX",
        10 => "XML_SCHEMA_COLLECTION", 15 => "MESSAGE_TYPE", 16 => "SERVICE_CONTRACT", 17 => "SERVICE", 18 => "REMOTE_SERVICE_BINDING", 19 => "ROUTE",
        20 => "DATASPACE", 21 => "PARTITION_FUNCTION", 22 => "DATABASE_FILE", 27 => "PLAN_GUIDE", _ => "UNKNOWN"
    };
    static string RefAction(byte a) => a switch { 1 => "CASCADE", 2 => "SET_NULL", 3 => "SET_DEFAULT", _ => "NO_ACTION" };
    static string RefRule(byte a) => a switch { 1 => "CASCADE", 2 => "SET NULL", 3 => "SET DEFAULT", _ => "NO ACTION" };

    long Count(Database d, DbObject t)
    {
        try { return (long)srv.Store.Query($"SELECT count(*) FROM {Alias(d)}.{Q(t.SqliteName)}").Rows[0][0]; }
        catch (SqlError) { return 0; }
    }
    static long Hobt(DbObject t, int index) => 72057594037927936L + ((long)t.Id << 8) + index;
    IEnumerable<(DbObject t, int index, long rows)> Partitions(Database d)
    {
        foreach (var t in d.Objects.Where(o => o.Type == "U").OrderBy(o => o.Id))
        {
            long rows = Count(d, t);
            if (!t.Indexes.Any(i => i.Type == 1)) yield return (t, 0, rows);
            foreach (var ix in t.Indexes.OrderBy(i => i.Id)) yield return (t, ix.Id, rows);
        }
    }
    static (long data, long used, long total) Pages(long rows) { long data = rows == 0 ? 0 : (rows + 99) / 100; long used = rows == 0 ? 0 : data + 1; return (data, used, (used + 7) / 8 * 8); }


    void Define()
    {
        // ---- objects ----
        V("sys.objects", OBJ, d => Objects(d).Select(ObjRow));
        V("sys.all_objects", OBJ, d => Objects(d).Select(ObjRow).Concat(views.Values.Select(v => R(v.Name, v.Id, null, v.Schema == "sys" ? 4 : 3, 0, "V ", "VIEW", d.Created, d.Created, true, false, false)))
            .Concat(SystemProcs.Procs.Keys.Select((p, i) => R(p, -1000 - i, null, 4, 0, "P ", "SQL_STORED_PROCEDURE", d.Created, d.Created, true, false, false))));
        V("sys.tables", OBJ + " lob_data_space_id:int filestream_data_space_id:int max_column_id_used:int lock_on_bulk_load:bit uses_ansi_nulls:bit is_replicated:bit has_replication_filter:bit is_merge_published:bit is_sync_tran_subscribed:bit has_unchecked_assembly_data:bit text_in_row_limit:int large_value_types_out_of_row:bit is_tracked_by_cdc:bit lock_escalation:tinyint lock_escalation_desc:nvarchar(60)",
            d => d.Objects.Where(o => o.Type == "U").Select(o => Cat(ObjRow(o), o.Columns.Any(c => c.Type.IsMax) ? 1 : 0, null, o.Columns.Count == 0 ? 0 : o.Columns.Max(c => c.Id), false, true, false, false, false, false, false, 0, false, false, 0, "TABLE")));
        V("sys.views", OBJ + " is_replicated:bit has_replication_filter:bit has_opaque_metadata:bit has_unchecked_assembly_data:bit with_check_option:bit is_date_correlation_view:bit is_tracked_by_cdc:bit",
            d => d.Objects.Where(o => o.Type == "V").Select(o => Cat(ObjRow(o), false, false, false, false, false, false, false)));
        V("sys.procedures", OBJ + " is_auto_executed:bit is_execution_replicated:bit is_repl_serializable_subscription:bit skips_repl_constraints:bit",
            d => d.Objects.Where(o => o.Type == "P").Select(o => Cat(ObjRow(o), false, false, false, false)));
        V("sys.columns", COL, d => d.Objects.Where(o => o.Type is "U" or "V" or "IF" or "TF" or "TT").OrderBy(o => o.Id).SelectMany(o => o.Columns.Select(c => ColRow(o.Id, c))));
        V("sys.all_columns", COL, d => d.Objects.Where(o => o.Type is "U" or "V" or "IF" or "TF" or "TT").OrderBy(o => o.Id).SelectMany(o => o.Columns.Select(c => ColRow(o.Id, c)))
            .Concat(views.Values.SelectMany(v => v.Shape.Columns.Select((c, i) => ColRow(v.Id, new ColumnDef { Id = i + 1, Name = c.Name, Type = c.Type }))))) ;
        V("sys.identity_columns", COL + " seed_value:sql_variant increment_value:sql_variant last_value:sql_variant is_not_for_replication:bit",
            d => d.Objects.Where(o => o.Type == "U").SelectMany(o => o.Columns.Where(c => c.Identity).Select(c => Cat(ColRow(o.Id, c), c.Seed, c.Increment, c.LastIdentity, false))));
        V("sys.computed_columns", COL + " definition:nvarchar(max) uses_database_collation:bit is_persisted:bit",
            d => d.Objects.Where(o => o.Type == "U").SelectMany(o => o.Columns.Where(c => c.Computed != null).Select(c => Cat(ColRow(o.Id, c), c.Computed, true, c.Persisted))));
        V("sys.types", TYPE, d => SqlType.All.Select(TypeRow).Concat(d.Types.Select(TypeRow)));
        V("sys.table_types", TYPE + " type_table_object_id:int", d => d.Types.Where(u => u.Table != null).Select(u => Cat(TypeRow(u), u.Table.Id)));
        V("sys.assembly_types", TYPE + " assembly_id:int assembly_class:sysname is_binary_ordered:bit is_fixed_length:bit prog_id:nvarchar(40) assembly_qualified_name:nvarchar(4000)",
            d => assemblyTypes.Select(a => Cat(TypeRow(SqlType.Info(a.type)), assemblies[0].id, a.cls, a.ordered, false, null, a.cls + ", " + assemblies[0].fullName)));
        V("sys.schemas", "name:sysname schema_id:int principal_id:int", d => d.Schemas.OrderBy(s => s.Id).Select(s => R(s.Name, s.Id, s.PrincipalId)));
        V("sys.indexes", "object_id:int name:sysname index_id:int type:tinyint type_desc:nvarchar(60) is_unique:bit data_space_id:int ignore_dup_key:bit is_primary_key:bit is_unique_constraint:bit fill_factor:tinyint is_padded:bit is_disabled:bit is_hypothetical:bit allow_row_locks:bit allow_page_locks:bit has_filter:bit filter_definition:nvarchar(max)",
            d => d.Objects.Where(o => o.Type == "U").OrderBy(o => o.Id).SelectMany(o =>
                (o.Indexes.Any(i => i.Type == 1) ? Enumerable.Empty<IndexDef>() : new[] { new IndexDef { Id = 0, Type = 0 } }).Concat(o.Indexes.OrderBy(i => i.Id))
                .Select(i => R(o.Id, i.Name, i.Id, i.Type, i.TypeDesc, i.Unique, 1, false, i.PrimaryKey, i.UniqueConstraint, 0, false, false, false, true, true, i.Filter != null, i.Filter))));
        V("sys.index_columns", "object_id:int index_id:int index_column_id:int column_id:int key_ordinal:tinyint partition_ordinal:tinyint is_descending_key:bit is_included_column:bit",
            d => d.Objects.Where(o => o.Type == "U").SelectMany(o => o.Indexes.SelectMany(i => i.Columns.Select((c, n) => R(o.Id, i.Id, n + 1, c.ColumnId, c.Included ? 0 : i.Columns.Where(x => !x.Included).ToList().IndexOf(c) + 1, 0, c.Desc, c.Included)))));
        V("sys.key_constraints", OBJ + " unique_index_id:int is_system_named:bit", d => d.Objects.Where(o => o.Type is "PK" or "UQ").Select(o => Cat(ObjRow(o), o.IndexId, o.SystemNamed)));
        V("sys.foreign_keys", OBJ + " referenced_object_id:int key_index_id:int is_disabled:bit is_not_for_replication:bit is_not_trusted:bit delete_referential_action:tinyint delete_referential_action_desc:nvarchar(60) update_referential_action:tinyint update_referential_action_desc:nvarchar(60) is_system_named:bit",
            d => d.Objects.Where(o => o.Type == "F").Select(o => Cat(ObjRow(o), o.RefObjectId, o.IndexId, o.Disabled, false, o.Disabled, o.DeleteAction, RefAction(o.DeleteAction), o.UpdateAction, RefAction(o.UpdateAction), o.SystemNamed)));
        V("sys.foreign_key_columns", "constraint_object_id:int constraint_column_id:int parent_object_id:int parent_column_id:int referenced_object_id:int referenced_column_id:int",
            d => d.Objects.Where(o => o.Type == "F").SelectMany(o => o.FkColumns.Select((c, i) => R(o.Id, i + 1, o.ParentId, c.Col, o.RefObjectId, c.RefCol))));
        V("sys.check_constraints", OBJ + " is_disabled:bit is_not_for_replication:bit is_not_trusted:bit parent_column_id:int definition:nvarchar(max) uses_database_collation:bit is_system_named:bit",
            d => d.Objects.Where(o => o.Type == "C").Select(o => Cat(ObjRow(o), o.Disabled, false, o.Disabled, o.ParentColumnId, o.Definition, true, o.SystemNamed)));
        V("sys.default_constraints", OBJ + " parent_column_id:int definition:nvarchar(max) is_system_named:bit",
            d => d.Objects.Where(o => o.Type == "D").Select(o => Cat(ObjRow(o), o.ParentColumnId, o.Definition, o.SystemNamed)));
        const string MOD = "object_id:int definition:nvarchar(max) uses_ansi_nulls:bit uses_quoted_identifier:bit is_schema_bound:bit uses_database_collation:bit is_recompiled:bit null_on_null_input:bit execute_as_principal_id:int";
        V("sys.sql_modules", MOD, d => d.Objects.Where(o => o.IsModule).OrderBy(o => o.Id).Select(o => R(o.Id, o.Encrypted ? null : o.Definition, true, true, o.SchemaBound, o.SchemaBound, false, false, null)));
        V("sys.all_sql_modules", MOD, d => d.Objects.Where(o => o.IsModule).OrderBy(o => o.Id).Select(o => R(o.Id, o.Encrypted ? null : o.Definition, true, true, o.SchemaBound, o.SchemaBound, false, false, null)));
        V("sys.triggers", "name:sysname object_id:int parent_class:tinyint parent_class_desc:nvarchar(60) parent_id:int type:char(2) type_desc:nvarchar(60) create_date:datetime modify_date:datetime is_ms_shipped:bit is_disabled:bit is_not_for_replication:bit is_instead_of_trigger:bit",
            d => d.Objects.Where(o => o.Type == "TR").Select(o => R(o.Name, o.Id, o.ParentClass, o.ParentClass == 0 ? "DATABASE" : "OBJECT_OR_COLUMN", o.ParentId, "TR", "SQL_TRIGGER", o.Created, o.Modified, o.MsShipped, o.Disabled, false, o.InsteadOf)));
        V("sys.trigger_events", "object_id:int type:int type_desc:nvarchar(60) is_first:bit is_last:bit event_group_type:int event_group_type_desc:nvarchar(60)",
            d => d.Objects.Where(o => o.Type == "TR").SelectMany(o => o.Events.Select(e => R(o.Id, EventType(e), e, false, false, null, null))));
        V("sys.synonyms", OBJ + " base_object_name:nvarchar(1035)", d => d.Objects.Where(o => o.Type == "SN").Select(o => Cat(ObjRow(o), o.BaseObjectName)));
        V("sys.parameters", "object_id:int name:sysname parameter_id:int system_type_id:tinyint user_type_id:int max_length:smallint precision:tinyint scale:tinyint is_output:bit is_cursor_ref:bit has_default_value:bit is_xml_document:bit default_value:sql_variant xml_collection_id:int is_readonly:bit",
            d => d.Objects.Where(o => o.Type is "P" or "FN" or "IF" or "TF").OrderBy(o => o.Id).SelectMany(o => o.Params.Select(p => R(o.Id, p.Name, p.Id, p.Type.TI.SystemTypeId, p.Type.UserTypeId, p.Type.MaxLength, p.Type.CatalogPrecision, p.Type.CatalogScale, p.Output, false, false, false, null, 0, p.ReadOnly))));
        V("sys.database_principals", "name:sysname principal_id:int type:char(1) type_desc:nvarchar(60) default_schema_name:sysname create_date:datetime modify_date:datetime owning_principal_id:int sid:varbinary(85) is_fixed_role:bit",
            d => d.Principals.OrderBy(p => p.Id).Select(p => R(p.Name, p.Id, p.Type, p.TypeDesc, p.Type == "R" ? null : p.DefaultSchema, p.Created, p.Created, p.Type == "R" ? p.OwnerId : null, p.Sid, p.Fixed)));
        V("sys.database_role_members", "role_principal_id:int member_principal_id:int", d => d.RoleMembers.Select(m => R(m.Role, m.Member)));
        // The CONNECT that each user with database access holds, granted by dbo, then what GRANT gave on objects and services (DENY and REVOKE are not run here).
        V("sys.database_permissions", "class:tinyint class_desc:nvarchar(60) major_id:int minor_id:int grantee_principal_id:int grantor_principal_id:int type:char(4) permission_name:nvarchar(128) state:char(1) state_desc:nvarchar(60)",
            d => d.Principals.Where(p => p.Type is "S" or "U" or "G" && p.Id is not (3 or 4) && (p.Id != 2 || d.GuestEnabled)).OrderBy(p => p.Id).Select(p => R(0, "DATABASE", 0, 0, p.Id, 1, "CO  ", "CONNECT", "G", "GRANT"))
                .Concat(d.Permissions.Select(p => R(p.Class, ClassDesc(p.Class), p.Major, 0, p.Grantee, p.Grantor, p.Type, p.Name, p.WithGrant ? "W" : "G", p.WithGrant ? "GRANT_WITH_GRANT_OPTION" : "GRANT"))));
        V("sys.extended_properties", "class:tinyint class_desc:nvarchar(60) major_id:int minor_id:int name:sysname value:sql_variant",
            d => d.ExtProps.Select(p => R(p.Class, ClassDesc(p.Class), p.Major, p.Minor, p.Name, p.Value)));
        V("sys.sql_expression_dependencies", "referencing_id:int referencing_minor_id:int referencing_class:tinyint referencing_class_desc:nvarchar(60) is_schema_bound_reference:bit referenced_class:tinyint referenced_class_desc:nvarchar(60) referenced_server_name:sysname referenced_database_name:sysname referenced_schema_name:sysname referenced_entity_name:sysname referenced_id:int referenced_minor_id:int is_caller_dependent:bit is_ambiguous:bit",
            d => Dependencies(d).Select(x => R(x.o.Id, 0, 1, "OBJECT_OR_COLUMN", x.o.SchemaBound, 1, "OBJECT_OR_COLUMN", null, x.db, x.schema, x.name, x.refId, 0, x.schema == null && x.refId == null, false)));
        V("sys.sql_dependencies", "class:tinyint class_desc:nvarchar(60) object_id:int column_id:int referenced_major_id:int referenced_minor_id:int is_selected:bit is_updated:bit is_select_all:bit",
            d => Dependencies(d).Where(x => x.refId != null && x.db == null).Select(x => R(x.o.SchemaBound ? 1 : 0, x.o.SchemaBound ? "OBJECT_OR_COLUMN_REFERENCE_SCHEMA_BOUND" : "OBJECT_OR_COLUMN_REFERENCE_NON_SCHEMA_BOUND", x.o.Id, 0, x.refId, 0, true, false, false)).Distinct(new RowEq()));
        V("sys.stats", "object_id:int name:sysname stats_id:int auto_created:bit user_created:bit no_recompute:bit has_filter:bit filter_definition:nvarchar(max)",
            d => d.Objects.Where(o => o.Type == "U").SelectMany(o => o.Indexes.OrderBy(i => i.Id).Select(i => R(o.Id, i.Name, i.Id, false, false, false, i.Filter != null, i.Filter))));
        V("sys.stats_columns", "object_id:int stats_id:int stats_column_id:int column_id:int",
            d => d.Objects.Where(o => o.Type == "U").SelectMany(o => o.Indexes.SelectMany(i => i.Columns.Where(c => !c.Included).Select((c, n) => R(o.Id, i.Id, n + 1, c.ColumnId)))));
        V("sys.partitions", "partition_id:bigint object_id:int index_id:int partition_number:int hobt_id:bigint rows:bigint filestream_filegroup_id:smallint data_compression:tinyint data_compression_desc:nvarchar(60)",
            d => Partitions(d).Select(p => R(Hobt(p.t, p.index), p.t.Id, p.index, 1, Hobt(p.t, p.index), p.rows, 0, 0, "NONE")));
        V("sys.allocation_units", "allocation_unit_id:bigint type:tinyint type_desc:nvarchar(60) container_id:bigint data_space_id:int total_pages:bigint used_pages:bigint data_pages:bigint",
            d => Partitions(d).Select(p => { var pg = Pages(p.rows); return R(Hobt(p.t, p.index), 1, "IN_ROW_DATA", Hobt(p.t, p.index), 1, pg.total, pg.used, p.index <= 1 ? pg.data : 0); }));
        V("sys.dm_db_partition_stats", "partition_id:bigint object_id:int index_id:int partition_number:int in_row_data_page_count:bigint in_row_used_page_count:bigint in_row_reserved_page_count:bigint lob_used_page_count:bigint lob_reserved_page_count:bigint row_overflow_used_page_count:bigint row_overflow_reserved_page_count:bigint used_page_count:bigint reserved_page_count:bigint row_count:bigint",
            d => Partitions(d).Select(p => { var pg = Pages(p.rows); return R(Hobt(p.t, p.index), p.t.Id, p.index, 1, p.index <= 1 ? pg.data : 0, pg.used, pg.total, 0, 0, 0, 0, pg.used, pg.total, p.rows); }));
        V("sys.database_files", "file_id:int file_guid:uniqueidentifier type:tinyint type_desc:nvarchar(60) data_space_id:int name:sysname physical_name:nvarchar(260) state:tinyint state_desc:nvarchar(60) size:int max_size:int growth:int is_media_read_only:bit is_read_only:bit is_sparse:bit is_percent_growth:bit is_name_reserved:bit",
            d => new[] {
                R(1, Guid(d, 1), 0, "ROWS", 1, DataFile(d), @"C:\Program Files\Microsoft SQL Server\MSSQL10.MSSQLSERVER\MSSQL\DATA\" + DataFile(d) + ".mdf", 0, "ONLINE", 280, -1, 128, false, false, false, false, false),
                R(2, Guid(d, 2), 1, "LOG", 0, LogFile(d), @"C:\Program Files\Microsoft SQL Server\MSSQL10.MSSQLSERVER\MSSQL\DATA\" + LogFile(d) + ".ldf", 0, "ONLINE", 128, 268435456, 10, false, false, false, true, false) });
        V("sys.data_spaces", "name:sysname data_space_id:int type:char(2) type_desc:nvarchar(60) is_default:bit", d => new[] { R("PRIMARY", 1, "FG", "ROWS_FILEGROUP", true) });
        V("sys.filegroups", "name:sysname data_space_id:int type:char(2) type_desc:nvarchar(60) is_default:bit filegroup_guid:uniqueidentifier log_filegroup_id:int is_read_only:bit", d => new[] { R("PRIMARY", 1, "FG", "ROWS_FILEGROUP", true, null, null, false) });
        V("sys.xml_schema_collections", "xml_collection_id:int schema_id:int principal_id:int name:sysname create_date:datetime modify_date:datetime", d => d.XmlSchemaCollections.Select(x => R(x.Id, x.SchemaId, null, x.Name, x.Created, x.Created)));
        // The namespaces of the system collection sys are not held.
        V("sys.xml_schema_namespaces", "xml_collection_id:int name:nvarchar(4000) xml_namespace_id:int", d => d.XmlSchemaCollections.Where(x => x.Namespace != null).Select(x => R(x.Id, x.Namespace, 1)));
        V("sys.assemblies", "name:sysname principal_id:int assembly_id:int clr_name:nvarchar(4000) permission_set:tinyint permission_set_desc:nvarchar(60) is_visible:bit create_date:datetime modify_date:datetime is_user_defined:bit",
            d => assemblies.Select(a => R(a.name, 4, a.id, (a.fullName + ", processorArchitecture=MSIL").ToLowerInvariant(), 3, "UNSAFE_ACCESS", true, d.Created, d.Created, false)));
        // No CREATE ASSEMBLY is run here: no assembly files, CLR modules or assembly references; the file of the system assembly is not held.
        V("sys.assembly_files", "assembly_id:int name:nvarchar(260) file_id:int content:varbinary(max)", None);
        V("sys.assembly_modules", "object_id:int assembly_id:int assembly_class:sysname assembly_method:sysname null_on_null_input:bit execute_as_principal_id:int", None);
        V("sys.assembly_references", "assembly_id:int referenced_assembly_id:int", None);
        V("sys.asymmetric_keys", "name:sysname principal_id:int asymmetric_key_id:int pvt_key_encryption_type:char(2) pvt_key_encryption_type_desc:nvarchar(60) thumbprint:varbinary(32) algorithm:char(2) algorithm_desc:nvarchar(60) key_length:int sid:varbinary(85) string_sid:nvarchar(128) public_key:varbinary(max) attested_by:nvarchar(260) provider_type:nvarchar(120) cryptographic_provider_guid:uniqueidentifier cryptographic_provider_algid:sql_variant", None);
        V("sys.certificates", "name:sysname certificate_id:int principal_id:int pvt_key_encryption_type:char(2) pvt_key_encryption_type_desc:nvarchar(60) is_active_for_begin_dialog:bit issuer_name:nvarchar(442) cert_serial_number:nvarchar(64) sid:varbinary(85) string_sid:nvarchar(128) subject:nvarchar(4000) expiry_date:datetime start_date:datetime thumbprint:varbinary(32) attested_by:nvarchar(260) pvt_key_last_backup_date:datetime", None);
        V("sys.symmetric_keys", "name:sysname principal_id:int symmetric_key_id:int key_length:int key_algorithm:char(2) algorithm_desc:nvarchar(60) create_date:datetime modify_date:datetime key_guid:uniqueidentifier key_thumbprint:varbinary(32) provider_type:nvarchar(60) cryptographic_provider_guid:uniqueidentifier cryptographic_provider_algid:sql_variant",
            d => d.Name == "master" ? new[] { R("##MS_ServiceMasterKey##", 1, 102, 128, "D3", "TRIPLE_DES", d.Created, d.Created, "2A4D1A3F-6A2C-4B4E-9D1E-0C1B3A5D7F10", null, null, null, null) } : Array.Empty<object[]>());
        V("sys.service_contracts", "name:sysname service_contract_id:int principal_id:int", d => contracts.Select((c, i) => R(c, i + 1, 1)));
        V("sys.service_message_types", "name:sysname message_type_id:int principal_id:int validation:char(2) validation_desc:nvarchar(60) xml_collection_id:int",
            d => messageTypes.Select((m, i) => R(m.Item1, i + 1, 1, m.Item2, m.Item2 switch { "N" => "NONE", "X" => "XML", _ => "EMPTY" }, null)));
        V("sys.services", "name:sysname service_id:int principal_id:int service_queue_id:int", d => services.Select((s, i) => R(s, i + 1, 1, QueueId(i))));
        V("sys.service_queues", OBJ + " max_readers:smallint activation_procedure:nvarchar(776) execute_as_principal_id:int is_activation_enabled:bit is_receive_enabled:bit is_enqueue_enabled:bit is_retention_enabled:bit",
            d => Objects(d).Where(o => o.Type == "SQ").Select(o => Cat(ObjRow(o), 0, null, null, false, true, true, false)));
        V("sys.routes", "name:sysname route_id:int principal_id:int remote_service_name:nvarchar(256) broker_instance:nvarchar(128) lifetime:datetime address:nvarchar(256) mirror_address:nvarchar(256)",
            d => routes.Select(r => R(r.name, r.id, 1, null, null, null, "LOCAL", null)));
        V("sys.conversation_priorities", "priority_id:int name:sysname service_contract_id:int local_service_id:int remote_service_name:nvarchar(256) priority:tinyint", None);
        V("sys.remote_service_bindings", "name:sysname remote_service_binding_id:int principal_id:int remote_service_name:nvarchar(256) service_contract_id:int remote_principal_id:int is_anonymous_on:bit",
            d => d.RemoteServiceBindings.Select(b => R(b.Name, b.Id, 1, b.Service, null, b.RemotePrincipalId, b.Anonymous)));
        V("sys.service_contract_message_usages", "service_contract_id:int message_type_id:int is_sent_by_initiator:bit is_sent_by_target:bit", d => contractMessages.Select(u => R(u.contract, u.message, u.initiator, u.target)));
        V("sys.service_contract_usages", "service_id:int service_contract_id:int", d => serviceContracts.Select(u => R(u.service, u.contract)));
        // No signature, certificate or key is created here, so nothing is signed or encrypted by one.
        V("sys.crypt_properties", "class:tinyint class_desc:nvarchar(60) major_id:int thumbprint:varbinary(32) crypt_type:char(4) crypt_type_desc:nvarchar(60) crypt_property:varbinary(max)", None);
        V("sys.key_encryptions", "key_id:int thumbprint:varbinary(32) crypt_type:char(4) crypt_type_desc:nvarchar(60) crypt_property:varbinary(max)", None);
        V("sys.fulltext_catalogs", "fulltext_catalog_id:int name:sysname path:nvarchar(260) is_default:bit is_accent_sensitivity_on:bit data_space_id:int file_id:int principal_id:int is_importing:bit",
            d => d.FullTextCatalogs.Select(f => R(f.Id, f.Name, null, f.IsDefault, f.AccentSensitive, null, null, 1, false)));
        V("sys.fulltext_stoplists", "stoplist_id:int name:sysname create_date:datetime modify_date:datetime principal_id:int", None);
        V("sys.fulltext_stopwords", "stoplist_id:int stopword:nvarchar(64) language:sysname language_id:int", None);
        V("sys.fulltext_indexes", "object_id:int unique_index_id:int fulltext_catalog_id:int is_enabled:bit change_tracking_state:char(1) change_tracking_state_desc:nvarchar(60) has_crawl_completed:bit crawl_type:char(1) crawl_type_desc:nvarchar(60) crawl_start_date:datetime crawl_end_date:datetime incremental_timestamp:binary(8) stoplist_id:int data_space_id:int", None);
        V("sys.fulltext_index_columns", "object_id:int column_id:int type_column_id:int language_id:int", None);
        V("sys.partition_functions", "name:sysname function_id:int type:char(2) type_desc:nvarchar(60) fanout:int boundary_value_on_right:bit create_date:datetime modify_date:datetime", None);
        V("sys.partition_schemes", "name:sysname data_space_id:int type:char(2) type_desc:nvarchar(60) is_default:bit function_id:int", None);
        V("sys.partition_parameters", "function_id:int parameter_id:int system_type_id:tinyint max_length:smallint precision:tinyint scale:tinyint collation_name:sysname user_type_id:int", None);
        V("sys.partition_range_values", "function_id:int boundary_id:int parameter_id:int value:sql_variant", None);
        V("sys.destination_data_spaces", "partition_scheme_id:int destination_id:int data_space_id:int", None);
        // Event notifications are kept as objects of type EN on the database (parent class 0), outside sys.objects; BaseObjectName holds
        // the service and Definition the broker instance as given, 'current database' standing for this database's service broker GUID.
        V("sys.event_notifications", "name:sysname object_id:int parent_class:tinyint parent_class_desc:nvarchar(60) parent_id:int create_date:datetime modify_date:datetime service_name:nvarchar(256) broker_instance:nvarchar(128) creator_sid:varbinary(85) principal_id:int",
            d => d.Objects.Where(o => o.Type == "EN").Select(o => R(o.Name, o.Id, 0, "DATABASE", 0, o.Created, o.Modified, o.BaseObjectName, o.Definition == "current database" ? Guid(d, 9).ToString().ToUpperInvariant() : o.Definition, new byte[] { 1 }, null)));
        // The events that the database's triggers and event notifications fire on.
        V("sys.events", "object_id:int type:int type_desc:nvarchar(60) is_trigger_event:bit event_group_type:int event_group_type_desc:nvarchar(60)",
            d => d.Objects.Where(o => o.Type is "TR" or "EN").OrderBy(o => o.Id).SelectMany(o => o.Events.Select(e => R(o.Id, EventType(e), e, o.Type == "TR", null, null))));
        V("sys.plan_guides", "plan_guide_id:int name:sysname create_date:datetime modify_date:datetime is_disabled:bit query_text:nvarchar(max) scope_type:tinyint scope_type_desc:nvarchar(60) scope_object_id:int scope_batch:nvarchar(max) parameters:nvarchar(max) hints:nvarchar(max)", None);

        // ---- server-wide (served from master) ----
        V("sys.databases", "name:sysname database_id:int source_database_id:int owner_sid:varbinary(85) create_date:datetime compatibility_level:tinyint collation_name:sysname user_access:tinyint user_access_desc:nvarchar(60) is_read_only:bit is_auto_close_on:bit is_auto_shrink_on:bit state:tinyint state_desc:nvarchar(60) is_in_standby:bit is_cleanly_shutdown:bit is_supplemental_logging_enabled:bit snapshot_isolation_state:tinyint snapshot_isolation_state_desc:nvarchar(60) is_read_committed_snapshot_on:bit recovery_model:tinyint recovery_model_desc:nvarchar(60) page_verify_option:tinyint page_verify_option_desc:nvarchar(60) is_auto_create_stats_on:bit is_auto_update_stats_on:bit is_auto_update_stats_async_on:bit is_ansi_null_default_on:bit is_ansi_nulls_on:bit is_ansi_padding_on:bit is_ansi_warnings_on:bit is_arithabort_on:bit is_concat_null_yields_null_on:bit is_numeric_roundabort_on:bit is_quoted_identifier_on:bit is_recursive_triggers_on:bit is_cursor_close_on_commit_on:bit is_local_cursor_default:bit is_fulltext_enabled:bit is_trustworthy_on:bit is_db_chaining_on:bit is_parameterization_forced:bit is_master_key_encrypted_by_server:bit is_published:bit is_subscribed:bit is_merge_published:bit is_distributor:bit is_sync_with_backup:bit service_broker_guid:uniqueidentifier is_broker_enabled:bit log_reuse_wait:tinyint log_reuse_wait_desc:nvarchar(60) is_date_correlation_on:bit is_cdc_enabled:bit is_encrypted:bit is_honor_broker_priority_on:bit",
            d => srv.Databases.OrderBy(x => x.Id).Select(x => R(x.Name, x.Id, null, new byte[] { 1 }, x.Created, 100, "SQL_Latin1_General_CP1_CI_AS", 0, "MULTI_USER", false, false, false, 0, "ONLINE", false, false, false,
                x.Name is "master" or "msdb" ? 1 : 0, x.Name is "master" or "msdb" ? "ON" : "OFF", false, x.System && x.Name != "model" ? 3 : 1, x.System && x.Name != "model" ? "SIMPLE" : "FULL", 2, "CHECKSUM",
                true, true, false, false, false, false, false, false, false, false, false, false, false, false, x.Name == "msdb", x.Name is "master" or "msdb", x.Name == "master", false, x.Name == "master", false, false, false, false, false,
                Guid(x, 9), x.Name == "msdb", 0, "NOTHING", false, false, false, false)), true);
        V("sys.server_principals", "name:sysname principal_id:int sid:varbinary(85) type:char(1) type_desc:nvarchar(60) is_disabled:bit create_date:datetime modify_date:datetime default_database_name:sysname default_language_name:sysname credential_id:int",
            d => ServerPrincipals().Select(p => R(p.name, p.id, p.sid, p.type, p.type == "R" ? "SERVER_ROLE" : "SQL_LOGIN", p.disabled, p.created, p.created, p.type == "R" ? null : p.defDb, p.type == "R" ? null : "us_english", null)), true);
        V("sys.sql_logins", "name:sysname principal_id:int sid:varbinary(85) type:char(1) type_desc:nvarchar(60) is_disabled:bit create_date:datetime modify_date:datetime default_database_name:sysname default_language_name:sysname credential_id:int is_policy_checked:bit is_expiration_checked:bit password_hash:varbinary(256)",
            d => srv.Logins.OrderBy(l => l.Id).Select(l => R(l.Name, l.Id, l.Sid, "S", "SQL_LOGIN", l.Disabled, l.Created, l.Created, l.DefaultDatabase, "us_english", null, true, false, null)), true);
        V("sys.server_role_members", "role_principal_id:int member_principal_id:int", d => srv.ServerRoleMembers.Select(m => R(m.Role, m.Member)), true);
        V("sys.server_triggers", "name:sysname object_id:int parent_class:tinyint parent_class_desc:nvarchar(60) parent_id:int type:char(2) type_desc:nvarchar(60) create_date:datetime modify_date:datetime is_ms_shipped:bit is_disabled:bit",
            d => srv.ServerTriggers.Select(t => R(t.Name, t.Id, 100, "SERVER", 0, "TR", "SQL_TRIGGER", t.Created, t.Modified, false, t.Disabled)), true);
        V("sys.server_sql_modules", "object_id:int definition:nvarchar(max) uses_ansi_nulls:bit uses_quoted_identifier:bit execute_as_principal_id:int",
            d => srv.ServerTriggers.Select(t => R(t.Id, t.Encrypted ? null : t.Definition, true, true, null)), true);
        V("sys.credentials", "credential_id:int name:sysname credential_identity:nvarchar(4000) create_date:datetime modify_date:datetime target_type:nvarchar(100) target_id:int", None, true);
        V("sys.endpoints", "name:sysname endpoint_id:int principal_id:int protocol:tinyint protocol_desc:nvarchar(60) type:tinyint type_desc:nvarchar(60) state:tinyint state_desc:nvarchar(60) is_admin_endpoint:bit",
            d => endpoints.Select(e => R(e.name, e.id, 1, e.protocol, e.protocolDesc, 2, "TSQL", e.state, e.stateDesc, e.admin)), true);
        // No GRANT statement is run here: each login holds CONNECT SQL, and public holds VIEW ANY DATABASE and CONNECT on the TSQL endpoints, all granted by sa.
        V("sys.server_permissions", "class:tinyint class_desc:nvarchar(60) major_id:int minor_id:int grantee_principal_id:int grantor_principal_id:int type:char(4) permission_name:nvarchar(128) state:char(1) state_desc:nvarchar(60)",
            d => new[] { R(100, "SERVER", 0, 0, 2, 1, "VWDB", "VIEW ANY DATABASE", "G", "GRANT") }
                .Concat(endpoints.Where(e => !e.admin).Select(e => R(105, "ENDPOINT", e.id, 0, 2, 1, "CO  ", "CONNECT", "G", "GRANT")))
                .Concat(srv.Logins.OrderBy(l => l.Id).Select(l => R(100, "SERVER", 0, 0, l.Id, 1, "COSQ", "CONNECT SQL", "G", "GRANT"))), true);
        V("sys.backup_devices", "name:sysname type:tinyint type_desc:nvarchar(60) physical_name:nvarchar(260)", None, true);
        V("sys.servers", "server_id:int name:sysname product:sysname provider:sysname data_source:nvarchar(4000) location:nvarchar(4000) provider_string:nvarchar(4000) catalog:sysname connect_timeout:int query_timeout:int is_linked:bit is_remote_login_enabled:bit is_rpc_out_enabled:bit is_data_access_enabled:bit is_collation_compatible:bit uses_remote_collation:bit collation_name:sysname lazy_schema_validation:bit is_system:bit is_publisher:bit is_subscriber:bit is_distributor:bit is_nonsql_subscriber:bit is_remote_proc_transaction_promotion_enabled:bit modify_date:datetime",
            d => new[] { R(0, srv.Name, "SQL Server", "SQLNCLI", srv.Name, null, null, null, 0, 0, false, true, true, false, false, true, null, false, false, false, false, false, false, true, d.Created) }, true);
        V("sys.configurations", "configuration_id:int name:nvarchar(35) value:sql_variant minimum:sql_variant maximum:sql_variant value_in_use:sql_variant description:nvarchar(255) is_dynamic:bit is_advanced:bit",
            d => new[] {
                R(101, "recovery interval (min)", 0, 0, 32767, 0, "Maximum recovery interval in minutes", true, true),
                R(102, "allow updates", 0, 0, 1, 0, "Allow updates to system tables", true, false),
                R(1519, "remote login timeout (s)", 20, 0, 2147483647, 20, "remote login timeout", true, false),
                R(1544, "max server memory (MB)", 2147483647, 16, 2147483647, 2147483647, "Maximum size of server memory (MB)", true, true),
                R(518, "show advanced options", 0, 0, 1, 0, "show advanced options", true, false),
                R(1562, "clr enabled", 0, 0, 1, 0, "CLR user code execution enabled in the server", true, false),
                R(16391, "Ad Hoc Distributed Queries", 0, 0, 1, 0, "Enable or disable Ad Hoc Distributed Queries", true, true),
                R(1535, "xp_cmdshell", 0, 0, 1, 0, "Enable or disable command shell", true, true) }, true);

        // ---- INFORMATION_SCHEMA ----
        V("INFORMATION_SCHEMA.SCHEMATA", "CATALOG_NAME:sysname SCHEMA_NAME:sysname SCHEMA_OWNER:sysname DEFAULT_CHARACTER_SET_CATALOG:sysname DEFAULT_CHARACTER_SET_SCHEMA:sysname DEFAULT_CHARACTER_SET_NAME:sysname",
            d => d.Schemas.OrderBy(s => s.Id).Select(s => R(d.Name, s.Name, d.Principal(s.PrincipalId)?.Name, null, null, "iso_1")));
        V("INFORMATION_SCHEMA.TABLES", "TABLE_CATALOG:sysname TABLE_SCHEMA:sysname TABLE_NAME:sysname TABLE_TYPE:varchar(10)",
            d => d.Objects.Where(o => o.Type is "U" or "V").OrderBy(o => o.Id).Select(o => R(d.Name, d.SchemaName(o.SchemaId), o.Name, o.Type == "U" ? "BASE TABLE" : "VIEW")));
        V("INFORMATION_SCHEMA.VIEWS", "TABLE_CATALOG:sysname TABLE_SCHEMA:sysname TABLE_NAME:sysname VIEW_DEFINITION:nvarchar(4000) CHECK_OPTION:varchar(7) IS_UPDATABLE:varchar(2)",
            d => d.Objects.Where(o => o.Type == "V").OrderBy(o => o.Id).Select(o => R(d.Name, d.SchemaName(o.SchemaId), o.Name, o.Encrypted ? null : Trunc4000(o.Definition), "NONE", "NO")));
        V("INFORMATION_SCHEMA.COLUMNS", "TABLE_CATALOG:sysname TABLE_SCHEMA:sysname TABLE_NAME:sysname COLUMN_NAME:sysname ORDINAL_POSITION:int COLUMN_DEFAULT:nvarchar(4000) IS_NULLABLE:varchar(3) DATA_TYPE:nvarchar(128) CHARACTER_MAXIMUM_LENGTH:int CHARACTER_OCTET_LENGTH:int NUMERIC_PRECISION:tinyint NUMERIC_PRECISION_RADIX:smallint NUMERIC_SCALE:int DATETIME_PRECISION:smallint CHARACTER_SET_CATALOG:sysname CHARACTER_SET_SCHEMA:sysname CHARACTER_SET_NAME:sysname COLLATION_CATALOG:sysname COLLATION_SCHEMA:sysname COLLATION_NAME:sysname DOMAIN_CATALOG:sysname DOMAIN_SCHEMA:sysname DOMAIN_NAME:sysname",
            d => d.Objects.Where(o => o.Type is "U" or "V").OrderBy(o => o.Id).SelectMany(o => o.Columns.Select(c => R(d.Name, d.SchemaName(o.SchemaId), o.Name, c.Name, c.Id,
                c.DefaultObjectId != 0 ? d.Obj(c.DefaultObjectId)?.Definition : null, c.Nullable ? "YES" : "NO").Concat(TypeInfoCols(c.Type))
                .Concat(c.Type.Alias == null ? new object[3] : new object[] { d.Name, d.SchemaName(c.Type.Alias.SchemaId), c.Type.Alias.Name }).ToArray())));
        V("INFORMATION_SCHEMA.ROUTINES", "SPECIFIC_CATALOG:nvarchar(128) SPECIFIC_SCHEMA:nvarchar(128) SPECIFIC_NAME:sysname ROUTINE_CATALOG:nvarchar(128) ROUTINE_SCHEMA:nvarchar(128) ROUTINE_NAME:sysname ROUTINE_TYPE:nvarchar(20) MODULE_CATALOG:sysname MODULE_SCHEMA:sysname MODULE_NAME:sysname UDT_CATALOG:sysname UDT_SCHEMA:sysname UDT_NAME:sysname DATA_TYPE:sysname CHARACTER_MAXIMUM_LENGTH:int CHARACTER_OCTET_LENGTH:int COLLATION_CATALOG:sysname COLLATION_SCHEMA:sysname COLLATION_NAME:sysname CHARACTER_SET_CATALOG:sysname CHARACTER_SET_SCHEMA:sysname CHARACTER_SET_NAME:sysname NUMERIC_PRECISION:smallint NUMERIC_PRECISION_RADIX:smallint NUMERIC_SCALE:smallint DATETIME_PRECISION:smallint INTERVAL_TYPE:nvarchar(30) INTERVAL_PRECISION:smallint TYPE_UDT_CATALOG:sysname TYPE_UDT_SCHEMA:sysname TYPE_UDT_NAME:sysname SCOPE_CATALOG:sysname SCOPE_SCHEMA:sysname SCOPE_NAME:sysname MAXIMUM_CARDINALITY:bigint DTD_IDENTIFIER:sysname ROUTINE_BODY:nvarchar(30) ROUTINE_DEFINITION:nvarchar(4000) EXTERNAL_NAME:sysname EXTERNAL_LANGUAGE:nvarchar(30) PARAMETER_STYLE:nvarchar(30) IS_DETERMINISTIC:nvarchar(10) SQL_DATA_ACCESS:nvarchar(30) IS_NULL_CALL:nvarchar(10) SQL_PATH:sysname SCHEMA_LEVEL_ROUTINE:nvarchar(10) MAX_DYNAMIC_RESULT_SETS:smallint IS_USER_DEFINED_CAST:nvarchar(10) IS_IMPLICITLY_INVOCABLE:nvarchar(10) CREATED:datetime LAST_ALTERED:datetime",
            d => d.Objects.Where(o => o.Type is "P" or "FN" or "IF" or "TF").OrderBy(o => o.Id).Select(o =>
            {
                var rt = o.Type == "FN" ? o.Params.FirstOrDefault(p => p.Id == 0)?.Type : null;
                var ti = rt != null ? TypeInfoCols(rt) : null;
                string dataType = o.Type is "IF" or "TF" ? "TABLE" : rt?.TypeName;
                return R(d.Name, d.SchemaName(o.SchemaId), o.Name, d.Name, d.SchemaName(o.SchemaId), o.Name, o.Type == "P" ? "PROCEDURE" : "FUNCTION", null, null, null, null, null, null,
                    dataType, ti?[1], ti?[2], null, null, ti?[12], null, null, ti?[9], ti?[3], ti?[4], ti?[5], ti?[6], null, null, null, null, null, null, null, null, null, null,
                    "SQL", o.Encrypted ? null : Trunc4000(o.Definition), null, null, null, "NO", o.Type == "P" ? "MODIFIES" : "READS", o.Type == "P" ? null : "YES", null, "YES", o.Type == "P" ? -1 : 0, "NO", "NO", o.Created, o.Modified);
            }));
        V("INFORMATION_SCHEMA.PARAMETERS", "SPECIFIC_CATALOG:nvarchar(128) SPECIFIC_SCHEMA:nvarchar(128) SPECIFIC_NAME:sysname ORDINAL_POSITION:int PARAMETER_MODE:nvarchar(10) IS_RESULT:nvarchar(10) AS_LOCATOR:nvarchar(10) PARAMETER_NAME:sysname DATA_TYPE:nvarchar(128) CHARACTER_MAXIMUM_LENGTH:int CHARACTER_OCTET_LENGTH:int COLLATION_CATALOG:sysname COLLATION_SCHEMA:sysname COLLATION_NAME:sysname CHARACTER_SET_CATALOG:sysname CHARACTER_SET_SCHEMA:sysname CHARACTER_SET_NAME:sysname NUMERIC_PRECISION:tinyint NUMERIC_PRECISION_RADIX:smallint NUMERIC_SCALE:int DATETIME_PRECISION:smallint INTERVAL_TYPE:nvarchar(30) INTERVAL_PRECISION:smallint USER_DEFINED_TYPE_CATALOG:sysname USER_DEFINED_TYPE_SCHEMA:sysname USER_DEFINED_TYPE_NAME:sysname SCOPE_CATALOG:sysname SCOPE_SCHEMA:sysname SCOPE_NAME:sysname",
            d => d.Objects.Where(o => o.Type is "P" or "FN" or "IF" or "TF").OrderBy(o => o.Id).SelectMany(o => o.Params.Select(p =>
            {
                var ti = TypeInfoCols(p.Type);
                return R(d.Name, d.SchemaName(o.SchemaId), o.Name, p.Id, p.Id == 0 ? "OUT" : p.Output ? "INOUT" : "IN", p.Id == 0 ? "YES" : "NO", "NO", p.Name, p.Type.TypeName, ti[1], ti[2], null, null, ti[12], null, null, ti[9], ti[3], ti[4], ti[5], ti[6], null, null, null, null, null, null, null, null);
            })));
        V("INFORMATION_SCHEMA.TABLE_CONSTRAINTS", "CONSTRAINT_CATALOG:nvarchar(128) CONSTRAINT_SCHEMA:nvarchar(128) CONSTRAINT_NAME:sysname TABLE_CATALOG:nvarchar(128) TABLE_SCHEMA:nvarchar(128) TABLE_NAME:sysname CONSTRAINT_TYPE:varchar(11) IS_DEFERRABLE:varchar(2) INITIALLY_DEFERRED:varchar(2)",
            d => d.Objects.Where(o => o.Type is "PK" or "UQ" or "F" or "C").OrderBy(o => o.Id).Select(o => R(d.Name, d.SchemaName(o.SchemaId), o.Name, d.Name, d.SchemaName(d.Obj(o.ParentId).SchemaId), d.Obj(o.ParentId).Name,
                o.Type switch { "PK" => "PRIMARY KEY", "UQ" => "UNIQUE", "F" => "FOREIGN KEY", _ => "CHECK" }, "NO", "NO")));
        V("INFORMATION_SCHEMA.KEY_COLUMN_USAGE", "CONSTRAINT_CATALOG:nvarchar(128) CONSTRAINT_SCHEMA:nvarchar(128) CONSTRAINT_NAME:sysname TABLE_CATALOG:nvarchar(128) TABLE_SCHEMA:nvarchar(128) TABLE_NAME:sysname COLUMN_NAME:sysname ORDINAL_POSITION:int",
            d => d.Objects.Where(o => o.Type is "PK" or "UQ" or "F").OrderBy(o => o.Id).SelectMany(o =>
            {
                var t = d.Obj(o.ParentId);
                var cols = o.Type == "F" ? o.FkColumns.Select(x => x.Col).ToList() : t.Indexes.First(i => i.Id == o.IndexId).Columns.Select(x => x.ColumnId).ToList();
                return cols.Select((cid, i) => R(d.Name, d.SchemaName(o.SchemaId), o.Name, d.Name, d.SchemaName(t.SchemaId), t.Name, t.Columns.First(x => x.Id == cid).Name, i + 1));
            }));
        V("INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS", "CONSTRAINT_CATALOG:nvarchar(128) CONSTRAINT_SCHEMA:nvarchar(128) CONSTRAINT_NAME:sysname UNIQUE_CONSTRAINT_CATALOG:nvarchar(128) UNIQUE_CONSTRAINT_SCHEMA:nvarchar(128) UNIQUE_CONSTRAINT_NAME:sysname MATCH_OPTION:varchar(7) UPDATE_RULE:varchar(11) DELETE_RULE:varchar(11)",
            d => d.Objects.Where(o => o.Type == "F").OrderBy(o => o.Id).Select(o =>
            {
                var rt = d.Obj(o.RefObjectId); var ix = rt?.Indexes.FirstOrDefault(i => i.Id == o.IndexId);
                return R(d.Name, d.SchemaName(o.SchemaId), o.Name, d.Name, rt == null ? null : d.SchemaName(rt.SchemaId), ix?.Name, "SIMPLE", RefRule(o.UpdateAction), RefRule(o.DeleteAction));
            }));
        V("INFORMATION_SCHEMA.CHECK_CONSTRAINTS", "CONSTRAINT_CATALOG:nvarchar(128) CONSTRAINT_SCHEMA:nvarchar(128) CONSTRAINT_NAME:sysname CHECK_CLAUSE:nvarchar(4000)",
            d => d.Objects.Where(o => o.Type == "C").OrderBy(o => o.Id).Select(o => R(d.Name, d.SchemaName(o.SchemaId), o.Name, o.Definition)));
    }
    static string Trunc4000(string s) => s == null || s.Length <= 4000 ? s : s.Substring(0, 4000);
    internal static string DataFile(Database d) => d.Name switch { "master" => "master", "tempdb" => "tempdev", "model" => "modeldev", "msdb" => "MSDBData", _ => d.Name };
    static string LogFile(Database d) => d.Name switch { "master" => "mastlog", "tempdb" => "templog", "model" => "modellog", "msdb" => "MSDBLog", _ => d.Name + "_log" };
    static Guid Guid(Database d, int n) => new(d.Id, (short)n, 0x4e1d, new byte[] { 0x9a, 0x3c, 0x11, 0x22, 0x33, 0x44, 0x55, (byte)d.Id });
    static int EventType(string e) => e switch { "INSERT" => 1, "UPDATE" => 2, "DELETE" => 3, "CREATE_TABLE" => 21, "ALTER_TABLE" => 22, "DROP_TABLE" => 23, _ => 0 };

    /// <summary>[0] DATA_TYPE, [1] CHARACTER_MAXIMUM_LENGTH, [2] CHARACTER_OCTET_LENGTH, [3] NUMERIC_PRECISION, [4] NUMERIC_PRECISION_RADIX, [5] NUMERIC_SCALE,
    /// [6] DATETIME_PRECISION, [7] CHARACTER_SET_CATALOG, [8] CHARACTER_SET_SCHEMA, [9] CHARACTER_SET_NAME, [10] COLLATION_CATALOG, [11] COLLATION_SCHEMA, [12] COLLATION_NAME</summary>
    static object[] TypeInfoCols(SqlType t)
    {
        bool str = t.IsString && t.Name != "xml"; bool bin = t.IsBinary;
        object maxLen = str || bin ? (object)(t.IsMax ? -1 : t.Name is "text" or "ntext" or "image" ? int.MaxValue / (t.TI.IsUnicode ? 2 : 1) : t.Length) : t.Name == "xml" ? -1 : null;
        object octets = str || bin ? (object)(t.IsMax ? -1 : t.Name is "text" or "ntext" or "image" ? int.MaxValue : (int)t.MaxLength) : t.Name == "xml" ? -1 : null;
        bool exact = t.IsInteger && t.Name != "bit" || t.Name is "decimal" or "numeric" or "money" or "smallmoney";
        bool approx = t.Name is "float" or "real";
        object prec = exact || approx ? (object)t.CatalogPrecision : null;
        object radix = exact ? 10 : approx ? 2 : null;
        object scale = exact ? (object)(int)t.CatalogScale : null;
        object dtp = t.IsDate ? (object)(t.Name switch { "datetime" => 3, "smalldatetime" or "date" => 0, _ => t.Scale }) : null;
        return R(t.TypeName, maxLen, octets, prec, radix, scale, dtp, null, null, str ? (t.TI.IsUnicode ? "UNICODE" : "iso_1") : null, null, null, str ? "SQL_Latin1_General_CP1_CI_AS" : null);
    }

    IEnumerable<(string name, int id, byte[] sid, string type, bool disabled, DateTime created, string defDb)> ServerPrincipals()
    {
        var logins = srv.Logins.OrderBy(l => l.Id).ToList();
        foreach (var l in logins.Where(l => l.Id == 1)) yield return (l.Name, l.Id, l.Sid, "S", l.Disabled, l.Created, l.DefaultDatabase);
        yield return ("public", 2, new byte[] { 2 }, "R", false, srv.Databases[0].Created, null);
        foreach (var r in Server.ServerRoles) yield return (r.Name, r.Id, new byte[] { (byte)r.Id }, "R", false, srv.Databases[0].Created, null);
        foreach (var l in logins.Where(l => l.Id != 1)) yield return (l.Name, l.Id, l.Sid, "S", l.Disabled, l.Created, l.DefaultDatabase);
    }

    sealed class RowEq : IEqualityComparer<object[]>
    {
        public bool Equals(object[] a, object[] b) => a.SequenceEqual(b);
        public int GetHashCode(object[] a) => a.Aggregate(17, (h, v) => h * 31 + (v?.GetHashCode() ?? 0));
    }

    /// <summary>Objects named in module texts (tables, views, functions, procedures), resolved in the module's database.</summary>
    IEnumerable<(DbObject o, string db, string schema, string name, int? refId)> Dependencies(Database d)
    {
        var result = new List<(DbObject, string, string, string, int?)>();
        foreach (var o in d.Objects.Where(x => x.IsModule).OrderBy(x => x.Id))
        {
            Microsoft.SqlServer.TransactSql.ScriptDom.TSqlStatement st;
            try { st = eng.ParseModule(d, o); } catch (SqlError) { continue; }
            var names = new List<Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectName>();
            st.Accept(new NameCollector(names));
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var n in names)
            {
                string dbn = n.DatabaseIdentifier?.Value, sch = n.SchemaIdentifier?.Value, nm = n.BaseIdentifier.Value;
                if (sch != null && CatalogViews.Find(sch, nm) != null) continue;
                if (nm.StartsWith('#') || nm.StartsWith('@') || (sch == null && nm is "inserted" or "deleted" or "INSERTED" or "DELETED")) continue;
                if (!seen.Add(dbn + "." + sch + "." + nm)) continue;
                var target = dbn == null ? d : srv.FindDatabase(dbn);
                var r = target == null ? null : (sch != null ? target.Find(sch, nm) : target.Find("dbo", nm));
                if (r != null && r.Id == o.Id) continue;
                result.Add((o, dbn, sch, nm, target == d ? r?.Id : null));
            }
        }
        return result;
    }
    sealed class NameCollector : Microsoft.SqlServer.TransactSql.ScriptDom.TSqlFragmentVisitor
    {
        readonly List<Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectName> names;
        public NameCollector(List<Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectName> n) { names = n; }
        public override void Visit(Microsoft.SqlServer.TransactSql.ScriptDom.NamedTableReference node) => names.Add(node.SchemaObject);
        public override void Visit(Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectFunctionTableReference node) => names.Add(node.SchemaObject);
        public override void Visit(Microsoft.SqlServer.TransactSql.ScriptDom.ProcedureReference node) => names.Add(node.Name);
        public override void Visit(Microsoft.SqlServer.TransactSql.ScriptDom.FunctionCall node)
        {
            if (node.CallTarget is Microsoft.SqlServer.TransactSql.ScriptDom.MultiPartIdentifierCallTarget mt)
            {
                var so = new Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectName();
                foreach (var i in mt.MultiPartIdentifier.Identifiers) so.Identifiers.Add(i);
                so.Identifiers.Add(node.FunctionName);
                names.Add(so);
            }
        }
        public override void ExplicitVisit(Microsoft.SqlServer.TransactSql.ScriptDom.CreateProcedureStatement node) { node.StatementList?.Accept(this); }
        public override void ExplicitVisit(Microsoft.SqlServer.TransactSql.ScriptDom.CreateFunctionStatement node) { node.StatementList?.Accept(this); node.ReturnType?.Accept(this); }
        public override void ExplicitVisit(Microsoft.SqlServer.TransactSql.ScriptDom.CreateTriggerStatement node) { node.TriggerObject?.Accept(this); node.StatementList?.Accept(this); }
        public override void ExplicitVisit(Microsoft.SqlServer.TransactSql.ScriptDom.CreateViewStatement node) { node.SelectStatement?.Accept(this); }
    }
}

/// <summary>Catalog functions (SCHEMA_NAME, OBJECT_ID, OBJECTPROPERTY, ...).</summary>
public sealed class CatalogFunctions
{
    readonly Engine eng;
    public CatalogFunctions(Engine e) { eng = e; }

    public object SchemaName(ExecContext c, Database db, object id, bool hasArg)
    {
        if (!hasArg) return eng.DefaultSchema(c, db);
        if (id == null) return null;
        return db.Schema((int)(long)SqlType.Int.Convert(id))?.Name;
    }
    public object SchemaId(ExecContext c, Database db, string name, bool hasArg)
    {
        if (!hasArg) name = eng.DefaultSchema(c, db);
        return name == null ? null : (long?)db.Schema(name)?.Id;
    }
    public object ObjectName(Database db, long? id, bool schema)
    {
        if (db == null || id == null) return null;
        var o = db.Obj((int)id) ?? (id == 1003150619 || id == 1035150733 || id == 1067150847 ? null : null);
        if (o != null) return schema ? db.SchemaName(o.SchemaId) : o.Name;
        var v = CatalogViews.All.FirstOrDefault(x => x.Id == id);
        if (v != null) return schema ? v.Schema : v.Name;
        return null;
    }
    public object ObjectId(ExecContext c, Database db, string name, string type)
    {
        if (name == null) return null;
        var parts = Engine.SplitName(name);
        if (parts.Count > 3) return null;
        string nm = parts[^1], sch = parts.Count > 1 ? parts[^2] : null, dbn = parts.Count > 2 ? parts[^3] : null;
        if (!string.IsNullOrEmpty(dbn)) db = eng.Server.FindDatabase(dbn);
        if (db == null) return null;
        if (nm.StartsWith('#'))
            return c.Session.TempTables.TryGetValue(nm, out var tt) ? (long?)(-1000000 - Math.Abs(tt.SqliteName.GetHashCode() % 1000000)) : null;
        if (string.IsNullOrEmpty(sch)) sch = null;
        var v = CatalogViews.Find(sch, nm);
        if (v != null) return type == null || type.Trim().Equals("V", StringComparison.OrdinalIgnoreCase) ? (long?)v.Id : null;
        var o = eng.Resolve(db, sch, nm, c);
        if (o == null && sch == null) o = db.Objects.FirstOrDefault(x => x.ParentClass != 0 && x.Name.Equals(nm, StringComparison.OrdinalIgnoreCase) && x.SchemaId == 1);
        if (o == null) return null;
        if (type != null && !o.Type.Equals(type.Trim(), StringComparison.OrdinalIgnoreCase)) return null;
        return (long)o.Id;
    }
    static object B(bool b) => b ? 1L : 0L;
    public object ObjectProperty(Database db, long? id, string prop)
    {
        if (db == null || id == null || prop == null) return null;
        var o = db.Obj((int)id);
        if (o == null)
        {
            var v = CatalogViews.All.FirstOrDefault(x => x.Id == id);
            if (v == null) return null;
            return prop.ToLowerInvariant() switch { "isview" or "ismsshipped" or "issystemtable" => 1L, "istable" or "isusertable" or "isprocedure" or "isencrypted" => 0L, "ownerid" => 4L, "schemaid" => (long)(v.Schema == "sys" ? 4 : 3), _ => null };
        }
        var cons = eng.ConstraintsOf(db, o).ToList();
        var trg = db.Objects.Where(x => x.Type == "TR" && x.ParentId == o.Id).ToList();
        return prop.ToLowerInvariant() switch
        {
            "istable" or "isusertable" => B(o.Type == "U"), "isview" => B(o.Type == "V"), "isprocedure" => B(o.Type == "P"),
            "ismsshipped" => B(o.MsShipped), "isencrypted" => B(o.Encrypted), "isscalarfunction" => B(o.Type == "FN"),
            "istablefunction" => B(o.Type is "IF" or "TF"), "isinlinefunction" => B(o.Type == "IF"), "istrigger" => B(o.Type == "TR"),
            "isconstraint" => B(o.Type is "PK" or "UQ" or "F" or "C" or "D"), "isprimarykey" => B(o.Type == "PK"), "isforeignkey" => B(o.Type == "F"),
            "ischeckcnst" => B(o.Type == "C"), "isdefaultcnst" => B(o.Type == "D"), "isuniquecnst" => B(o.Type == "UQ"), "isdefault" => 0L, "isrule" => 0L,
            "issystemtable" => 0L, "isschemabound" => B(o.SchemaBound), "isexecuted" => B(o.Type is "P" or "FN" or "TR"),
            "execisquotedidenton" or "execisansinullson" or "isquotedidenton" or "isansinullson" => o.IsModule ? 1L : null,
            "ownerid" => (long)db.Schema(o.SchemaId)?.PrincipalId, "schemaid" => (long)o.SchemaId,
            "tablehasprimarykey" => B(cons.Any(k => k.Type == "PK")), "tablehasidentity" => B(o.Columns.Any(x => x.Identity)),
            "tablehasclustindex" => B(o.Indexes.Any(i => i.Type == 1)), "tablehasindex" => B(o.Indexes.Count > 0), "tablehasnonclustindex" => B(o.Indexes.Any(i => i.Type == 2)),
            "tablehasforeignkey" => B(cons.Any(k => k.Type == "F")), "tablehasforeignref" => B(db.Objects.Any(k => k.Type == "F" && k.RefObjectId == o.Id)),
            "tablehascheckcnst" => B(cons.Any(k => k.Type == "C")), "tablehasdefaultcnst" => B(cons.Any(k => k.Type == "D")), "tablehasuniquecnst" => B(cons.Any(k => k.Type == "UQ")),
            "tableisfake" => 0L, "isindexed" => B(o.Indexes.Count > 0), "isindexable" => B(o.Type is "U" or "V"), "isdeterministic" => 0L,
            "execistriggerdisabled" => B(o.Disabled), "execisinserttrigger" => B(o.Events.Contains("INSERT")), "execisupdatetrigger" => B(o.Events.Contains("UPDATE")),
            "execisdeletetrigger" => B(o.Events.Contains("DELETE")), "execisaftertrigger" => B(o.Type == "TR" && !o.InsteadOf), "execisinsteadoftrigger" => B(o.InsteadOf),
            "cnstisdisabled" => B(o.Disabled), "cnstisnottrusted" => B(o.Disabled), "cnstisdeletecascade" => B(o.DeleteAction == 1), "cnstisupdatecascade" => B(o.UpdateAction == 1),
            "basetype" => o.Type, "createdate" => SqlType.FormatDate(o.Created), "modifydate" => SqlType.FormatDate(o.Modified),
            _ => null
        };
    }
    public object ColumnProperty(Database db, long? id, string col, string prop)
    {
        if (db == null || id == null || col == null || prop == null) return null;
        var o = db.Obj((int)id);
        if (o == null) return null;
        if (col.StartsWith('@') || (o.Params.Count > 0 && o.Columns.Count == 0))
        {
            var p = o.Params.FirstOrDefault(x => x.Name.Equals(col, StringComparison.OrdinalIgnoreCase));
            if (p == null) return null;
            return prop.ToLowerInvariant() switch { "isoutparam" => B(p.Output), "paramid" => (long)p.Id, "precision" => (long)p.Type.CatalogPrecision, "scale" => (long)p.Type.CatalogScale, "allowsnull" => 1L, _ => null };
        }
        var c = o.Col(col);
        if (c == null) return null;
        return prop.ToLowerInvariant() switch
        {
            "allowsnull" => B(c.Nullable), "isidentity" => B(c.Identity), "iscomputed" => B(c.Computed != null), "columnid" => (long)c.Id,
            "precision" => (long)(c.Type.IsString ? c.Type.Length : c.Type.CatalogPrecision), "scale" => (long)c.Type.CatalogScale, "isrowguidcol" => B(c.RowGuid),
            "isfulltextindexed" => 0L, "isdeterministic" => c.Computed != null ? 1L : null, "isprecise" => c.Computed != null ? 1L : null, "usesansitrim" => 1L,
            "isidnotforrepl" => 0L, "isxmlindexable" => 0L, "isindexable" => 1L, "issparse" => 0L, "iscolumnset" => 0L, "systemdataaccess" => 0L, "userdataaccess" => 0L,
            "charmaxlen" => c.Type.IsString || c.Type.IsBinary ? (long)(c.Type.IsMax ? -1 : c.Type.Length) : null,
            _ => null
        };
    }
    public object ColName(Database db, long? id, long? colId) => db?.Obj((int)(id ?? 0))?.Columns.FirstOrDefault(c => c.Id == colId)?.Name;
    public object ColLength(ExecContext c, Database db, string table, string col)
    {
        var id = ObjectId(c, db, table, null) as long?;
        var o = id == null ? null : db.Obj((int)id);
        var cd = o?.Col(col ?? "");
        return cd == null ? null : (long)cd.Type.MaxLength;
    }
    public object TypeName(Database db, long? id)
    {
        if (id == null) return null;
        if (id == 256) return "sysname";
        return SqlType.All.FirstOrDefault(t => t.UserTypeId == id)?.Name ?? db?.Types.FirstOrDefault(t => t.Id == id)?.Name;
    }
    public object TypeId(Database db, string name)
    {
        if (name == null) return null;
        var parts = Engine.SplitName(name);
        if ((parts.Count == 1 || parts[^2].Equals("sys", StringComparison.OrdinalIgnoreCase)) && SqlType.Info(parts[^1]) is TypeInfo ti) return (long)ti.UserTypeId;
        var s = parts.Count > 1 ? db?.Schema(parts[^2]) : null;
        return (long?)db?.Types.FirstOrDefault(t => (parts.Count == 1 || t.SchemaId == s?.Id) && t.Name.Equals(parts[^1], StringComparison.OrdinalIgnoreCase))?.Id;
    }
    public object IsMember(ExecContext c, Database db, string role)
    {
        if (role == null) return null;
        var r = db.Principal(role);
        if (r == null || r.Type != "R") return null;
        if (r.Id == 0) return 1L;
        var user = db.Principal(eng.UserName(c, db));
        if (user == null) return 0L;
        if (user.Id == 1 && r.Name == "db_owner") return 1L;
        return B(db.RoleMembers.Contains((r.Id, user.Id)));
    }
    public object IndexProperty(Database db, long? id, string index, string prop)
    {
        var o = db?.Obj((int)(id ?? 0));
        var ix = o?.Indexes.FirstOrDefault(i => i.Name != null && i.Name.Equals(index ?? "", StringComparison.OrdinalIgnoreCase));
        if (ix == null || prop == null) return null;
        return prop.ToLowerInvariant() switch
        {
            "isclustered" => B(ix.Type == 1), "isunique" => B(ix.Unique), "indexid" => (long)ix.Id, "isstatistics" or "isautostatistics" or "isdisabled" or "isfulltextkey" or "ishypothetical" or "ispadindex" or "ispagelockdisallowed" or "isrowlockdisallowed" => 0L,
            "indexfillfactor" => 0L, "indexdepth" => 1L, "isrecomputed" => 0L, _ => null
        };
    }
    public object IndexCol(ExecContext c, Database db, string table, long? indexId, long? keyId)
    {
        var id = ObjectId(c, db, table, null) as long?;
        var o = id == null ? null : db.Obj((int)id);
        var ix = o?.Indexes.FirstOrDefault(i => i.Id == indexId);
        var keys = ix?.Columns.Where(x => !x.Included).ToList();
        if (keys == null || keyId == null || keyId < 1 || keyId > keys.Count) return null;
        return o.Columns.First(x => x.Id == keys[(int)keyId - 1].ColumnId).Name;
    }
    public object IdentCurrent(ExecContext c, Database db, string table)
    {
        var id = ObjectId(c, db, table, null) as long?;
        var col = id == null ? null : db.Obj((int)id)?.Columns.FirstOrDefault(x => x.Identity);
        return col == null ? null : (object)(col.LastIdentity ?? col.Seed);
    }
}
