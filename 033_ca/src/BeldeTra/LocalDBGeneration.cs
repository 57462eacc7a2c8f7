/*
 * Manages a SQL Server LocalDB shared instance by running SqlLocalDB.exe through
 * Tools.ExecuteProcess, and builds, backs up and restores the application database over SqlClient.
 * ValidateDBIntance looks for the instance's Shared Instances registry key and creates and shares
 * the instance through CreateLocalRenvoliaIntance if the key is missing. It then copies the
 * instance folder back from C:\windows.old when needed and starts the instance. CreateDatabase
 * connects to master through CnnString and chains the base class's CreateNewDatabase and
 * CreateDBFromScript with RebuildUser. BackupDatabase keeps the previous .bak as .old until the
 * new backup succeeds. RunDBRestore and StopDBService work on the Data folder beside the executing
 * assembly, and ChkIfDBExist reads the m_strDBPath and m_strDBFName fields from the base class.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using Microsoft.Win32;
using PayLTool;

namespace BeldeTra
{
    /// <summary>
    /// LocalDB implementation of DBGatewayInt; every instance-level action shells out to
    /// SqlLocalDB.exe, while database-level actions use SQL commands over the master connection.
    /// </summary>
    class LocalDBGeneration : DBGatewayInt
    {
        #region Constant
        /// <summary>
        /// BackupDatabase writes the backup to this file name under
        /// GlobalParams.PAYLSetup.DBBackupPath; OLD_BK_NAME holds the previous backup only while a
        /// new one is being written.
        /// </summary>
        private const string BK_NAME = "PTreeDB.bak";
        private const string OLD_BK_NAME = "PTreeDB.old";
        #endregion

        /// <summary>
        /// Returns the status of the database
        /// </summary>
        public override bool DatabaseOnline
        {
            // Evaluated on every read by opening a new connection, so a read can block for up to
            // the 15-second connection timeout in CnnString when the instance is down.
            get { return GetIsDatabaseReady(); }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public LocalDBGeneration() { }

        /// <summary>
        /// This method checks to see if the database instance exists
        /// and will create a new one should one not exist.
        /// </summary>
        /// <returns>bool indicating if the database instance exists</returns>
        public override bool ValidateDBIntance()
        {
            // Declared outside the try block so the finally block can close whichever registry
            // view ended up supplying the key.
            RegistryKey objKey = null;
            string strErr;
            // This single ProcessStartInfo is set up once; only its Arguments change before the
            // "start" call further down.
            ProcessStartInfo objRDPInfo = new ProcessStartInfo();
            Tools objTools = new Tools();

            try
            {
                //Set configuration of process info
                objRDPInfo.FileName = "SqlLocalDB.exe";
                objRDPInfo.UseShellExecute = true;
                objRDPInfo.WindowStyle = ProcessWindowStyle.Hidden;

                Logger.WriteDebugLog("ValidateDBIntance: Verifying LocalDB registry entry");

                //Search in local machine registry filter on global DB instance
                objKey = Registry.LocalMachine.OpenSubKey(
                    @"SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Shared Instances\" + APPConnstant.PAYLINQ_DATASOURCE, false);
                // Registry.LocalMachine follows the process bitness, so a 32-bit process is
                // redirected to the WOW6432Node view; when the key is not there, the explicit
                // 64-bit view is tried next.
                if (objKey == null)
                {
                    //Search in 64-bit registry filter on global DB instance
                    using (RegistryKey objBaseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64))
                    {
                        // The returned subkey has its own handle, so disposing objBaseKey at the
                        // end of the using block leaves objKey open until the finally block.
                        objKey = objBaseKey.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Shared Instances\" + APPConnstant.PAYLINQ_DATASOURCE, false);
                    }
                }


                // A null key in both views means no shared instance is registered. A failed
                // creation throws, the outer catch logs it, and the method returns false.
                if (objKey == null)
                {
                    Logger.WriteDebugLog("ValidateDBIntance: LocalDB registry entry does not exist.  Creating new Renvolia database instance");
                    //No local db instance found, create new global one
                    if (!CreateLocalRenvoliaIntance())
                    {
                        Logger.WriteDebugLog("ValidateDBIntance: Database creation failed");
                        throw new Exception("Failed to create Renvolia database instance");
                    }
                }

                string strWinInstanceFolder = string.Empty;
                string strWinOldInstanceFolder = string.Empty;
                
                //OS is 64-bit operating system
                bool is64bit = System.Environment.Is64BitOperatingSystem;

                // Only the path to the current instance folder depends on OS bitness; both
                // branches use the same windows.old path.
                if (is64bit) {
                    // Sysnative lets a 32-bit process reach the real System32 folder, which the
                    // file system redirector would otherwise map to SysWOW64.
                    strWinInstanceFolder = "c:\\windows\\Sysnative\\config\\systemprofile\\appdata\\Local\\Microsoft\\Microsoft SQL Server Local DB\\Instances\\PAYLINQEXPRESS";
                    strWinOldInstanceFolder = @"C:\windows.old\system32\config\systemprofile\appdata\Local\Microsoft\Microsoft SQL Server Local DB\Instances\PAYLINQEXPRESS";
                }
                else {
                    strWinInstanceFolder = @"C:\windows\system32\config\systemprofile\appdata\Local\Microsoft\Microsoft SQL Server Local DB\Instances\PAYLINQEXPRESS";
                    strWinOldInstanceFolder = @"C:\windows.old\system32\config\systemprofile\appdata\Local\Microsoft\Microsoft SQL Server Local DB\Instances\PAYLINQEXPRESS";
                }

                //RESTORATION SEQUENCE:
                //----------------------
                //
                //1) CHECK IF INSTANCE FOLDER EXISTS...
                //
                //2) IF INSTANCE FOLDER EXISTS, CONTINUE...
                //
                //3) IF INSTANCE FOLDER DOES NOT EXIST...
                //
                //4) CHECK TO SEE IF OLD INSTANCE FOLDER (DONE BY WINDOWS UPGRADE PROCESS INTO \WINDOWS.OLD)
                //
                //5) IF WINDOWS.OLD CAPTURED THE INSTANCE FOLDER, RESTORE INSTANCE FOLDER AND FILES.
                //
                //6) IF WINDOWS.OLD DOES NOT EXIST THEN LEAVE IT BE.
                try
                {

                    DirectoryInfo objWinInstanceDir = new DirectoryInfo(strWinInstanceFolder);
                    DirectoryInfo objWinOldInstanceDir = new DirectoryInfo(strWinOldInstanceFolder);


                    objWinInstanceDir.Refresh();
                    objWinOldInstanceDir.Refresh();

                    //Check for Data folder (Instance)
                    if ( (!Directory.Exists(strWinInstanceFolder)) && (Directory.Exists(strWinOldInstanceFolder)))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "LocalDB instance data moved to WINDOWS.OLD.  Attempting to restore.");

                        //RECREATE DIRECTORY
                        PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Recreating directory " + strWinInstanceFolder);
                        // CreateDirectory also creates any missing parent folders along the
                        // systemprofile path.
                        Directory.CreateDirectory(strWinInstanceFolder);

                        //Recheck
                        objWinInstanceDir = new DirectoryInfo(strWinInstanceFolder);

                        //COPY CONTENTS OVER TO INSTANCE FOLDER
                        foreach (string file in Directory.GetFiles(strWinOldInstanceFolder))
                        {
                            string strFileName = Path.GetFileName(file);
                            PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Restoring file => " + strFileName);
                            // Only top-level files are copied, because GetFiles does not recurse.
                            // Copy does not overwrite, which holds here because the target folder
                            // was just created empty.
                            File.Copy(file, Path.Combine(strWinInstanceFolder, strFileName));
                        }

                        PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "LocalDB instance data successfully restored.");
                    }

                }
                catch (Exception)
                {
                    //FAILED
                    PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Failed to restore Database Instance files");
                    //SHUT THE SERVICE DOWN
                    throw new Exception("Failed to restore database instance data");
                }

                //Set process args and execute shell process
                objRDPInfo.Arguments = "start " + APPConnstant.PAYLINQ_DATASOURCE;
                // The instance is started after any create or restore step, so it comes up with
                // the copied instance files already in place. A failed start throws with the error
                // text returned by ExecuteProcess.
                if (!objTools.ExecuteProcess(objRDPInfo, -1, out strErr))
                {
                    Logger.WriteDebugLog("ValidateDBIntance: Failed to start Renvolia database");
                    throw new Exception("Failed to start Renvolia database instance\n" + strErr);
                }

                // Returns true only when the registry check, the optional creation and restore,
                // and the start have all completed without an exception.
                return true;
            }
            catch (Exception ex)
            {
                // Every failure in this method ends here: it is logged, the finally block closes
                // the key, and the method returns false.
                Logger.WriteDebugLog(string.Format("ValidateDBIntance: Exception thrown {0}", ex.ToString()));
            }
            finally
            {
                if (objKey != null)
                {
                    objKey.Close();
                    objKey.Dispose();
                }
            }

            //Failed to validate existance of Local db instance
            return false;
        }

        /// <summary>
        /// Runs "create" and then "share", passing the same name as both the private and the shared
        /// name. Sharing registers the instance under the Shared Instances key that
        /// ValidateDBIntance and StopDBService look for, and makes it reachable through the
        /// (LocalDB)\.\ form used in CnnString. A failed step throws with ExecuteProcess's error
        /// text, and the share step is not attempted if creation fails.
        /// </summary>
        public bool CreateLocalRenvoliaIntance()
        {
            ProcessStartInfo objRDPInfo = new ProcessStartInfo();
            Tools objTools = new Tools();

            try
            {
                //Set configuration of process info
                objRDPInfo.FileName = "SqlLocalDB.exe";
                objRDPInfo.UseShellExecute = true;
                objRDPInfo.WindowStyle = ProcessWindowStyle.Hidden;
                objRDPInfo.Arguments = "Create " + APPConnstant.PAYLINQ_DATASOURCE;

                string strErr;
                if (!objTools.ExecuteProcess(objRDPInfo, -1, out strErr))
                {
                    Logger.WriteDebugLog("CreateLocalRenvoliaIntance: Failed to create database instance");
                    throw new Exception("Failed to create " + APPConnstant.PAYLINQ_DATASOURCE + " database instance\n" + strErr);
                }
                else
                    Logger.WriteDebugLog("CreateLocalRenvoliaIntance: Database instance created successfully");
        
                //Set configuration of process info
                objRDPInfo.Arguments = "share " + APPConnstant.PAYLINQ_DATASOURCE + " " + APPConnstant.PAYLINQ_DATASOURCE;

                // The same ProcessStartInfo is reused with only its Arguments replaced, so the
                // hidden-window and shell-execute settings carry over.
                if (!objTools.ExecuteProcess(objRDPInfo, -1, out strErr))
                {
                    Logger.WriteDebugLog("CreateLocalRenvoliaIntance: Failed to share database instance");
                    throw new Exception("Failed to share " + APPConnstant.PAYLINQ_DATASOURCE + " database instance\n" + strErr);
                }
                else
                    Logger.WriteDebugLog("CreateLocalRenvoliaIntance: Database instance shared successfully");

                return true;
            }
            catch
            {
                // Rethrows without wrapping so ValidateDBIntance receives the original exception
                // and stack.
                throw;
            }
        }

        /// <summary>
        /// Checks only that the data file exists on disk at m_strDBPath\Data\m_strDBFName; it does
        /// not ask the engine whether the database is attached. For example, a path of C:\App and a
        /// file name of X.mdf give C:\App\Data\X.mdf.
        /// </summary>
        public override bool ChkIfDBExist()
        {
            try
            {
                //Check if path for db exist

                string strDBPathName = Path.Combine(m_strDBPath, "Data", m_strDBFName);
                bool bRet = File.Exists(strDBPathName);

                if (bRet)
                    Logger.WriteDebugLog("ChkIfDBExist: Existing database files found");
                else
                    Logger.WriteDebugLog("ChkIfDBExist: Existing Database files could not be found (" + strDBPathName + ")");

                return bRet;
            }
            catch
            {
                Logger.WriteDebugLog("ChkIfDBExist: Exception thrown");
                throw;
            }
        }

        /// <summary>
        /// Acts only when the instance's registry key is found. It stops the instance with a 300
        /// timeout value and deletes the instance only when the stop succeeded and bDeleteInstance
        /// is true. Before deleting, it copies the Data folder beside the assembly into a
        /// timestamped backup folder. Every exception is logged rather than thrown, so callers
        /// cannot tell success from failure.
        /// </summary>
        public override void StopDBService(bool bDeleteInstance)
        {
            Tools objTools = new Tools();
            RegistryKey regInstance = null;
            ProcessStartInfo objLocaldbInfo = new ProcessStartInfo();
            string strErr;

            try
            {
                if (bDeleteInstance)
                {
                    Logger.WriteDebugLog("StopDBService: DeleteInstance is TRUE");
                }

                Logger.WriteDebugLog("StopDBService: Checking LocalDB registry entry");
               
                //Search in 32-bit registry filter on specific DB instance
                regInstance = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Shared Instances\" + APPConnstant.PAYLINQ_DATASOURCE, false);

                if (regInstance == null)
                {
                    //Search in 64-bit registry filter on specific DB instance
                    RegistryKey regTmpKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
                    regInstance = regTmpKey.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Shared Instances\" + APPConnstant.PAYLINQ_DATASOURCE, false);
                    Logger.WriteDebugLog("StopDBService: 64-bit Registry entry found");
                }
                else
                {
                    Logger.WriteDebugLog("StopDBService: 32-bit Registry entry found");
                }

                // With no registry key in either view, there is no shared instance to stop, and
                // the method falls through to the finally block without running SqlLocalDB.exe.
                if (regInstance != null)
                {
                    //Set local DB process info
                    objLocaldbInfo.FileName = "SqlLocalDB.exe";
                    objLocaldbInfo.UseShellExecute = true;
                    objLocaldbInfo.WindowStyle = ProcessWindowStyle.Hidden;

                    objLocaldbInfo.Arguments = "stop " + APPConnstant.PAYLINQ_DATASOURCE;

                    // A failed stop also skips deletion, so the instance is not deleted while it
                    // may still be running.
                    if (!objTools.ExecuteProcess(objLocaldbInfo, 300, out strErr))
                    {
                        Logger.WriteDebugLog("StopDBService: Failed to stop LocalDB instance");
                    }
                    else
                    {
                        Logger.WriteDebugLog("StopDBService: LocalDB instance stopped");

                        if (bDeleteInstance)
                        {
                            try
                            {
                                string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                                string dataPath = System.IO.Path.Combine(path, "Data");

                                if (Directory.Exists(dataPath))
                                {
                                    // The time uses dots instead of colons because colons are not
                                    // allowed in Windows folder names. A second call within the
                                    // same second reuses the folder, and each non-overwriting Copy
                                    // then fails and is logged per file.
                                    string backupPath = Path.Combine(path, string.Format("DBBackup (AUTORECOVERY) - {0}", DateTime.Now.ToString("yyyy-MM-dd HH.mm.ss")));
                                    try
                                    {
                                        Directory.CreateDirectory(backupPath);
                                        if (Directory.Exists(backupPath))
                                        {
                                            foreach (string file in Directory.GetFiles(dataPath))
                                            {
                                                string strFileName = Path.GetFileName(file);
                                                try
                                                {
                                                    // Each file has its own try block, so one locked or
                                                    // failing file does not stop the others from being
                                                    // backed up. The backup is best effort, and deletion
                                                    // goes ahead even when some copies failed.
                                                    File.Copy(file, Path.Combine(backupPath, strFileName));
                                                }
                                                catch (Exception)
                                                {

                                                    Logger.WriteDebugLog(string.Format("StopDBService: Unable to backup file '{0}' to '{1}'", file, strFileName));
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // If the backup folder cannot be created, the failure is
                                        // logged and the instance is still deleted.
                                        Logger.WriteDebugLog(string.Format("StopDBService: Unable to create backup folder for Data directory ('{0}')", backupPath));
                                    }
                                }

                                Logger.WriteDebugLog("StopDBService: Deleting database instance");

                                // Deletion reuses the same process settings and runs only after a
                                // successful stop.
                                objLocaldbInfo.Arguments = "delete " + APPConnstant.PAYLINQ_DATASOURCE;

                                if (!objTools.ExecuteProcess(objLocaldbInfo, 300, out strErr))
                                {
                                    Logger.WriteDebugLog("StopDBService: Failed to delete database instance");
                                }
                                else
                                {
                                    Logger.WriteDebugLog("StopDBService: Database instance deleted");
                                }
                            }
                            catch (Exception)
                            {
                                // An exception during backup or deletion is logged and not
                                // rethrown; the outer finally block still closes the registry key.
                                Logger.WriteErrorLog("Exception deleting Database Instance");
                            }
                        }
                
                    }
                }
            }
            catch (Exception)
            {
                Logger.WriteErrorLog("Exception stopping Database Instance");
            }
            finally
            {
                if (regInstance != null)
                {
                    regInstance.Close();
                    regInstance.Dispose();
                }
            }
        }

        /// <summary>
        /// Connects to master, creates the database, switches to it, runs the build script and then
        /// RebuildUser, all on one connection. Any failure after the database was created drops it,
        /// so a half-built database is not left behind. The inner catch rethrows to the outer
        /// catch, which returns false; the outer catch also handles a connection failure or a
        /// failed DROP.
        /// </summary>
        public override bool CreateDatabase()
        {
            SqlConnection objCnn = null;
            SqlCommand objCmd = null;
            bool bNewDB = false;
            try
            {
                //Open Connection
                using (objCnn = new SqlConnection(CnnString))
                {
                    objCnn.Open();
                    //Return sql command
                    using (objCmd = objCnn.CreateCommand())
                    {
                        try
                        {
                            Logger.WriteDebugLog("CreateDatabase: Creating database");

                            //Called to create database and associated file
                            CreateNewDatabase(objCmd);

                            Logger.WriteDebugLog("CreateDatabase: Database created");

                            // Set only after CreateNewDatabase returns, so a failure inside it
                            // does not drop a database this call did not create.
                            bNewDB = true;

                            //Use db
                            objCmd.CommandText = "USE " + APPConnstant.PAYLINQ_DBNAME;
                            // Switching databases makes the script's tables, triggers and other
                            // objects land in the new database instead of master.
                            objCmd.ExecuteNonQuery();

                            Logger.WriteDebugLog("CreateDatabase: Building database");

                            //Called to create tables, triggers and other object from DB script
                            CreateDBFromScript(objCmd);

                            // Runs on the same connection, so a failure here also leads to the
                            // database being dropped by the catch below.
                            RebuildUser(objCnn);

                            Logger.WriteDebugLog("CreateDatabase: Database built");

                            return true;
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteDebugLog(string.Format("CreateDatabase: Exception creating/building database {0}", ex.ToString()));

                            Logger.WriteErrorLog(ex.ToString());
                            if (bNewDB)
                            {
                                Logger.WriteDebugLog(string.Format("CreateDatabase: Deleting database (post-exception)", ex.ToString()));
                                //Remove db if error
                                objCmd.CommandText = "USE MASTER; DROP DATABASE " + APPConnstant.PAYLINQ_DBNAME;
                                objCmd.ExecuteNonQuery();
                                Logger.WriteDebugLog(string.Format("CreateDatabase: Deleting database (post-exception) complete", ex.ToString()));
                            }
                            throw;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteDebugLog(string.Format("CreateDatabase: Deleting database (post-exception)", ex.ToString()));
                Logger.WriteErrorLog(ex.ToString());

                return false;
            }
            finally
            {
                if (objCmd != null)
                {
                    objCmd.Dispose();
                }
            }
        }

        /// <summary>
        /// Sets the connection string for the local database environment
        /// </summary>
        public override string CnnString
        {
            // The (LocalDB)\.\ prefix addresses the shared instance name set by
            // CreateLocalRenvoliaIntance. Integrated security means no SQL login is needed, and
            // master is the initial catalog so the connection works before the application
            // database exists.
            get { return @"Server=(LocalDB)\.\" + APPConnstant.PAYLINQ_DATASOURCE + ";Initial Catalog=MASTER;Integrated Security=true;Connection Timeout=15;"; }
        }

        /// <summary>
        /// Creates the PLSoftAD login with a password decoded as ASCII from APPConnstant.PAY_PD,
        /// adds it to sysadmin, makes it the database owner, sets the sa password from
        /// APPConnstant.SSA_PD and then changes server options. The first two steps swallow errors,
        /// so a rebuild still continues when the login or role membership already exists. The later
        /// steps throw to CreateDatabase, which then drops the database.
        /// </summary>
        private void RebuildUser(SqlConnection objCnn)
        {
            using (SqlCommand objCmd = objCnn.CreateCommand())
            {
                //Create user and set as owner
                try
                {
                    objCmd.CommandText = "USE MASTER; CREATE LOGIN [PLSoftAD] WITH PASSWORD=N'" + Encoding.ASCII.GetString(APPConnstant.PAY_PD) + "', DEFAULT_DATABASE=[" + APPConnstant.PAYLINQ_DBNAME + "], CHECK_EXPIRATION=OFF, CHECK_POLICY=OFF";
                    objCmd.ExecuteNonQuery();
                }
                catch { }

                try
                {
                    //Add user to sysadmin group
                    objCmd.CommandText = "EXEC sp_addsrvrolemember [PLSoftAD], 'sysadmin'";
                    objCmd.ExecuteNonQuery();
                }
                catch { }

                objCmd.CommandText = "USE " + APPConnstant.PAYLINQ_DBNAME + "; exec sp_changedbowner 'PLSoftAD'";
                objCmd.ExecuteNonQuery();

                //Change SA password
                objCmd.CommandText = "USE MASTER; ALTER LOGIN [sa] WITH PASSWORD=N'" + Encoding.ASCII.GetString(APPConnstant.SSA_PD) + "'";
                objCmd.ExecuteNonQuery();

                //Change DB properties
                objCmd.CommandText = @"EXEC sp_configure 'show advanced options', 1;RECONFIGURE;";
                objCmd.ExecuteNonQuery();
                objCmd.CommandText = @"EXEC sp_configure 'user instance timeout', 65535; RECONFIGURE;";
                objCmd.ExecuteNonQuery();
            }
        }

        private void GenerateDefaultData(SqlConnection objCnn)
        {
            try
            {
                using (SqlCommand objCmd = objCnn.CreateCommand())
                {
                    objCmd.CommandText = @"IF NOT EXISTS(SELECT * FROM tblClientSettings WHERE lan_ip='127.0.0.1') INSERT INTO tblClientSettings (lan_ip ,terminal_id,pinip_type,dbcr_type,dbcr_dev_type,dbcr_dev_fw) VALUES('127.0.0.1','1','SERIAL','NUL','NUL','NUL')";
                    objCmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteDebugLog("Error: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Calls CleanUpBackup and deletes any stale .old file. It then renames the current .bak to
        /// .old, writes a fresh .bak and deletes .old only after the backup succeeded. If BACKUP
        /// fails, .old still holds the previous backup. Exceptions are logged and not thrown, so a
        /// failed backup is silent to callers.
        /// </summary>
        public override void BackupDatabase()
        {
            try
            {
                using (SqlConnection objCnn = new SqlConnection(CnnString))
                {

                    using (SqlCommand objCmd = objCnn.CreateCommand())
                    {
                        CleanUpBackup();

                        if (System.IO.File.Exists(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, OLD_BK_NAME)))
                        {
                            System.IO.File.Delete(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, OLD_BK_NAME));
                        }
                        if (System.IO.File.Exists(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, BK_NAME)))
                        {
                            System.IO.File.Move(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, BK_NAME), System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, OLD_BK_NAME));
                        }

                        objCnn.Open();
                        // INIT overwrites any backup sets already in the file, NOFORMAT keeps the
                        // existing media header, and SKIP bypasses the expiration and name checks.
                        // The file path is passed as a parameter and is resolved by the SQL Server
                        // process, not by this program.
                        objCmd.CommandText = "BACKUP DATABASE " + APPConnstant.PAYLINQ_DBNAME + " TO DISK=@BackupFile  WITH SKIP, NOFORMAT, INIT";
                        objCmd.Parameters.AddWithValue("@BackupFile", System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, BK_NAME));
                        objCmd.ExecuteNonQuery();
                        objCnn.Close();
                        System.IO.File.Delete(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, OLD_BK_NAME));
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.WriteDebugLog(string.Format("BackupDatabase: Exception thrown {0}", ex.ToString()));
            }
        }

        /// <summary>
        /// Attempts to restore the local database files from the backup path if recent ones exist
        /// </summary>
        /// <returns>Returns TRUE if successful otherwise FALSE</returns>
        public override bool RunDBRestore()
        {
            // Restores by copying raw .MDF and .LDF files from the backup path into the Data
            // folder beside the assembly; it does not read the .bak written by BackupDatabase. The
            // log file is checked first, then the data file, then the data file's age.
            string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            string strDBBackupPath = GlobalParams.GetBackupPath(false);
            string strDBBackupFile = string.Empty;

            try
            {
                Logger.WriteDebugLog("RunDBRestore: Restarting database instance");

                Logger.WriteDebugLog(string.Format("RunDBRestore: Backup path {0}", strDBBackupPath));

                //Check if Backup file exist
                //Files always end with <DBNAME>.<MDF/LDF>
                string strDBBackupPathName = Path.Combine(strDBBackupPath, APPConnstant.PAYLINQ_DBNAME + ".MDF");
                // Both files must exist before either is copied, so a missing log file leaves the
                // data file untouched and the method returns false.
                string strDBLogBackupPathName = Path.Combine(strDBBackupPath, APPConnstant.PAYLINQ_DBNAME + ".LDF");
                if (!File.Exists(strDBLogBackupPathName))
                {
                    Logger.WriteDebugLog(string.Format("RunDBRestore: Database log file does not exist ({0})", strDBLogBackupPathName));
                    return false;
                }
                if (!File.Exists(strDBBackupPathName))
                {
                    Logger.WriteDebugLog(string.Format("RunDBRestore: Database file does not exist ({0})", strDBBackupPathName));
                    return false;
                }
                else
                {
                    FileInfo objBackupInfo = new FileInfo(Path.Combine(strDBBackupPath, APPConnstant.PAYLINQ_DBNAME + ".MDF"));
                    if (objBackupInfo != null)
                    {
                        //Checks to see if the last written date of the backup file is over 48 hours
                        //Should the file be over 48 hours old we don't want it to be restored as this snapshot
                        //could be quite old
                        if (DateTime.Now.Subtract(objBackupInfo.LastWriteTime).TotalHours > 48)
                        {
                            Logger.WriteDebugLog("RunDBRestore: Database backup is over 48 hours old.  Aborting.");
                            return false;
                        }
                    }
                }

                //Check if Data directory exist
                string dataPath = Path.Combine(path, "Data");
                if (!Directory.Exists(dataPath))
                {
                    //No Data folder create new one
                    Logger.WriteDebugLog("RunDBRestore: Data directory does not exist, creating");
                    Directory.CreateDirectory(dataPath);
                }

                Logger.WriteDebugLog(string.Format("RunDBRestore: Restoring database file {0}", strDBBackupPathName));
                // Overwrite is true, so any data file already in the Data folder is replaced by
                // the backup copy.
                File.Copy(strDBBackupPathName, Path.Combine(path, "Data", APPConnstant.PAYLINQ_DBNAME + ".MDF"), true);
                Logger.WriteDebugLog(string.Format("RunDBRestore: Restoring database file {0}", strDBLogBackupPathName));
                // The log file gets the _LOG.LDF suffix in the Data folder even though the backup
                // copy has none.
                File.Copy(strDBLogBackupPathName, Path.Combine(path, "Data", APPConnstant.PAYLINQ_DBNAME + "_LOG.LDF"), true);

                return true;
            }
            catch (System.Exception ex)
            {
                Logger.WriteDebugLog(string.Format("RunDBRestore: Exception thrown {0}", ex.ToString()));

                Logger.WriteErrorLog("Database maintenance failed on " + strDBBackupFile);
                Logger.WriteErrorLog(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Attempts to open a connection on the local database configuration
        /// </summary>
        /// <returns>Returns true if sucessful in DB compatability check</returns>
        private bool GetIsDatabaseReady()
        {
            // Any exception, including a login failure or timeout, results in false. The using
            // block closes the connection before true is returned, and no query is run, so this
            // only shows that master on the instance accepts a connection.
            try
            {
                //Open Connection
                using (SqlConnection objCnn = new SqlConnection(CnnString))
                {
                    objCnn.Open(); 
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }
    }
}
