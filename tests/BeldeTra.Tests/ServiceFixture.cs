using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using System.Threading;
using BeldeTra;
using ca.renvolia.webservices.contracts;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>
    /// A fresh installation: the SQL Server stand-in (browser on UDP 1434, TDS on a free port, data
    /// in a temporary folder) and the central web-service stand-in on a free port, then the
    /// service started as mono-service starts it (PAYLinqSvc.OnStart), which creates its database,
    /// listens on the seeded POS port and launches the seeded processor from its folder.
    /// </summary>
    public sealed class ServiceFixture : IDisposable
    {
        readonly string dataDir = Path.Combine(Path.GetTempPath(), "beldetra-tests-" + Guid.NewGuid().ToString("N"));
        readonly SqlServerStandIn.Server sqlServer;
        public readonly PayLinqWebServiceStandIn.Server WebService;
        public readonly PAYLinqSvc Service = new PAYLinqSvc();
        public readonly string InstallDir = AppDomain.CurrentDomain.BaseDirectory;

        public ServiceFixture()
        {
            Directory.CreateDirectory(dataDir);
            sqlServer = new SqlServerStandIn.Server(dataDir);
            sqlServer.Start(0);
            if (Directory.Exists(Path.Combine(InstallDir, "Data"))) Directory.Delete(Path.Combine(InstallDir, "Data"), true);

            TcpListener probe = new TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            int port = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            WebService = new PayLinqWebServiceStandIn.Server(port);
            WebService.Start();
            // Program.Main's endpoint, on this machine.
            Program.m_objCFactory = new ChannelFactory<IPayLinqChannel>(new BasicHttpBinding(), new EndpointAddress("http://127.0.0.1:" + port + WebService.Path));
            Program.CreateSvrChannel();

            Service.StartService();
        }

        /// <summary>Sends one message to the POS port and returns what comes back (empty when nothing does).</summary>
        public string Send(string message, int quietMs = 1500)
        {
            using (TcpClient client = new TcpClient("127.0.0.1", Service.ListeningPort))
            {
                client.Client.Send(Encoding.UTF8.GetBytes(message));
                StringBuilder reply = new StringBuilder();
                byte[] buffer = new byte[65536];
                client.ReceiveTimeout = quietMs;
                try
                {
                    int n;
                    while ((n = client.Client.Receive(buffer)) > 0)
                    {
                        reply.Append(Encoding.UTF8.GetString(buffer, 0, n));
                        client.ReceiveTimeout = 300;
                    }
                }
                catch (SocketException) { }
                return reply.ToString();
            }
        }

        public static object Scalar(string sql)
        {
            return DBServer.LookUpValue(sql);
        }

        /// <summary>Polls until the condition holds (the service handles a message on its own thread).</summary>
        public static bool WaitFor(Func<bool> condition, int timeoutMs = 5000)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (watch.ElapsedMilliseconds < timeoutMs)
            {
                if (condition()) return true;
                Thread.Sleep(100);
            }
            return condition();
        }

        public void Dispose()
        {
            Service.StopService();
            string processor = Path.Combine(InstallDir, "IngenicoNUA.exe");
            foreach (string cmdline in Directory.GetDirectories("/proc").Where(d => char.IsDigit(Path.GetFileName(d)[0])))
            {
                try
                {
                    if (File.ReadAllText(Path.Combine(cmdline, "cmdline")).Contains(processor))
                    {
                        Process.GetProcessById(int.Parse(Path.GetFileName(cmdline))).Kill();
                    }
                }
                catch (Exception) { }
            }
            WebService.Dispose();
            SqlConnection.ClearAllPools();
            sqlServer.Dispose();
            try { Directory.Delete(dataDir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("service")]
    public class ServiceCollection : ICollectionFixture<ServiceFixture> { }
}
