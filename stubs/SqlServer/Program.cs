// Stands in for SQL Server: the program — options, PostgreSQL set-up, schema loading, listener.
// Usage: SqlServer --port 1433 --pg "<Npgsql connection string>" [--load <dir of <db>.sql files>] [--db alrotix]
using System.Net;
using System.Net.Sockets;
using Npgsql;
using SqlServerStandIn;

// Parses the options, where unknown flags are skipped and a flag given as the last argument is
// ignored. It then prepares PostgreSQL, loads each <name>.sql into a new schema of that name only
// when the schema is absent, and ensures three schemas exist. Finally it accepts loopback TCP
// clients, each served by a TdsConnection on its own background thread.
string pgConn = "Host=127.0.0.1;Port=5433;Username=postgres;Database=alrotix", load = null, defaultDb = "alrotix";
int port = 1433;
for (int i = 0; i < args.Length - 1; i++)
{
    switch (args[i])
    {
        case "--port": port = int.Parse(args[++i]); break;
        case "--pg": pgConn = args[++i]; break;
        case "--load": load = args[++i]; break;
        case "--db": defaultDb = args[++i]; break;
    }
}
var server = new Server { PgConn = pgConn, DefaultDb = defaultDb };
void Log(string s) => Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + s);

using (var pg = new NpgsqlConnection(pgConn))
{
    pg.Open();
    Catalog.Init(pg);
    // <name>.sql is loaded into database (schema) <name> when that schema does not exist yet
    var files = load != null && Directory.Exists(load) ? Directory.GetFiles(load, "*.sql").OrderBy(f => f).ToList() : new List<string>();
    foreach (var file in files)
    {
        var name = Path.GetFileNameWithoutExtension(file).ToLowerInvariant();
        using (var c = new NpgsqlCommand("SELECT 1 FROM pg_namespace WHERE nspname = $1", pg))
        {
            c.Parameters.Add(new NpgsqlParameter { Value = name });
            if (c.ExecuteScalar() != null) continue;
        }
        Log($"loading {file} into database {name}");
        using (var c = new NpgsqlCommand($"CREATE SCHEMA {Rewrite.Ident(name)}", pg)) c.ExecuteNonQuery();
        foreach (var t in new[] { "names", "procs" })
            using (var c = new NpgsqlCommand($"DELETE FROM tsql.{t} WHERE schema_name = $1", pg))
            { c.Parameters.Add(new NpgsqlParameter { Value = name }); c.ExecuteNonQuery(); }
        Catalog.Forget(name);
        int failed = Loader.Run(server, name, File.ReadAllText(file), Log);
        Log(failed > 0 ? $"{file}: {failed} batch(es) failed (see above)" : $"{file}: loaded");
    }
    // the databases the code names exist even without a schema file
    foreach (var d in new[] { "alrotix", "crsamu", "sbox" })
        using (var c = new NpgsqlCommand($"CREATE SCHEMA IF NOT EXISTS {d}", pg)) c.ExecuteNonQuery();
}

var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Log($"SQL Server stand-in listening on 127.0.0.1:{port}, PostgreSQL: {pgConn}");
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    var conn = new TdsConnection(client, server);
    new Thread(conn.Run) { IsBackground = true }.Start();
}

namespace SqlServerStandIn
{
    /// <summary>Runs a T-SQL script (batches separated by GO lines) as a client's SQLBatch would run.</summary>
    static class Loader
    {
        public static int Run(Server server, string db, string script, Action<string> log)
        {
            var batches = new List<string>(); var cur = new System.Text.StringBuilder();
            foreach (var line in script.Replace("\r\n", "\n").Split('\n'))
            {
                if (System.Text.RegularExpressions.Regex.IsMatch(line, @"^\s*GO\s*(--.*)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                { batches.Add(cur.ToString()); cur.Clear(); }
                else cur.Append(line).Append('\n');
            }
            batches.Add(cur.ToString());
            int failed = 0;
            using var session = new Session(server, db);
            foreach (var b in batches.Where(b => b.Trim().Length > 0))
            {
                var tw = new TokenWriter();
                try { session.RunBatch(b, null, tw); }
                catch (SqlError e) { tw.Error(e); }
                if (tw.Failed) { failed++; log($"  batch failed: {tw.LastError}\n    {b.Trim().Replace("\n", "\n    ")}"); }
            }
            return failed;
        }
    }
}
