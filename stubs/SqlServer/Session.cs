// Stand-in for Microsoft SQL Server: one client session — login, requests (SQL batch, RPC
// sp_executesql, transaction manager), the statements carried out and their SQLite execution.
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

/// <summary>One client connection: login, current database, transaction, requests.</summary>
sealed class Session : ISqlContext, IDisposable
{
    readonly Server srv;
    readonly TcpClient client;
    TdsStream io;
    SqliteConnection conn;
    int tranCount;
    long tranId;
    string loginDb;
    public string Db { get; private set; } = "master";
    public int DbId;
    public string Login { get; private set; }
    public int Spid { get; private set; }
    public bool InTran => tranCount > 0;
    public string Host = "", App = "";
    public DateTime LoginTime = DateTime.Now;
    string M => Db.Equals("master", StringComparison.OrdinalIgnoreCase) ? "main" : "master";

    public Session(Server srv, TcpClient client) { this.srv = srv; this.client = client; }

    public void Start(string login, string db) { Login = login; Spid = client == null ? 1 : srv.NewSpid(); UseDb(db); loginDb = Db; }

    public void Dispose()
    {
        srv.Sessions.TryRemove(Spid, out _);
        try { conn?.Dispose(); } catch { }
        client?.Close();
    }

    public void Kill() { srv.Sessions.TryRemove(Spid, out _); client?.Close(); }

    // ---------------------------------------------------------------- connection and requests
    public void Run()
    {
        try
        {
            io = new TdsStream(client.GetStream());
            var m = io.Read();
            if (m?.Type == 18) { io.Send(4, PreLoginAnswer()); m = io.Read(); }
            if (m?.Type != 16 || !Login7(m.Value.Data)) return;
            srv.Sessions[Spid] = this;
            while ((m = io.Read()) != null)
            {
                var w = new TokenWriter();
                var (type, status, data) = m.Value;
                if (type == 6) { w.Done(0xFD, TokenWriter.Attn, 0, 0); io.Send(4, w.ToArray()); continue; }
                if ((status & 0x18) != 0)
                    try { Reset(w, (status & 0x08) != 0); } catch (SqlError e) { w.Message(true, e.Number, e.Class, e.Message); }
                if (type == 1)
                {
                    var r = new TdsReader(data); r.SkipAllHeaders();
                    bool ok = ExecBatch(r.Chars((data.Length - r.Pos) / 2), new(StringComparer.OrdinalIgnoreCase), w, 0xFD);
                    w.Done(0xFD, ok ? 0 : TokenWriter.Error, 0, 0);
                }
                else if (type == 3) Rpc(data, w);
                else if (type == 14) Tm(data, w);
                else { w.Message(true, 50000, 16, $"Request type {type} is not supported by this server."); w.Done(0xFD, TokenWriter.Error, 0, 0); }
                io.Send(4, w.ToArray());
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"spid {Spid}: {e}"); }
        finally
        {
            if (InTran) try { Server.Q(conn, "ROLLBACK"); } catch { }
            Dispose();
        }
    }

    static byte[] PreLoginAnswer()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator
        var opts = new (int Token, byte[] Data)[] { (0, new byte[] { 12, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        var w = new TokenWriter();
        int offset = opts.Length * 5 + 1;
        foreach (var (t, d) in opts) { w.U8(t); w.U8(offset >> 8); w.U8(offset); w.U8(d.Length >> 8); w.U8(d.Length); offset += d.Length; }
        w.U8(0xFF);
        foreach (var (_, d) in opts) w.Bytes(d);
        return w.ToArray();
    }

    bool Login7(byte[] d)
    {
        uint version = BitConverter.ToUInt32(d, 4);
        int packetSize = BitConverter.ToInt32(d, 8);
        string F(int off) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, off), BitConverter.ToUInt16(d, off + 2) * 2);
        var pw = new byte[BitConverter.ToUInt16(d, 46) * 2];
        for (int i = 0; i < pw.Length; i++) { int b = d[BitConverter.ToUInt16(d, 44) + i] ^ 0xA5; pw[i] = (byte)((b << 4 | b >> 4) & 0xFF); }
        string user = F(40), password = Encoding.Unicode.GetString(pw), database = F(68), attach = F(82);
        Host = F(36); App = F(48);
        var w = new TokenWriter();
        try
        {
            // Integrated security with no user name is refused with error 18452, whereas SQL
            // Server would authenticate such a login through Windows; with a user name given, the
            // password check below applies.
            if ((d[25] & 0x80) != 0 && user == "")
                throw new SqlError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", 14);
            List<object[]> row;
            using (var c = Server.Open(srv.MasterFile)) row = Server.Q(c, "SELECT name, password, dbname FROM syslogins WHERE name = $0", user);
            if (row.Count == 0 || (string)row[0][1] != Server.Hash(password))
                throw new SqlError(18456, $"Login failed for user '{user}'.", 14);
            Start((string)row[0][0], "master");
            if (attach != "")
            {
                if (database == "") database = Path.GetFileNameWithoutExtension(Server.HostPath(attach));
                if (DbFile(database) == null) CreateDatabase(database, attach, null, true);
            }
            if (database == "") database = row[0][2] as string ?? "master";
            try { UseDb(database); }
            catch (SqlError)
            {
                w.Message(true, 4060, 11, $"Cannot open database \"{database}\" requested by the login. The login failed.");
                throw new SqlError(18456, $"Login failed for user '{user}'.", 14);
            }
            loginDb = Db;
        }
        catch (SqlError e)
        {
            w.Message(true, e.Number, e.Class, e.Message);
            w.Done(0xFD, TokenWriter.Error, 0, 0);
            io.Send(4, w.ToArray());
            return false;
        }
        w.EnvChange(1, Db, "master");
        w.Message(false, 5701, 0, $"Changed database context to '{Db}'.", 2);
        w.EnvChangeBin(7, TokenWriter.Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        w.Message(false, 5703, 0, "Changed language setting to us_english.");
        w.LoginAck(version);
        packetSize = Math.Clamp(packetSize, 512, 32767);
        w.EnvChange(4, packetSize.ToString(), io.PacketSize.ToString());
        w.Done(0xFD, 0, 0, 0);
        io.Spid = Spid;
        io.Send(4, w.ToArray());
        io.PacketSize = packetSize;
        return true;
    }

    void Reset(TokenWriter w, bool tran)
    {
        if (tran && InTran) { try { Server.Q(conn, "ROLLBACK"); } catch { } tranCount = 0; }
        w.EnvChangeBin(18, Array.Empty<byte>(), Array.Empty<byte>());
        if (!Db.Equals(loginDb, StringComparison.OrdinalIgnoreCase))
        {
            var old = Db; UseDb(loginDb); w.EnvChange(1, Db, old);
        }
    }

    void Rpc(byte[] data, TokenWriter w)
    {
        var r = new TdsReader(data); r.SkipAllHeaders();
        while (!r.End)
        {
            int nl = r.U16();
            string proc = nl == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Chars(nl);
            r.U16();
            var vals = new List<(string Name, object Value)>();
            bool ok;
            try
            {
                while (!r.End && r.Pos < data.Length && data[r.Pos] != 0x80 && data[r.Pos] != 0xFF && data[r.Pos] != 0xFE)
                {
                    string name = r.BVarChar(); r.U8();
                    vals.Add((name, r.TypedValue()));
                }
                // Only sp_executesql, given by name or by procedure id 10, is run here, and any
                // other procedure ends in error 2812, whereas SQL Server runs other stored
                // procedures called by RPC too.
                if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || vals.Count == 0)
                    throw new SqlError(2812, $"Could not find stored procedure '{proc}'.");
                var p = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var (n, v) in vals.Skip(2)) p[n] = v;
                ok = ExecBatch(Convert.ToString(vals[0].Value), p, w, 0xFF);
            }
            catch (SqlError e) { w.Message(true, e.Number, e.Class, e.Message); ok = false; r.Pos = data.Length; }
            w.ReturnStatus(ok ? 0 : -6);
            if (!r.End) r.U8();
            w.Done(0xFE, (ok ? 0 : TokenWriter.Error) | (r.End ? 0 : TokenWriter.More), 0xE0, 0);
        }
    }

    void Tm(byte[] data, TokenWriter w)
    {
        var r = new TdsReader(data); r.SkipAllHeaders();
        int req = r.U16();
        try
        {
            switch (req)
            {
                case 5: Begin(w); break;
                case 7: case 8:
                    r.BVarChar();
                    bool again = !r.End && (r.U8() & 1) != 0;
                    if (req == 7) Commit(w); else Rollback(w);
                    if (again) Begin(w);
                    break;
                default: throw new SqlError(50000, $"Transaction request {req} is not supported by this server.");
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception e) { Fail(w, e); w.Done(0xFD, TokenWriter.Error, 0, 0); }
    }

    void Begin(TokenWriter w)
    {
        if (tranCount++ > 0) return;
        // SQLite's BEGIN IMMEDIATE takes the write lock on the whole database file, so another
        // session's outermost BEGIN TRAN on the same database waits, up to the 30-second busy
        // timeout set in Server.Open, until this one commits or rolls back; SQL Server would lock
        // only the rows and pages touched.
        Server.Q(conn, "BEGIN IMMEDIATE");
        w.EnvChangeBin(8, BitConverter.GetBytes(++tranId), Array.Empty<byte>());
    }

    void Commit(TokenWriter w)
    {
        if (tranCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--tranCount > 0) return;
        Server.Q(conn, "COMMIT");
        w.EnvChangeBin(9, Array.Empty<byte>(), BitConverter.GetBytes(tranId));
    }

    void Rollback(TokenWriter w)
    {
        if (tranCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        tranCount = 0;
        if (raw.sqlite3_get_autocommit(conn.Handle) == 0) Server.Q(conn, "ROLLBACK");
        w.EnvChangeBin(10, Array.Empty<byte>(), BitConverter.GetBytes(tranId));
    }

    // ---------------------------------------------------------------- statements
    void Fail(TokenWriter w, Exception e)
    {
        var err = e as SqlError ?? (e is SqliteException se ? MapError(se.Message) : new SqlError(50000, e.Message));
        w.Message(true, err.Number, err.Class, err.Message);
    }

    bool ExecBatch(string text, Dictionary<string, object> p, TokenWriter w, int tok)
    {
        try
        {
            foreach (var st in Sql.Split(text)) Exec(st, p, w, tok);
            return true;
        }
        catch (Exception e) when (e is SqlError or SqliteException or FormatException or InvalidCastException or OverflowException or ArgumentException or IOException or UnauthorizedAccessException)
        {
            Fail(w, e);
            return false;
        }
    }

    /// <summary>Runs a script statement by statement; returns the errors (a failing statement does not stop the rest).</summary>
    public IEnumerable<string> RunScript(string text)
    {
        var errors = new List<string>();
        foreach (var st in Sql.Split(text))
        {
            try { Exec(st, new(StringComparer.OrdinalIgnoreCase), new TokenWriter(), 0xFD); }
            catch (Exception e) { errors.Add($"{Sql.Emit(st.Take(8))}...: {e.Message}"); }
        }
        return errors;
    }

    static string Text(Tok t, Dictionary<string, object> p) => t.Kind == K.Var && p.TryGetValue(t.Text, out var v) ? Convert.ToString(v) : t.Text;
    static string After(List<Tok> s, string key) { int i = s.FindIndex(x => x.Is(key)); return i >= 0 && i + 2 < s.Count && s[i + 1].IsSym("=") ? s[i + 2].Text : null; }

    void Exec(List<Tok> s, Dictionary<string, object> p, TokenWriter w, int tok)
    {
        string a = s[0].Up, b = s.Count > 1 ? s[1].Up : "";
        Result res = null;
        switch (a)
        {
            // SET options are accepted and ignored, unlike in SQL Server, which applies them; SET
            // NOCOUNT ON, for example, still leaves row counts in the DONE tokens, and SET
            // IDENTITY_INSERT changes nothing.
            case "SET": break;
            case "USE":
                {
                    var old = Db; UseDb(Text(s[1], p));
                    w.EnvChange(1, Db, old);
                    w.Message(false, 5701, 0, $"Changed database context to '{Db}'.", 2);
                    break;
                }
            case "BEGIN" when b is "TRAN" or "TRANSACTION": Begin(w); break;
            case "BEGIN": case "END": throw new SqlError(50000, "BEGIN...END blocks are not supported by this server.");
            case "COMMIT": Commit(w); break;
            case "ROLLBACK": Rollback(w); break;
            case "KILL":
                {
                    int id = (int)Tds.ToLong(Text(s[1], p));
                    if (id == Spid) throw new SqlError(6104, "Cannot use KILL to kill your own process.");
                    if (!srv.Sessions.TryGetValue(id, out var victim)) throw new SqlError(6106, $"Process ID {id} is not an active process ID.");
                    victim.Kill();
                    break;
                }
            case "BACKUP" when b == "DATABASE":
                {
                    var file = DbFile(Text(s[2], p)) ?? throw new SqlError(911, $"Database '{Text(s[2], p)}' does not exist. Make sure that the name is entered correctly.");
                    int disk = s.FindIndex(x => x.Is("DISK"));
                    var dest = Path.GetFullPath(Server.HostPath(Text(s[disk + 2], p)));
                    Directory.CreateDirectory(Path.GetDirectoryName(dest));
                    // An existing file at the destination is deleted and replaced by a SQLite copy
                    // of the database, whereas SQL Server's BACKUP without INIT appends a new
                    // backup set to the media; the page count reported is the copy's length
                    // divided by 8192.
                    File.Delete(dest);
                    using (var src = Server.Open(file))
                    using (var dst = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = dest, Pooling = false }.ToString()))
                    {
                        dst.Open();
                        src.BackupDatabase(dst);
                    }
                    w.Message(false, 3014, 0, $"BACKUP DATABASE successfully processed {new FileInfo(dest).Length / 8192} pages.");
                    break;
                }
            case "EXEC": case "EXECUTE": ExecProc(s, p); break;
            case "TRUNCATE":
                // SQLite carries this out as a DELETE, so DELETE triggers on the table fire, which
                // SQL Server's TRUNCATE TABLE never does.
                RunSql("DELETE FROM " + Sql.Translate(s.GetRange(2, s.Count - 2), this), p, false);
                break;
            case "CREATE" when b == "DATABASE":
                {
                    string data = null, log = null; bool afterLog = false;
                    // Only the FILENAME of the data file and of the file after LOG ON are read,
                    // and the first of each wins; SIZE, MAXSIZE, FILEGROWTH and the other options
                    // SQL Server honours are ignored.
                    for (int i = 3; i < s.Count; i++)
                    {
                        if (s[i].Is("LOG")) afterLog = true;
                        if (s[i].Is("FILENAME") && i + 2 < s.Count) { if (afterLog) log ??= s[i + 2].Text; else data ??= s[i + 2].Text; }
                    }
                    CreateDatabase(Text(s[2], p), data, log, s.Any(x => x.Kind == K.Word && x.Up.StartsWith("ATTACH")));
                    break;
                }
            case "CREATE" when b == "LOGIN":
                {
                    string name = s[2].Text;
                    if (After(s, "PASSWORD") is not string pw) throw new SqlError(15021, "Only SQL logins with a password are supported by this server.");
                    if (Cat($"SELECT 1 FROM {M}.syslogins WHERE name = $0", name).Count > 0) throw new SqlError(15025, $"The server principal '{name}' already exists.");
                    Cat($"INSERT INTO {M}.syslogins VALUES ($0, $1, $2, $3)", name, Server.Hash(pw), After(s, "DEFAULT_DATABASE") ?? "master", Tds.DateText(DateTime.Now));
                    break;
                }
            case "ALTER" when b == "LOGIN":
                {
                    string name = s[2].Text;
                    if (Cat($"SELECT 1 FROM {M}.syslogins WHERE name = $0", name).Count == 0) throw new SqlError(15151, $"Cannot alter the login '{name}', because it does not exist or you do not have permission.");
                    if (After(s, "PASSWORD") is string pw) Cat($"UPDATE {M}.syslogins SET password = $1 WHERE name = $0", name, Server.Hash(pw));
                    if (After(s, "DEFAULT_DATABASE") is string db) Cat($"UPDATE {M}.syslogins SET dbname = $1 WHERE name = $0", name, db);
                    break;
                }
            case "DROP" when b == "LOGIN":
                // The login is removed even while a session is logged in with it, whereas SQL
                // Server refuses to drop a login that is currently logged in.
                if (Cat($"DELETE FROM {M}.syslogins WHERE name = $0 RETURNING name", s[2].Text).Count == 0)
                    throw new SqlError(15151, $"Cannot drop the login '{s[2].Text}', because it does not exist or you do not have permission.");
                break;
            case "CREATE" when b == "USER":
                {
                    string name = s[2].Text;
                    int li = s.FindIndex(x => x.Is("LOGIN"));
                    string login = li > 0 && li + 1 < s.Count ? s[li + 1].Text : name;
                    if (Cat($"SELECT 1 FROM {M}.sysusers WHERE dbname = $0 AND name = $1", Db, name).Count > 0) throw new SqlError(15023, $"User, group, or role '{name}' already exists in the current database.");
                    if (Cat($"SELECT 1 FROM {M}.syslogins WHERE name = $0", login).Count == 0) throw new SqlError(15007, $"'{login}' is not a valid login or you do not have permission.");
                    Cat($"INSERT INTO {M}.sysusers VALUES ($0, $1, $2)", Db, name, login);
                    break;
                }
            case "DROP" when b == "USER":
                if (Cat($"DELETE FROM {M}.sysusers WHERE dbname = $0 AND name = $1 RETURNING name", Db, s[2].Text).Count == 0)
                    throw new SqlError(15151, $"Cannot drop the user '{s[2].Text}', because it does not exist or you do not have permission.");
                Cat($"DELETE FROM {M}.sysrolemembers WHERE dbname = $0 AND member = $1", Db, s[2].Text);
                break;
            case "DROP" when b == "DATABASE":
                {
                    var name = Text(s[2], p);
                    var row = Cat($"SELECT filename, logfile FROM {M}.sysdatabases WHERE name = $0", name);
                    if (row.Count == 0) throw new SqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
                    if (InUse(name)) throw new SqlError(3702, $"Cannot drop database \"{name}\" because it is currently in use.");
                    RemoveDatabase(name);
                    foreach (var f in row[0].OfType<string>().Select(Server.HostPath))
                        foreach (var x in new[] { f, f + "-wal", f + "-shm" }) File.Delete(x);
                    break;
                }
            case "CREATE" when b == "TABLE":
                {
                    var (sql, table, identity) = Sql.CreateTable(s, this);
                    RunSql(sql, p, false);
                    // A row inserted with NULL in the identity column takes its SQLite rowid as
                    // the value, and an explicit value is kept as given, whereas SQL Server
                    // rejects an explicit identity value unless IDENTITY_INSERT is ON.
                    if (identity != null)
                    {
                        string tq = "\"" + table.Replace("\"", "\"\"") + "\"", cq = "\"" + identity.Replace("\"", "\"\"") + "\"";
                        RunSql($"CREATE TRIGGER \"__identity_{table.Replace("\"", "")}\" AFTER INSERT ON {tq} WHEN NEW.{cq} IS NULL BEGIN UPDATE {tq} SET {cq} = NEW.rowid WHERE rowid = NEW.rowid; END", p, false);
                    }
                    break;
                }
            case "ALTER" when b == "TABLE" && s.Any(x => x.Is("ADD")) && s.Any(x => x.Is("CONSTRAINT")):
                AlterAddConstraint(s);
                break;
            default:
                {
                    var sql = Sql.Translate(s, this);
                    if (sql.Contains("sysprocesses", StringComparison.OrdinalIgnoreCase)) RefreshProcesses();
                    res = RunSql(sql, p, a is "INSERT" or "UPDATE" or "DELETE");
                    res.CurCmd = a switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
                    break;
                }
        }
        if (res?.Cols != null)
        {
            var rw = new TokenWriter(); // whole or not at all: a value that fails to convert leaves no half row
            rw.ColMetadata(res.Cols);
            foreach (var row in res.Rows) rw.Row(res.Cols, row);
            w.Bytes(rw.ToArray());
            w.Done(tok, TokenWriter.More | TokenWriter.Count, 0xC1, res.Rows.Count);
        }
        else if (res != null && res.Affected >= 0) w.Done(tok, TokenWriter.More | TokenWriter.Count, res.CurCmd, res.Affected);
        else w.Done(tok, TokenWriter.More, 0, 0);
    }

    void ExecProc(List<Tok> s, Dictionary<string, object> p)
    {
        string proc = s[1].Text;
        var args = new List<string>();
        for (int i = 2; i < s.Count; i++)
        {
            if (s[i].IsSym(",")) continue;
            if (s[i].Kind == K.Var && i + 1 < s.Count && s[i + 1].IsSym("=")) i += 2;
            args.Add(Text(s[i], p));
        }
        string Arg(int i) => i < args.Count ? args[i] : throw new SqlError(201, $"Procedure or function '{proc}' expects a parameter which was not supplied.");
        switch (proc.ToLowerInvariant())
        {
            case "sp_detach_db":
                {
                    var name = Arg(0);
                    var file = DbFile(name) ?? throw new SqlError(15010, $"The database '{name}' does not exist. Supply a valid database name.");
                    if (InUse(name)) throw new SqlError(3703, $"Cannot detach the database '{name}' because it is currently in use.");
                    using (var c = Server.Open(file)) // leaves one self-contained file
                        try { Server.Q(c, "PRAGMA journal_mode=DELETE"); } catch (SqliteException) { Server.Q(c, "PRAGMA wal_checkpoint(TRUNCATE)"); }
                    RemoveDatabase(name);
                    break;
                }
            case "sp_addrolemember":
                {
                    string role = Arg(0), member = Arg(1);
                    // Only the fixed database roles are known here, whereas SQL Server also
                    // accepts roles made with CREATE ROLE.
                    if (!Regex.IsMatch(role, "^db_(owner|datareader|datawriter|ddladmin|securityadmin|accessadmin|backupoperator|denydatareader|denydatawriter)$", RegexOptions.IgnoreCase))
                        throw new SqlError(15014, $"The role '{role}' does not exist in the current database.");
                    if (Cat($"SELECT 1 FROM {M}.sysusers WHERE dbname = $0 AND name = $1", Db, member).Count == 0)
                        throw new SqlError(15410, $"User or role '{member}' does not exist in this database.");
                    Cat($"INSERT OR IGNORE INTO {M}.sysrolemembers VALUES ($0, $1, $2)", Db, role.ToLowerInvariant(), member);
                    break;
                }
            default: throw new SqlError(2812, $"Could not find stored procedure '{proc}'.");
        }
    }

    /// <summary>ALTER TABLE t ADD CONSTRAINT c DEFAULT (v) FOR col, written into the table's stored CREATE text.</summary>
    void AlterAddConstraint(List<Tok> s)
    {
        int add = s.FindIndex(x => x.Is("ADD"));
        string table = s.Take(add).Last(x => x.IsName).Text;
        int def = s.FindIndex(x => x.Is("DEFAULT"));
        if (def > 0)
        {
            int fo = s.FindLastIndex(x => x.Is("FOR"));
            var expr = "(" + Sql.Translate(s.GetRange(def + 1, fo - def - 1), this) + ")";
            // A default that does not parse would leave a schema that SQLite can no longer read.
            try { Cat("SELECT " + expr); }
            catch (Microsoft.Data.Sqlite.SqliteException) { throw new SqlError(102, $"Incorrect syntax near the default of '{s[fo + 1].Text}'."); }
            var create = Cat("SELECT sql FROM main.sqlite_master WHERE type = 'table' AND name = $0", table);
            if (create.Count == 0) throw new SqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
            var sql = Sql.AddDefault((string)create[0][0], s[fo + 1].Text, expr);
            int version = (int)(long)Cat("PRAGMA schema_version")[0][0];
            Cat("PRAGMA writable_schema = ON");
            Cat("UPDATE main.sqlite_master SET sql = $0 WHERE type = 'table' AND name = $1", sql, table);
            Cat($"PRAGMA schema_version = {version + 1}");
            Cat("PRAGMA writable_schema = OFF");
        }
        // Other constraints added later (the project adds none) are not enforced by this server.
    }

    // ---------------------------------------------------------------- catalogue
    List<object[]> Cat(string sql, params object[] a) => Server.Q(conn, sql, a);

    string DbFile(string name)
    {
        var r = Cat($"SELECT filename FROM {M}.sysdatabases WHERE name = $0", name);
        return r.Count == 0 ? null : Server.HostPath((string)r[0][0]);
    }

    bool InUse(string name) => srv.Sessions.Values.Any(x => x.Db.Equals(name, StringComparison.OrdinalIgnoreCase)) || Db.Equals(name, StringComparison.OrdinalIgnoreCase);

    void RemoveDatabase(string name)
    {
        foreach (var t in new[] { "sysdatabases WHERE name", "sysusers WHERE dbname", "sysrolemembers WHERE dbname" })
            Cat($"DELETE FROM {M}.{t} = $0", name);
    }

    void CreateDatabase(string name, string data, string log, bool attach)
    {
        if (DbFile(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        string file = Path.GetFullPath(data != null ? Server.HostPath(data) : Path.Combine(srv.Dir, name + ".mdf"));
        string logFile = Path.GetFullPath(log != null ? Server.HostPath(log) : Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file) + "_log.ldf"));
        if (attach)
        {
            if (!File.Exists(file)) throw new SqlError(5120, $"Unable to open the physical file \"{data}\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
            using var c = Server.Open(file);
            Server.Q(c, "SELECT count(*) FROM sqlite_master");
        }
        else
        {
            if (File.Exists(file)) throw new SqlError(5170, $"Cannot create file '{data ?? file}' because it already exists. Change the file path or the file name, and retry the operation.");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            using (Server.Open(file)) { }
        }
        if (!File.Exists(logFile)) File.WriteAllBytes(logFile, Array.Empty<byte>());
        Cat($"INSERT INTO {M}.sysdatabases VALUES ($0, (SELECT max(ifnull(max(dbid), 0), 4) + 1 FROM {M}.sysdatabases), $1, $2, $3)",
            name, Server.SqlPath(file), Server.SqlPath(logFile), Tds.DateText(DateTime.Now));
    }

    /// <summary>Makes <paramref name="name"/> the current database: its SQLite file, master attached, sysobjects and sysprocesses.</summary>
    void UseDb(string name)
    {
        List<object[]> row;
        if (conn == null) using (var m = Server.Open(srv.MasterFile)) row = Lookup(m, "main");
        else row = Lookup(conn, M);
        List<object[]> Lookup(SqliteConnection c, string schema)
        {
            var r = Server.Q(c, $"SELECT name, dbid, filename FROM {schema}.sysdatabases WHERE name = $0", name);
            if (r.Count == 0) throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
            if (!Login.Equals("sa", StringComparison.OrdinalIgnoreCase) && (long)r[0][1] != 1
                && Server.Q(c, $"SELECT 1 FROM {schema}.sysusers WHERE dbname = $0 AND loginname = $1", name, Login).Count == 0)
                throw new SqlError(916, $"The server principal \"{Login}\" is not able to access the database \"{name}\" under the current security context.", 14);
            return r;
        }
        var file = Server.HostPath((string)row[0][2]);
        if (!File.Exists(file)) throw new SqlError(5120, $"Unable to open the physical file \"{row[0][2]}\".");
        var c = Server.Open(file);
        bool isMaster = (long)row[0][1] == 1;
        if (!isMaster) Server.Q(c, "ATTACH DATABASE $0 AS master", srv.MasterFile);
        Server.Q(c, @"CREATE TEMP VIEW sysobjects AS SELECT rowid AS id, name, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' WHEN 'trigger' THEN 'TR' ELSE 'K' END AS xtype,
  CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' WHEN 'trigger' THEN 'TR' ELSE 'K' END AS type, 1 AS uid, 0 AS parent_obj
  FROM main.sqlite_master WHERE name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name NOT LIKE '\_\_identity\_%' ESCAPE '\';
CREATE TEMP TABLE sysprocesses (spid smallint, dbid smallint, loginame nvarchar(128), hostname nvarchar(128), program_name nvarchar(128), login_time datetime, status nvarchar(30));");
        // A transaction open at USE goes on in the new database: what was done before is committed.
        if (InTran) Server.Q(conn, "COMMIT");
        conn?.Dispose();
        conn = c;
        if (InTran) Server.Q(conn, "BEGIN IMMEDIATE");
        Db = (string)row[0][0];
        DbId = (int)(long)row[0][1];
    }

    void RefreshProcesses()
    {
        Cat("DELETE FROM temp.sysprocesses");
        // Every session, this one included even when it is not registered, is listed as runnable,
        // whereas SQL Server reports a session waiting for its next request as sleeping.
        foreach (var x in srv.Sessions.Values.Append(this).Distinct())
            Cat("INSERT INTO temp.sysprocesses VALUES ($0, $1, $2, $3, $4, $5, 'runnable')", x.Spid, x.DbId, x.Login, x.Host, x.App, Tds.DateText(x.LoginTime));
    }

    // ---------------------------------------------------------------- SQLite execution
    sealed class Result
    {
        public List<(string Name, SqlType Type)> Cols;
        public List<object[]> Rows = new();
        public long Affected = -1;
        public int CurCmd;
    }

    SqlError MapError(string msg)
    {
        Match m;
        if ((m = Regex.Match(msg, @"no such table: (?:\w+\.)?(\S+)")).Success) return new(208, $"Invalid object name '{m.Groups[1].Value}'.");
        if ((m = Regex.Match(msg, @"no such column: (\S+)")).Success) return new(207, $"Invalid column name '{m.Groups[1].Value}'.");
        if ((m = Regex.Match(msg, @"UNIQUE constraint failed: (\w+)\.")).Success) return new(2627, $"Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key in object 'dbo.{m.Groups[1].Value}'.", 14);
        if ((m = Regex.Match(msg, @"NOT NULL constraint failed: (\w+)\.(\w+)")).Success) return new(515, $"Cannot insert the value NULL into column '{m.Groups[2].Value}', table '{Db}.dbo.{m.Groups[1].Value}'; column does not allow nulls. INSERT fails.");
        if ((m = Regex.Match(msg, @"(?:table|index) ""?([^""\s]+)""? already exists")).Success) return new(2714, $"There is already an object named '{m.Groups[1].Value}' in the database.");
        if ((m = Regex.Match(msg, @"near ""(.+?)"": syntax error")).Success) return new(102, $"Incorrect syntax near '{m.Groups[1].Value}'.", 15);
        return new(50000, msg);
    }

    Result RunSql(string sql, Dictionary<string, object> p, bool dml)
    {
        var db = conn.Handle;
        int rc = raw.sqlite3_prepare_v2(db, sql, out sqlite3_stmt st);
        if (rc != raw.SQLITE_OK) throw MapError(raw.sqlite3_errmsg(db).utf8_to_string());
        try
        {
            if (st == null || st.IsInvalid) return new Result();
            for (int i = 1; i <= raw.sqlite3_bind_parameter_count(st); i++)
            {
                string name = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
                if (name == null || !p.TryGetValue(name, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{name}\".", 15);
                _ = v switch
                {
                    null or DBNull => raw.sqlite3_bind_null(st, i),
                    long l => raw.sqlite3_bind_int64(st, i, l),
                    double d => raw.sqlite3_bind_double(st, i, d),
                    byte[] bytes => raw.sqlite3_bind_blob(st, i, bytes),
                    _ => raw.sqlite3_bind_text(st, i, Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))
                };
            }
            int n = raw.sqlite3_column_count(st);
            var res = new Result();
            while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
            {
                var row = new object[n];
                for (int i = 0; i < n; i++)
                    row[i] = raw.sqlite3_column_type(st, i) switch
                    {
                        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
                        raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
                        raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
                        raw.SQLITE_NULL => DBNull.Value,
                        _ => raw.sqlite3_column_text(st, i).utf8_to_string()
                    };
                res.Rows.Add(row);
            }
            if (rc != raw.SQLITE_DONE) throw MapError(raw.sqlite3_errmsg(db).utf8_to_string());
            if (n == 0) { if (dml) res.Affected = raw.sqlite3_changes(db); return res; }
            res.Cols = new();
            for (int i = 0; i < n; i++)
            {
                string name = raw.sqlite3_column_name(st, i).utf8_to_string() ?? "";
                var hint = Regex.Match(name, @"^CAST\s*\(.*\s+AS\s+(\w+(\s*\(\s*\d+(\s*,\s*\d+)?\s*\))?)\s*\)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                var type = SqlType.FromDecl(raw.sqlite3_column_decltype(st, i).utf8_to_string())
                           ?? (hint.Success ? SqlType.FromDecl(hint.Groups[1].Value) : null)
                           ?? SqlType.Infer(res.Rows.Select(r => r[i]));
                if (!Regex.IsMatch(name, @"^[\p{L}_#@][\w$#@ ]*$")) name = "";
                res.Cols.Add((name, type));
            }
            return res;
        }
        finally { raw.sqlite3_finalize(st); }
    }
}
