/*
 * Builds the shared environment for the installer tests. The constructor points Mono's registry at
 * a folder under Root, starts the in-process SQL Server, and runs the shipped script's
 * GO-separated batches against master. Only then does it make Root the working directory. Tests
 * use LogMessages to read back tblInstallLog rows for one install folder, NewFolder for unique
 * destinations, and Wizard to drive frmInstallMain while closing any message boxes it raises.
 * Dispose undoes these steps in reverse order and deletes Root.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using InstallSetUp;
using SqlServerStandIn;
using Xunit;

namespace InstallSetUp.Tests
{
    /// <summary>
    /// A private Mono registry (MONO_REGISTRY_PATH), the SQL Server stand-in on this machine
    /// (browser on UDP 1434, TDS on a free port) holding MIRENOCloudDB from the shipped script,
    /// and a temporary working folder, where Mono puts the default "Program Files" folder.
    /// </summary>
    public sealed class SetupFixture : IDisposable
    {
        /// <summary>
        /// A "N"-format GUID (32 hex digits, no hyphens) makes the folder unique for each fixture
        /// instance.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "installsetup-tests-" + Guid.NewGuid().ToString("N"));
        readonly string oldCwd = Environment.CurrentDirectory;
        readonly Server server;

        public SetupFixture()
        {
            Directory.CreateDirectory(Root);
            // Set before any test opens a Registry key, so registry writes land under Root and go
            // away when Root is deleted.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            server = new Server(Path.Combine(Root, "sql"));
            // Port 0 lets the server take a free port; clients reach it by instance name through
            // the browser, not by port number.
            server.Start(0);
            using (SqlConnection cnn = new SqlConnection(CnnString("master")))
            {
                cnn.Open();
                SqlCommand cmd = cnn.CreateCommand();
                // Splitting on "\nGO" breaks the script at GO lines; RemoveEmptyEntries drops
                // empty pieces, and the Trim check below skips whitespace-only ones, such as the
                // text after the last GO.
                foreach (string batch in File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "MIRENOCloudDB.sql")).Split(new[] { "\nGO" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (batch.Trim().Length == 0) continue;
                    cmd.CommandText = batch;
                    cmd.ExecuteNonQuery();
                }
            }
            // Changed last, so the script is read from AppContext.BaseDirectory before the working
            // folder moves to Root.
            Environment.CurrentDirectory = Root;
        }

        public static string CnnString(string catalog)
        {
            // Targets a named instance on the local machine with a SQL login; the 5-second timeout
            // makes a stopped server fail fast instead of hanging a test.
            return @"Data Source=.\PAYLINQEXPRESS;Initial Catalog=" + catalog + ";User ID=PLSoftAD;Password=pw;Connection Timeout=5";
        }

        /// <summary>log_msg of the install log rows written for folder.</summary>
        public List<string> LogMessages(string folder)
        {
            List<string> msgs = new List<string>();
            using (SqlConnection cnn = new SqlConnection(CnnString("MIRENOCloudDB")))
            {
                cnn.Open();
                SqlCommand cmd = cnn.CreateCommand();
                // ORDER BY log_id returns messages in the order they were written, which matters
                // because tests compare whole sequences or index into them.
                cmd.CommandText = "SELECT log_msg FROM tblInstallLog WHERE install_folder = @folder ORDER BY log_id";
                cmd.Parameters.AddWithValue("@folder", folder);
                using (SqlDataReader dr = cmd.ExecuteReader())
                    while (dr.Read()) msgs.Add(dr.GetString(0));
            }
            return msgs;
        }

        public string NewFolder()
        {
            // Only a path is returned; the folder is not created, so a test can tell whether the
            // installer created it.
            return Path.Combine(Root, Guid.NewGuid().ToString("N"));
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = oldCwd;
            // Drops pooled connections left by the constructor and LogMessages before the server
            // they point to is stopped.
            SqlConnection.ClearAllPools();
            server.Dispose();
            // IOException is ignored so that leftover or locked files cannot fail the teardown.
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("installsetup")]
    public class SetupCollection : ICollectionFixture<SetupFixture> { }

    /// <summary>Drives frmInstallMain as a user does: shown, Next clicked, message boxes answered.</summary>
    static class Wizard
    {
        /// <summary>
        /// InstallParameter is static, so a previous test's choices are cleared before each new
        /// wizard; DoEvents lets the form's startup handlers set the first step.
        /// </summary>
        public static frmInstallMain Open()
        {
            InstallParameter.SQLType = 0;
            InstallParameter.DestinationFolder = "";
            InstallParameter.UnInstallPreviousMireno = false;
            InstallParameter.WebClientID = "";
            frmInstallMain frm = new frmInstallMain();
            frm.Show();
            Application.DoEvents();
            return frm;
        }

        /// <summary>Clicks Next; message boxes that come up meanwhile are closed, their captions returned.</summary>
        public static List<string> Next(frmInstallMain frm)
        {
            List<string> captions = new List<string>();
            // A Windows Forms timer ticks through the message loop, which a modal message box
            // keeps pumping, so ticks fire while PerformClick is still blocked inside the click
            // handler.
            using (Timer t = new Timer { Interval = 100 })
            {
                t.Tick += (s, e) =>
                {
                    // Every 100 ms, each open form other than the wizard and its progress window
                    // is taken as a message box; its caption is recorded in the order found and
                    // the form is closed.
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => !(f is frmInstallMain) && !(f is frmProgress)).ToList())
                    {
                        captions.Add(f.Text);
                        f.Close();
                    }
                };
                t.Start();
                frm.cmd_next.PerformClick();
                // Handles messages still pending after the click returns, before the timer is
                // disposed.
                Application.DoEvents();
            }
            return captions;
        }
    }
}
