using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using Xunit;

namespace PayLUpdater.Tests
{
    /// <summary>
    /// A configured installation: the SQL Server stand-in (browser on UDP 1434) with the database that
    /// the service's own code creates, and an installation folder holding the updater (without
    /// BeldeTra.exe, so the updater reports its own version). The update service stand-in listens on
    /// services.updates.example:3333, the address the updater uses (the name points at this machine).
    /// </summary>
    public sealed class UpdaterFixture : IDisposable
    {
        readonly string dataDir = Path.Combine(Path.GetTempPath(), "paylupdater-sql-" + Guid.NewGuid().ToString("N"));
        public readonly string InstallDir = Path.Combine(Path.GetTempPath(), "paylupdater-tests-" + Guid.NewGuid().ToString("N"));
        readonly SqlServerStandIn.Server sqlServer;
        public static readonly string ConnectionString = "Data Source=" + Environment.MachineName + "\\PAYLINQEXPRESS;Initial Catalog=PayLinqDB;User ID=PLSoftAD;Password=x;Connection Timeout=30;";

        public UpdaterFixture()
        {
            Assert.Contains(Dns.GetHostAddresses("services.updates.example"), a => IPAddress.IsLoopback(a));
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(dataDir);
            sqlServer = new SqlServerStandIn.Server(dataDir);
            sqlServer.Start(0);
            if (Directory.Exists(Path.Combine(bin, "Data"))) Directory.Delete(Path.Combine(bin, "Data"), true);

            Type gateway = typeof(BeldeTra.PAYLinqSvc).Assembly.GetType("BeldeTra.DBGateway");
            object db = Activator.CreateInstance(gateway, true);
            Assert.True((bool)gateway.GetMethod("ValidateDBIntance").Invoke(db, null));
            if (!(bool)gateway.GetMethod("ChkIfDBExist").Invoke(db, null)) Assert.True((bool)gateway.GetMethod("CreateDatabase").Invoke(db, null));

            Directory.CreateDirectory(InstallDir);
            foreach (string f in Directory.GetFiles(bin, "*.dll").Concat(new[] { "PayLUpdater.exe", "PayLUpdater.exe.config", "sqlexp.d" }.Select(n => Path.Combine(bin, n))))
            {
                File.Copy(f, Path.Combine(InstallDir, Path.GetFileName(f)));
            }
            // Configured (client 1001, installation 1 at location 1), as the configuration leaves it.
            Sql("UPDATE tblAppInfo SET clientId='1001', installationId=1, installationLocationId='1'");
            Sql("INSERT INTO tblServicesExt (s_name, s_value) VALUES ('PL_COMP', '1001')");
        }

        public static int Sql(string sql, params object[] values)
        {
            using (SqlConnection c = new SqlConnection(ConnectionString))
            using (SqlCommand cmd = new SqlCommand(sql, c))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                c.Open();
                return cmd.ExecuteNonQuery();
            }
        }

        public static object Scalar(string sql)
        {
            using (SqlConnection c = new SqlConnection(ConnectionString))
            using (SqlCommand cmd = new SqlCommand(sql, c))
            {
                c.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>The update service stand-in on the updater's port, with its shipped data.</summary>
        public static PayLinqWebServiceStandIn.Server StartWebService()
        {
            PayLinqWebServiceStandIn.Server ws = new PayLinqWebServiceStandIn.Server(3333);
            ws.Start();
            return ws;
        }

        /// <summary>
        /// Runs the updater from the installation folder as the service or a user does, on a
        /// configured installation in normal mode, and returns what it wrote to its update log.
        /// </summary>
        public string Run(params string[] args)
        {
            Sql("UPDATE tblAppInfo SET configurationLevel=0");
            string log = Path.Combine(InstallDir, "Log", "Update" + DateTime.Now.ToString("yyyyMMdd") + ".log");
            long start = File.Exists(log) ? new FileInfo(log).Length : 0;
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + Path.Combine(InstallDir, "PayLUpdater.exe") + "\" " + string.Join(" ", args))
            {
                UseShellExecute = false,
                WorkingDirectory = InstallDir
            };
            using (Process p = Process.Start(info))
            {
                if (!p.WaitForExit(90000))
                {
                    p.Kill();
                    throw new TimeoutException("PayLUpdater did not end");
                }
            }
            if (!File.Exists(log)) return string.Empty;
            using (FileStream f = new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                f.Seek(start, SeekOrigin.Begin);
                return new StreamReader(f).ReadToEnd();
            }
        }

        public void Dispose()
        {
            SqlConnection.ClearAllPools();
            sqlServer.Dispose();
            try { Directory.Delete(dataDir, true); } catch (IOException) { }
            try { Directory.Delete(InstallDir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("updater")]
    public class UpdaterCollection : ICollectionFixture<UpdaterFixture> { }
}
