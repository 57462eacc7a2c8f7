// Stand-in for SQL Server (named instance PAYLINQEXPRESS): answers SQL Browser on UDP 1434 and
// TDS on a TCP port of this machine, and keeps each database in a SQLite file (Microsoft.Data.Sqlite).
// Decline rule: a login that the server does not know (PLSoftAD and AppDbUser, the logins the
// project's code uses, plus those made with CREATE LOGIN) is refused with error 18456, and a
// database that does not exist is refused with error 4060; the password is not checked.
// Usage: mono sqlserver.exe [--data DIR] [--port N] [--instance NAME] [--browser-port N]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public class Server : IDisposable
    {
        public static string InstanceName = "PAYLINQEXPRESS";
        public string DataDir { get; private set; }
        public int Port { get; private set; }
        readonly List<TcpListener> listeners = new List<TcpListener>();
        UdpClient browser;
        volatile bool stopping;
        internal readonly object CatalogLock = new object();

        public Server(string dataDir)
        {
            DataDir = Path.GetFullPath(dataDir);
            Directory.CreateDirectory(DataDir);
            using (SqliteConnection c = OpenMaster())
            {
                Exec(c, "CREATE TABLE IF NOT EXISTS sysdatabases (name TEXT PRIMARY KEY COLLATE NOCASE, filename TEXT, crdate TEXT)");
                Exec(c, "CREATE TABLE IF NOT EXISTS syslogins (name TEXT PRIMARY KEY COLLATE NOCASE)");
                Exec(c, "INSERT OR IGNORE INTO syslogins (name) VALUES ('PLSoftAD'), ('AppDbUser')");
            }
        }

        /// <summary>Starts the TDS listener on the addresses of this machine's name and the browser.</summary>
        public void Start(int port, int browserPort = 1434)
        {
            List<IPAddress> addresses = new List<IPAddress> { IPAddress.Loopback };
            try { addresses.AddRange(Dns.GetHostAddresses(Environment.MachineName).Where(a => a.AddressFamily == AddressFamily.InterNetwork)); } catch (SocketException) { }
            foreach (IPAddress a in addresses.Distinct())
            {
                TcpListener l = new TcpListener(a, port);
                l.Start();
                port = ((IPEndPoint)l.LocalEndpoint).Port;
                listeners.Add(l);
                new Thread(() => Accept(l)) { IsBackground = true }.Start();
            }
            Port = port;
            if (browserPort > 0)
            {
                // shared address: the stand-in started last answers (a test's own one), the earlier one again after it stops
                browser = new UdpClient();
                browser.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                browser.Client.Bind(new IPEndPoint(IPAddress.Any, browserPort));
                new Thread(Browse) { IsBackground = true }.Start();
            }
        }

        void Accept(TcpListener l)
        {
            while (!stopping)
            {
                try
                {
                    TcpClient c = l.AcceptTcpClient();
                    c.NoDelay = true;
                    new Thread(() => new TdsSession(this, c).Run()) { IsBackground = true }.Start();
                }
                catch (Exception) { if (stopping) return; }
            }
        }

        /// <summary>SQL Browser: 0x02/0x03 (all instances) or 0x04 + instance name is answered with 0x05 + length + description.</summary>
        void Browse()
        {
            while (!stopping)
            {
                try
                {
                    IPEndPoint from = new IPEndPoint(IPAddress.Any, 0);
                    byte[] req = browser.Receive(ref from);
                    if (req.Length == 0) continue;
                    string asked = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
                    if (req[0] == 0x04 && !asked.Equals(InstanceName, StringComparison.OrdinalIgnoreCase)) continue;
                    if (req[0] != 0x02 && req[0] != 0x03 && req[0] != 0x04) continue;
                    // Every reply carries the fixed version 15.0.2000.5 and the port that Start
                    // actually bound, whatever the request asked. A real SQL Browser reports the
                    // build of each running instance. For the 0x02 and 0x03 requests it lists
                    // every instance on the host, while here the single instance of this process
                    // is the only one that can appear.
                    string text = "ServerName;" + Environment.MachineName + ";InstanceName;" + InstanceName + ";IsClustered;No;Version;15.0.2000.5;tcp;" + Port + ";;";
                    byte[] body = Encoding.ASCII.GetBytes(text);
                    byte[] resp = new byte[body.Length + 3];
                    resp[0] = 0x05; resp[1] = (byte)body.Length; resp[2] = (byte)(body.Length >> 8);
                    Buffer.BlockCopy(body, 0, resp, 3, body.Length);
                    browser.Send(resp, resp.Length, from);
                }
                catch (Exception) { if (stopping) return; }
            }
        }

        public void Dispose()
        {
            stopping = true;
            foreach (TcpListener l in listeners) l.Stop();
            if (browser != null) browser.Close();
        }

        internal SqliteConnection OpenMaster()
        {
            return Open(Path.Combine(DataDir, "master.sqlite"));
        }

        internal static SqliteConnection Open(string file)
        {
            SqliteConnection c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, DefaultTimeout = 30, Pooling = false }.ToString());
            c.Open();
            return c;
        }

        internal static int Exec(SqliteConnection c, string sql, params object[] args)
        {
            using (SqliteCommand cmd = c.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
                return cmd.ExecuteNonQuery();
            }
        }

        internal static object Scalar(SqliteConnection c, string sql, params object[] args)
        {
            using (SqliteCommand cmd = c.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
                return cmd.ExecuteScalar();
            }
        }

        internal bool IsLogin(string user)
        {
            if (string.IsNullOrEmpty(user)) return false;
            using (SqliteConnection c = OpenMaster()) return Scalar(c, "SELECT name FROM syslogins WHERE name = @p0", user) != null;
        }

        /// <summary>The SQLite file of a database, or null when it does not exist.</summary>
        internal string DatabaseFile(string name)
        {
            if (name.Equals("master", StringComparison.OrdinalIgnoreCase)) return Path.Combine(DataDir, "master.sqlite");
            using (SqliteConnection c = OpenMaster()) return Scalar(c, "SELECT filename FROM sysdatabases WHERE name = @p0", name) as string;
        }

        internal List<string[]> Databases()
        {
            List<string[]> list = new List<string[]> { new[] { "master", Path.Combine(DataDir, "master.sqlite"), "" } };
            using (SqliteConnection c = OpenMaster())
            using (SqliteCommand cmd = c.CreateCommand())
            {
                cmd.CommandText = "SELECT name, filename, crdate FROM sysdatabases ORDER BY rowid";
                using (SqliteDataReader r = cmd.ExecuteReader())
                    while (r.Read()) list.Add(new[] { r.GetString(0), r.GetString(1), r.IsDBNull(2) ? "" : r.GetString(2) });
            }
            return list;
        }

        public static void Main(string[] args)
        {
            string data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            int port = 14330, browserPort = 1434;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--data": data = args[i + 1]; break;
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--browser-port": browserPort = int.Parse(args[i + 1]); break;
                    case "--instance": InstanceName = args[i + 1]; break;
                }
            }
            Server s = new Server(data);
            s.Start(port, browserPort);
            Console.WriteLine("SQL Server stand-in: " + Environment.MachineName + "\\" + InstanceName + " on TCP " + s.Port + ", browser UDP " + browserPort + ", data " + s.DataDir);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
