// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// The catalog model that DDL fills: databases, schemas, objects, columns, indexes, principals, extended properties.
namespace SqlServerStandIn;

public sealed class ColumnDef
{
    public int Id; public string Name; public SqlType Type; public bool Nullable = true;
    public bool Identity; public long Seed = 1, Increment = 1; public long? LastIdentity;
    public string Computed; public bool Persisted; public int DefaultObjectId; public bool RowGuid; public int XmlCollectionId;
    public string Collation => Type.IsString && Type.Name is not ("xml") ? "SQL_Latin1_General_CP1_CI_AS" : null;
}

public sealed class IndexDef
{
    public int Id; public string Name; public byte Type; // 0 heap, 1 clustered, 2 nonclustered
    public bool Unique, PrimaryKey, UniqueConstraint; public string Filter;
    public List<(int ColumnId, bool Desc, bool Included)> Columns = new();
    public string TypeDesc => Type switch { 0 => "HEAP", 1 => "CLUSTERED", _ => "NONCLUSTERED" };
}

public sealed class ParamDef
{
    public int Id; public string Name; public SqlType Type; public bool Output; public bool HasDefault; public object Default; public bool ReadOnly;
}

public sealed class DbObject
{
    public int Id; public string Name; public int SchemaId; public string Type; public int ParentId;
    public DateTime Created = DateTime.Now, Modified = DateTime.Now; public bool MsShipped; public bool SystemNamed;
    public string Definition;                  // module text, or check/default expression
    public List<ColumnDef> Columns = new();    // tables, views, table-valued functions
    public List<IndexDef> Indexes = new();
    public int ParentColumnId;                 // check/default constraints
    public int IndexId;                        // primary key / unique constraint
    public int RefObjectId; public List<(int Col, int RefCol)> FkColumns = new(); public byte DeleteAction, UpdateAction; public bool Disabled;
    public List<ParamDef> Params = new();      // procedures and functions (function return type has Id 0)
    public bool InsteadOf; public List<string> Events = new(); public byte ParentClass = 1; // triggers
    public string BaseObjectName;              // synonyms
    public bool SchemaBound, Encrypted;
    public string SqliteName;                  // user tables: name of the SQLite table
    public List<DbObject> Local;               // constraints of temporary tables and table variables
    public string TypeDesc => TypeDescOf(Type);
    public static string TypeDescOf(string t) => t switch
    {
        "U" => "USER_TABLE", "V" => "VIEW", "P" => "SQL_STORED_PROCEDURE", "FN" => "SQL_SCALAR_FUNCTION", "IF" => "SQL_INLINE_TABLE_VALUED_FUNCTION",
        "TF" => "SQL_TABLE_VALUED_FUNCTION", "TR" => "SQL_TRIGGER", "SN" => "SYNONYM", "PK" => "PRIMARY_KEY_CONSTRAINT", "UQ" => "UNIQUE_CONSTRAINT",
        "F" => "FOREIGN_KEY_CONSTRAINT", "C" => "CHECK_CONSTRAINT", "D" => "DEFAULT_CONSTRAINT", "S" => "SYSTEM_TABLE", "IT" => "INTERNAL_TABLE",
        "SQ" => "SERVICE_QUEUE", "TT" => "TYPE_TABLE", "X" => "EXTENDED_STORED_PROCEDURE", "R" => "RULE", "AF" => "AGGREGATE_FUNCTION", _ => t
    };
    public bool IsModule => Type is "V" or "P" or "FN" or "IF" or "TF" or "TR";
    public bool IsTableLike => Type is "U" or "V" or "IF" or "TF";
    public ColumnDef Col(string name) => Columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
}

public sealed class Schema { public int Id; public string Name; public int PrincipalId; }

public sealed class Principal
{
    public int Id; public string Name; public string Type; public string DefaultSchema; public int OwnerId = 1; public byte[] Sid;
    public string LoginName; public bool Fixed; public DateTime Created = DateTime.Now;
    public string TypeDesc => Type switch { "S" => "SQL_USER", "U" => "WINDOWS_USER", "G" => "WINDOWS_GROUP", "R" => "DATABASE_ROLE", "A" => "APPLICATION_ROLE", _ => Type };
}

public sealed class ExtProp { public byte Class; public int Major, Minor; public string Name; public object Value; }

/// <summary>A user-defined type: an alias type (Base) or a table type (Table, its TT object that holds the columns).</summary>
public sealed class UserType { public int Id; public string Name; public int SchemaId; public SqlType Base; public bool Nullable = true; public DbObject Table; }

public sealed class Database
{
    public int Id; public string Name; public DateTime Created = DateTime.Now; public bool System;
    public List<Schema> Schemas = new(); public List<DbObject> Objects = new(); public List<Principal> Principals = new();
    public List<(int Role, int Member)> RoleMembers = new(); public List<ExtProp> ExtProps = new(); public List<UserType> Types = new();
    public int Version; public bool GuestEnabled;
    /// <summary>Full-text catalogs (ids from 5) and remote service bindings (ids from 65536), which are not objects.</summary>
    public List<(int Id, string Name, bool IsDefault, bool AccentSensitive)> FullTextCatalogs = new();
    public List<(int Id, string Name, string Service, int RemotePrincipalId, bool Anonymous)> RemoteServiceBindings = new();
    /// <summary>Permissions given by GRANT on an object (class 1, major id its object id) or a service (class 17, major id its service id).</summary>
    public List<(byte Class, int Major, int Grantee, int Grantor, string Type, string Name, bool WithGrant)> Permissions = new();
    /// <summary>XML schema collections (the system collection sys, then those of CREATE XML SCHEMA COLLECTION from id 65536) with the target namespace of their schema.</summary>
    public List<(int Id, int SchemaId, string Name, string Namespace, DateTime Created)> XmlSchemaCollections = new();
    int nextSchema = 5, nextPrincipal = 5, nextType = 257, nextObject;
    public Database(int id, string name)
    {
        Id = id; Name = name; nextObject = 245575913 + id * 1000003;
        var fixedRoles = new[] { ("db_owner", 16384), ("db_accessadmin", 16385), ("db_securityadmin", 16386), ("db_ddladmin", 16387),
            ("db_backupoperator", 16389), ("db_datareader", 16390), ("db_datawriter", 16391), ("db_denydatareader", 16392), ("db_denydatawriter", 16393) };
        Principals.Add(new Principal { Id = 0, Name = "public", Type = "R", OwnerId = 1, Sid = new byte[] { 1, 5, 0, 0, 0, 0, 0, 0 } });
        Principals.Add(new Principal { Id = 1, Name = "dbo", Type = "S", DefaultSchema = "dbo", Sid = new byte[] { 1 }, LoginName = "sa" });
        Principals.Add(new Principal { Id = 2, Name = "guest", Type = "S", DefaultSchema = "guest", Sid = new byte[] { 0 } });
        Principals.Add(new Principal { Id = 3, Name = "INFORMATION_SCHEMA", Type = "S" });
        Principals.Add(new Principal { Id = 4, Name = "sys", Type = "S" });
        foreach (var (n, i) in fixedRoles) Principals.Add(new Principal { Id = i, Name = n, Type = "R", Fixed = true, OwnerId = 1, Sid = BitConverter.GetBytes(i) });
        RoleMembers.Add((16384, 1));
        Schemas.Add(new Schema { Id = 1, Name = "dbo", PrincipalId = 1 });
        Schemas.Add(new Schema { Id = 2, Name = "guest", PrincipalId = 2 });
        Schemas.Add(new Schema { Id = 3, Name = "INFORMATION_SCHEMA", PrincipalId = 3 });
        Schemas.Add(new Schema { Id = 4, Name = "sys", PrincipalId = 4 });
        foreach (var (n, i) in fixedRoles) Schemas.Add(new Schema { Id = i, Name = n, PrincipalId = i });
        XmlSchemaCollections.Add((1, 4, "sys", null, Created));
    }
    public int NewObjectId()
    {
        do { nextObject = (int)((nextObject + 16000057L) % 2000000000L); if (nextObject < 1000) nextObject += 1000; }
        while (Objects.Any(o => o.Id == nextObject));
        return nextObject;
    }
    public int NewSchemaId() => nextSchema++;
    public int NewPrincipalId() => nextPrincipal++;
    public int NewTypeId() => nextType++;
    public void Touch() => Version++;

    public Schema Schema(string name) => Schemas.FirstOrDefault(s => s.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    public Schema Schema(int id) => Schemas.FirstOrDefault(s => s.Id == id);
    public DbObject Obj(int id) => Objects.FirstOrDefault(o => o.Id == id);
    public Principal Principal(string name) => Principals.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    public Principal Principal(int id) => Principals.FirstOrDefault(p => p.Id == id);
    /// <summary>The id of the XML schema collection of that name in the schema, or 0.</summary>
    public int XmlSchemaCollectionId(int schemaId, string name) => XmlSchemaCollections.FirstOrDefault(x => x.SchemaId == schemaId && x.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).Id;
    /// <summary>Schema-scoped object lookup (not constraints' parent logic; DDL triggers excluded).</summary>
    public DbObject Find(string schema, string name, Func<DbObject, bool> filter = null)
    {
        var s = Schema(schema);
        if (s == null) return null;
        return Objects.FirstOrDefault(o => o.SchemaId == s.Id && o.ParentClass != 0 && o.Name.Equals(name, StringComparison.OrdinalIgnoreCase) && (filter == null || filter(o)));
    }
    public string SchemaName(int id) => Schema(id)?.Name;
    public string QualifiedName(DbObject o) => SchemaName(o.SchemaId) + "." + o.Name;
}

public sealed class Login
{
    public int Id; public string Name; public string Password; public string Type = "S"; public string DefaultDatabase = "master";
    public byte[] Sid; public DateTime Created = DateTime.Now; public bool Disabled;
}

public sealed class Session
{
    public int Spid; public Login Login; public Database Db; public Database LoginDb; public string App, Host;
    public bool NoCount; public long RowCount; public long? Identity; public int TranCount; public int LastError;
    public Server Server;
    public HashSet<int> IdentityInsert = new();
    public Func<bool> AttentionPending;
    public Dictionary<string, DbObject> TempTables = new(StringComparer.OrdinalIgnoreCase);
    public void Reset() { Db = LoginDb; NoCount = false; DropTemps(); }
    public void Close() { lock (Server.Lock) { DropTemps(); Server.Sessions.Remove(this); } }
    void DropTemps()
    {
        foreach (var t in TempTables.Values) Server.Store.TryExec($"DROP TABLE IF EXISTS temp.{Store.Q(t.SqliteName)}");
        TempTables.Clear();
    }
}
