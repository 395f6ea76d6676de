// Stand-in for Microsoft SQL Server: the listener and the PostgreSQL side (one PostgreSQL database
// per SQL Server database, each made from a template that holds SQL Server's built-in functions,
// system views and the tables where procedure texts and column-name casing are kept).
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using Npgsql;

namespace SqlServerStandIn;

static class Server
{
    public static string PgBase; // connection string without database
    const string Template = "sqlstandin_template", TemplateVersion = "9";
    static readonly object DbLock = new();
    public static readonly ConcurrentDictionary<string, ConcurrentDictionary<string, string>> ColCase = new();

    static void Main(string[] args)
    {
        string Arg(string name, string env, string def)
        {
            int i = Array.IndexOf(args, "--" + name);
            return i >= 0 && i + 1 < args.Length ? args[i + 1] : Environment.GetEnvironmentVariable(env) ?? def;
        }
        int port = int.Parse(Arg("port", "SQLSTANDIN_PORT", "14330"));
        PgBase = Arg("pg", "SQLSTANDIN_PG", "Host=127.0.0.1;Port=5432;Username=sqlstandin;Password=sqlstandin");
        PgBase += ";Pooling=true;Maximum Pool Size=380;Include Error Detail=true;Timeout=30;Command Timeout=300";
        EnsureTemplate();
        EnsureDatabase("master");
        var l = new TcpListener(IPAddress.Loopback, port); l.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
        while (true)
        {
            var c = l.AcceptTcpClient(); c.NoDelay = true;
            new Thread(() => { try { new Session(c).Run(); } catch (Exception e) { Log("session: " + e.Message); } finally { c.Close(); } }) { IsBackground = true }.Start();
        }
    }

    public static void Log(string s) { if (Environment.GetEnvironmentVariable("SQLSTANDIN_LOG") != null) Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + s); }

    static readonly ConcurrentDictionary<string, bool> Patched = new();

    /// <summary>Brings a database made from an older template up to date, once per server start.</summary>
    public static void Patch(NpgsqlConnection c)
    {
        if (!Patched.TryAdd(c.Database, true)) return;
        try { Exec(c, PgInit.Patches); } catch (PostgresException e) { Console.Error.WriteLine("patch of " + c.Database + ": " + e.Message); }
    }

    public static string PgName(string db) => db.Trim().ToLowerInvariant();
    // a database made again gets new type OIDs (citext): a new generation is a new Npgsql data source with fresh type info
    static readonly ConcurrentDictionary<string, int> Gen = new();
    public static string ConnStr(string db) => PgBase + ";Database=" + PgName(db) + ";Application Name=sqlstandin" + Gen.GetValueOrDefault(PgName(db));

    static NpgsqlConnection Admin() { var c = new NpgsqlConnection(PgBase + ";Database=postgres;Pooling=false"); c.Open(); return c; }

    static void Exec(NpgsqlConnection c, string sql, params object[] ps)
    {
        using var cmd = new NpgsqlCommand(sql, c);
        foreach (var p in ps) cmd.Parameters.Add(new NpgsqlParameter { Value = p });
        cmd.ExecuteNonQuery();
    }

    public static bool DatabaseExists(string db)
    {
        using var a = Admin(); using var cmd = new NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", a);
        cmd.Parameters.Add(new NpgsqlParameter { Value = PgName(db) });
        return cmd.ExecuteScalar() != null;
    }

    /// <summary>A SQL Server login is a PostgreSQL role with its password: PostgreSQL checks the pair.</summary>
    public static bool LoginOk(string login, string password)
    {
        if (login == "" || password == "") return false; // Npgsql would take the OS user or a password file instead
        var b = new NpgsqlConnectionStringBuilder(PgBase) { Username = login.ToLowerInvariant(), Password = password, Database = "postgres", Pooling = false };
        try { using var c = new NpgsqlConnection(b.ConnectionString); c.Open(); return true; }
        catch (PostgresException e) when (e.SqlState.StartsWith("28")) { return false; } // invalid password, or the role may not log in
    }

    public static void EnsureDatabase(string db)
    {
        lock (DbLock)
        {
            if (DatabaseExists(db)) return;
            using var a = Admin(); Exec(a, $"CREATE DATABASE \"{PgName(db).Replace("\"", "\"\"")}\" TEMPLATE {Template}");
            Gen.AddOrUpdate(PgName(db), 1, (_, g) => g + 1);
        }
    }

    public static void DropDatabase(string db)
    {
        lock (DbLock)
        {
            NpgsqlConnection.ClearAllPools(); ColCase.TryRemove(PgName(db), out _); Patched.TryRemove(PgName(db), out _); Interp.ClearProcs();
            Gen.AddOrUpdate(PgName(db), 1, (_, g) => g + 1);
            using var a = Admin(); Exec(a, $"DROP DATABASE IF EXISTS \"{PgName(db).Replace("\"", "\"\"")}\" WITH (FORCE)");
        }
    }

    static void EnsureTemplate()
    {
        using var a = Admin();
        using (var cmd = new NpgsqlCommand("SELECT coalesce(shobj_description(oid, 'pg_database'), '') FROM pg_database WHERE datname = $1", a))
        {
            cmd.Parameters.Add(new NpgsqlParameter { Value = Template });
            var v = cmd.ExecuteScalar();
            if (v != null && (v as string) == TemplateVersion) return;
            if (v != null) { Exec(a, $"ALTER DATABASE {Template} IS_TEMPLATE false"); Exec(a, $"DROP DATABASE {Template} WITH (FORCE)"); }
        }
        Exec(a, $"CREATE DATABASE {Template}");
        using (var t = new NpgsqlConnection(ConnStr(Template) + ";Pooling=false"))
        {
            t.Open(); Exec(t, PgInit.Sql); try { Exec(t, PgInit.Patches); } catch (PostgresException e) { Log("patch: " + e.Message); }
        }
        Exec(a, $"COMMENT ON DATABASE {Template} IS '{TemplateVersion}'");
        Exec(a, $"ALTER DATABASE {Template} IS_TEMPLATE true");
    }

    /// <summary>Column names as SQL Server scripts wrote them, by lower-case name, per database.</summary>
    public static ConcurrentDictionary<string, string> Columns(NpgsqlConnection c)
    {
        return ColCase.GetOrAdd(c.Database, _ =>
        {
            var d = new ConcurrentDictionary<string, string>();
            using var cmd = new NpgsqlCommand("SELECT name::text, orig FROM _cols", c);
            using var r = cmd.ExecuteReader();
            while (r.Read()) d[r.GetString(0)] = r.GetString(1);
            return d;
        });
    }

    public static void RememberColumns(NpgsqlConnection c, IEnumerable<string> names)
    {
        var d = Columns(c);
        foreach (var n in names.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            var k = n.ToLowerInvariant(); if (k == n || d.ContainsKey(k)) continue;
            d[k] = n;
            using var cmd = new NpgsqlCommand("INSERT INTO _cols (name, orig) VALUES ($1, $2) ON CONFLICT (name) DO NOTHING", c);
            cmd.Parameters.Add(new NpgsqlParameter { Value = k }); cmd.Parameters.Add(new NpgsqlParameter { Value = n });
            cmd.ExecuteNonQuery();
        }
    }
}
