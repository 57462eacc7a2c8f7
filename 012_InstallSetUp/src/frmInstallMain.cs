/*
 * A setup wizard that shows one step at a time from an ordered Steps list, where each entry pairs
 * a layout method that shows or hides that step's controls with an optional process method that
 * checks the input and stores it in InstallParameter. The constructor decides which steps exist
 * from a registry check and from installer folders and files next to the executable. Next runs the
 * current step's process, swaps layouts and, on reaching the last step, runs its process at once,
 * which starts the install. PerformInstall then calls the Program routines in a fixed order and
 * stops at most checked failures.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.IO;

namespace InstallSetUp
{
    public partial class frmInstallMain : Form
    {
        /// <summary>
        /// Used both to list clients not yet installed and to mark one installed; both callers
        /// swallow any exception, so a missing database gives an empty list or no update.
        /// </summary>
        private const string DBCNN = @"Data Source=.\PAYLINQEXPRESS;Initial Catalog=MIRENOCloudDB;Connection Timeout=30;Trusted_Connection=true";
        /// <summary>
        /// Client number to client name; it stays null until the client step is first laid out, so
        /// the query runs and the combo box is filled only once.
        /// </summary>
        private Dictionary<string, string> m_CompToInstall;

        /// <summary>
        /// Index into Steps of the step on screen; only the Next and Previous handlers change it.
        /// </summary>
        private int m_intTask = 0;
        private List<TasksParameter> Steps = new List<TasksParameter>();

        /// <summary>
        /// Program Files folder joined with the product name; it is also compared with the chosen
        /// path to decide whether the Default button shows.
        /// </summary>
        public string DefaultInstallationDirectory
        {
            get
            {
                return Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                    Program.PRODUCT_NAME).ToString();
            }
        }

        public frmInstallMain()
        {
            InitializeComponent();

            // When this registry check passes, client selection comes first, so WebClientID is
            // already set when the welcome step builds its text.
            if (RenvoliaCnvWebInstalled())
                Steps.Add(new TasksParameter(GetClientNo, SetClientNo));

            // Always present and has no process; its layout alone sets UnInstallPreviousMireno.
            Steps.Add(new TasksParameter(GetUninstall, null));

            // Without either SQLInstall folder beside the executable, SQLType is forced to 0 and
            // no database choice is offered.
            if (Directory.Exists(
                Path.Combine(
                    Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "SQLInstall")) ||
                    Directory.Exists(
                    Path.Combine(
                    Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "SQLInstall64")))
            {
                // The database type step is added only when the registry check fails and both
                // LocalDB installers are present; otherwise SQLType is fixed at 1.
                if (RenvoliaCnvWebInstalled() == false)
                {
                    if (File.Exists(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "SqlLocalDB_x64.MSI")) &&
                    File.Exists(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "SqlLocalDB_x86.MSI")))
                    {
                        this.Steps.Add(new TasksParameter(GetDBType, SetDBType));
                    }
                    else
                    {
                        InstallParameter.SQLType = 1;
                    }
                }
                else
                    InstallParameter.SQLType = 1;
            }
            else
            {
                InstallParameter.SQLType = 0;
            }
            // These three are always last, and the install step must stay final because
            // cmd_next_Click runs the last step's process as soon as it is reached.
            Steps.Add(new TasksParameter(GetInstallPath, SetInstallPath));
            Steps.Add(new TasksParameter(ShowSummary, null));
            Steps.Add(new TasksParameter(InstallStep, Installing));

            this.splitContainer1.IsSplitterFixed = true;

            this.SubscribeEvents();
        }

        private void SubscribeEvents()
        {
            // The Default button is wired here rather than in the designer code.
            this.button_SetInstallPathToDefault.Click += (e, h) =>
                {
                    ResetInstallationPathToDefault();
                };
        }

        private void frmInstallMain_Shown(object sender, EventArgs e)
        {
            // Only the first step's layout is entered; its process runs when Next is pressed.
            DoTaskLayout(0, true);
        }

        private void cmd_next_Click(object sender, EventArgs e)
        {
            // A process that returns false keeps the wizard on the current step; a null process
            // advances without checks.
            if (Steps[m_intTask].StepProcess != null)
                if (Steps[m_intTask].StepProcess() == false)
                    return;

            // Move to next step
            DoTaskLayout(m_intTask, false);

            ++m_intTask;

            // The old step's layout is left with false first, so the controls it made visible are
            // hidden before the next step shows its own.
            DoTaskLayout(m_intTask, true);

            // The final step's process runs without a further click, so the Next that leaves the
            // summary also starts Installing.
            if (m_intTask == (Steps.Count - 1))
            {
                Steps[m_intTask].StepProcess();
            }
        }

        /// <summary>
        /// There is no range check here; going below zero is prevented only because DoTaskLayout
        /// disables Previous on the first step.
        /// </summary>
        private void cmd_back_Click(object sender, EventArgs e)
        {
            DoTaskLayout(m_intTask, false);

            --m_intTask;

            DoTaskLayout(m_intTask, true);
        }

        private void cmd_cancel_Click(object sender, EventArgs e)
        {
            // Setting DialogResult on a form shown modally closes it.
            this.DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        /// Previous is enabled on any step after the first and Next on any but the last; with five
        /// steps, index 4 disables Next.
        /// </summary>
        private void DoTaskLayout(int TaskNumber, bool bEnter)
        {
            Steps[TaskNumber].StepLayout(bEnter);

            cmd_back.Enabled = TaskNumber > 0;

            cmd_next.Enabled = TaskNumber < (Steps.Count - 1);
        }

        // Layout Sections
        public void GetUninstall(bool Show)
        {
            string ErrorStr;
            // The outcome alone decides whether a previous installation is removed; the error text
            // is not used here.
            if (Program.IsIxtaLinInstalled(out ErrorStr))
            {
                if (!string.IsNullOrEmpty(InstallParameter.WebClientID))
                    lbl_step.Text = "Previous installation for client #" + InstallParameter.WebClientID + " was detected, it will be uninstalled. Click Next to continue";
                else
                    lbl_step.Text = "Previous installation was detected, it will be uninstalled. Click Next to continue";

                // Read later by ShowSummary and by PerformInstall.
                InstallParameter.UnInstallPreviousMireno = true;
            }
            else
            {
                if (!string.IsNullOrEmpty(InstallParameter.WebClientID))
                    lbl_step.Text = "Renvolia will be install for client #" + InstallParameter.WebClientID + ". Click Next to continue";
                else
                    lbl_step.Text = "Welcome to Renvolia. Click Next to continue";

                InstallParameter.UnInstallPreviousMireno = false;
            }
        }

        public void GetDBType(bool Show)
        {
            lbl_step.Text = "Database Type";
            grp_inst_option.Visible = Show;
            opt_exp.Visible = Show;
            opt_std.Visible = Show;

            // Standard is chosen by default only the first time; coming back keeps the earlier
            // choice.
            if (!(opt_std.Checked || opt_exp.Checked))
            {
                opt_std.Checked = true;
            }
        }

        private bool SetDBType()
        {
            // Express maps to 1 and Standard to 0, the same codes ShowSummary and PerformInstall
            // test.
            InstallParameter.SQLType = opt_exp.Checked ? 1 : 0;

            return true;
        }

        public void GetInstallPath(bool Show)
        {
            lbl_step.Text = "Destination Folder";
            grp_inst_option.Visible = Show;
            lbl_trgt_path.Visible = Show;
            cmd_chng_dir.Visible = Show;

            // Set Default Directory
            if (lbl_trgt_path.Text == "")
                lbl_trgt_path.Text = this.DefaultInstallationDirectory;
        }

        public bool SetInstallPath()
        {
            // The label text is the only place the chosen path lives until this step is left
            // through Next.
            InstallParameter.DestinationFolder = lbl_trgt_path.Text;
            return true;
        }

        private void cmd_chng_dir_Click(object sender, EventArgs e)
        {
            fld_brower.Description = "Browse to destination installation folder";
            fld_brower.SelectedPath = lbl_trgt_path.Text;

            if (fld_brower.ShowDialog() == DialogResult.OK)
            {
                if (!string.IsNullOrEmpty(fld_brower.SelectedPath))
                {
                    // A chosen folder that does not already end with the product name
                    // (case-insensitive) gets it appended, so picking C:\Apps yields C:\Apps
                    // joined with the product name.
                    if (!fld_brower.SelectedPath.EndsWith(string.Join(@"\", Program.PRODUCT_NAME), StringComparison.InvariantCultureIgnoreCase))
                        lbl_trgt_path.Text = Path.Combine(fld_brower.SelectedPath, Program.PRODUCT_NAME);
                    else
                        lbl_trgt_path.Text = fld_brower.SelectedPath;

                    // Default shows only when the path differs from the default by an ordinal,
                    // case-sensitive comparison.
                    this.button_SetInstallPathToDefault.Visible =
                        !this.lbl_trgt_path.Text.Equals(this.DefaultInstallationDirectory);
                }
            }
        }

        private void ResetInstallationPathToDefault()
        {
            this.Cursor = Cursors.WaitCursor;
            lbl_trgt_path.Text = this.DefaultInstallationDirectory;
            this.button_SetInstallPathToDefault.Visible = false;
            this.Cursor = Cursors.Default;
        }

        public void ShowSummary(bool Show)
        {
            lbl_step.Text = "Installation Summary";
            grp_inst_option.Visible = Show;
            lbl_summary.Visible = Show;
            // The summary label fills the option group; its Dock is not reset when the step is
            // left.
            lbl_summary.Dock = DockStyle.Fill;

            // Built from InstallParameter rather than the controls, so it shows what earlier
            // process methods stored; the client and uninstall lines appear only when they apply,
            // and the database name comes from the radio button text.
            lbl_summary.Text = "\r\n" +
                (!string.IsNullOrEmpty(InstallParameter.WebClientID) ? "Client #:\r\n          " + InstallParameter.WebClientID + "\r\n" : "") +
                (InstallParameter.UnInstallPreviousMireno ? "Uninstall previous version:\r\n          Yes\r\n" : "") +
                "Database Type:\r\n          " + (InstallParameter.SQLType == 0 ? opt_std.Text : opt_exp.Text) + "\r\n" +
                "Destination Folder:\r\n          " + InstallParameter.DestinationFolder + "\r\n";
        }

        public void InstallStep(bool Show)
        {
            lbl_step.Text = "Continue with installation ...";
        }

        public void GetClientNo(bool Show)
        {
            lbl_step.Text = "Select Client Number";

            // Loaded on first entry only, so revisiting the step does not add duplicate items.
            if (this.m_CompToInstall == null)
            {
                this.m_CompToInstall = GetNotInstalledComp();

                foreach (var e in m_CompToInstall)
                    this.cboClientList.Items.Add(e.Value);
            }

            grp_inst_option.Visible = Show;
            cboClientList.Visible = Show;

            if (Show)
            {
                this.cboClientList.Focus();

                if (string.IsNullOrEmpty(cboClientList.Text) &&
                    !string.IsNullOrEmpty(InstallParameter.WebClientID))
                {
                    // Preselects the name for an already known WebClientID; the dictionary indexer
                    // throws if that ID is not among the uninstalled clients.
                    this.cboClientList.SelectedItem = this.m_CompToInstall[InstallParameter.WebClientID];
                }
            }
        }

        public bool SetClientNo()
        {
            // With nothing selected the wizard stays on this step.
            if (cboClientList.SelectedIndex < 0)
            {
                cboClientList.Focus();
                return false;
            }

            // client no
            string strConcertoClientNo = m_CompToInstall.FirstOrDefault(x => x.Value == (string)cboClientList.SelectedItem).Key;

            // The number is found by reverse lookup on the displayed name, so if two clients share
            // a name the first match returned is used.
            if (!string.IsNullOrEmpty(strConcertoClientNo))
                InstallParameter.WebClientID = strConcertoClientNo;

            return true;
        }

        public bool Installing()
        {
            try
            {
                // Cancel and Previous stay disabled while installing; the finally block turns them
                // back on even when an exception escapes.
                cmd_cancel.Enabled = false;
                cmd_back.Enabled = false;

                if (PerformInstall())
                {
                    Program.WriteInstallDBLog("Installation complete");

                    MessageBox.Show("Installation completed successfully",
                                    "Renvolia Installation",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information);
                }
                else
                {
                    MessageBox.Show("Installation completed with error",
                                    "Renvolia Installation",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information);

                    // On failure the form goes through the Cancel button before closing, so the
                    // dialog result is Cancel.
                    this.cmd_cancel.PerformClick();
                }

                this.Close();

                return true;
            }
            catch
            {
                throw;
            }
            finally
            {
                cmd_cancel.Enabled = true;
                cmd_back.Enabled = true;
            }
        }

        /// <summary>
        /// Performs the installation of Renvolia.
        /// </summary>
        /// <returns>True if installation successful; otherwise, false.</returns>
        private bool PerformInstall()
        {
            #region Uninstall existing SQL

            // A previous install with the sqlexp.d marker in the destination folder must be redone
            // as Express (1), otherwise as Standard (0); a mismatch aborts before anything is
            // removed.
            if (InstallParameter.UnInstallPreviousMireno)
            {
                //previous installation found, remove it
                if (File.Exists(Path.Combine(InstallParameter.DestinationFolder, "sqlexp.d")))
                {
                    if (InstallParameter.SQLType != 1)
                    {
                        MessageBox.Show("You must select the same version of SQL " +
                                        "when installing over top of previous version.");
                        return false;
                    }
                }
                else
                {
                    if (InstallParameter.SQLType != 0)
                    {
                        MessageBox.Show("You must select the same version of SQL " +
                                        "when installing over top of previous version.");
                        return false;
                    }
                }
            }

            if (InstallParameter.UnInstallPreviousMireno)
            {
                // Removal happens only after the version check above has passed.
                if (!Program.UninstallPreviousPAYL())
                    return false;
            }

            #endregion

            #region Installing SQL Types

            // Each prerequisite returning false ends the install at that point.
            if (!Program.InstallCLRTypes())
                return false;

            if (!Program.InstallMSVC2013())
                return false;

            if (!Program.InstallReportViewer())
                return false;

            // Standard installs the native client and LocalDB and removes the previous database;
            // Express instead installs the SQL Express instances.
            if (InstallParameter.SQLType == 0)
            {
                if (!Program.SQLLocalDB_InstallNativeClient())
                    return false;

                if (!Program.InstallSQLLocalDB())
                    return false;

                if (!Program.RemovePreviousDatabase())
                    return false;
            }
            else
            {
                if (!Program.InstallPayLinqSQLExpressInstances())
                    return false;
            }

            #endregion

            // The second argument is true for Express.
            if (!Program.InstallPayLinqProgram(InstallParameter.DestinationFolder,
                                               InstallParameter.SQLType == 1))
            {
                return false;
            }

            #region Configure DelayedAutostart for windows 10

            //Only for windows 10 and later
            if (Environment.OSVersion.Version.Major >= 10)
            {
                // Runs sc to switch the service to delayed automatic start, waits up to five
                // seconds and does not check the exit code.
                var process = new System.Diagnostics.Process()
                {
                    StartInfo = { FileName = "sc", Arguments = string.Format("config \"{0}\" start= delayed-auto", Program.PRODUCT_NAME) }
                };

                process.Start();
                process.WaitForExit(5000);
            }

            #endregion

            // The results of these two calls are not checked.
            Program.InstallThirdPartyFiles(InstallParameter.DestinationFolder);

            Program.InstallUserGuideFiles(InstallParameter.DestinationFolder);

            // Marks the client installed so it drops out of the list on later runs.
            if (!string.IsNullOrEmpty(InstallParameter.WebClientID))
                MarkCompInstalled(InstallParameter.WebClientID);

            // The service starts last, once program and extra files are in place; its result is
            // not checked.
            Program.StartPAYLinqService();

            return true;
        }

        private bool RenvoliaCnvWebInstalled()
        {
            // Looked up in the 64-bit view first, then the 32-bit view.
            const string RenvoliaCnvWebRegPath = @"SOFTWARE\Renvolia Inc.\Renvolia Converter Web";
            RegistryKey key = null;

            try
            {
                key = Registry.LocalMachine.OpenSubKey(RenvoliaCnvWebRegPath, false);

                // On a 64-bit OS the 32-bit view is tried next, giving
                // SOFTWARE\Wow6432Node\Renvolia Inc.\Renvolia Converter Web.
                if (key == null && Environment.Is64BitOperatingSystem)
                    key = Registry.LocalMachine.OpenSubKey(
                        RenvoliaCnvWebRegPath.Insert(RenvoliaCnvWebRegPath.IndexOf("SOFTWARE") + "SOFTWARE".Length, @"\Wow6432Node"),
                        false);

                // True only when Installed is the string "1"; a non-string value fails the as-cast
                // and gives false.
                return (key != null && key.GetValue("Installed") != null && (key.GetValue("Installed") as string) == "1");
            }
            finally
            {
                // Closes the key whichever view opened it.
                if (key != null)
                    key.Close();
            }
        }

        /// <summary>
        /// Any failure, including a duplicate client_no from Add, is swallowed and whatever was
        /// read so far is returned.
        /// </summary>
        private Dictionary<string, string> GetNotInstalledComp()
        {
            Dictionary<string, string> Comp = new Dictionary<string, string>();

            try
            {
                //Open Connection
                using (SqlConnection dbCnn = new SqlConnection(DBCNN))
                {
                    dbCnn.Open();

                    SqlCommand dbCmd = dbCnn.CreateCommand();

                    // Ordered by client_no, so the combo box lists names in that order.
                    dbCmd.CommandText = "SELECT client_no, client_name FROM tblClientInfo WHERE installed = 0 ORDER BY client_no";
                    using (SqlDataReader DR = dbCmd.ExecuteReader())
                    {
                        if (DR.HasRows)
                        {
                            while (DR.Read())
                            {
                                Comp.Add(DR.GetString(0), DR.GetString(1));
                            }
                        }
                    }

                    dbCnn.Close();
                }
            }
            catch
            {
                // no db exists
            }

            return Comp;
        }

        /// <summary>
        /// Any failure is ignored, so a missing database leaves the install result unchanged.
        /// </summary>
        private void MarkCompInstalled(string compID)
        {
            //Open Connection
            using (SqlConnection dbCnn = new SqlConnection(DBCNN))
            {
                try
                {
                    dbCnn.Open();

                    SqlCommand dbCmd = dbCnn.CreateCommand();

                    dbCmd.CommandText = "UPDATE tblClientInfo SET installed = 1 WHERE client_no = @client_no";
                    // The client number is sent as a parameter instead of being joined into the
                    // SQL text.
                    dbCmd.Parameters.AddWithValue("@client_no", compID);
                    dbCmd.ExecuteNonQuery();

                    dbCnn.Close();
                }
                catch
                {
                    // no db exists
                }
            }
        }

        #region Installation Parameters
        /// <summary>
        /// Layout callback: true when a step is entered, false when it is left.
        /// </summary>
        public delegate void StepLayOut(bool Enter);

        /// <summary>
        /// Process callback; returning false blocks moving to the next step.
        /// </summary>
        public delegate bool StepJob();

        /// <summary>
        /// One wizard step; a null StepProcess means Next advances without checks.
        /// </summary>
        public struct TasksParameter
        {
            public StepLayOut StepLayout;
            public StepJob StepProcess;

            public TasksParameter(StepLayOut LOut, StepJob TProc)
            {
                this.StepLayout = LOut;
                this.StepProcess = TProc;
            }
        }
        #endregion

        #region Disposal

        /// <summary>
        /// Disposes designer components before the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
    }
}
