// Stands in for SQL Server, which can't be had here: listens on localhost and answers the TDS 7.4
// that SollaNo (SqlClient) and ZendaFen (FreeTDS over ODBC) send, with its data kept in SQLite.
// Usage: SqlStandIn [--port N] [--db FILE] [file.sql ...]  (port 1433 and an in-memory database by default)
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

namespace SqlStandIn;

static class Program
{
    static void Main(string[] args)
    {
        int port = 1433;
        string database = ":memory:";
        var files = new List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--port") port = int.Parse(args[++i]);
            else if (args[i] == "--db") database = args[++i];
            else files.Add(args[i]);
        }

        var engine = new Engine(database);
        foreach (string file in files)
        {
            // A batch that fails (a table kept in the database file from an earlier start) is reported and passed over.
            foreach (string batch in Regex.Split(File.ReadAllText(file), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                if (batch.Trim().Length == 0) continue;
                try { engine.Execute(batch, new Dictionary<string, object>()); }
                catch (Exception ex) { Console.WriteLine(file + ": " + ex.Message); }
            }
        }

        foreach (IPAddress address in new[] { IPAddress.Loopback, IPAddress.IPv6Loopback })
        {
            var listener = new TcpListener(address, port);
            try { listener.Start(); }
            catch (SocketException) when (address.Equals(IPAddress.IPv6Loopback)) { continue; }
            new Thread(() => Accept(listener, engine)) { IsBackground = true }.Start();
        }
        Console.WriteLine("Listening on localhost:" + port);
        Thread.Sleep(Timeout.Infinite);
    }

    static void Accept(TcpListener listener, Engine engine)
    {
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, engine).Run()) { IsBackground = true }.Start();
        }
    }
}
