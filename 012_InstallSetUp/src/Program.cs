using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;

namespace InstallSetUp
{
    /// <summary>
    /// Starts the setup wizard and holds the install steps that frmInstallMain runs in order. The
    /// prerequisite installers and the SQLInstall folders sit beside this executable, as do the
    /// program files that are copied into the chosen folder.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The product's service name (033's installer registers it, with "_" and the client number
        /// for a client installation) and the folder name under Program Files.
        /// </summary>
        public const string PRODUCT_NAME = "Renvolia";

        private const string SERVICE_EXE = "BeldeTra.exe";
        private const string SQL_INSTANCE = "PAYLINQEXPRESS";

        /// <summary>
        /// The install log goes to the database that frmInstallMain reads the clients from, with the
        /// SQL login of the product's libraries.
        /// </summary>
        private const string DBCNN = @"Data Source=.\PAYLINQEXPRESS;Initial Catalog=MIRENOCloudDB;User ID=AppDbUser;Password=<db-password>;Connection Timeout=5";

        /// <summary>The prerequisite installers; they are not program files.</summary>
        private static readonly string[] PREREQUISITES =
        {
            "SQLSysClrTypes_x64.msi", "SQLSysClrTypes_x86.msi", "vcredist_x64.exe", "vcredist_x86.exe", "ReportViewer.msi",
            "sqlncli_x64.msi", "sqlncli_x86.msi", "SqlLocalDB_x64.MSI", "SqlLocalDB_x86.MSI"
        };

        private static readonly StringBuilder m_InstallLog = new StringBuilder();

        internal static string SetupFolder
        {
            get { return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location); }
        }

        /// <summary>This run's steps, also kept in InstallSetUp.log in the temp folder.</summary>
        internal static string InstallLog
        {
            get { return m_InstallLog.ToString(); }
        }

        internal static string ServiceName
        {
            get { return string.IsNullOrEmpty(InstallParameter.WebClientID) ? PRODUCT_NAME : PRODUCT_NAME + "_" + InstallParameter.WebClientID; }
        }

        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Modal, so that Cancel (DialogResult) and Close end the wizard.
            using (frmInstallMain frm = new frmInstallMain())
                frm.ShowDialog();
        }

        internal static void Log(string msg)
        {
            string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + msg;
            m_InstallLog.AppendLine(line);
            try
            {
                File.AppendAllText(Path.Combine(Path.GetTempPath(), "InstallSetUp.log"), line + Environment.NewLine);
            }
            catch (IOException)
            {
            }
        }

        /// <summary>
        /// Writes msg with this run's log to tblInstallLog. A database that can't be reached is
        /// noted in the file log only.
        /// </summary>
        public static bool WriteInstallDBLog(string msg)
        {
            Log(msg);
            try
            {
                using (SqlConnection dbCnn = new SqlConnection(DBCNN))
                {
                    dbCnn.Open();

                    SqlCommand dbCmd = dbCnn.CreateCommand();
                    dbCmd.CommandText = "INSERT INTO tblInstallLog (log_date, machine_name, client_no, install_folder, log_msg, log_detail) " +
                                        "VALUES (@log_date, @machine_name, @client_no, @install_folder, @log_msg, @log_detail)";
                    dbCmd.Parameters.AddWithValue("@log_date", DateTime.Now);
                    dbCmd.Parameters.AddWithValue("@machine_name", Environment.MachineName);
                    dbCmd.Parameters.AddWithValue("@client_no", InstallParameter.WebClientID);
                    dbCmd.Parameters.AddWithValue("@install_folder", InstallParameter.DestinationFolder);
                    dbCmd.Parameters.AddWithValue("@log_msg", msg);
                    dbCmd.Parameters.AddWithValue("@log_detail", InstallLog);
                    dbCmd.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception ex)
            {
                Log("Install log not written to the database: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// A previous installation is there when its service is registered or when the service
        /// program sits in the default folder. ErrorStr tells why the service manager could not be
        /// asked.
        /// </summary>
        public static bool IsIxtaLinInstalled(out string ErrorStr)
        {
            ErrorStr = string.Empty;
            try
            {
                using (ServiceController sc = new ServiceController(ServiceName))
                {
                    Log("Service " + ServiceName + " found (" + sc.Status + ")");
                    return true;
                }
            }
            catch (InvalidOperationException)
            {
                // not registered
            }
            catch (Exception ex)
            {
                ErrorStr = ex.Message;
                Log("Service manager not available: " + ex.Message);
            }

            return File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), PRODUCT_NAME, SERVICE_EXE));
        }

        /// <summary>
        /// Unregisters the previous service (its installer stops it first) and removes the previous
        /// program files from the destination; its data, logs and settings stay.
        /// </summary>
        public static bool UninstallPreviousPAYL()
        {
            string folder = InstallParameter.DestinationFolder;
            string exe = Path.Combine(folder, SERVICE_EXE);

            if (File.Exists(exe) &&
                !RunInstaller("Removing previous service ...", Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "InstallUtil.exe"), "/u \"" + exe + "\""))
                return false;

            if (!Directory.Exists(folder))
                return true;

            try
            {
                foreach (string f in Directory.GetFiles(folder).Where(x => x.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) ||
                                                                           x.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) ||
                                                                           x.EndsWith(".exe.config", StringComparison.OrdinalIgnoreCase)))
                    File.Delete(f);

                Log("Previous version removed from " + folder);
                return true;
            }
            catch (Exception ex)
            {
                WriteInstallDBLog("Previous version not removed: " + ex.Message);
                return false;
            }
        }

        public static bool InstallCLRTypes()
        {
            return RunMsi("Installing SQL Server CLR Types ...", Package("SQLSysClrTypes_x64.msi", "SQLSysClrTypes_x86.msi"), "");
        }

        public static bool InstallMSVC2013()
        {
            return RunInstaller("Installing Visual C++ 2013 runtime ...", Package("vcredist_x64.exe", "vcredist_x86.exe"), "/install /quiet /norestart");
        }

        public static bool InstallReportViewer()
        {
            return RunMsi("Installing Report Viewer ...", Path.Combine(SetupFolder, "ReportViewer.msi"), "");
        }

        public static bool SQLLocalDB_InstallNativeClient()
        {
            return RunMsi("Installing SQL Server Native Client ...", Package("sqlncli_x64.msi", "sqlncli_x86.msi"), "IACCEPTSQLNCLILICENSETERMS=YES");
        }

        public static bool InstallSQLLocalDB()
        {
            return RunMsi("Installing SQL Server LocalDB ...", Package("SqlLocalDB_x64.MSI", "SqlLocalDB_x86.MSI"), "IACCEPTSQLLOCALDBLICENSETERMS=YES");
        }

        /// <summary>
        /// Stops and deletes the previous LocalDB instance, when its shared entry is registered, so
        /// that the service creates it anew.
        /// </summary>
        public static bool RemovePreviousDatabase()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Shared Instances\" + SQL_INSTANCE, false))
            {
                if (key == null)
                {
                    Log("No previous LocalDB instance " + SQL_INSTANCE);
                    return true;
                }
            }

            RunInstaller("Stopping previous database ...", "SqlLocalDB.exe", "stop " + SQL_INSTANCE + " -k");
            return RunInstaller("Removing previous database ...", "SqlLocalDB.exe", "delete " + SQL_INSTANCE);
        }

        /// <summary>Installs the named instance PAYLINQEXPRESS from SQLInstall64 (64-bit) or SQLInstall.</summary>
        public static bool InstallPayLinqSQLExpressInstances()
        {
            string setup = Path.Combine(SetupFolder, "SQLInstall64", "setup.exe");
            if (!Environment.Is64BitOperatingSystem || !File.Exists(setup))
                setup = Path.Combine(SetupFolder, "SQLInstall", "setup.exe");

            return RunInstaller("Installing SQL Server Express (" + SQL_INSTANCE + ") ...", setup,
                "/Q /ACTION=Install /FEATURES=SQLENGINE /INSTANCENAME=" + SQL_INSTANCE + " /TCPENABLED=1 /BROWSERSVCSTARTUPTYPE=Automatic " +
                "/SQLSYSADMINACCOUNTS=\"BUILTIN\\Administrators\" /IACCEPTSQLSERVERLICENSETERMS");
        }

        /// <summary>
        /// Copies the program files beside the setup into folder, marks the database type there
        /// (sqlexp.d for SQL Express), writes the client number to AppConfig.mireno, and registers
        /// the service.
        /// </summary>
        public static bool InstallPayLinqProgram(string folder, bool sqlExpress)
        {
            try
            {
                Directory.CreateDirectory(folder);

                using (frmProgress frm = ShowProgress("Copying program files ..."))
                {
                    if (!Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar).Equals(SetupFolder, StringComparison.OrdinalIgnoreCase))
                    {
                        string self = Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location) + ".";
                        foreach (string f in Directory.GetFiles(SetupFolder))
                        {
                            string name = Path.GetFileName(f);
                            if (name.StartsWith(self, StringComparison.OrdinalIgnoreCase) ||
                                PREREQUISITES.Contains(name, StringComparer.OrdinalIgnoreCase))
                                continue;

                            File.Copy(f, Path.Combine(folder, name), true);
                            Application.DoEvents();
                        }
                    }
                }

                string sqlExp = Path.Combine(folder, "sqlexp.d");
                if (sqlExpress)
                    File.WriteAllText(sqlExp, "");
                else if (File.Exists(sqlExp))
                    File.Delete(sqlExp);

                if (!string.IsNullOrEmpty(InstallParameter.WebClientID))
                    File.WriteAllText(Path.Combine(folder, "AppConfig.mireno"), "<Config><ClientNo>" + InstallParameter.WebClientID + "</ClientNo></Config>");

                Log("Program files installed in " + folder);
            }
            catch (Exception ex)
            {
                WriteInstallDBLog("Program files not installed in " + folder + ": " + ex.Message);
                return false;
            }

            return RunInstaller("Registering service ...", Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "InstallUtil.exe"),
                                "\"" + Path.Combine(folder, SERVICE_EXE) + "\"");
        }

        public static void InstallThirdPartyFiles(string folder)
        {
            CopyFolder(Path.Combine(SetupFolder, "ThirdParty"), folder);
        }

        public static void InstallUserGuideFiles(string folder)
        {
            CopyFolder(Path.Combine(SetupFolder, "UserGuide"), Path.Combine(folder, "UserGuide"));
        }

        public static bool StartPAYLinqService()
        {
            try
            {
                using (ServiceController sc = new ServiceController(ServiceName))
                {
                    sc.Start();
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
                }
                Log("Service " + ServiceName + " started");
                return true;
            }
            catch (Exception ex)
            {
                Log("Service " + ServiceName + " not started: " + ex.Message);
                return false;
            }
        }

        /// <summary>The 64-bit package on a 64-bit system, else the 32-bit one.</summary>
        private static string Package(string x64, string x86)
        {
            return Path.Combine(SetupFolder, Environment.Is64BitOperatingSystem ? x64 : x86);
        }

        private static bool RunMsi(string step, string msi, string properties)
        {
            if (!File.Exists(msi))
                return RunInstaller(step, msi, "");

            return RunInstaller(step, "msiexec.exe", ("/i \"" + msi + "\" /qn /norestart " + properties).Trim());
        }

        /// <summary>
        /// Runs an installer and waits for it. A package that is not beside the setup, or a program
        /// that can't be started here, is logged and skipped; an installer's failure code fails the
        /// step (0, 1638 already installed, 1641 and 3010 restart needed are success).
        /// </summary>
        private static bool RunInstaller(string step, string fileName, string args)
        {
            if (Path.IsPathRooted(fileName) && !File.Exists(fileName))
            {
                Log(step + " skipped: " + fileName + " not found");
                return true;
            }

            try
            {
                using (frmProgress frm = ShowProgress(step))
                using (Process p = Process.Start(new ProcessStartInfo(fileName, args) { UseShellExecute = false, CreateNoWindow = true }))
                {
                    while (!p.HasExited)
                    {
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(100);
                    }

                    if (p.ExitCode == 0 || p.ExitCode == 1638 || p.ExitCode == 1641 || p.ExitCode == 3010)
                    {
                        Log(step + " done (" + p.ExitCode + ")");
                        return true;
                    }

                    WriteInstallDBLog(step + " failed: " + fileName + " ended with code " + p.ExitCode);
                    return false;
                }
            }
            catch (System.ComponentModel.Win32Exception ex)
            {
                Log(step + " skipped: " + fileName + " can't be started: " + ex.Message);
                return true;
            }
        }

        private static frmProgress ShowProgress(string step)
        {
            frmProgress frm = new frmProgress();
            frm.lbl_step.Text = step;
            frm.Show();
            Application.DoEvents();
            return frm;
        }

        private static void CopyFolder(string source, string target)
        {
            if (!Directory.Exists(source))
            {
                Log(source + " not found, nothing copied");
                return;
            }

            try
            {
                foreach (string f in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
                {
                    string dest = Path.Combine(target, f.Substring(source.Length + 1));
                    Directory.CreateDirectory(Path.GetDirectoryName(dest));
                    File.Copy(f, dest, true);
                }
                Log(source + " copied to " + target);
            }
            catch (Exception ex)
            {
                Log(source + " not copied to " + target + ": " + ex.Message);
            }
        }
    }
}
