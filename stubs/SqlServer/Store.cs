// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// Storage: one in-memory SQLite database per SQL Server database, attached on demand to one SQLite connection.
using System.Globalization;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

public sealed class QueryResult
{
    public List<string> Names = new(); public List<string> DeclTypes = new(); public List<object[]> Rows = new(); public int Changes;
}

public sealed class Store
{
    public readonly SqliteConnection Conn;
    readonly sqlite3 db;
    readonly Dictionary<int, SqliteConnection> keepers = new();
    readonly List<int> attached = new(); // most recently used last
    const int MaxAttached = 10;
    readonly string prefix = "sqlsrv-standin-" + Environment.ProcessId + "-";
    public static SqlError PendingError;
    public int Active;

    public Store()
    {
        // A URI data source makes SQLite accept the URI names (in-memory, shared cache) that ATTACH uses.
        Conn = new SqliteConnection($"Data Source=file:{prefix}main?mode=memory");
        Conn.Open();
        db = Conn.Handle;
    }

    public static string Q(string id) => "`" + id.Replace("`", "``") + "`";
    public static string Alias(Database d) => "d" + d.Id;
    string Uri(int id) => $"file:{prefix}{id}?mode=memory&cache=shared";

    public void CreateDatabase(Database d)
    {
        var k = new SqliteConnection($"Data Source={Uri(d.Id)}");
        k.Open();
        keepers[d.Id] = k;
        Attach(d);
    }
    public void DropDatabase(Database d)
    {
        if (attached.Remove(d.Id)) Exec($"DETACH DATABASE {Alias(d)}");
        if (keepers.Remove(d.Id, out var k)) k.Dispose();
    }
    /// <summary>Makes sure the database is attached; detaches the least recently used one when SQLite's limit is reached.</summary>
    public void Attach(Database d, ISet<int> keep = null)
    {
        if (attached.Remove(d.Id)) { attached.Add(d.Id); return; }
        if (attached.Count >= MaxAttached)
        {
            if (Active > 0) throw SqlError.NotSupported("using more than 10 databases at once");
            var victim = attached.FirstOrDefault(i => keep == null || !keep.Contains(i) );
            Exec($"DETACH DATABASE d{victim}");
            attached.Remove(victim);
        }
        Exec($"ATTACH DATABASE '{Uri(d.Id)}' AS {Alias(d)}");
        attached.Add(d.Id);
    }

    public void TryExec(string sql) { try { Exec(sql); } catch (SqlError) { } }
    public int Exec(string sql, IList<object> args = null) => Run(sql, args, false).Changes;
    public QueryResult Query(string sql, IList<object> args = null) => Run(sql, args, true);

    /// <summary>Column names and declared types of a query without running it.</summary>
    public QueryResult Describe(string sql, IList<object> args = null)
    {
        int rc = raw.sqlite3_prepare_v2(db, sql, out var stmt, out _);
        if (rc != raw.SQLITE_OK) throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), sql);
        try { var r = new QueryResult(); Columns(stmt, r); return r; }
        finally { stmt.Dispose(); }
    }
    static void Columns(sqlite3_stmt stmt, QueryResult r)
    {
        int n = raw.sqlite3_column_count(stmt);
        for (int i = 0; i < n; i++)
        {
            r.Names.Add(raw.sqlite3_column_name(stmt, i).utf8_to_string());
            r.DeclTypes.Add(raw.sqlite3_column_decltype(stmt, i).utf8_to_string());
        }
    }

    QueryResult Run(string sql, IList<object> args, bool read)
    {
        PendingError = null;
        int rc = raw.sqlite3_prepare_v2(db, sql, out var stmt, out _);
        if (rc != raw.SQLITE_OK) { stmt?.Dispose(); throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), sql); }
        Active++;
        try
        {
            if (args != null)
                for (int i = 0; i < args.Count; i++) Bind(stmt, i + 1, args[i]);
            var r = new QueryResult();
            if (read) Columns(stmt, r);
            int n = r.Names.Count;
            while (true)
            {
                rc = raw.sqlite3_step(stmt);
                if (rc == raw.SQLITE_ROW)
                {
                    if (!read) continue;
                    var row = new object[n];
                    for (int i = 0; i < n; i++) row[i] = Get(stmt, i);
                    r.Rows.Add(row);
                }
                else if (rc == raw.SQLITE_DONE) break;
                else
                {
                    if (PendingError != null) { var e = PendingError; PendingError = null; throw e; }
                    throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), sql);
                }
            }
            r.Changes = raw.sqlite3_changes(db);
            return r;
        }
        finally { Active--; stmt.Dispose(); }
    }
    static void Bind(sqlite3_stmt s, int i, object v)
    {
        switch (SqlType.ToStorage(v))
        {
            case null: raw.sqlite3_bind_null(s, i); break;
            case long l: raw.sqlite3_bind_int64(s, i, l); break;
            case double d: raw.sqlite3_bind_double(s, i, d); break;
            case byte[] b: raw.sqlite3_bind_blob(s, i, b); break;
            case string str: raw.sqlite3_bind_text(s, i, str); break;
            case var o: raw.sqlite3_bind_text(s, i, Convert.ToString(o, CultureInfo.InvariantCulture)); break;
        }
    }
    static object Get(sqlite3_stmt s, int i) => raw.sqlite3_column_type(s, i) switch
    {
        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(s, i),
        raw.SQLITE_FLOAT => raw.sqlite3_column_double(s, i),
        raw.SQLITE_TEXT => raw.sqlite3_column_text(s, i).utf8_to_string(),
        raw.SQLITE_BLOB => raw.sqlite3_column_blob(s, i).ToArray(),
        _ => null
    };

    /// <summary>Turns a SQLite error into the SQL Server error that matches it.</summary>
    public static Exception Map(string msg, string sql)
    {
        if (PendingError != null) { var e = PendingError; PendingError = null; return e; }
        if (msg.StartsWith("no such column: "))
        {
            var c = msg.Substring(16); var parts = c.Split('.');
            return parts.Length > 1 && !sql.Contains("AS " + Q(parts[0]), StringComparison.OrdinalIgnoreCase)
                ? new SqlError(4104, $"The multi-part identifier \"{c}\" could not be bound.")
                : SqlError.InvalidColumn(parts[^1]);
        }
        if (msg.StartsWith("ambiguous column name: ")) return new SqlError(209, $"Ambiguous column name '{msg.Substring(23).Split('.')[^1]}'.");
        if (msg.StartsWith("no such function: ")) return new SqlError(195, $"'{msg.Substring(18)}' is not a recognized built-in function name.");
        if (msg.StartsWith("no such table: ")) return SqlError.InvalidObject(msg.Substring(15));
        if (msg.Contains("integer overflow")) return new SqlError(8115, "Arithmetic overflow error converting expression to data type int.");
        return new SqlError(50000, "stand-in SQL Server: the storage engine failed: " + msg);
    }
}
