// SQL Server stand-in: the program's database server replaced by a TDS 7.4 listener on 127.0.0.1
// that Mono's System.Data.SqlClient connects to, running each batch and RPC on PostgreSQL.
// Usage: dotnet bin/SqlServer.dll [settings.json]
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SqlServerStandIn.Engine;
using SqlServerStandIn.Tds;

namespace SqlServerStandIn
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            var settings = Settings.Load(args.Length > 0 ? args[0] : null);
            var server = new Server(settings);
            server.Prepare();
            var listener = new TcpListener(IPAddress.Parse(settings.Address), settings.Port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on " + settings.Address + "," + settings.Port + " (PostgreSQL " + settings.PostgreSqlHost + ":" + settings.PostgreSqlPort + "/" + settings.PostgreSqlDatabase + ")");
            while (true)
            {
                var client = listener.AcceptTcpClient();
                client.NoDelay = true;
                var session = new TdsSession(server, client);
                new Thread(session.Run) { IsBackground = true }.Start();
            }
        }
    }
}
