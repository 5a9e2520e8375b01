// SQL Server stand-in for tests and the example: entry point. Usage: SqlStandIn <port> <schema.sql> [--stdin].
// Builds the in-memory database from the schema script, listens on 127.0.0.1:<port>, prints "ready",
// and serves each connection on its own thread with its own session until killed, or, with --stdin,
// until its standard input closes (so it ends with the test run that started it).
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2) { Console.Error.WriteLine("usage: SqlStandIn <port> <schema.sql>"); return 2; }
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
            var db = new Database(File.ReadAllText(args[1]));
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("ready");
            Console.Out.Flush();
            if (Array.IndexOf(args, "--stdin") >= 0)
                new Thread(() => { Console.In.ReadToEnd(); Environment.Exit(0); }) { IsBackground = true }.Start();
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new TdsConnection(client, db).Run()) { IsBackground = true }.Start();
            }
        }
    }
}
