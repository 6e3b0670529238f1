// Stand-in for the EDOKA database server (SQL Server can't be had here): listens on 127.0.0.1 and
// answers the TDS requests that EDKB17's clsDBZugriffe sends.
// Usage: EdokaDb <port> <data file>
using System.Net;
using System.Net.Sockets;

namespace EdokaDb;

public static class Program
{
    public static void Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: EdokaDb <port> <data file>");
            Environment.Exit(2);
        }
        var database = new Database(args[1]);
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("EdokaDb listening on 127.0.0.1:" + args[0] + ", data in " + args[1]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new TdsSession(client, database).Run()) { IsBackground = true }.Start();
        }
    }
}
