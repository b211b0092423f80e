// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// Server state (logins, databases, sessions) and the program entry point.
using System.Net;
using System.Net.Sockets;
using System.Text.Json;

namespace SqlServerStandIn;

public sealed class Server
{
    public const int Build = 2531;
    public const string ProductVersion = "10.0.2531.0";
    public string Name = "SQLDOC-STANDIN";
    public readonly object Lock = new();
    public readonly Store Store = new();
    public readonly Engine Engine;
    public readonly List<Database> Databases = new();
    public readonly List<Login> Logins = new();
    public readonly List<(int Role, int Member)> ServerRoleMembers = new();
    public readonly List<Session> Sessions = new();
    public readonly List<DbObject> ServerTriggers = new();
    public long TransactionCounter; public bool Trace; public int Version;
    int nextSpid = 51, nextDb = 5, nextLogin = 256;
    public static readonly (string Name, int Id, string Desc)[] ServerRoles = {
        ("sysadmin", 3, "System Administrators"), ("securityadmin", 4, "Security Administrators"), ("serveradmin", 5, "Server Administrators"),
        ("setupadmin", 6, "Setup Administrators"), ("processadmin", 7, "Process Administrators"), ("diskadmin", 8, "Disk Administrators"),
        ("dbcreator", 9, "Database Creators"), ("bulkadmin", 10, "Bulk Insert Administrators") };

    public string VersionText =>
        $"Microsoft SQL Server 2008 (SP1) - {ProductVersion} (X64) \n\tMar 29 2009 10:11:52 \n\tCopyright (c) 1988-2008 Microsoft Corporation\n" +
        "\tDeveloper Edition (64-bit) on Windows NT 6.1 <X64> (Build 7600: ) (stand-in SQL Server for this project's tests, not SQL Server)\n";

    public Server() { Engine = new Engine(this); }

    public Login AddLogin(string name, string password, string defaultDb = "master")
    {
        var l = new Login { Id = name == "sa" ? 1 : nextLogin++, Name = name, Password = password, DefaultDatabase = defaultDb };
        l.Sid = name == "sa" ? new byte[] { 1 } : Guid.NewGuid().ToByteArray();
        Logins.RemoveAll(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        Logins.Add(l);
        if (name == "sa") ServerRoleMembers.Add((3, 1));
        Version++;
        return l;
    }
    public Login FindLogin(string name) => Logins.FirstOrDefault(l => l.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    public Login CheckLogin(string user, string password)
    {
        var l = FindLogin(user);
        return l != null && !l.Disabled && l.Password == password ? l : null;
    }
    public bool IsSysAdmin(Login l) => ServerRoleMembers.Any(m => m.Role == 3 && m.Member == l.Id);
    public Database FindDatabase(string name) => Databases.FirstOrDefault(d => d.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    public Database FindDatabase(int id) => Databases.FirstOrDefault(d => d.Id == id);
    public bool HasAccess(Login l, Database d) =>
        IsSysAdmin(l) || d.GuestEnabled || d.Principals.Any(p => p.LoginName != null && p.LoginName.Equals(l.Name, StringComparison.OrdinalIgnoreCase));

    public Database CreateDatabase(string name, int id = 0)
    {
        if (FindDatabase(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        var d = new Database(id > 0 ? id : nextDb++, name) { System = id > 0, GuestEnabled = name is "master" or "tempdb" or "msdb" };
        Databases.Add(d);
        Store.CreateDatabase(d);
        Version++;
        return d;
    }
    public void DropDatabase(Database d)
    {
        if (d.System) throw new SqlError(3708, $"Cannot drop the database '{d.Name}' because it is a system database.");
        if (Sessions.Any(s => s.Db == d)) throw new SqlError(3702, $"Cannot drop database \"{d.Name}\" because it is currently in use.");
        Store.DropDatabase(d);
        Databases.Remove(d);
        Version++;
    }

    public Session OpenSession(Login login, Database db, string app, string host)
    {
        lock (Lock)
        {
            var s = new Session { Spid = nextSpid++, Login = login, Db = db, LoginDb = db, App = app, Host = host, Server = this };
            Sessions.Add(s);
            return s;
        }
    }

    static int Main(string[] args)
    {
        string settingsPath = null; int port = 0;
        bool trace = false;
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i]);
            else if (args[i] == "--settings" && i + 1 < args.Length) settingsPath = args[++i];
            else if (args[i] == "--trace") trace = true;
        }
        string dir = AppContext.BaseDirectory;
        settingsPath ??= Path.Combine(dir, "settings.json");
        using var doc = JsonDocument.Parse(File.ReadAllText(settingsPath), new JsonDocumentOptions { CommentHandling = JsonCommentHandling.Skip, AllowTrailingCommas = true });
        var root = doc.RootElement;
        if (port == 0) port = root.TryGetProperty("Port", out var p) ? p.GetInt32() : 14330;
        var server = new Server { Trace = trace };
        if (root.TryGetProperty("ServerName", out var sn)) server.Name = sn.GetString();
        if (root.TryGetProperty("Logins", out var logins))
            foreach (var l in logins.EnumerateArray()) server.AddLogin(l.GetProperty("Name").GetString(), l.GetProperty("Password").GetString());
        if (server.FindLogin("sa") == null) { server.AddLogin("sa", Guid.NewGuid().ToString()); server.FindLogin("sa").Disabled = true; }

        server.Engine.Bootstrap();
        string sample = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(settingsPath)), "sample.sql");
        if (!File.Exists(sample)) sample = Path.Combine(dir, "sample.sql");
        if (File.Exists(sample)) server.Engine.RunScript(File.ReadAllText(sample), "sample.sql");

        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{port}");
        Console.Out.Flush();
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var conn = new TdsConnection(client, server);
            new Thread(conn.Run) { IsBackground = true }.Start();
        }
    }
}
