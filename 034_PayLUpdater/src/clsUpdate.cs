/*
 * Keeps a local installation in step with a remote service channel: it applies software update
 * packages, refreshes licence values, syncs the last connect date and terminal settings, and posts
 * year-to-date totals. GetSoftwareUpdate asks the channel for a package name, streams the archive
 * into Temp and hands it to DistributeFiles. DistributeFiles stops the service, swaps files with
 * backup and rollback, writes a per-package log and restarts the service. It also sets
 * IxtaLinInfo.UpdatedVersion and IxtaLinInfo.UpdateLog, which GetSoftwareUpdate then reports, so
 * that order matters. Each remote call runs in a Task, waited on with a timeout and a completion
 * flag.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using ca.renvolia.SynoRex;
using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.extensions;
using ca.renvolia.webservices.contracts;

namespace PayLUpdater
{
    /// <summary>
    /// Holds no state of its own apart from UpdatePackageName. Callers pass the service channel
    /// into each internal step. The update steps share state through IxtaLinInfo and through the
    /// files under the folder that holds the running assembly.
    /// </summary>
    class clsUpdate
    {
        #region Constants

        const string __ARCHIVEPASSWORD = @"ARCHIVE_PASSWORD_PLACEHOLDER";
        /// <summary>
        /// Folder under the installation directory that DistributeFiles deletes and recreates at
        /// the start of each update. After a successful run it holds only the zipped PREUPDATE
        /// archive; after a rollback it is removed.
        /// </summary>
        const string __UPDATEBACKUPFOLDER = @"UPDATEBACKUP";

        /// <summary>
        /// Wait limit for each web call. Task.Wait only stops waiting: a call still running after
        /// 60 seconds keeps running in the background. The caller treats it as timed out because
        /// its completion flag is still false.
        /// </summary>
        readonly TimeSpan __WEBOPERATIONTIMEOUT = TimeSpan.FromSeconds(60);
        #endregion

        #region Properties
        /// <summary>
        /// Server-side path of the package, set by GetSoftwareUpdate. The text after its last
        /// backslash becomes the local file name. A null or whitespace value means no update is
        /// offered.
        /// </summary>
        public string UpdatePackageName { get; set; }
        #endregion

        #region Methods

        /// <summary>
        /// Unpacks a self-describing blob: byte 0 holds the key length, byte 1 the IV length, then
        /// come the key, the IV and the ciphertext. For a 32-byte key, a 16-byte IV and a 150-byte
        /// input, the key is bytes 2-33, the IV is bytes 34-49 and the ciphertext is the last 100
        /// bytes. Rijndael with the provider's default mode and padding decrypts it. The plaintext
        /// is read as ASCII, so any byte above 127 becomes '?'. RunDBScripts passes each script
        /// file through here.
        /// </summary>
        string DecryptScriptFiles(byte[] bytParameter)
        {
            //Creating Provider,key,IV,Decryptor,Memory and CryptoStream...
            SymmetricAlgorithm objDataEncryptionProvider = new RijndaelManaged();
            ICryptoTransform objICryptoStransform = null;
            MemoryStream objMemStrem = null;
            MemoryStream objStreamData = null;
            CryptoStream objCryptostream=null;

            try
            {
                //Create a buffer to hold the decrypted message...
                byte[] bytesMessageBlock;
                
                // Each length fits in one byte, so it lies in 0-255. An input shorter than 2 + key
                // + IV bytes makes Array.Copy throw or the ciphertext length go negative, and the
                // exception leaves the method.
                int intKeySize = Convert.ToInt32(bytParameter[0]);
                int intIVSize = Convert.ToInt32(bytParameter[1]);

                //Getting Key from Encrypted string...
                byte[] bytKey = new byte[intKeySize];
                Array.Copy(bytParameter,2,bytKey,0,intKeySize);
                
                //Getting IV from Encrypted string...
                byte[] bytIV = new byte[intIVSize];
                Array.Copy(bytParameter,intKeySize+2,bytIV,0,intIVSize);

                //Setting Key and IV into DataEncryptionProvider...
                objDataEncryptionProvider.Key = bytKey;
                objDataEncryptionProvider.IV = bytIV;

                //calculate the size of encrytedmsg using encrypted data and decrytion algorithm...
                byte[] bytEncMsg = new byte[bytParameter.Length -(intIVSize + intKeySize + 2)];
                Array.Copy(bytParameter, intIVSize + intKeySize + 2, bytEncMsg, 0, bytEncMsg.Length);

                //Get decrytor from DataEncryptionProvider class which provide algorithms...
                objICryptoStransform = objDataEncryptionProvider.CreateDecryptor();

                //Create MemoryStream and use CryptoStream for read Encrypted Contents again from MemoryStream...
                objMemStrem = new MemoryStream(bytEncMsg);
                // Read mode decrypts as bytes are pulled from the MemoryStream. The padding of the
                // last block is checked when the stream reaches its end, so a wrong key or damaged
                // data fails inside the read loop.
                objCryptostream = new CryptoStream(objMemStrem, objICryptoStransform, CryptoStreamMode.Read);

                objStreamData = new MemoryStream();
                int intReadDataFromEncryptData;
                //loop to read from cryto and append to memory stream objStreamData object
                do
                {
                    // A fresh 512-byte buffer is used on each pass. The loop stops when a read
                    // returns 0 bytes or fewer than 512, and only the bytes actually read are
                    // appended.
                    bytesMessageBlock = new byte[512];
                    //read from stream and write each 512 byte to memory stream object

                    //**Read from the decryption stream into the buffer.
                    intReadDataFromEncryptData = objCryptostream.Read(bytesMessageBlock,0,512);

                    //if there is no data then get out of the loop
                    if (intReadDataFromEncryptData == 0)
                    {
                        break;
                    }
                    //**Write the decrypted data to a memory stream.
                    objStreamData.Write(bytesMessageBlock, 0, intReadDataFromEncryptData);

                } while (intReadDataFromEncryptData >= 512);

                // The whole decrypted text is returned as one string; RunDBScripts splits it into
                // lines.
                return Encoding.ASCII.GetString(objStreamData.ToArray());
            }
            catch (Exception objException)
            {
                throw objException;
            }
            finally
            {
                //Clear all resources...
                objDataEncryptionProvider.Clear();
                // Closing a CryptoStream flushes its final block and can throw. Only this close is
                // wrapped, so the streams and the transform below are still released.
                if (objCryptostream != null)
                    try
                    {
                        objCryptostream.Close();
                    }
                    catch (Exception)
                    {
                    }
                if (objMemStrem != null)
                {
                    objMemStrem.Close();
                }
                if (objICryptoStransform != null)
                {
                    objICryptoStransform.Dispose();
                }
                if (objStreamData != null)
                {
                    objStreamData.Close();
                }
            }
        }

        /// <summary>
        /// New method for software update using self contained update packages
        /// </summary>
        /// <param name="archivePath"></param>
        /// <returns></returns>
        bool DistributeFiles(string archivePath)
        {
            // Applies one self-contained package; the installation directory is the folder of the
            // running assembly. In order, it: unpacks the ZIP and any renvolia.msi inside it;
            // stops the service; kills processes run from the installation folder; backs up the
            // config file and LocalDB data; replaces files one by one. Then it either installs
            // redistributables and archives the backup, or rolls back on the first file failure.
            // The finally block writes the log, clears Temp and restarts the service if a stop was
            // attempted.
            string renvoliaInstallationDirectory = string.Empty;
            
            // Stays null until the stop is attempted. The finally block restarts the service only
            // when it is set, so early returns during extraction leave the service alone.
            RenvoliaServiceManager pc = null;

            var opStart = DateTime.Now;
            string extractPath = string.Empty;
            string msiExtractPath = string.Empty;
            // Log entries are keyed by path. Dictionary.Add throws on a repeated key, and such a
            // throw lands in the outer catch and marks the update failed. The file-failure handler
            // uses the indexer instead, so it can overwrite an entry.
            Dictionary<string, string> log = new Dictionary<string, string>();
            string currentVersion = string.Empty;
            bool updateFailure = false;

            // Cleared up front so that a run which fails, or whose package carries no beldetra
            // file, reports no version. The copy loop fills it in.
            IxtaLinInfo.UpdatedVersion = string.Empty;

            bool cleanInstall = false;

            try
            {
                renvoliaInstallationDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                // Two separate random folders are created under Temp: the ZIP is unpacked into
                // msiExtractPath and the MSI, if any, into extractPath. Without an MSI,
                // extractPath is pointed at msiExtractPath so the copy loop reads the ZIP contents
                // directly.
                extractPath = Path.Combine(Path.Combine(renvoliaInstallationDirectory, @"Temp"), Guid.NewGuid().ToString());
                msiExtractPath = Path.Combine(Path.Combine(renvoliaInstallationDirectory, @"Temp"), Guid.NewGuid().ToString());

                // Read only for the log header. It stays empty if the main executable is missing
                // or has no file version.
                string mainExecutable = System.IO.Path.Combine(renvoliaInstallationDirectory, "beldetra.exe");
                if (System.IO.File.Exists(mainExecutable))
                {
                    var vinfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(mainExecutable);
                    if (vinfo != null && vinfo.FileVersion != null)
                    {
                        currentVersion = vinfo.FileVersion.ToString();
                    }
                }

                //Extract update files
                try
                {
                    // The target is a fresh GUID folder, so ExtractToDirectory never meets
                    // existing files. The return below still passes through the finally block,
                    // which writes the log with status FAILED.
                    ZipFile.ExtractToDirectory(archivePath, msiExtractPath);
                    Thread.Sleep(1000);
                }
                catch (Exception xp0)
                {
                    log.Add(archivePath, "Exception extracting MSI");
                    updateFailure = true;
                    Logger.WriteUpdateLog(String.Format("Exception while extracting MSI from ZIP archive\r\n{0}", xp0.ToString()));
                    return false;
                }

                //we must extract our MSI files
                string msiFile = Path.Combine(msiExtractPath, "renvolia.msi");
                // The presence of renvolia.msi decides the layout. With it, files come from an
                // administrative unpack and the doubled-folder adjustment below applies
                // (cleanInstall). Without it, the ZIP contents are copied as they are.
                if (File.Exists(msiFile))
                {
                    cleanInstall = true;
                    //We have an msi file - extract to the temp path we will copy to the install dir (deletes are done there)
                    try
                    {
                        Process p = new Process();
                        p.StartInfo = new ProcessStartInfo()
                        {
                            FileName = "msiexec.exe",
                            Arguments = String.Format("/a \"{0}\" /qn TARGETDIR=\"{1}\"", msiFile, extractPath),
                        };
                        p.Start();
                        // WaitForExit(300000) waits up to five minutes. Only the timeout is
                        // checked; the exit code of msiexec is not read.
                        if (!p.WaitForExit(300000)) //five minutes for extraction delay... fail if longer
                        {
                            Logger.WriteUpdateLog("Timeout extracting files from RENVOLIA.MSI package (120 seconds exceeded)");
                            return false;
                        }
                    }
                    catch (Exception xpEXTMSI)
                    {
                        log.Add(archivePath, String.Format("Exception unpacking MSI from {0} to {1}", msiFile, extractPath));
                        updateFailure = true;
                        Logger.WriteUpdateLog(String.Format("Exception while extracting files from RENVOLIA.MSI package\r\n{0}", xpEXTMSI.ToString()));
                        return false;
                    }
                }
                else
                {
                    //No MSI package present, set extract path to alternate location
                    extractPath = msiExtractPath;
                }

                //Do some actual work here...
                pc = new RenvoliaServiceManager();
                // The service must stop before any file is touched. If it doesn't, nothing has
                // been changed and Tools.SERVICE_WAS_RESTARTED is set. The finally block still
                // calls StartService because pc is already assigned.
                if (!pc.StopService())
                {
                    Tools.SERVICE_WAS_RESTARTED = true; //experiencing trouble getting the service to restart after this
                    return false;
                }

                Thread.Sleep(2000);
                GC.Collect();

                if (Directory.Exists(renvoliaInstallationDirectory))
                {
                    //Find and kill instances of any processes in the installation folder (except the updater itself)
                    //IMPORTANT OTHERWISE FILES WILL BE LOCKED
                    //Paths are compared case-insensitively
                    string[] executables = Directory.GetFiles(renvoliaInstallationDirectory, "*.exe", SearchOption.AllDirectories);
                    for (int i = 0; i < executables.Length; i++)
                    {
                        string exec = executables[i];
                        if (!exec.Contains("PayLUpdater"))
                        {
                            var proc = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(exec)).FirstOrDefault(p => p.MainModule.FileName.Equals(exec, StringComparison.InvariantCultureIgnoreCase) && p.MainModule.FileName.IndexOf(renvoliaInstallationDirectory, StringComparison.OrdinalIgnoreCase) >= 0);
                            if (proc != null)
                            {
                                proc.Kill();
                                Thread.Sleep(500);
                            }
                        }
                    }


                    //backup files from our installation location to prepare for new files
                    //first attempt to remove any old files
                    var backupLocation = Path.Combine(renvoliaInstallationDirectory, __UPDATEBACKUPFOLDER);
                    if (Directory.Exists(backupLocation))
                    {
                        Directory.Delete(backupLocation, true);
                    }

                    Thread.Sleep(250);

                    Directory.CreateDirectory(backupLocation);


                    // test for and backup the configuration setup file first
                    string currentConfigFile = Path.Combine(renvoliaInstallationDirectory, "renvolia.ini");
                    string backupConfigFile = Path.Combine(backupLocation, "renvolia.ini");
                    if (File.Exists(currentConfigFile))
                    {
                        File.Copy(currentConfigFile, backupConfigFile);
                    }

                    //backup the local database (only for LocalDB installations)
                    if (!File.Exists(Path.Combine(renvoliaInstallationDirectory, "sqlexp.d")))
                    {
                        string currentDBPath = Path.Combine(renvoliaInstallationDirectory, "Data");
                        string backupDBPath = Path.Combine(backupLocation, "DBBackup");
                        if (Directory.Exists(currentDBPath))
                        {
                            if (!Directory.Exists(backupDBPath))
                            {
                                Directory.CreateDirectory(backupDBPath);
                            }

                            foreach (string f in Directory.GetFiles(currentDBPath))
                            {
                                string backupPath = Path.Combine(backupDBPath, Path.GetFileName(f));
                                File.Copy(f, backupPath);
                            }
                        }
                    }
                    else
                    {
                        Logger.WriteUpdateLog("Database backup skipped, installation not using LocalDB");
                    }


                    //start file operations

                    bool isFileOpFailure = false;
                    // copiedFiles and replacedFiles drive the rollback: replaced files are
                    // restored from the backup and copied ones are deleted. installedRedist only
                    // records which redistributables were run.
                    var copiedFiles = new List<string>();
                    var replacedFiles = new List<string>();
                    var installedRedist = new List<string>();
                    var files = Directory.GetFiles(extractPath, "*", SearchOption.AllDirectories); //directory with our replacements
                    // The installation folder's ACL is read once and later applied to each placed
                    // file. SetAccessRuleProtection(false, false) marks the descriptor as not
                    // protected, so the files it is applied to keep inheriting rules from their
                    // folders.
                    var installFileSecurity = File.GetAccessControl(renvoliaInstallationDirectory); //used for new file access control on our installation path
                    installFileSecurity.SetAccessRuleProtection(false, false); //disable inheritted ACL

                    // An empty package counts as a failure and goes straight to the rollback
                    // branch, which then has nothing to undo.
                    if (files.Length == 0)
                    {
                        updateFailure = true;
                    }
                    else
                    {
                        foreach (string f in files)
                        {
                            //strip the file down to what is relative to our installation path
                            if (!f.Contains(@"\REDIST\") && !f.ToLower().Contains(".msi") && !f.ToLower().Contains("commonapplication"))
                            {
                                // Example with extractPath C:\App\Temp\g1: the source
                                // C:\App\Temp\g1\bin\a.dll gives the destination C:\App\bin\a.dll,
                                // relpath bin\a.dll and the backup C:\App\UPDATEBACKUP\bin\a.dll.
                                // String.Replace is case-sensitive and replaces every occurrence
                                // of the prefix.
                                string file = f.Replace(extractPath, renvoliaInstallationDirectory);
                                string relpath = f.Replace(extractPath, String.Empty).Trim(new char[] { '\\' });
                                string backupPath = Path.Combine(backupLocation, relpath);
                                string backupFolder = Path.GetDirectoryName(backupPath);

                                if (cleanInstall)
                                {
                                    // When files came from the MSI, a doubled \Renvolia\Renvolia\
                                    // segment in the destination collapses to one:
                                    // C:\Programs\Renvolia\Renvolia\a.dll becomes
                                    // C:\Programs\Renvolia\a.dll. Only the destination path is
                                    // adjusted.
                                    file = file.Replace(@"\Renvolia\Renvolia\", @"\Renvolia\");
                                }
                                
                                try
                                {
                                    if (!Directory.Exists(backupFolder))
                                    {
                                        Directory.CreateDirectory(backupFolder);
                                    }
                                    var destFolder = Path.GetDirectoryName(file);
                                    if (!Directory.Exists(destFolder))
                                    {
                                        Directory.CreateDirectory(destFolder);
                                    }

                                    string vstr = String.Empty;
                                    // An existing file first has its attributes reset to Normal,
                                    // since a read-only destination would make the replace fail.
                                    // File.Replace then moves the new file into place and the old
                                    // one to the backup path in one call, consuming the extracted
                                    // source. New files are copied instead and deleted again if
                                    // the update rolls back.
                                    if (File.Exists(file))
                                    {
                                        File.SetAttributes(file, FileAttributes.Normal);
                                        File.Replace(f, file, backupPath, true);
                                        replacedFiles.Add(file);
                                    }
                                    else
                                    {
                                        File.Copy(f, file);
                                        copiedFiles.Add(file);
                                    }

                                    vstr = string.Empty;
                                    string fl = Path.GetFileName(file);
                                    if (fl.EndsWith("exe") || fl.EndsWith("dll"))
                                    {
                                        var vinfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(file);
                                        if (vinfo != null && vinfo.FileVersion != null)
                                        {
                                            vstr = String.Format(" [Version: {0}]", vinfo.FileVersion.ToString());
                                            if (fl.Contains("beldetra"))
                                            {
                                                IxtaLinInfo.UpdatedVersion = vstr;
                                            }
                                        }
                                    }

                                    log.Add(file, String.Format("File successfully replaced{0}", vstr));

                                    // The ACL is set after the success entry is logged. If setting
                                    // it fails, the catch below overwrites that entry through the
                                    // indexer, where Add would throw on the existing key.
                                    File.SetAccessControl(file, installFileSecurity);

                                }
                                catch (Exception ex)
                                {
                                    // The first failing file sets updateFailure and stops the
                                    // loop, leaving later files untouched. Only files already in
                                    // replacedFiles or copiedFiles are rolled back.
                                    isFileOpFailure = true;
                                    log[file] = "Failed to update file " + ex.ToString().Replace(System.Environment.NewLine, ", ");
                                }

                                if (isFileOpFailure)
                                {
                                    updateFailure = true;
                                    break;
                                }
                            }
                        }
                    }

                    //only do these if things worked file so far
                    if (!updateFailure)
                    {
                        //install redistributables
                        string redist = Path.Combine(extractPath, @"REDIST");
                        if (Directory.Exists(redist))
                        {
                            //only install packages we need
                            string[] redists = Directory.GetFiles(redist, "*", SearchOption.AllDirectories);
                            foreach (string msiFN in redists)
                            {
                                installedRedist.Add(msiFN);
                                if (MSIInstall(msiFN))
                                {
                                    log.Add(msiFN, "Redistributable successfully installed");
                                }
                                else
                                {
                                    log.Add(msiFN, "Redistributable failed to install");
                                }
                            }
                        }

                        //so far so good... complete by purging backup location
                        try
                        {
                            // The backup is zipped uncompressed into the installation folder, the
                            // backup folder is emptied, and the zip is moved into it. For the
                            // archive ...\Temp\pkg7.zip the result is
                            // UPDATEBACKUP\PREUPDATE-pkg7.bak. Any error here is only logged, and
                            // the update still counts as successful.
                            var tmpPath = Path.Combine(renvoliaInstallationDirectory, String.Format("PREUPDATE-{0}.bak", Path.GetFileNameWithoutExtension(Path.GetFileName(archivePath))));
                            ZipFile.CreateFromDirectory(backupLocation, tmpPath, CompressionLevel.NoCompression, false);
                            Directory.Delete(backupLocation, true);
                            Directory.CreateDirectory(backupLocation);
                            File.Move(tmpPath, Path.Combine(Path.Combine(renvoliaInstallationDirectory, __UPDATEBACKUPFOLDER), Path.GetFileName(tmpPath)));
                        }
                        catch (Exception xp)
                        {
                            Logger.WriteLog(xp);
                        }
                    }
                    else
                    {
                        // Rollback runs after any file failure, including the empty-package case.
                        // Each step has its own catch, so one file that cannot be restored does
                        // not stop the rest.
                        log.Add("UPDATE FAILURE OCCURED - BEGINNING ROLLBACK", String.Empty);
                        //rollback
                        foreach (var fl in replacedFiles)
                        {
                            try
                            {
                                // The new file is deleted and its copy in the backup is moved
                                // back. The backup path is the destination path with the
                                // installation prefix swapped for the backup folder. The version
                                // logged is read from the restored file.
                                File.Delete(fl);
                                File.Move(fl.Replace(renvoliaInstallationDirectory, backupLocation), fl);
                                string vstr = string.Empty;
                                string fn = Path.GetFileName(fl);
                                if (fn.EndsWith("exe") || fn.EndsWith("dll"))
                                {
                                    var vinfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fl);
                                    if (vinfo != null && vinfo.FileVersion != null)
                                    {
                                        vstr = " to Version " + vinfo.FileVersion.ToString();
                                    }
                                }
                                log.Add(fl + String.Format(" (ROLLBACK){0}", vstr), "FILE RESTORED ");
                            }
                            catch (Exception)
                            {
                                log.Add(fl + " (ROLLBACK FAILED)", "FILE RESTORE FAILED");
                            }
                        }
                        // Files the package added are deleted; the folders created for them stay.
                        foreach (var fl in copiedFiles)
                        {
                            try
                            {
                                File.Delete(fl);
                                log.Add(fl + " (ROLLBACK)", "FILE REMOVED (UPDATE ROLLBACK)");
                            }
                            catch (Exception)
                            {
                                log.Add(fl + " (REMOVE FAILED)", "FILE REMOVAL FAILED");
                            }
                        }
                        log.Add("ROLLBACK COMPLETE", string.Empty);

                        try
                        {
                            // After a rollback the backup folder is removed, so no PREUPDATE
                            // archive remains from this run.
                            Directory.Delete(backupLocation, true);
                        }
                        catch (Exception xp)
                        {
                            Logger.WriteUpdateLog(String.Format("Exception deleting Backup Directory:\r\n{0}", xp.ToString()));
                        }
                    }
                }
            }
            catch (Exception xp)
            {
                // An error thrown before the file loop, for example during backup or process
                // killing, marks the update failed without a rollback, since the rollback lives
                // inside the try block above.
                updateFailure = true;
                Logger.WriteUpdateLog("Exception encountered distributing files\r\n" + xp.ToString());
            }
            finally
            {
                //write log for update... always good practice
                try
                {
                    // The whole header is upper-cased, including the package name and version.
                    // Entries follow as "value (key)" lines, and Log\<package name>.log is
                    // overwritten if it exists. WriteAllText does not create the Log folder, so a
                    // missing folder ends in the catch and leaves IxtaLinInfo.UpdateLog unchanged.
                    string logData = String.Format("Update started at {0}\r\nCurrent Installation Version: {1}\r\nUpdate package: {2}\r\nUpdate Status: {3}\r\n\r\n", opStart.ToString("yyyy/MM/dd HH:mm:ss"), currentVersion, Path.GetFileName(archivePath), !updateFailure ? "SUCCESS" : "FAILED").ToUpper();
                    string lgfl = Path.Combine(Path.Combine(renvoliaInstallationDirectory, @"Log"), Path.GetFileNameWithoutExtension(archivePath) + ".log");
                    foreach (var logentry in log)
                    {
                        logData += String.Format("{0} ({1})\r\n", logentry.Value, logentry.Key);
                    }
                    logData += String.Format("\r\nUpdate Ended at {0}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")).ToUpper();
                    System.IO.File.WriteAllText(lgfl, logData);
                    
                    IxtaLinInfo.UpdateLog = lgfl;
                }
                catch (Exception xp_log)
                {
                    Logger.WriteLog(xp_log);
                }

                //clear our temp folder
                try
                {
                    // Attributes are reset to Normal first because a recursive Directory.Delete
                    // fails on read-only files.
                    var files = Directory.GetFiles(extractPath, "*", SearchOption.AllDirectories);
                    foreach (string f in files)
                    {
                        File.SetAttributes(f, FileAttributes.Normal);
                    }
                    Directory.Delete(extractPath, true);

                    // PostUpd and UpdateFiles are the folders used by the folder-based path (the
                    // three-argument DistributeFiles and RunUpdateByDllVersion). They are removed
                    // here, and errors are ignored.
                    if (Directory.Exists(Path.Combine(renvoliaInstallationDirectory, "PostUpd")))
                    {
                        try
                        {
                            Directory.Delete(Path.Combine(renvoliaInstallationDirectory, "PostUpd"), true);
                        }
                        catch { }
                    }

                    if (Directory.Exists(Path.Combine(renvoliaInstallationDirectory, "UpdateFiles")))
                    {
                        try
                        {
                            Directory.Delete(Path.Combine(renvoliaInstallationDirectory, "UpdateFiles"), true);
                        }
                        catch { }
                    }
                }
                catch (Exception xp)
                {
                    Logger.WriteLog(xp);
                }

                // The service is restarted whether the update succeeded, rolled back or threw; a
                // failure to start is only logged.
                if (pc != null)
                {
                    try
                    {
                        pc.StartService();
                    }
                    catch (Exception xp_start)
                    {
                        Logger.WriteLog(xp_start);
                    }
                }
            }

            return !updateFailure;
        }

        /// <summary>
        /// Folder-based update step, called for each version folder by RunUpdateByDllVersion. With
        /// the service stopped, it copies every file from strCurrentVerPath into the installation
        /// folder. The updater's own executable is staged in PostUpd, and GAC, UpdateS and REDIST
        /// are handled separately: GAC contents are copied relative to the GAC folder, REDIST
        /// packages are installed, and NEXTVER content is merged last. dtLastEntryDate is raised to
        /// the newest source write time (UTC). There is no catch, so errors reach the caller after
        /// the finally block restarts the service.
        /// </summary>
        void DistributeFiles(
            string strCurrentVerPath,
            string strNextVerPath,
            ref DateTime dtLastEntryDate)
        {
            string ownerDirectory;
            RenvoliaServiceManager pc = null;
            var opStart = DateTime.Now;
            string[] strFiles;

            try
            {
                ownerDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                pc = new RenvoliaServiceManager();
                // If the service won't stop, nothing is copied. Because pc is set, the finally
                // block still calls StartService.
                if (!pc.StopService())
                {
                    return;
                }

                Thread.Sleep(2000);
                
                GC.Collect();
                
                //Before the rest of our replacement halts, ensure RenvoliaConverter.exe is killed
                string strValidatePath = strCurrentVerPath;
                if (Directory.Exists(strValidatePath))
                {
                    // The converter is shut down only when the version folder ships
                    // RenvoliaConverter.exe. Every process with that name is killed regardless of
                    // its path, then the process list is polled once a second for up to 60
                    // seconds. Setting j to 60 ends the polling after one more sleep. All errors
                    // in this block are ignored.
                    strFiles = Directory.GetFiles(strValidatePath, "RenvoliaConverter.exe", SearchOption.AllDirectories);
                    if (strFiles.Length != 0)
                    {
                        //kill prior instances of the converter
                        try
                        {
                            Logger.WriteDebugLog("shutting down RenvoliaConverter");
                            
                            Process[] plist = Process.GetProcessesByName(Path.GetFileNameWithoutExtension("RenvoliaConverter"));
                            if (plist.Length > 0)
                            {
                                //proceed to kill the processes first
                                foreach (Process p in plist)
                                {
                                    try
                                    {
                                        p.Kill();
                                    }
                                    catch { }
                                }

                                //cleanup
                                //don't have a pid because process wasn't created by us, so do it this way (this allows for 60 seconds to responsibly terminate the processes)...
                                for (int j = 0; j < 60; j++)
                                {
                                    plist = Process.GetProcessesByName(Path.GetFileNameWithoutExtension("RenvoliaConverter"));
                                    if (plist.Length == 0)
                                    {
                                        j = 60;
                                    }
                                    Thread.Sleep(1000);
                                }
                            }
                        }
                        catch { }
                    }
                    
                    strFiles = Directory.GetFiles(strValidatePath, "*.*", SearchOption.AllDirectories);
                    for (int i = 0; i < strFiles.Length; i++)
                    {
                        //copy throughout our root update file location
                        var curFl = strFiles[i].Replace(strValidatePath + "\\", "");

                        //Do not overwrite the running updater; stage its replacement in PostUpd instead
                        if (curFl == Path.GetFileName(Assembly.GetExecutingAssembly().Location))
                        {
                            if (!Directory.Exists(Path.Combine(ownerDirectory, @"PostUpd")))
                            {
                                Directory.CreateDirectory(Path.Combine(ownerDirectory, @"PostUpd"));
                            }
                            if (File.Exists(Path.Combine(ownerDirectory, curFl)))
                            {
                                FileAttributes objFileAttributes = File.GetAttributes(Path.Combine(ownerDirectory, curFl));
                                if ((objFileAttributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                                {
                                    objFileAttributes = objFileAttributes & (~FileAttributes.ReadOnly);
                                    File.SetAttributes(Path.Combine(ownerDirectory, curFl), objFileAttributes);
                                }
                            }
                            File.Copy(strFiles[i], Path.Combine(ownerDirectory, @"PostUpd\" + curFl), true);
                        }
                        //else handle any other file normally
                        else if (Path.GetDirectoryName(curFl).IndexOf("GAC") < 0
                            && Path.GetDirectoryName(curFl).IndexOf("UpdateS") < 0
                            && Path.GetDirectoryName(curFl).IndexOf("REDIST") < 0)
                        {
                            if (!Directory.Exists(Path.GetDirectoryName(Path.Combine(ownerDirectory, curFl))))
                            {
                                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(ownerDirectory, curFl)));
                            }
                            // Read-only is cleared first because File.Copy with overwrite fails on
                            // a read-only destination.
                            if (File.Exists(Path.Combine(ownerDirectory, curFl)))
                            {
                                FileAttributes objFileAttributes = File.GetAttributes(Path.Combine(ownerDirectory, curFl));
                                if ((objFileAttributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                                {
                                    objFileAttributes = objFileAttributes & (~FileAttributes.ReadOnly);
                                    File.SetAttributes(Path.Combine(ownerDirectory, curFl), objFileAttributes);
                                }
                            }
                            File.Copy(strFiles[i], Path.Combine(ownerDirectory, curFl), true);
                            // Tracks the newest source write time. Since the caller starts it at
                            // DateTime.MinValue, the first file always raises it.
                            if (File.GetLastWriteTimeUtc(strFiles[i]).CompareTo(dtLastEntryDate) > 0)
                            {
                                dtLastEntryDate = File.GetLastWriteTimeUtc(strFiles[i]);
                            }
                        }

                    }
                }

                // GAC contents go to the installation root relative to the GAC folder:
                // GAC\sub\a.dll lands at sub\a.dll. These files also raise dtLastEntryDate.
                strValidatePath = strCurrentVerPath + "\\GAC";
                if (Directory.Exists(strValidatePath))
                {
                    strFiles = Directory.GetFiles(strValidatePath, "*.*", SearchOption.AllDirectories);
                    for (int i = 0; i < strFiles.Length; i++)
                    {
                        var curFl = strFiles[i].Replace(strValidatePath + "\\", string.Empty);
                        if (!Directory.Exists(Path.GetDirectoryName(Path.Combine(ownerDirectory, curFl))))
                        {
                            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(ownerDirectory, curFl)));
                        }
                        if (File.Exists(Path.Combine(ownerDirectory, curFl)))
                        {
                            FileAttributes objFileAttributes = File.GetAttributes(Path.Combine(ownerDirectory, curFl));
                            if ((objFileAttributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                            {
                                objFileAttributes = objFileAttributes & (~FileAttributes.ReadOnly);
                                File.SetAttributes(Path.Combine(ownerDirectory, curFl), objFileAttributes);
                            }
                        }
                        File.Copy(strFiles[i], Path.Combine(ownerDirectory, curFl), true);
                        if (File.GetLastWriteTimeUtc(strFiles[i]).CompareTo(dtLastEntryDate) > 0)
                        {
                            dtLastEntryDate = File.GetLastWriteTimeUtc(strFiles[i]);
                        }
                    }
                }

                //deal with redistributables
                strValidatePath = strCurrentVerPath + "\\REDIST";
                if (Directory.Exists(strValidatePath))
                {
                    strFiles = Directory.GetFiles(strValidatePath, "*.*", SearchOption.AllDirectories);
                    for (int i = 0; i < strFiles.Length; i++)
                    {
                        this.MSIInstall(strFiles[i]);
                    }
                }
              
                //Move files from the NextVer to the InstallPath but don't erase files
                if (strNextVerPath != null)
                {
                    strValidatePath = strNextVerPath;
                    if (Directory.Exists(strValidatePath))
                    {
                        //Check to see if there is a directory directly beneath
                        strFiles = Directory.GetDirectories(strValidatePath, "*.*", SearchOption.TopDirectoryOnly);
                        // Only the first top-level folder is tested. If its target is missing, the
                        // whole folder is moved there and the method returns; the finally block
                        // still restarts the service. Otherwise every subfolder at any depth is
                        // merged file by file.
                        if (strFiles.Length != 0)
                        {
                            //check if the discovered directory is wrapping our assets, and if so move it up, otherwise proceed to process 
                            var curFl = strFiles[0].Replace("\\NEXTVER", string.Empty);
                            if (!Directory.Exists(curFl))
                            {
                                Directory.Move(strFiles[0], curFl);
                                return; //return out of here, we're done
                            }
                            else
                            {
                                strFiles = Directory.GetDirectories(strValidatePath, "*.*", SearchOption.AllDirectories);
                            }
                        }
                        for (int i = 0; i < strFiles.Length; i++)
                        {
                            var curFl = strFiles[i].Replace("\\NEXTVER", string.Empty);
                            if (!Directory.Exists(curFl))
                            {
                                Directory.CreateDirectory(curFl);
                            }
                            string[] subStrFiles = Directory.GetFiles(strFiles[i]);

                            foreach (string subStrFile in subStrFiles)
                            {
                                // Existing targets are made writable and overwritten, leaving the
                                // NEXTVER copy behind. New files are moved, so the source
                                // disappears.
                                if (File.Exists(subStrFile.Replace("\\NEXTVER", string.Empty)))
                                {
                                    FileAttributes objFileAttributes = File.GetAttributes(subStrFile.Replace("\\NEXTVER", string.Empty));
                                    if ((objFileAttributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                                    {
                                        objFileAttributes = objFileAttributes & (~FileAttributes.ReadOnly);
                                        File.SetAttributes(subStrFile.Replace("\\NEXTVER", string.Empty), objFileAttributes);
                                    }
                                    File.Copy(subStrFile,
                                        subStrFile.Replace("\\NEXTVER", string.Empty), true);
                                }
                                else
                                {
                                    File.Move(subStrFile, subStrFile.Replace("\\NEXTVER", string.Empty));
                                }
                            }
                        }
                    }
                }
            }
            finally
            {
                // The restart runs even after an exception or the early return from the NEXTVER
                // move. An exception from StartService itself is not caught here.
                if (pc != null)
                {
                    pc.StartService();
                }
            }
        }

        /// <summary>
        /// Skipped at the INSTALL configuration level. Sends the local last connect date as
        /// separate parts and expects back a six-element array: year, month, day, hour, minute,
        /// second. That date is written locally through UpdateLastConnectDateTime, with up to three
        /// attempts. Every path that gets past the level check ends in a SUCCESS, FAIL or exception
        /// log line.
        /// </summary>
        internal void SyncLastConnectDate(IPayLinqChannel objSvrChannel)
        {
            try
            {
                if (IxtaLinInfo.GetConfigurationLevel() == GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.INSTALL)
                {
                    //Don't support last connect date synchronization on single install only systems
                    return;
                }

                string clientId = IxtaLinInfo.GetClientId();
                int installationId = IxtaLinInfo.GetInstallationId();
                var localLastConnectDate = IxtaLinInfo.GetLastConnectDate();

                bool retValue = true;

                Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Last Connect Date is {0}", localLastConnectDate.HasValue ? localLastConnectDate.Value.ToString("yyyy/MM/dd hh:mm:ss tt") : "never"));

                // Without a stored date, all six parts are 0 and HasValue false is passed
                // alongside them.
                var hasDate = localLastConnectDate.HasValue;
                int year = hasDate ? localLastConnectDate.Value.Year : 0;
                int month = hasDate ? localLastConnectDate.Value.Month : 0;
                int day = hasDate ? localLastConnectDate.Value.Day : 0;
                int hour = hasDate ? localLastConnectDate.Value.Hour : 0;
                int minute = hasDate ? localLastConnectDate.Value.Minute : 0;
                int second = hasDate ? localLastConnectDate.Value.Second : 0;

                int[] dateParts = null;
                bool operationComplete = false;
                // The flag is set only after the call returns. If the call throws within the wait,
                // Task.Wait rethrows it as an AggregateException, which the outer catch logs.
                var t = new Task(() => {dateParts = objSvrChannel.ValidateLastConnectDate(clientId, installationId, localLastConnectDate.HasValue, year,month,day,hour,minute,second); operationComplete = true; });
                t.Start();
                t.Wait(__WEBOPERATIONTIMEOUT);
                
                // A null result or one not exactly six long counts as a mismatch, not a timeout.
                // The parts map in order to the DateTime constructor; a month of 13 makes it
                // throw, which ends in the outer catch.
                if (operationComplete && dateParts != null && dateParts.Length == 6)
                {
                    DateTime serverLastconnectDate = new DateTime(dateParts[0], dateParts[1], dateParts[2], dateParts[3], dateParts[4], dateParts[5]);
                    Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Updating Last Connect Date to {0}", serverLastconnectDate.ToString("yyyy/MM/dd hh:mm:ss tt")));
                    try
                    {
                        int attempts = 0;
                        //transaction, we'll try three times
                        do
                        {
                            // If the first try succeeds, attempts stays 0. Each failure increments
                            // it and waits five seconds, except after the third. Three failures
                            // therefore mean about ten seconds of waiting and leave attempts at 3.
                            if (UpdateLastConnectDateTime(serverLastconnectDate))
                                break;
                            attempts++;
                            Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Failed to update last connect date (fail count = {0})", attempts));
                            if (attempts < 3)
                            {
                                Thread.Sleep(5000); //wait five seconds
                            }

                        } while (attempts < 3);


                        // The stored value is read back and logged only; it is not compared with
                        // the server's date.
                        if (attempts < 3)
                        {
                            try
                            {
                                var verify = IxtaLinInfo.GetLastConnectDate();
                                Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Verified Last Connect Date is {0}", verify.HasValue ? verify.Value.ToString("yyyy/MM/dd hh:mm:ss tt") : "never"));
                            }
                            catch (Exception xp)
                            {
                                retValue = false;
                                Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Exception thrown verifying last connect date stored to database {0}", xp.ToString()));
                            }
                        }
                        else
                        {
                            retValue = false; //fail if we've failed three times
                        }
                    }
                    catch (Exception xp)
                    {
                        retValue = false;
                        Logger.WriteUpdateLog(String.Format("SyncLastConnectDate: Exception thrown updating last connect date {0}", xp.ToString()));
                    }

                }
                else
                {
                    // operationComplete false means the 60-second wait ran out. True with no
                    // usable array means the server's answer did not fit the expected shape.
                    if (!operationComplete)
                    {
                        Logger.WriteUpdateLog(String.Format("Timeout while setting Last Connect ({0} seconds)", (int)__WEBOPERATIONTIMEOUT.TotalSeconds));
                        retValue = false;
                    }
                    else
                    {
                        retValue = false;
                        Logger.WriteUpdateLog("SyncLastConnectDate: WARNING Last Connect Date mismatch occured");
                    }
                }

                if (retValue)
                    Logger.WriteUpdateLog("SyncLastConnectDate: Completed (SUCCESS)");
                else
                    Logger.WriteUpdateLog("SyncLastConnectDate: Completed (FAIL)");

            }
            catch (Exception xp)
            {
                Logger.WriteUpdateLog(String.Format("Exception while setting LAST CONNECT DATE\r\n{0}", xp.ToString()));
            }
        }

        /// <summary>
        /// Downloads and applies at most one package. Returns false when the name request times
        /// out, when no package is offered, or when the download or distribution fails. After
        /// distribution, the result, IxtaLinInfo.UpdatedVersion and, on failure, the text of the
        /// update log are sent back through ReportUpdateResult.
        /// </summary>
        internal bool GetSoftwareUpdate(IPayLinqChannel objSvrChannel)
        {
            bool ret = true;
            int iReadByte = 0;
            byte[] arrReadChunk = new byte[2048];
            FileStream objFileStream = null;
            Stream downloadStream = null;
            string localFolder = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), @"Temp");

            Tools.ProgressUpdateLabel("Retrieving update information ...");
            Tools.ProgressUpdateLabel("Downloading updates ...");


            bool webServicesOperationCompletePackageName = false;
            // The name request carries IxtaLinInfo.CurrentVersionInfo's version details plus the
            // machine name and installation id. This wait sits outside the try block, so a call
            // that throws within the wait leaves the method as an AggregateException.
            var t = new Task(() => { UpdatePackageName = objSvrChannel.GetSoftwareUpdatePackageNameExt(IxtaLinInfo.CurrentVersionInfo.CompID,
                                                                    Environment.MachineName,
                                                                    IxtaLinInfo.GetInstallationId(),
                                                                    IxtaLinInfo.CurrentVersionInfo.LocCode,
                                                                    IxtaLinInfo.CurrentVersionInfo.MajorVersion,
                                                                    IxtaLinInfo.CurrentVersionInfo.MinorVersion,
                                                                    IxtaLinInfo.CurrentVersionInfo.Release,
                                                                    IxtaLinInfo.CurrentVersionInfo.Build,
                                                                    IxtaLinInfo.CurrentVersionInfo.DllVersion,
                                                                    IxtaLinInfo.CurrentVersionInfo.LastUpdTime);
                                        webServicesOperationCompletePackageName = true;});
            t.Start();
            t.Wait(__WEBOPERATIONTIMEOUT);

            if (!webServicesOperationCompletePackageName)
            {
                Logger.WriteUpdateLog(String.Format("Getting update Package Name timed out ({0} seconds)", (int)__WEBOPERATIONTIMEOUT.TotalSeconds));
                return false;
            }

            // A blank name means there is nothing to install, and it returns false just as a
            // failure does.
            if (String.IsNullOrWhiteSpace(UpdatePackageName))
            {
                Logger.WriteUpdateLog(@"No updates at this time");
                Tools.ProgressUpdateLabel("No updates at this time");
                return false;
            }

            try
            {
                //use our updatePackageName to open a folder on the server
                var fullZipName = this.UpdatePackageName.Substring(this.UpdatePackageName.LastIndexOf("\\") + 1);
                var objLocalFile = System.IO.Path.Combine(localFolder, fullZipName);

                bool webServicesOperationCompleteDownloadPackage = false;
                try
                {
                    // The archive transfer gets up to 60 minutes. If it throws or times out, the
                    // flag stays false and ret becomes false. If downloadStream is nevertheless
                    // set, it is still saved and distributed, and ret is then overwritten by the
                    // distribution result.
                    var tD = new Task(() => { downloadStream = objSvrChannel.GetSoftwareUpdateArchive(this.UpdatePackageName); webServicesOperationCompleteDownloadPackage = true; });
                    tD.Start();
                    tD.Wait(TimeSpan.FromMinutes(60)); //60 minute wait for the archive transfer...
                }
                catch(Exception xp)
                {
                    Logger.WriteUpdateLog(String.Format("Unable to get Update Package Name:\r\n{0}", xp.ToString()));
                }


                if (!webServicesOperationCompleteDownloadPackage)
                {
                    Logger.WriteUpdateLog("Timeout downloading update package (60 minutes)");
                    ret = false;
                }

                if (downloadStream != null)
                {
                    //create the directory if necessary


                    if (File.Exists(objLocalFile))
                    {
                        File.Delete(objLocalFile);
                    }

                    if (!Directory.Exists(localFolder))
                    {
                        Directory.CreateDirectory(localFolder);
                    }

                    objFileStream = new FileStream(objLocalFile, FileMode.CreateNew);
                    // Copies in 2048-byte chunks, writing only the bytes read; the final read
                    // returns 0 and writes nothing. The file is closed before DistributeFiles
                    // opens the archive.
                    do
                    {
                        iReadByte = downloadStream.Read(arrReadChunk, 0, 2048);
                        objFileStream.Write(arrReadChunk, 0, iReadByte);
                        objFileStream.Flush();
                        Array.Clear(arrReadChunk, 0, 2048);
                    }
                    while (iReadByte != 0);
                    objFileStream.Close();
                    objFileStream.Dispose();

                    //updates are downloaded and written... now distribute files
                    Tools.ProgressUpdateLabel("Refreshing program files ...");
                    ret = this.DistributeFiles(objLocalFile);

                    //send report back to the server (useful for error tracking)
                    string output = String.Empty;
                    // On failure the log DistributeFiles wrote is sent in full and the version is
                    // blanked, so a failed run never reports a version.
                    if (!ret)
                    {
                        output = File.ReadAllText(IxtaLinInfo.UpdateLog);
                        IxtaLinInfo.UpdatedVersion = String.Empty;
                    }

                    // On success UpdatedVersion holds the " [Version: ...]" suffix set by
                    // DistributeFiles, or stays empty if the package had no beldetra file. An
                    // exception from this report lands in the catch and turns ret false, even
                    // after a successful distribution.
                    objSvrChannel.ReportUpdateResult(IxtaLinInfo.CurrentVersionInfo.CompID,
                                            IxtaLinInfo.CurrentVersionInfo.LocCode,
                                            IxtaLinInfo.UpdatedVersion,
                                            DateTime.Now,
                                            ret,
                                            output);
                }
            }
            catch (Exception xp)
            {
                Logger.WriteUpdateLog(String.Format("Exception getting Software Update:\r\n{0}", xp.ToString()));
                ret = false;
            }
            finally
            {
                // The stream is closed on every path that assigned it, and close errors are
                // ignored.
                if (downloadStream != null)
                {
                    try
                    {
                        downloadStream.Close();
                        downloadStream.Dispose();
                    }
                    catch { }
                }
            }
            return ret;
        }

        /// <summary>
        /// Fetches licence values and stores them in tblServicesExt. The server's bytes are decoded
        /// as UTF-16 and split on ';'. The first five parts go to PL_CNAME, dexp, gexp, lexp and
        /// cexp, each as an insert-or-update statement, and any further parts are ignored. A
        /// timeout returns quietly. A null result or a failed call ends in the catch, which logs
        /// it.
        /// </summary>
        internal void DownloadLicenceUpdate(IPayLinqChannel objSvrChannel)
        {
            //*Get information from server.
            byte[] arrSvrRetVal = null;

            try
            {
                bool webServicesOperationComplete = false;
                var t = new Task(() => { arrSvrRetVal = objSvrChannel.GetLicenceInfo(IxtaLinInfo.CurrentVersionInfo.CompID, IxtaLinInfo.CurrentVersionInfo.LocCode, IxtaLinInfo.CurrentVersionInfo.RegisterCode); webServicesOperationComplete = true; });
                t.Start();
                t.Wait(__WEBOPERATIONTIMEOUT);

                if (!webServicesOperationComplete)
                {
                    Logger.WriteUpdateLog(String.Format("Download License Update timed out ({0} seconds)", (int)__WEBOPERATIONTIMEOUT.TotalSeconds));
                    return;
                }

                //*Return if no licence upgrade is required.
                string sqlCmd = Encoding.Unicode.GetString(arrSvrRetVal);
                // An empty string changes nothing. For "X;Y;Z" three statements run, with @v0=X,
                // @v1=Y and @v2=Z. A trailing ';' yields an empty part that is still stored: "X;"
                // sets dexp to an empty string.
                if (!String.IsNullOrEmpty(sqlCmd))
                {
                    //**Separate the licence names/expiries.
                    string[] arrValues = sqlCmd.Split(';');
                    sqlCmd = string.Empty;
                    var sqlParams = new List<SqlParameter>();

                    //**Set the client name in the client DB.
                    if (arrValues.Length >= 1)
                    {
                        // A split of a non-empty string always yields at least one part, so this
                        // statement always runs. All statements are joined into one batch and sent
                        // by a single RunSQLCommand call with parameters, so the server's text is
                        // never spliced into the SQL.
                        sqlCmd += "IF NOT EXISTS(SELECT * FROM tblServicesExt WHERE s_name='PL_CNAME') INSERT INTO tblServicesExt (s_name,s_value) VALUES('PL_CNAME',@v0) ELSE UPDATE tblServicesExt SET s_value = @v0 WHERE s_name='PL_CNAME';";
                        sqlParams.Add(new SqlParameter("@v0", arrValues[0]));
                    }

                    if (arrValues.Length >= 2)
                    {
                        sqlCmd += "IF NOT EXISTS(SELECT * FROM tblServicesExt WHERE s_name='dexp') INSERT INTO tblServicesExt (s_name,s_value) VALUES('dexp',@v1) ELSE UPDATE tblServicesExt SET s_value = @v1 WHERE s_name='dexp';";
                        sqlParams.Add(new SqlParameter("@v1", arrValues[1]));
                    }

                    if (arrValues.Length >= 3)
                    {
                        sqlCmd += "IF NOT EXISTS(SELECT * FROM tblServicesExt WHERE s_name='gexp') INSERT INTO tblServicesExt (s_name,s_value) VALUES('gexp',@v2) ELSE UPDATE tblServicesExt SET s_value = @v2 WHERE s_name='gexp';";
                        sqlParams.Add(new SqlParameter("@v2", arrValues[2]));
                    }

                    if (arrValues.Length >= 4)
                    {
                        sqlCmd += "IF NOT EXISTS(SELECT * FROM tblServicesExt WHERE s_name='lexp') INSERT INTO tblServicesExt (s_name,s_value) VALUES('lexp',@v3) ELSE UPDATE tblServicesExt SET s_value = @v3 WHERE s_name='lexp';";
                        sqlParams.Add(new SqlParameter("@v3", arrValues[3]));
                    }

                    if (arrValues.Length >= 5)
                    {
                        sqlCmd += "IF NOT EXISTS(SELECT * FROM tblServicesExt WHERE s_name='cexp') INSERT INTO tblServicesExt (s_name,s_value) VALUES('cexp',@v4) ELSE UPDATE tblServicesExt SET s_value = @v4 WHERE s_name='cexp';";
                        sqlParams.Add(new SqlParameter("@v4", arrValues[4]));
                    }

                    //**Run the upgrade script.
                    IxtaLinInfo.RunSQLCommand(sqlCmd, sqlParams);
                }
            }
            catch (Exception objException)
            {
                Logger.WriteLog(objException);
            }
        }

        /// <summary>
        /// Runs msiexec /i quietly and polls every 100 ms until it exits, with no time limit. The
        /// exit code is not read. The result is true whenever no exception occurs, including when
        /// Start returns false, and false only when starting throws.
        /// </summary>
        bool MSIInstall(string msiFileNameAndPath)
        {
            try
            {
                Process p = new Process();
                p.StartInfo.FileName = "MSIExec.exe";
                p.StartInfo.Arguments = "/i \"" + msiFileNameAndPath + "\" /qn";
                p.StartInfo.CreateNoWindow = true;
                if (p.Start())
                {
                    while (!p.HasExited)
                    {
                        Thread.Sleep(100);
                    }
                }
                return true;
            }
            catch (Exception xp)
            {
                Logger.WriteUpdateLog(xp.Message);
            }
            return false;
        }

        /// <summary>
        /// Post data regarding total transaction value to web services. Value is updated
        /// on the parent PayL modules PostTransactionTotalsBackground function
        /// </summary>
        /// <param name="objSvrChannel"></param>
        internal void PostYearToDateTransactionTotals(IPayLinqChannel objSvrChannel)
        {
            try
            {
                string client_id_ = IxtaLinInfo.GetClientId();
                string location_id_ = IxtaLinInfo.GetLocationId();
                int installation_id_ = IxtaLinInfo.GetInstallationId();
                long ytd_total_ = 0;

                using (var cmd = new System.Data.SqlClient.SqlCommand(string.Empty, IxtaLinInfo._cnnDB))
                {
                    cmd.CommandText =
                        "SELECT SUM(CAST(IIF(processed_amt IS NOT NULL, processed_amt, '0') as INT)) " +
                        "FROM tblResponse " +
                        "WHERE resp_code='0' AND NOT (card_type='GIFT' OR card_type='CASH') AND trans_date >= @fromDate";
                    // The parameter is midnight at the start of the current local year, so the
                    // total restarts each year.
                    cmd.Parameters.AddWithValue("@fromDate", new DateTime(DateTime.Now.Year, 1, 1));

                    var result = cmd.ExecuteScalar();
                    if (result != null)
                    {
                        ytd_total_ = Convert.ToInt64(result);
                    }
                }

                // Only a positive total is posted, tagged with the current year. Zero or negative
                // totals are skipped, and the log line mentions only zero.
                if (ytd_total_ > 0)
                {
                    objSvrChannel.PostYearToDateTransactionTotals(client_id_, location_id_, installation_id_, DateTime.Now.Year, ytd_total_);
                }
                else
                {
                    Logger.WriteUpdateLog("Posting transactions YTD skipped, value is zero");
                }

            }
            catch (Exception xp)
            {
                Logger.WriteUpdateLog(String.Format("Exception while posting transactions \r\n{0}", xp));
            }
        }

        /// <summary>
        /// Deletes the downloaded package file, then the CURRVER and NEXTVER folders under
        /// strUnPackedUpdPath. Each step has its own catch, so a failure is logged and the next
        /// step still runs. File.Delete does not throw for a missing file.
        /// </summary>
        void RemoveTempUpdateFolder(string strUnPackedUpdPath, string strDownloadFileName)
        {
            //*Delete the update package
            try
            {
                File.Delete(strDownloadFileName);
            }
            catch (Exception objException)
            {
                Logger.WriteUpdateLog("Failed to remove temporary update package (" + strDownloadFileName + ").\r\n" + objException.Message);
            }

            //*Delete the unpacked contents CURRVER
            try
            {
                if (Directory.Exists(strUnPackedUpdPath + "\\CURRVER"))
                {
                    Directory.Delete(strUnPackedUpdPath + "\\CURRVER", true);
                }
            }
            catch (Exception objException)
            {
                Logger.WriteUpdateLog("Failed to remove temporary current update folder (" + strUnPackedUpdPath + "\\CURRVER).\r\n" + objException.Message);
            }

            //*Delete the unpacked contents
            try
            {
                if (Directory.Exists(strUnPackedUpdPath + "\\NEXTVER"))
                {
                    Directory.Delete(strUnPackedUpdPath + "\\NEXTVER", true);
                }
            }
            catch (Exception objException)
            {
                Logger.WriteUpdateLog("Failed to remove temporary next update folder(" + strUnPackedUpdPath + "\\NEXTVER).\r\n" + objException.Message);
            }
        }

        [Obsolete("This function is deprecated as of version 5.12.0.0")]
        void RunDBScripts(string strUpdatePath, ref DateTime dtLastEntryDate)
        {
            string strCommandText = string.Empty;
            string strScriptsLine = string.Empty;

            if (!Directory.Exists(strUpdatePath + "\\UpdateS"))
            {
                //*Nothing to do if directory doesn't exist
                return;
            }

            var strFiles = Directory.GetFiles(strUpdatePath + "\\UpdateS");
            if (strFiles.Length == 0)
            {
                //*Abort of there aren't any .sql files
                return;
            }

            for (int i = 0; i < strFiles.Length; i++)
            {
                Logger.WriteDebugLog("Executing " + strFiles[i]);
                byte[] bytEncryptedMsg = File.ReadAllBytes(strFiles[i]);
                using (StringReader objStrReader = new StringReader(DecryptScriptFiles(bytEncryptedMsg)))
                {
                    while (objStrReader.Peek() > 0)
                    {
                        //**Read a new line from the update script.
                        strScriptsLine = objStrReader.ReadLine().TrimStart() + ' ';

                        //**Check for GO command in the update script.
                        if (strScriptsLine.ToUpper().StartsWith("GO"))
                        {
                            IxtaLinInfo.RunSQLCommand(strCommandText);
                            strCommandText = string.Empty;
                        }
                        else
                        {
                            strCommandText += strScriptsLine;
                        }
                    }
                }
                if (File.GetLastWriteTimeUtc(strFiles[i]).CompareTo(dtLastEntryDate) > 0)
                {
                    dtLastEntryDate = File.GetLastWriteTimeUtc(strFiles[i]);
                }
            }
        }

        [Obsolete("This function is deprecated as of version 5.12.0.0")]
        internal bool RunUpdateByDllVersion(string strDllVersion)
        {
            string strDllRootPath;
            //**Initialize a new entry date.
            DateTime dtLastEntryDate = DateTime.MinValue;

            try
            {
                strDllRootPath = Path.GetDirectoryName(
                    Assembly.GetExecutingAssembly().Location) + "\\UpdateFiles";

                if (Directory.Exists(strDllRootPath))
                {
                    //**Initializing the directory info/ collection of directories.
                    DirectoryInfo objDirInfo = new DirectoryInfo(strDllRootPath);
                    DirectoryInfo[] objDirs = objDirInfo.GetDirectories("V*");

                    //**Getting a collection of directories which conatins VERSIONS and update files.
                    foreach (DirectoryInfo objDir in objDirs)
                    {
                        // A folder name after V that float.Parse cannot read makes it throw, which
                        // ends the whole run with false.
                        if ((int)float.Parse(objDir.Name.Substring(1)) <= (int)float.Parse(strDllVersion))
                        {
                            //**First run DBScripts and DistributeFiles
                            RunDBScripts(objDir.FullName, ref dtLastEntryDate);
                            DistributeFiles(objDir.FullName, null, ref dtLastEntryDate);
                            // Deleting the folder right after applying it means a later run does
                            // not apply that version again.
                            objDir.Delete(true);
                        }
                    }
                }
                return true;
            }
            catch (Exception objException)
            {
                Logger.WriteLog(objException);
                return false;
            }
        }


        [Obsolete("This function is deprecated as of version 5.12.0.0")]
        string SaveUpdatePackage(string strZipUpdFileName)
        {
            return string.Empty;
        }
        
        /// <summary>
        /// Runs only at configuration level 0. First it fetches terminal changes from the server
        /// and applies them. An optional ConfigurationLevelOverride on the root goes to tblAppInfo,
        /// and each child with TerminalId and IsDeleted updates that terminal's isDeleted. If the
        /// fetch timed out it stops there. Otherwise it builds a Terminals document of all local
        /// terminals and posts it, clearing the local change flag when the server accepts it.
        /// </summary>
        internal void SyncTerminalConfiguration(IPayLinqChannel objSvrChannel)
        {
            var iCfgLevel = IxtaLinInfo.GetConfigurationLevel();

            //Can only sync terminals for a single installation all system
            if ((int)iCfgLevel != 0)
            {
                return;
            }

            const string __XMLROOTNODENAME = "Terminals";

            string clientId = IxtaLinInfo.GetClientId();
            int installationId = IxtaLinInfo.GetInstallationId();

            string response = String.Empty;
            
            bool webServicesOperationComplete = false;
            // Fetch of pending changes for this client and installation. A throw within the wait
            // escapes as an AggregateException, since this method has no outer catch.
            var t = new Task(() => { response = objSvrChannel.GetClientInstallationTerminalUpdates(clientId, installationId); webServicesOperationComplete = true; });
            t.Start();
            t.Wait(__WEBOPERATIONTIMEOUT);

            // Applies the fetched XML. A missing Terminals root makes the indexer return null, and
            // the resulting exception is caught and written to the debug log only.
            var Response_Proc = new Action(delegate ()
            {
                if (webServicesOperationComplete && !String.IsNullOrWhiteSpace(response))
                {
                    //We have terminal data
                    try
                    {
                        var xp = new XmlDocument();
                        xp.InnerXml = response;

                        // The override is cast to the configuration-level enum and written to
                        // every row of tblAppInfo. iCfgLevel is not refreshed, so the document
                        // posted below still reports level 0.
                        if (xp[__XMLROOTNODENAME].Attributes["ConfigurationLevelOverride"] != null)
                        {
                            var configurationLevel = (GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS)Convert.ToInt32(xp[__XMLROOTNODENAME].Attributes["ConfigurationLevelOverride"].Value);
                            var strCmd = "UPDATE [tblAppInfo] SET [configurationLevel]=@configurationLevel";
                            using (var cmd = new SqlCommand(strCmd, IxtaLinInfo._cnnDB))
                            {
                                cmd.Parameters.AddWithValue("@configurationLevel", (int)configurationLevel);
                                cmd.ExecuteNonQuery();
                            }
                        }

                        //For now we will support isDeleted state only...
                        foreach (XmlNode terminalNode in xp[__XMLROOTNODENAME].ChildNodes)
                        {
                            string requestedTerminalId = String.Empty;
                            string requestedIsDeleted = "0";

                            // Nodes lacking either attribute, or with blank values, are skipped.
                            // The values reach SQL as parameters, not spliced into the statement.
                            if (terminalNode.Attributes["TerminalId"] != null && terminalNode.Attributes["IsDeleted"] != null)
                            {
                                requestedTerminalId = terminalNode.Attributes["TerminalId"].Value;
                                requestedIsDeleted = terminalNode.Attributes["IsDeleted"].Value;


                                if (!String.IsNullOrWhiteSpace(requestedTerminalId) && !String.IsNullOrWhiteSpace(requestedIsDeleted))
                                {
                                    IxtaLinInfo.RunSQLCommand("UPDATE [tblTerminal] SET [isDeleted]=@isDeleted WHERE [terminal_id]=@terminalId",
                                        new List<SqlParameter>() { new SqlParameter("@isDeleted", requestedIsDeleted), new SqlParameter("@terminalId", requestedTerminalId) });
                                    Logger.WriteUpdateLog(String.Format("Configuration change for Terminal {0} received: IsDeleted set to {1}", requestedTerminalId, requestedIsDeleted));
                                }
                            }
                        }
                    }
                    catch (Exception xp)
                    {
                        Logger.WriteDebugLog(string.Format("Exception changing terminal status => {0}", xp.ToString()));
                    }
                }
            });
            Response_Proc(); //GET THE UPDATES FROM THE SERVER


            // A timed-out fetch also skips the post, so local terminal data is sent only after a
            // completed fetch.
            if (!webServicesOperationComplete)
            {
                Logger.WriteDebugLog("Get Terminal Changes from server timed out, skipping post to server");
                return;
            }

            // The root carries ClientId, InstallationId and ConfigurationLevel; one Terminal child
            // per database row follows.
            XmlDocument terminalConfiguration = new XmlDocument();
            terminalConfiguration.AppendChild(terminalConfiguration.CreateElement(__XMLROOTNODENAME));
            terminalConfiguration[__XMLROOTNODENAME].Attributes.Append(terminalConfiguration.CreateAttribute("ClientId"));
            terminalConfiguration[__XMLROOTNODENAME].Attributes["ClientId"].Value = clientId;
            terminalConfiguration[__XMLROOTNODENAME].Attributes.Append(terminalConfiguration.CreateAttribute("InstallationId"));
            terminalConfiguration[__XMLROOTNODENAME].Attributes["InstallationId"].Value = installationId.ToString();
            terminalConfiguration[__XMLROOTNODENAME].Attributes.Append(terminalConfiguration.CreateAttribute("ConfigurationLevel"));
            terminalConfiguration[__XMLROOTNODENAME].Attributes["ConfigurationLevel"].Value = ((int)iCfgLevel).ToString();

            const string __XMLELEMENTNAME = "Terminal";

            // The shared connection is opened if needed and left open afterwards.
            if (IxtaLinInfo._cnnDB.State != ConnectionState.Open)
            {
                IxtaLinInfo._cnnDB.Open();
            }

            using (var cmd = new SqlCommand(__SQLStatements.TERMINALS_GETWITHLASTTRANSDATE, IxtaLinInfo._cnnDB))
            {
                using (var dr = cmd.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        var element = terminalConfiguration.CreateElement(__XMLELEMENTNAME);
                        // terminal_id and comm_type are read with direct string casts. The other
                        // columns are added only when they are not DBNull, and RegisterId falls
                        // back to TPAY when reg_code is DBNull.
                        element.Attributes.Append(terminalConfiguration.CreateAttribute("TerminalId")).Value = (String)dr["terminal_id"];

                        if (dr["locationId"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("LocationId")).Value = (String)dr["locationId"];
                        }
                        if (dr["reg_code"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("RegisterId")).Value = (String)dr["reg_code"];
                        }
                        else
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("RegisterId")).Value = "TPAY";
                        }
                        if (dr["isDeleted"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("IsDeleted")).Value = Convert.ToString(dr["isDeleted"]);
                        }
                        element.Attributes.Append(terminalConfiguration.CreateAttribute("ComType")).Value = (String)dr["comm_type"];

                        if (dr["terminal_type"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("TerminalType")).Value = (String)dr["terminal_type"];
                        }
                        if (dr["ethernet_ip"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("IPAddress")).Value = (String)dr["ethernet_ip"];
                        }
                        if (dr["port_number"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("IPPort")).Value = Convert.ToString(dr["port_number"]);
                        }
                        if (dr["serialNumber"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("SerialNumber")).Value = (String)dr["serialNumber"];
                        }
                        if (dr["lastUsed"] != DBNull.Value)
                        {
                            // Dates travel as DateTime.Ticks, 100-nanosecond units counted from
                            // the start of DateTime's range, and the DateTime Kind is dropped.
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("lastUsed")).Value = ((DateTime)dr["lastUsed"]).Ticks.ToString();
                        }

                        if (dr["lastTransDate"] != DBNull.Value)
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("lastTransDate")).Value = ((DateTime)dr["lastTransDate"]).Ticks.ToString();
                        }

                        // Unlike the columns above, createdOn and usageType are read only after a
                        // ColumnExistsNotNull check.
                        if (dr.ColumnExistsNotNull("createdOn"))
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("createdOn")).Value = ((DateTime)dr["createdOn"]).Ticks.ToString();
                        }

                        if (dr.ColumnExistsNotNull("usageType"))
                        {
                            element.Attributes.Append(terminalConfiguration.CreateAttribute("UsageType")).Value = ((int)dr["usageType"]).ToString();
                        }
                        terminalConfiguration[__XMLROOTNODENAME].AppendChild(element);
                    }
                }
            }



            //Post our updates to the server
            Response_Proc();
            bool webServicesOperationCompletePost = false;
            // When the server accepts the post, the ClearHasTerminalChangesFlag procedure runs; on
            // rejection only a log line is written. The completion flag is set after either
            // outcome.
            var tPost = new Task(() => {if (objSvrChannel.PostTerminalConfiguration(terminalConfiguration.InnerXml)){IxtaLinInfo.RunSQLCommand("exec ClearHasTerminalChangesFlag");Logger.WriteDebugLog("Terminal Configuration changes sent to Web Services successfully");}else{Logger.WriteUpdateLog("Terminal Configuration changes sent to Web Services, but failed.");} webServicesOperationCompletePost = true; });
            tPost.Start();
            tPost.Wait(__WEBOPERATIONTIMEOUT);

            if (!webServicesOperationCompletePost)
            {
                Logger.WriteUpdateLog(String.Format("Terminal Configuration to Web Services timed out ({0} seconds)", (int)__WEBOPERATIONTIMEOUT.TotalSeconds));
            }
        }

        /// <summary>
        /// Writes the date to lastConnectDate in every row of tblAppInfo, since the statement has
        /// no WHERE clause. Returns true unless RunSQLCommand throws; SyncLastConnectDate retries
        /// on false.
        /// </summary>
        internal bool UpdateLastConnectDateTime(DateTime date)
        {
            try
            {
                string strCmd = "UPDATE [tblAppInfo] SET [lastConnectDate]=@lastConnectDate";
                var tp = new SqlParameter("@lastConnectDate", date);
                IxtaLinInfo.RunSQLCommand(strCmd, new List<SqlParameter>() {tp});
                return true;
            }
            catch (Exception xp)
            {
                Logger.WriteUpdateLog(String.Format("UpdateLastConnectDateTime: Exception thrown updating last connect date {0}", xp.ToString()));
                return false;
            }
        }

        #endregion
    }
}
