// Stand-in for Microsoft SQL Server 2000/2005, which cannot be had on this machine: a small TDS
// server on 127.0.0.1:1433 (where SqlClient goes for the data sources "(local)" and "."). It
// starts from a T-SQL seed script and answers from its own in-memory catalog: the system tables,
// the functions and the statements eyeLog sends while connecting, reading and applying its
// logging scripts. Triggers are recorded, not fired; tables hold no rows.
//
//   SqlServer.exe <seed.sql> <login> <password> [--sql2000]
using System;
using System.IO;

namespace SqlServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: SqlServer.exe <seed.sql> <login> <password> [--sql2000]");
                return 2;
            }
            Server server = new Server(args[1], args[2], Array.IndexOf(args, "--sql2000") > 2);
            server.Seed(File.ReadAllText(args[0]));
            server.Start(0);
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433");
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            return 0;
        }
    }
}
