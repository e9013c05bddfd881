// Stand-in for SQL Server, used only for running and testing gecko here.
// Usage: dotnet SqlServerStandIn.dll <port> <dataFolder>  — listens on 127.0.0.1:<port>, one SQLite file per Initial Catalog.
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2 || !int.TryParse(args[0], out int port))
        {
            Console.Error.WriteLine("usage: dotnet SqlServerStandIn.dll <port> <dataFolder>");
            return 2;
        }
        Db.Folder = Path.GetFullPath(args[1]);
        Directory.CreateDirectory(Db.Folder);
        SQLitePCL.Batteries_V2.Init();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.Error.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {Db.Folder}");
        while (true)
        {
            var s = listener.AcceptSocket();
            s.NoDelay = true;
            new Thread(new Session(s).Run) { IsBackground = true }.Start();
        }
    }
}
