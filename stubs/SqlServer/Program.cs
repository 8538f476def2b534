// Stand-in for Microsoft SQL Server: a TDS listener on 127.0.0.1 that hands the work to SQLite
// (one SQLite file per database). Master's catalogue (sysdatabases, syslogins, sysusers,
// sysrolemembers) is kept in master's own file; sysprocesses and sysobjects are built from the
// server's state. Start: dotnet SqlServerStandIn.dll --port PORT --data DIR --sa-password PW [--script FILE.sql]...
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        int port = 0; string dir = null, pw = null; var scripts = new List<string>();
        for (int i = 0; i + 1 < args.Length; i += 2)
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": dir = args[i + 1]; break;
                case "--sa-password": pw = args[i + 1]; break;
                case "--script": scripts.Add(args[i + 1]); break;
            }
        if (port == 0 || dir == null || pw == null)
        {
            Console.Error.WriteLine("usage: SqlServerStandIn --port PORT --data DIR --sa-password PW [--script FILE.sql]...");
            return 2;
        }
        var srv = new Server(dir, pw);
        foreach (var f in scripts)
        {
            var s = new Session(srv, null);
            s.Start("sa", "master");
            foreach (var err in s.RunScript(File.ReadAllText(f))) Console.Error.WriteLine($"{f}: {err}");
            s.Dispose();
        }
        // Only connections from this machine are accepted, whereas SQL Server listens on the
        // addresses its network configuration enables.
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {srv.Dir}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new Session(srv, client).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>The server: data folder, master's file and the open sessions.</summary>
sealed class Server
{
    public readonly string Dir, MasterFile;
    public readonly ConcurrentDictionary<int, Session> Sessions = new();
    int spid = 50;
    public int NewSpid() => Interlocked.Increment(ref spid);

    public Server(string dir, string saPassword)
    {
        Dir = Path.GetFullPath(dir);
        Directory.CreateDirectory(Dir);
        MasterFile = Path.Combine(Dir, "master.mdf");
        using var c = Open(MasterFile);
        Q(c, @"CREATE TABLE IF NOT EXISTS sysdatabases (name nvarchar(128) COLLATE NOCASE PRIMARY KEY, dbid smallint, filename nvarchar(260), logfile nvarchar(260), crdate datetime);
CREATE TABLE IF NOT EXISTS syslogins (name nvarchar(128) COLLATE NOCASE PRIMARY KEY, password nvarchar(64), dbname nvarchar(128), createdate datetime);
CREATE TABLE IF NOT EXISTS sysusers (dbname nvarchar(128) COLLATE NOCASE, name nvarchar(128) COLLATE NOCASE, loginname nvarchar(128) COLLATE NOCASE, PRIMARY KEY (dbname, name));
CREATE TABLE IF NOT EXISTS sysrolemembers (dbname nvarchar(128) COLLATE NOCASE, role nvarchar(128) COLLATE NOCASE, member nvarchar(128) COLLATE NOCASE, PRIMARY KEY (dbname, role, member));");
        var now = Tds.DateText(DateTime.Now);
        Q(c, "INSERT OR REPLACE INTO sysdatabases VALUES ('master', 1, $0, NULL, $1)", SqlPath(MasterFile), now);
        // Each start writes the sa password given on the command line over the stored one, whereas
        // SQL Server keeps sa's password in master across restarts until it is altered.
        Q(c, "INSERT OR REPLACE INTO syslogins VALUES ('sa', $0, 'master', $1)", Hash(saPassword), now);
    }

    public static SqliteConnection Open(string file)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Pooling = false }.ToString());
        c.Open();
        raw.sqlite3_busy_timeout(c.Handle, 30000);
        Q(c, "PRAGMA journal_mode=WAL");
        c.CreateFunction("newid", () => Guid.NewGuid().ToString().ToUpperInvariant(), false);
        return c;
    }

    /// <summary>Runs SQL with positional parameters $0, $1... and returns the rows.</summary>
    public static List<object[]> Q(SqliteConnection c, string sql, params object[] a)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        for (int i = 0; i < a.Length; i++) cmd.Parameters.AddWithValue("$" + i, a[i] ?? DBNull.Value);
        using var r = cmd.ExecuteReader();
        var rows = new List<object[]>();
        do
            while (r.Read()) { var v = new object[r.FieldCount]; r.GetValues(v); rows.Add(v); }
        while (r.NextResult());
        return rows;
    }

    public static string Hash(string pw) => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(pw ?? "")));
    /// <summary>A path as SQL Server shows it (backslashes) and the file it means here.</summary>
    public static string SqlPath(string host) => Path.GetFullPath(host).Replace('/', '\\');
    public static string HostPath(string sqlPath) => Regex.Replace(sqlPath.Replace('\\', '/'), "/{2,}", "/");
}
