using System;
using System.Data.SqlClient;
using System.IO;
using SqlServerStandIn;
using Xunit;

namespace SqlServer.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in on this machine's name (browser on UDP 1434, TDS on a free
    /// port, data in a temporary folder) and puts sqlexp.d beside the test assemblies, as an
    /// installation with SQL Express has it.
    /// </summary>
    public sealed class SqlServerFixture : IDisposable
    {
        public readonly string DataDir = Path.Combine(Path.GetTempPath(), "sqlserver-tests-" + Guid.NewGuid().ToString("N"));
        readonly string marker = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sqlexp.d");
        readonly Server server;

        public SqlServerFixture()
        {
            server = new Server(DataDir);
            server.Start(0);
            File.WriteAllText(marker, "");
        }

        /// <summary>The connection string of SQLExpDBGeneration.CnnString (033), for another catalog.</summary>
        public static string CnnString(string catalog)
        {
            return "Data Source=" + Environment.MachineName + "\\PAYLINQEXPRESS;Initial Catalog=" + catalog + ";User ID=PLSoftAD;Password=pw;Connection Timeout=30;";
        }

        /// <summary>Runs a script batch by batch; a line holding GO ends a batch (as sqlcmd reads it).</summary>
        public static void RunScript(SqlCommand cmd, string path)
        {
            string script = string.Empty;
            foreach (string line in File.ReadAllLines(path))
            {
                if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
                {
                    cmd.CommandText = script;
                    cmd.ExecuteNonQuery();
                    script = string.Empty;
                }
                else script += line + "\n";
            }
            if (script.Trim().Length > 0) { cmd.CommandText = script; cmd.ExecuteNonQuery(); }
        }

        public void Dispose()
        {
            SqlConnection.ClearAllPools();
            server.Dispose();
            File.Delete(marker);
            try { Directory.Delete(DataDir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("sqlserver")]
    public class SqlServerCollection : ICollectionFixture<SqlServerFixture> { }
}
