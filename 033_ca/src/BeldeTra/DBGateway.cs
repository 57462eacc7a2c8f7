/*
 * Sets up and manages the application's SQL Server database through one of two engine classes.
 * DBGateway picks LocalDBGeneration or SQLExpDBGeneration in its constructor from
 * APPConnstant.UseSqlLocalDB and forwards calls to that object, so callers use one interface
 * whichever engine is configured. DBGatewayInt is the abstract base for those engines: it fixes
 * the data and log file names, places them in a Data folder beside the executing assembly, and
 * supplies shared routines to create the database, run the embedded setup script batch by batch,
 * set file permissions and clear backup files.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Security.AccessControl;
using System.Security.Principal;

namespace BeldeTra
{
    class DBGateway
    {
        /// <summary>
        /// Assigned only in the constructor, so IsLocalDb and every forwarded call refer to the
        /// same engine for the gateway's lifetime.
        /// </summary>
        private DBGatewayInt m_ClientDB;
        public const string MASTER_DB = "MASTER";

        public bool IsLocalDb
        {
            get { return (m_ClientDB is LocalDBGeneration);  } 
        }

        public bool DatabaseOnline
        {
            get { return m_ClientDB == null? false: m_ClientDB.DatabaseOnline; }
        }

        public DBGateway()
        {
            // The flag is read once here, so changing it later does not switch engines for an
            // existing gateway; StopDBService reads it again on each call.
            if (APPConnstant.UseSqlLocalDB)
            {
                m_ClientDB = new LocalDBGeneration();
            }
            else
                m_ClientDB = new SQLExpDBGeneration();
        }

        public bool ValidateDBIntance()
        {
            return m_ClientDB.ValidateDBIntance();
        }

        protected internal string CnnString
        {
            get { return m_ClientDB.CnnString; }
        }

        public bool ChkIfDBExist()
        {
            return m_ClientDB.ChkIfDBExist();
        }

        public bool CreateDatabase()
        {
            return m_ClientDB.CreateDatabase();
        }

        /// <summary>
        /// Runs the embedded script through the caller's command, so it uses that command's
        /// connection and transaction; the connection must already be open because ExecuteNonQuery
        /// requires it.
        /// </summary>
        protected void CreateDBFromScript(SqlCommand cmdSQL)
        {
            string strScript = string.Empty;
            string strLine = string.Empty;

            var assembly = Assembly.GetExecutingAssembly();
            using (Stream stream = assembly.GetManifestResourceStream("BeldeTra.GenDatabaseScript.txt"))
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    while (!reader.EndOfStream)
                    {
                        strLine = reader.ReadLine().TrimStart(new char[] { }) + " ";
                        if (strLine.ToUpper().StartsWith("GO")) //Operator must an CR LF
                        {
                            cmdSQL.CommandText = strScript;
                            cmdSQL.ExecuteNonQuery();
                            strScript = string.Empty;
                        }
                        else
                            strScript += strLine;
                    }
                }
            }

            
        }


        public void BackupDatabase()
        {
            m_ClientDB.BackupDatabase();
        }

        /// <summary>
        /// Only the LocalDB engine is stopped; with the other engine this call does nothing. Any
        /// exception from stopping is caught and discarded, so callers get no signal that the stop
        /// failed.
        /// </summary>
        public void StopDBService(bool deleteInstance)
        {
            if (APPConnstant.UseSqlLocalDB)
            {
                try
                {
                    (m_ClientDB as LocalDBGeneration).StopDBService(deleteInstance);
                }
                catch
                {
                }
            }
        }

        public string DBFullPath
        {
            get
            {
                // DBDirectory comes from the base class, so this path points into the Data folder
                // beside the executing assembly.
                return Path.Combine(m_ClientDB.DBDirectory, m_ClientDB.DBFileName);
            }
        }

        public string DBLogFullpath
        {
            get
            {
                return Path.Combine(m_ClientDB.DBDirectory, m_ClientDB.DBLogFileName);
            }
        }
    }

    abstract class DBGatewayInt
    {
        public abstract bool ValidateDBIntance();

        public abstract string CnnString { get; }

        public abstract bool ChkIfDBExist();

        public abstract bool CreateDatabase();

        public abstract bool DatabaseOnline { get; }

        public abstract void StopDBService(bool bDeleteInstance);

        public abstract void BackupDatabase();

        public abstract bool RunDBRestore();

        /// <summary>
        /// Both file names derive from PAYLINQ_DBNAME, so changing that constant renames the files
        /// CreateNewDatabase creates and DBFullPath reports.
        /// </summary>
        protected string m_strDBFName = APPConnstant.PAYLINQ_DBNAME + ".MDF";
        protected string m_strLogFName = APPConnstant.PAYLINQ_DBNAME + "_LOG.LDF";
        protected string m_strDBPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);


        public virtual void CreateDBFromScript(SqlCommand cmdSQL)
        {
            string strScript = string.Empty;
            string strLine = string.Empty;

            var assembly = Assembly.GetExecutingAssembly();
            using (Stream stream = assembly.GetManifestResourceStream("BeldeTra.GenDatabaseScript.txt"))
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    while (!reader.EndOfStream)
                    {
                        // ReadLine drops the line break, so a space is appended to keep one line's
                        // last word from joining the next line's first word. TrimStart with an
                        // empty array removes leading whitespace, so an indented GO is still
                        // recognised.
                        strLine = reader.ReadLine().TrimStart(new char[] { }) + " ";
                        // A line starting with GO in any case ends a batch: the gathered text runs
                        // as one command and the GO line itself is not sent. For example, the
                        // lines 'CREATE TABLE T (', 'Id INT)' and 'GO' run 'CREATE TABLE T ( Id
                        // INT) ' as one statement.
                        if (strLine.ToUpper().StartsWith("GO"))  //Operator must in CR LF
                        {
                            cmdSQL.CommandText = strScript;
                            cmdSQL.ExecuteNonQuery();
                            strScript = string.Empty;
                        }
                        else
                            strScript += strLine;
                    }
                }
            }
            
        }

        public virtual void CreateNewDatabase(SqlCommand cmdSQL)
        {
            // The connection is opened here only if it was closed, and closed at the end only in
            // that case, so a caller that passes an open connection gets it back open.
            bool bConnected = cmdSQL.Connection.State == System.Data.ConnectionState.Open;
            if (!bConnected) cmdSQL.Connection.Open();

            #region Create Database

            if (!Directory.Exists(Path.Combine(m_strDBPath, "Data")))
            {
                Directory.CreateDirectory(Path.Combine(m_strDBPath, "Data"));
                SetFileSecurity(Path.Combine(m_strDBPath, "Data"), new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                                FileSystemRights.FullControl, AccessControlType.Allow); 
            }

            // Any database of the same name is dropped first; the error raised when none exists is
            // ignored so the CREATE below still runs.
            try
            {
                cmdSQL.CommandText = "DROP DATABASE [" + APPConnstant.PAYLINQ_DBNAME + "]";
                cmdSQL.ExecuteNonQuery();
            }
            catch
            {

            }
            // Single quotes in the file paths are doubled to fit inside the N'...' literals, so a
            // folder named Team's becomes Team''s. The data file starts at 10240 KB and the log at
            // 2048 KB, and each grows by 10%.
            cmdSQL.CommandText = "CREATE DATABASE [" + APPConnstant.PAYLINQ_DBNAME + "] ON  PRIMARY " +
                                 "( NAME = N'" + APPConnstant.PAYLINQ_DBNAME + "', FILENAME = N'" + Path.Combine(m_strDBPath, "Data", m_strDBFName).Replace("'", "''") + "' , SIZE = 10240KB , " +
                                 "MAXSIZE = UNLIMITED, FILEGROWTH = 10% ) " +
                                 "LOG ON ( NAME = N'" + APPConnstant.PAYLINQ_DBNAME + "_LOG', FILENAME = N'" + Path.Combine(m_strDBPath, "Data", m_strLogFName).Replace("'", "''") + "' , SIZE = 2048KB , FILEGROWTH = 10%) ";
            cmdSQL.ExecuteNonQuery();
            SetFileSecurity(Path.Combine(m_strDBPath, "Data", m_strDBFName), new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                                FileSystemRights.FullControl, AccessControlType.Allow);
            SetFileSecurity(Path.Combine(m_strDBPath, "Data", m_strLogFName), new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                                FileSystemRights.FullControl, AccessControlType.Allow); 
            #endregion

            if (!bConnected) cmdSQL.Connection.Close();
        }

        /// <summary>
        /// Reads the current access rules of the path, adds one rule and writes them back, so
        /// existing rules are kept. Failures are logged and not rethrown, so callers carry on even
        /// when the rule was not applied.
        /// </summary>
        internal void SetFileSecurity(string fileName, SecurityIdentifier account,
                          FileSystemRights rights, AccessControlType controlType)
        {
            try
            {
                var fSecurity = File.GetAccessControl(fileName);

                fSecurity.AddAccessRule(new FileSystemAccessRule(
                                                account,
                                                rights,
                                                controlType));

                File.SetAccessControl(fileName, fSecurity);
            }
            catch (Exception eX)
            {
                Logger.WriteErrorLog(eX.Message); 
            }
        }

        public virtual void CleanUpBackup()
        {
            // Cleanup runs only when the backup folder holds more than one file; with exactly one
            // file, such as a lone PaylDB.bak, nothing is deleted. The three names are fixed
            // strings here, not m_strDBFName and m_strLogFName.
            if (Directory.GetFiles(GlobalParams.PAYLSetup.DBBackupPath).Length > 1)
            {
                if (File.Exists(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PaylDB.bak")))
                    File.Delete(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PaylDB.bak")); 
                if (File.Exists(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PayLinqDB.MDF")))
                    File.Delete(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PayLinqDB.MDF"));
                if (File.Exists(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PayLinqDB_LOG.LDF")))
                    File.Delete(Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PayLinqDB_LOG.LDF"));
            }
        }

        public string DBDirectory
        {
            get { return Path.Combine(m_strDBPath, "Data"); }
        }

        public string DBFileName
        {
            get { return m_strDBFName; }
        }

        public string DBLogFileName
        {
            get { return m_strLogFName; }
        }
    }
}
