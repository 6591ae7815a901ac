// SQL Server stand-in: a small TDS 7.4 server that runs the statements it receives on
// PostgreSQL (via Npgsql), after rewriting the bits of T-SQL the product uses.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace TdsServer
{
    static class Program
    {
        public static string PgConn;
        static readonly object logLock = new object();

        public static void Log(string msg)
        {
            lock (logLock) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + msg);
        }

        static int Main(string[] args)
        {
            if (args.Length > 0 && args[0] == "--translate")
            {
                // Debug aid: print the PostgreSQL that a T-SQL batch (stdin) is turned into.
                Console.Write(TSql.Explain(TSql.Parse(Console.In.ReadToEnd())));
                return 0;
            }
            int port = int.TryParse(Environment.GetEnvironmentVariable("TDS_PORT"), out var p) ? p : 14330;
            string pgPort = Environment.GetEnvironmentVariable("PG_PORT") ?? "54329";
            PgConn = Environment.GetEnvironmentVariable("PG_CONN")
                     ?? $"Host=127.0.0.1;Port={pgPort};Username=postgres;Database=esfa";
            if (!PgConn.Contains("Pooling", StringComparison.OrdinalIgnoreCase)) PgConn += ";Pooling=false";
            if (!PgConn.Contains("Search Path", StringComparison.OrdinalIgnoreCase)) PgConn += ";Search Path=dbo,public";
            if (!PgConn.Contains("Error Detail", StringComparison.OrdinalIgnoreCase)) PgConn += ";Include Error Detail=true";
            Names.LoadSchemaFile(Environment.GetEnvironmentVariable("TDS_SCHEMA_FILE"));
            // The listener binds only to the loopback address, on port 14330 unless TDS_PORT is
            // set, unlike SQL Server's default port 1433, so clients must name this port.
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Log($"listening on 127.0.0.1:{port}, PostgreSQL: {PgConn}");
            int nextId = 51;
            while (true)
            {
                var client = listener.AcceptTcpClient();
                int id = Interlocked.Increment(ref nextId);
                var t = new Thread(() => new Session(client, id).Run()) { IsBackground = true };
                t.Start();
            }
        }
    }
}
