// Stand-in for Microsoft SQL Server: a small TDS 7.4 listener on 127.0.0.1 that answers the module's
// System.Data.SqlClient and hands every request on to PostgreSQL through Npgsql, one PostgreSQL
// connection per client session. Settings (App.config): Port, PostgreSql (the connection string).
using System;
using System.Configuration;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServer
{
    static class Program
    {
        static void Main()
        {
            int port = int.Parse(ConfigurationManager.AppSettings["Port"] ?? "14330");
            string postgreSql = ConfigurationManager.AppSettings["PostgreSql"];
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", port);
            int spid = 50;
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                var session = new TdsSession(client, postgreSql, Interlocked.Increment(ref spid));
                new Thread(session.Run) { IsBackground = true }.Start();
            }
        }
    }
}
