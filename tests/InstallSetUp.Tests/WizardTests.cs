/*
 * Walks frmInstallMain through its pages and checks step labels, installed files and tblInstallLog
 * rows. Each test first sets up a condition the wizard reacts to: a registry value under
 * ConverterKey, installer files next to the test binaries, an earlier install in the default
 * Program Files folder, or a failing prerequisite script. Cleanup happens in finally blocks or at
 * the end of the test, so later tests find none of it. Installs go to NewFolder paths and log rows
 * are read per folder, because the database persists across tests. One test calls
 * Program.InstallPayLinqProgram directly after setting a static InstallParameter.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace InstallSetUp.Tests
{
    [Collection("installsetup")]
    public class WizardTests
    {
        const string ConverterKey = @"SOFTWARE\Renvolia Inc.\Renvolia Converter Web";
        readonly SetupFixture fx;
        /// <summary>
        /// The folder the wizard copies program files from, as the xunit.core.dll check shows.
        /// </summary>
        readonly string setupFolder = AppContext.BaseDirectory;

        public WizardTests(SetupFixture fx) { this.fx = fx; }

        [Fact]
        public void FreshInstall_CopiesProgramFilesIntoChosenFolder_AndLogsToDatabase()
        {
            string dest = fx.NewFolder();
            frmInstallMain frm = Wizard.Open();
            Assert.Equal("Welcome to Renvolia. Click Next to continue", frm.lbl_step.Text);

            Wizard.Next(frm);
            Assert.Equal("Destination Folder", frm.lbl_step.Text);
            // The wizard offers a folder under Program Files by default; under Mono this path is
            // relative to the working folder, which is Root.
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Renvolia"), frm.lbl_trgt_path.Text);
            // Overwriting the label text is how a test chooses the destination.
            frm.lbl_trgt_path.Text = dest;

            Wizard.Next(frm);
            Assert.Equal("Installation Summary", frm.lbl_step.Text);
            Assert.Contains("Standard", frm.lbl_summary.Text);
            Assert.Contains(dest, frm.lbl_summary.Text);
            Assert.DoesNotContain("Uninstall", frm.lbl_summary.Text);

            // Next on the summary page runs the install; exactly one message box, with this
            // caption, is expected.
            Assert.Equal(new[] { "Renvolia Installation" }, Wizard.Next(frm));
            Assert.False(frm.Visible, "wizard closed");
            // xunit.core.dll proves the test binaries were copied; the installer exe, the sqlexp.d
            // marker and AppConfig.mireno are absent for a Standard install with no client number.
            Assert.True(File.Exists(Path.Combine(dest, "xunit.core.dll")), "program files copied");
            Assert.False(File.Exists(Path.Combine(dest, "InstallSetUp.exe")));
            Assert.False(File.Exists(Path.Combine(dest, "sqlexp.d")));
            Assert.False(File.Exists(Path.Combine(dest, "AppConfig.mireno")));
            Assert.Equal(new[] { "Installation complete" }, fx.LogMessages(dest));
        }

        [Fact]
        public void ConverterInstalled_ClientStepComesFirst_AndNextNeedsAClient()
        {
            // A string value "1" marks the converter as installed; the next test writes an integer
            // 1 instead, which does not.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ConverterKey))
                key.SetValue("Installed", "1");
            try
            {
                frmInstallMain frm = Wizard.Open();
                Assert.Equal("Select Client Number", frm.lbl_step.Text);
                Assert.True(frm.grp_inst_option.Visible);

                // Mono can't log in with Windows authentication, so the client list stays empty.
                Wizard.Next(frm);
                // With no client selected, Next leaves the wizard on the same step and Back stays
                // disabled.
                Assert.Equal("Select Client Number", frm.lbl_step.Text);
                Assert.False(frm.cmd_back.Enabled);
                frm.Close();
            }
            finally
            {
                // Removed in finally, so later Wizard.Open calls start on the welcome page.
                Registry.LocalMachine.DeleteSubKeyTree(ConverterKey);
            }
        }

        [Fact]
        public void ConverterValueNotAString_CountsAsNotInstalled_WizardOpens()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ConverterKey))
                key.SetValue("Installed", 1);
            try
            {
                frmInstallMain frm = Wizard.Open();
                Assert.Equal("Welcome to Renvolia. Click Next to continue", frm.lbl_step.Text);
                frm.Close();
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(ConverterKey);
            }
        }

        [Fact]
        public void SqlInstallShipped_ExpressChosen_MarksTheInstallForSqlExpress()
        {
            string[] shipped = { "SqlLocalDB_x64.MSI", "SqlLocalDB_x86.MSI" };
            // Only the presence of the MSIs and the SQLInstall folder matters, so the files are
            // left empty; they make the Database Type step appear.
            Directory.CreateDirectory(Path.Combine(setupFolder, "SQLInstall"));
            foreach (string f in shipped) File.WriteAllText(Path.Combine(setupFolder, f), "");
            try
            {
                string dest = fx.NewFolder();
                frmInstallMain frm = Wizard.Open();
                Wizard.Next(frm);
                Assert.Equal("Database Type", frm.lbl_step.Text);
                Assert.True(frm.opt_std.Checked);
                frm.opt_exp.Checked = true;

                Wizard.Next(frm);
                frm.lbl_trgt_path.Text = dest;
                Wizard.Next(frm);
                Assert.Contains("Express Edition", frm.lbl_summary.Text);

                Wizard.Next(frm);
                // The wizard stores the Express choice in the static SQLType as 1.
                Assert.Equal(1, InstallParameter.SQLType);
                // Express installs get the sqlexp.d marker, and the MSIs themselves are not copied
                // to the destination.
                Assert.True(File.Exists(Path.Combine(dest, "sqlexp.d")));
                Assert.False(File.Exists(Path.Combine(dest, "SqlLocalDB_x64.MSI")));
                Assert.Equal(new[] { "Installation complete" }, fx.LogMessages(dest));
            }
            finally
            {
                foreach (string f in shipped) File.Delete(Path.Combine(setupFolder, f));
                // A non-recursive delete works here because nothing was written inside SQLInstall.
                Directory.Delete(Path.Combine(setupFolder, "SQLInstall"));
            }
        }

        /// <summary>The previous installation in the default folder, as Mono gives it (relative to the working folder).</summary>
        string PreviousInstall(bool sqlExpress)
        {
            string prev = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Renvolia");
            // Clears anything an earlier test left in the default folder.
            if (Directory.Exists(prev)) Directory.Delete(prev, true);
            Directory.CreateDirectory(Path.Combine(prev, "Data"));
            File.WriteAllText(Path.Combine(prev, "BeldeTra.exe"), "old");
            File.WriteAllText(Path.Combine(prev, "Old.dll"), "old");
            File.WriteAllText(Path.Combine(prev, "Data", "PayLinqDB.MDF"), "data");
            // The marker makes the previous install an Express one, unlike the wizard's default
            // Standard choice.
            if (sqlExpress) File.WriteAllText(Path.Combine(prev, "sqlexp.d"), "");
            return prev;
        }

        [Fact]
        public void PreviousVersion_IsRemovedAndReplaced_DataStays()
        {
            string prev = PreviousInstall(false);
            // The log table keeps rows from earlier tests for this same folder, so only the row at
            // this index, written by this run, is checked.
            int logged = fx.LogMessages(prev).Count;
            frmInstallMain frm = Wizard.Open();
            Assert.Equal("Previous installation was detected, it will be uninstalled. Click Next to continue", frm.lbl_step.Text);
            Wizard.Next(frm);
            // The destination defaults to the detected previous folder.
            Assert.Equal(prev, frm.lbl_trgt_path.Text);
            Wizard.Next(frm);
            Assert.Contains("Uninstall previous version", frm.lbl_summary.Text);

            Wizard.Next(frm);
            // The old program files are removed, the file under Data keeps its content, and the
            // new files are copied in.
            Assert.False(File.Exists(Path.Combine(prev, "Old.dll")));
            Assert.Equal("data", File.ReadAllText(Path.Combine(prev, "Data", "PayLinqDB.MDF")));
            Assert.True(File.Exists(Path.Combine(prev, "xunit.core.dll")), "program files copied");
            Assert.Equal("Installation complete", fx.LogMessages(prev)[logged]);
            // Removed so that later tests see no previous installation.
            Directory.Delete(prev, true);
        }

        [Fact]
        public void PreviousVersionOnOtherSqlType_StopsBeforeAnythingIsRemoved()
        {
            string prev = PreviousInstall(true);
            int logged = fx.LogMessages(prev).Count;
            frmInstallMain frm = Wizard.Open();
            Wizard.Next(frm);
            Wizard.Next(frm);

            // "You must select the same version of SQL ..." (no caption), then the error box.
            Assert.Equal(new[] { "", "Renvolia Installation" }, Wizard.Next(frm));
            Assert.False(frm.Visible, "wizard closed");
            // Neither files nor log rows change, so the mismatch is caught before anything is
            // removed.
            Assert.True(File.Exists(Path.Combine(prev, "Old.dll")));
            Assert.Equal(logged, fx.LogMessages(prev).Count);
            Directory.Delete(prev, true);
        }

        [Fact]
        public void FailingPrerequisite_StopsTheInstall_BeforeTheProgramFiles()
        {
            // The file name follows the OS bitness, so it replaces the prerequisite the installer
            // runs on this machine.
            string vcredist = Path.Combine(setupFolder, Environment.Is64BitOperatingSystem ? "vcredist_x64.exe" : "vcredist_x86.exe");
            // A shell script that exits with code 3; chmod below makes it executable so the
            // installer can start it.
            File.WriteAllText(vcredist, "#!/bin/sh\nexit 3\n");
            Process.Start("chmod", "+x \"" + vcredist + "\"").WaitForExit();
            try
            {
                string dest = fx.NewFolder();
                frmInstallMain frm = Wizard.Open();
                Wizard.Next(frm);
                frm.lbl_trgt_path.Text = dest;
                Wizard.Next(frm);

                Assert.Equal(new[] { "Renvolia Installation" }, Wizard.Next(frm));
                Assert.False(frm.Visible, "wizard closed");
                // The destination is never created because the install stops at the prerequisite.
                Assert.False(Directory.Exists(dest));
                // The single log row names the script and its exit code.
                Assert.Equal(new[] { "Installing Visual C++ 2013 runtime ... failed: " + vcredist + " ended with code 3" }, fx.LogMessages(dest));
            }
            finally
            {
                File.Delete(vcredist);
            }
        }

        [Fact]
        public void ClientInstall_WritesTheClientNumberForTheService()
        {
            string dest = fx.NewFolder();
            // Set before the direct call and reset in finally, since InstallParameter is static
            // and shared with other tests.
            InstallParameter.WebClientID = "7";
            try
            {
                Assert.True(Program.InstallPayLinqProgram(dest, false));
                // The whole file content is compared, so its exact format is fixed.
                Assert.Equal("<Config><ClientNo>7</ClientNo></Config>", File.ReadAllText(Path.Combine(dest, "AppConfig.mireno")));
            }
            finally
            {
                InstallParameter.WebClientID = "";
            }
        }
    }
}
