// Stand-in for SQL Server (not the real product). A TDS server on 127.0.0.1 that System.Data.SqlClient
// (Mono's) talks to: PRELOGIN (no encryption), LOGIN7 (any SQL login), SQL batches, RPC (sp_executesql and
// stored procedures with OUTPUT parameters). It runs the statements on PostgreSQL through Npgsql, one
// PostgreSQL database per SQL Server database name, made anew on its first use by this process with compat.sql,
// then <db folder>/*.sql (in name order; batches split at GO lines), then <seed folder>/<database name>.sql.
// Usage: SqlServer <port> <Npgsql connection string of the PostgreSQL server> [<db folder> [<seed folder>]]
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

static class Program
{
    public static string PgConnection, DbFolder, SeedFolder;
    static readonly HashSet<string> Created = new();
    static readonly object CreateLock = new();

    static void Main(string[] args)
    {
        int port = int.Parse(args[0]);
        PgConnection = args.Length > 1 ? args[1] : "Host=127.0.0.1;Port=15432;Username=postgres";
        DbFolder = args.Length > 2 ? args[2] : null;
        SeedFolder = args.Length > 3 ? args[3] : null;
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => { using (client) new Session(client.GetStream()).Run(); }) { IsBackground = true }.Start();
        }
    }

    /// <summary>The PostgreSQL database for a SQL Server database name, made anew on its first use by this process.</summary>
    public static string Database(string name)
    {
        var pg = Regex.Replace(name.ToLowerInvariant(), @"[^a-z0-9_]", "_");
        if (pg == "" || pg == "master") pg = "master_db";
        lock (CreateLock)
        {
            if (Created.Contains(pg)) return pg;
            using (var c = new NpgsqlConnection(PgConnection + ";Database=postgres;Pooling=false"))
            {
                c.Open();
                // Each database is dropped and built anew the first time this process uses its
                // name, so data from an earlier run is lost, whereas SQL Server keeps a database
                // across restarts.
                new NpgsqlCommand($"DROP DATABASE IF EXISTS \"{pg}\" WITH (FORCE)", c).ExecuteNonQuery();
                new NpgsqlCommand($"CREATE DATABASE \"{pg}\" TEMPLATE template0 ENCODING 'UTF8'", c).ExecuteNonQuery();
            }
            Names.Loading = true;
            using (var c = new NpgsqlConnection(Conn(pg) + ";Pooling=false;Application Name=setup"))
            {
                c.Open();
                new NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "compat.sql")), c).ExecuteNonQuery();
                var exec = new Executor(c);
                var files = DbFolder != null && Directory.Exists(DbFolder) ? Directory.GetFiles(DbFolder, "*.sql").OrderBy(f => f, StringComparer.Ordinal).ToList() : new();
                if (SeedFolder != null && Directory.Exists(SeedFolder))
                    files.AddRange(Directory.GetFiles(SeedFolder, "*.sql").Where(f => Path.GetFileNameWithoutExtension(f).ToLowerInvariant() == pg));
                foreach (var f in files)
                    foreach (var batch in Regex.Split(File.ReadAllText(f), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                        foreach (var st in Rewrite.Batch(batch))
                            if (!exec.Run(new() { st }, null, new TokenWriter(), false))
                                Console.Error.WriteLine($"{f}: {exec.LastError}");
            }
            Names.Loading = false;
            Created.Add(pg);
            return pg;
        }
    }

    public static string Conn(string db) => PgConnection + ";Database=" + db;
}

/// <summary>One client connection.</summary>
class Session
{
    readonly NetworkStream _s;
    int _packetSize = 4096;
    NpgsqlConnection _pg;
    Executor _exec;
    string _db;

    public Session(NetworkStream s) { _s = s; }

    public void Run()
    {
        try
        {
            while (Tds.ReadMessage(_s) is var (type, data))
            {
                var w = new TokenWriter();
                switch (type)
                {
                    case Tds.PreLogin: Tds.WriteMessage(_s, Tds.Reply, Tds.PreLoginReply(), _packetSize); continue;
                    case Tds.Login7: Login(data, w); break;
                    case Tds.SqlBatch:
                        var sql = Encoding.Unicode.GetString(data, BitConverter.ToInt32(data, 0), data.Length - BitConverter.ToInt32(data, 0));
                        if (!_exec.Run(Rewrite.Batch(sql), null, w, false)) Log(sql);
                        break;
                    case Tds.Rpc: Rpc(data, w); break;
                    case Tds.Attention: w.Done(0xFD, 0x20, 0); break;
                    // Any other message type gets an error here, including transaction manager
                    // requests, which SQL Server answers.
                    default: w.Error(40000, $"TDS message type {type} is not supported by the stand-in"); w.Done(0xFD, 2, 0); break;
                }
                Tds.WriteMessage(_s, Tds.Reply, w.ToArray(), _packetSize);
            }
        }
        catch (Exception e) when (e is IOException || e is SocketException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { _pg?.Dispose(); }
    }

    void Log(string sql) => Console.Error.WriteLine($"[{_db}] {_exec.LastError}\n--- batch:\n{sql}\n---");

    void Login(byte[] d, TokenWriter w)
    {
        string Str(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
        _packetSize = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        // Only the database name is read from LOGIN7, and user name and password are never
        // checked, so any login succeeds, whereas SQL Server rejects an unknown login or a wrong
        // password.
        var name = Str(68);
        if (name == "") name = "master";
        try
        {
            _db = Program.Database(name);
            _pg = new NpgsqlConnection(Program.Conn(_db));
            _pg.Open();
            _exec = new Executor(_pg);
        }
        catch (Exception e)
        {
            w.Error(4060, $"Cannot open database \"{name}\" requested by the login. {e.Message}", 11);
            w.Done(0xFD, 2, 0);
            return;
        }
        w.EnvChange(1, name, "master");
        w.EnvChange(7, Tds.Collation, Array.Empty<byte>());
        w.EnvChange(4, _packetSize.ToString(), "4096");
        w.LoginAck();
        w.Done(0xFD, 0, 0);
    }

    void Rpc(byte[] d, TokenWriter w)
    {
        var r = new ParamReader(d, BitConverter.ToInt32(d, 0));
        int nameLen = r.U16();
        string proc = nameLen == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Chars(nameLen);
        r.U16();
        var ps = new List<(string name, bool output, object value)>();
        try { while (r.More && d[r.Pos] != 0x80 && d[r.Pos] != 0xFF) ps.Add(r.Param()); }
        catch (Exception e) { w.Error(8000, e.Message); w.Done(0xFE, 2, 0); return; }

        bool ok;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var pars = ps.Skip(2).Select(p => (p.name, p.value)).ToList();
            ok = _exec.Run(Rewrite.Batch((string)ps[0].value), pars, w, true);
            if (!ok) Log((string)ps[0].value);
        }
        else ok = _exec.Procedure(proc, ps, w);
        // The return status is always 0, whatever the procedure returns, whereas SQL Server sends
        // the procedure's RETURN value.
        if (ok) w.ReturnStatus(0);
        w.Done(0xFE, ok ? 0 : 2, 0);
    }
}

/// <summary>Runs rewritten statements on one PostgreSQL connection and writes their results as TDS tokens.</summary>
class Executor
{
    readonly NpgsqlConnection _c;
    public string LastError;
    public Executor(NpgsqlConnection c) { _c = c; }

    NpgsqlCommand Command(string sql, List<(string name, object value)> pars)
    {
        var cmd = new NpgsqlCommand(sql, _c) { CommandTimeout = 600 };
        if (pars != null)
            foreach (var (name, value) in pars)
            {
                var n = name.TrimStart('@');
                if (!Regex.IsMatch(sql, "@" + Regex.Escape(n) + @"\b", RegexOptions.IgnoreCase)) continue;
                var p = new NpgsqlParameter(n, value ?? DBNull.Value);
                if (value is string || value == null) p.NpgsqlDbType = NpgsqlDbType.Unknown;
                cmd.Parameters.Add(p);
            }
        return cmd;
    }

    /// <summary>Runs a batch; false after an error (written as an ERROR token).</summary>
    public bool Run(List<Stmt> stmts, List<(string, object)> pars, TokenWriter w, bool inProc)
    {
        new NpgsqlCommand("SELECT nextval('tsql_batch_start')", _c).ExecuteNonQuery();
        bool ok = Exec(stmts, pars, w, inProc ? 0xFF : 0xFD);
        if (!inProc) w.Done(0xFD, ok ? 0 : 2, 0);
        return ok;
    }

    bool Exec(List<Stmt> stmts, List<(string, object)> pars, TokenWriter w, int done)
    {
        foreach (var st in stmts)
        {
            try
            {
                if (st is IfStmt f)
                {
                    var v = Convert.ToInt32(Command(f.Condition, pars).ExecuteScalar());
                    if (!Exec(v == 1 ? f.Then : f.Else, pars, w, done)) return false;
                    continue;
                }
                using var rd = Command(((SqlStmt)st).Sql, pars).ExecuteReader();
                if (rd.FieldCount > 0) { int n = WriteResult(rd, w); w.Done(done, 0x11, n); }
                else if (rd.RecordsAffected >= 0) w.Done(done, 0x11, rd.RecordsAffected, 0xC5);
            }
            catch (Exception e) when (e is PostgresException || e is NpgsqlException || e is InvalidCastException || e is FormatException)
            {
                LastError = e.Message + (st is SqlStmt s ? "\n--- as PostgreSQL:\n" + s.Sql : "");
                // Only four SQLSTATE codes map to SQL Server error numbers, and every other
                // failure is reported as 50000, whereas SQL Server gives each error its own
                // number.
                int number = e is PostgresException pe ? pe.SqlState switch { "42P01" => 208, "42703" => 207, "23505" => 2627, "42601" => 102, _ => 50000 } : 50000;
                w.Error(number, e is PostgresException pe2 ? pe2.MessageText : e.Message);
                // The rest of the batch is skipped after any error, whereas SQL Server goes on
                // after a statement-level error such as a duplicate key unless XACT_ABORT is on.
                return false;
            }
        }
        return true;
    }

    static int WriteResult(NpgsqlDataReader rd, TokenWriter w)
    {
        var rows = new List<object[]>();
        while (rd.Read())
        {
            var row = new object[rd.FieldCount];
            for (int i = 0; i < row.Length; i++) row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i);
            rows.Add(row);
        }
        var schema = rd.GetColumnSchema();
        var cols = Enumerable.Range(0, rd.FieldCount).Select(i =>
            Column.From(Names.Spelling(rd.GetName(i)), rd.GetFieldType(i), rows.Select(r => r[i]), schema[i].NumericScale)).ToList();
        w.Byte(0x81); w.U16(cols.Count);
        foreach (var c in cols) { w.I32(0); w.U16(1); c.WriteTypeInfo(w); w.BVarChar(c.Name); }
        foreach (var row in rows)
        {
            w.Byte(0xD1);
            for (int i = 0; i < cols.Count; i++) cols[i].WriteValue(w, row[i]);
        }
        return rows.Count;
    }

    /// <summary>A stored procedure is a PostgreSQL function of that name: input parameters by name,
    /// OUTPUT parameters are its OUT columns (returned as RETURNVALUE tokens).</summary>
    public bool Procedure(string proc, List<(string name, bool output, object value)> ps, TokenWriter w)
    {
        var name = Regex.Replace(proc, @"^.*\.", "").Trim('[', ']');
        var ins = ps.Where(p => !p.output).ToList();
        var sql = $"SELECT * FROM {name}({string.Join(", ", ins.Select(p => p.name.TrimStart('@') + " => @" + p.name.TrimStart('@')))})";
        try
        {
            using var rd = Command(sql, ins.Select(p => (p.name, p.value)).ToList()).ExecuteReader();
            var vals = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (rd.Read()) for (int i = 0; i < rd.FieldCount; i++) vals[rd.GetName(i)] = rd.IsDBNull(i) ? null : rd.GetValue(i);
            for (int i = 0; i < ps.Count; i++)
            {
                if (!ps[i].output) continue;
                vals.TryGetValue(ps[i].name.TrimStart('@'), out var v);
                // An OUTPUT parameter's type comes from the value PostgreSQL returns (text when
                // that value is null), not from the parameter's declared type as in SQL Server.
                var col = Column.From(ps[i].name, v?.GetType() ?? typeof(string), new[] { v }, null);
                if (col.Kind == Kind.NVarChar) col.Kind = Kind.NVarCharMax;
                w.Byte(0xAC); w.U16(i); w.BVarChar(ps[i].name); w.Byte(1); w.I32(0); w.U16(1);
                col.WriteTypeInfo(w); col.WriteValue(w, v);
            }
            return true;
        }
        catch (Exception e) when (e is PostgresException || e is NpgsqlException)
        {
            LastError = e.Message;
            Console.Error.WriteLine($"procedure {proc}: {e.Message}");
            w.Error(e is PostgresException pe && pe.SqlState == "42883" ? 2812 : 50000, e.Message);
            return false;
        }
    }
}

/// <summary>PostgreSQL folds unquoted names to lower case; result columns get back the spelling last seen in the SQL
/// of this connection (each runs on its own thread, so other connections don't change it), else in the db files.</summary>
static class Names
{
    static readonly System.Collections.Concurrent.ConcurrentDictionary<string, string> Loaded = new();
    [ThreadStatic] static Dictionary<string, string> _session;
    [ThreadStatic] public static bool Loading;
    public static void Learn(string sql)
    {
        IDictionary<string, string> seen = Loading ? Loaded : _session ??= new();
        foreach (Match m in Regex.Matches(sql, @"\b[A-Za-z_][\w]*\b")) if (m.Value.Any(char.IsUpper)) seen[m.Value.ToLowerInvariant()] = m.Value;
    }
    public static string Spelling(string name)
    {
        if (_session != null && _session.TryGetValue(name, out var s)) return s;
        return Loaded.TryGetValue(name, out s) ? s : name;
    }
}
