// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// Start: answers the SQL Browser request (UDP 127.0.0.1:1434) for instance SQLEXPRESS and serves TDS on TCP 127.0.0.1:1433.
// Options: --data <folder> (one SQLite file per database), --port <tcp port>, --browser-port <udp port>,
//          --script <Database>=<file.sql> (run a T-SQL script, batches split on GO lines, creating the database if missing).
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        string data = Path.Combine(Directory.GetCurrentDirectory(), "sqldata");
        int port = 1433, browserPort = 1434;
        var scripts = new List<(string Db, string File)>();
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--data": data = args[++i]; break;
                case "--port": port = int.Parse(args[++i]); break;
                case "--browser-port": browserPort = int.Parse(args[++i]); break;
                case "--script":
                    var s = args[++i]; int eq = s.IndexOf('=');
                    scripts.Add((s.Substring(0, eq), s.Substring(eq + 1))); break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        }
        var server = new Server(Path.GetFullPath(data));
        foreach (var (db, file) in scripts)
        {
            try
            {
                server.RunScript(db, File.ReadAllText(file));
                Console.WriteLine($"script {file} ran in {db}");
            }
            catch (SqlError e)
            {
                Console.Error.WriteLine($"script {file} failed: Msg {e.Number}: {e.Message}");
                return 1;
            }
        }
        var tcp = new TcpListener(IPAddress.Loopback, port);
        tcp.Start();
        _ = Task.Run(() => Browser(browserPort, port));
        Console.WriteLine($"SQL Server stand-in: data {server.DataDir}, TDS 127.0.0.1:{port}, browser udp 127.0.0.1:{browserPort}");
        while (true)
        {
            var client = tcp.AcceptTcpClient();
            client.NoDelay = true;
            var t = new Thread(() => new TdsSession(server, client).Run()) { IsBackground = true };
            t.Start();
        }
    }

    // SQL Server Browser (SSRP): CLNT_UCAST_INST (0x04 + instance) / CLNT_UCAST_EX (0x03) / CLNT_BCAST_EX (0x02) -> SVR_RESP (0x05).
    static void Browser(int udpPort, int tcpPort)
    {
        try
        {
            using var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, udpPort));
            while (true)
            {
                var remote = new IPEndPoint(IPAddress.Any, 0);
                var req = udp.Receive(ref remote);
                if (req.Length == 0) continue;
                if (req[0] == 0x04)
                {
                    var inst = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
                    if (!inst.Equals("SQLEXPRESS", StringComparison.OrdinalIgnoreCase) && !inst.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase)) continue;
                }
                else if (req[0] != 0x02 && req[0] != 0x03) continue;
                var text = $"ServerName;{Environment.MachineName};InstanceName;SQLEXPRESS;IsClustered;No;Version;15.0.2000.5;tcp;{tcpPort};;";
                var body = Encoding.ASCII.GetBytes(text);
                var resp = new byte[3 + body.Length];
                resp[0] = 0x05; resp[1] = (byte)body.Length; resp[2] = (byte)(body.Length >> 8);
                body.CopyTo(resp, 3);
                udp.Send(resp, resp.Length, remote);
            }
        }
        catch (Exception e) { Console.Error.WriteLine("browser: " + e.Message); }
    }
}
