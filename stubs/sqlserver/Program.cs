// Stand-in for SQL Server (the suite's database server, which can't be had here): listens for TDS 7.4 on
// 127.0.0.1:1433 as System.Data.SqlClient speaks it, rewrites the T-SQL into PostgreSQL and runs it on the
// PostgreSQL 15 cluster of stubs/sqlserver/start.sh through Npgsql. Usage: SqlServerStandIn [port] [npgsql base] [db dir] [pid file]
using System.Net;
using System.Net.Sockets;
using SqlServerStandIn;

int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
if (args.Length > 1) Session.PgBase = args[1];
// result columns come back in the letter case db/*.sql spells them when the query doesn't spell them itself
if (args.Length > 2 && Directory.Exists(args[2]))
    foreach (var f in Directory.GetFiles(args[2], "*.sql", SearchOption.AllDirectories).Order())
        foreach (var (lower, word) in Sql.Tokenize(File.ReadAllText(f), new Dictionary<string, string>())
                     .Where(t => t.K == K.Word && t.S != t.S.ToLowerInvariant()).Select(t => (t.S.ToLowerInvariant(), t.S)))
            if (!Session.SchemaNames.TryGetValue(lower, out var had) || had == had.ToUpperInvariant() && word != word.ToUpperInvariant())
                Session.SchemaNames[lower] = word;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
if (args.Length > 3) File.WriteAllText(args[3], Environment.ProcessId.ToString());
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
}
