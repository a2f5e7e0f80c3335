// Stand-in for Microsoft SQL Server: listens on 127.0.0.1 (port 1433, or SQLSERVER_PORT / first argument)
// and runs what clients send on PostgreSQL (SQLSERVER_PG). "--load file.sql ..." runs T-SQL scripts (GO-separated).
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using SqlServer;

Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
AppContext.SetSwitch("Npgsql.EnableSqlRewriting", false);
var pg = Environment.GetEnvironmentVariable("SQLSERVER_PG")
    ?? "Host=127.0.0.1;Port=5433;Username=postgres;Database=integracioncontable";
pg += ";Max Auto Prepare=100;Auto Prepare Min Usages=2;No Reset On Close=true";

using (var c = new NpgsqlConnection(pg))
{
    c.Open();
    using (var cmd = new NpgsqlCommand("SELECT pg_advisory_lock(1433)", c)) cmd.ExecuteNonQuery();
    // tsql.sql one statement at a time: a statement ends with ';' at the end of a line, outside $$ bodies.
    var stmt = new StringBuilder(); bool body = false;
    foreach (var line in File.ReadLines(Path.Combine(AppContext.BaseDirectory, "tsql.sql")))
    {
        stmt.AppendLine(line);
        body ^= Regex.Matches(line, @"\$\$").Count % 2 == 1;
        if (body || !line.TrimEnd().EndsWith(';')) continue;
        using (var cmd = new NpgsqlCommand(stmt.ToString(), c)) cmd.ExecuteNonQuery();
        stmt.Clear();
    }
    Catalog.Load(c);
}

if (args.Length > 0 && args[0] == "--load")
{
    using var s = new Session(pg);
    var sink = new ConsoleSink();
    foreach (var file in args.Skip(1))
    {
        var text = File.ReadAllText(file);
        // Only a line holding GO by itself splits batches; a repeat count after GO, which sqlcmd
        // accepts, leaves that line inside the batch.
        var batches = Regex.Split(text, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase);
        int line = 1;
        foreach (var b in batches)
        {
            try { if (b.Trim() != "") s.RunBatch(b, sink); }
            catch (SqlError e) { Console.Error.WriteLine($"{file}:{line + e.Line - 1}: {e.Message}"); return 1; }
            line += b.Count(ch => ch == '\n');
        }
        Console.WriteLine($"{file}: {batches.Length} batches loaded");
    }
    return 0;
}

int port = args.Length > 0 ? int.Parse(args[0]) : int.TryParse(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), out var p) ? p : 1433;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    new Thread(() => new TdsConnection(client, pg).Run()) { IsBackground = true }.Start();
}

sealed class ConsoleSink : ISink
{
    public void Columns(List<OutCol> cols) { }
    public void Row(List<OutCol> cols, object[] values) { }
    public void Done(bool inProc, bool count, long rows, ushort curCmd) { }
    public void Info(string message) => Console.WriteLine(message);
    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) { }
    public bool Cancelled => false;
}
