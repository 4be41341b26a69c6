// SQL Server stand-in (not SQL Server). SQL Server can't be had on this machine, so this small
// TDS server takes its place for System.Data.SqlClient: it listens on 127.0.0.1:1433 (STANDIN_PORT)
// and hands every statement and procedure call to PostgreSQL 15 through Npgsql (STANDIN_PG, by
// default the local database "sistema" over the Unix socket). start.sh beside this file starts both.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        static string pgConn;
        public static readonly bool Trace = Environment.GetEnvironmentVariable("STANDIN_TRACE") == "1";
        public static Catalog Catalog { get; private set; }
        public static void ReloadCatalog() => Catalog = Catalog.Load(pgConn);

        static void Main()
        {
            pgConn = Environment.GetEnvironmentVariable("STANDIN_PG") ?? "Host=/var/run/postgresql;Database=sistema;Pooling=false";
            int port = int.TryParse(Environment.GetEnvironmentVariable("STANDIN_PORT"), out var p) ? p : 1433;
            ReloadCatalog();
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
            while (true)
            {
                var socket = listener.AcceptSocket();
                socket.NoDelay = true;
                new Thread(() => new Session(socket, pgConn).Run()) { IsBackground = true }.Start();
            }
        }
    }
}
