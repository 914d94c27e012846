// Stands in for Microsoft SQL Server (the program): "SqlServer.exe <port> <data folder>" serves TDS on
// 127.0.0.1:<port>; "SqlServer.exe exec <data folder> <database> <file.sql|->" runs a T-SQL script
// (GO-separated) into a database of that folder without the network, creating the database if missing.
using System;
using System.IO;
using System.Threading;
using SqlCore;

namespace SqlServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 4 && args[0] == "exec")
            {
                var server = new Server(args[1]);
                string[] entry = server.Find(args[2]) ?? server.Create(args[2]);
                string script = args[3] == "-" ? Console.In.ReadToEnd() : File.ReadAllText(args[3]);
                try
                {
                    TSqlBatch.RunScript(Server.DataFile(entry), script);
                }
                catch (TSqlException e)
                {
                    Console.Error.WriteLine(e.Message);
                    return 1;
                }
                return 0;
            }
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: SqlServer.exe <port> <data folder>\n       SqlServer.exe exec <data folder> <database> <file.sql|->");
                return 2;
            }
            var s = new Server(args[1]);
            int port = s.Start(int.Parse(args[0]));
            Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + port + ", data in " + s.DataFolder);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
