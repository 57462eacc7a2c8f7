/*
 * Talks to a SQL Server Express named instance on the local machine over SQL authentication as
 * PLSoftAD, the login that LocalDBGeneration.RebuildUser creates. It does not manage the instance:
 * ValidateDBIntance always returns true and StopDBService does nothing. ChkIfDBExist asks the
 * server whether the database is registered and usable, and removes leftover data and log files
 * when it is not. Backup follows the same .bak/.old rotation as LocalDBGeneration, while restore
 * runs RESTORE DATABASE from the .bak file.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using PayLTool;

namespace BeldeTra
{
    /// <summary>
    /// Server-based implementation of DBGatewayInt; every operation goes through a SQL connection
    /// to master.
    /// </summary>
    class SQLExpDBGeneration : DBGatewayInt
    {
        #region Constant
        private const string BK_NAME = "PTreeDB.bak";
        private const string OLD_BK_NAME = "PTreeDB.old";
        #endregion

        /// <summary>
        /// Returns the connection status
        /// </summary>
        public override bool DatabaseOnline
        {
            get
            {
                // Each read opens a new connection, so it can take up to the 30-second timeout
                // when the server is unreachable.
                return GetIsDatabaseReady();
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public SQLExpDBGeneration() { }

        /// <summary>
        /// Does nothing not needed for this configuration
        /// </summary>
        /// <param name="bDeleteInstance"></param>
        public override void StopDBService(bool bDeleteInstance)
        { }

        /// <summary>
        /// Returns the database connection string
        /// </summary>
        public override string CnnString
        {
            // Machine name plus instance name addresses the local named instance. The password is
            // decoded as ASCII from APPConnstant.PAY_PD on each read.
            get { return @"Data Source=" + System.Environment.MachineName + "\\" + APPConnstant.PAYLINQ_DATASOURCE + ";Initial Catalog=MASTER;User ID=PLSoftAD;Password=" + System.Text.Encoding.ASCII.GetString(APPConnstant.PAY_PD) + ";Connection Timeout=30;"; }
        }

        /// <summary>
        /// Does nothing not needed for this configuration
        /// </summary>
        /// <returns></returns>
        public override bool ValidateDBIntance()
        {
            // Always returns true, so no instance check or start happens for this configuration.
            return true;
        }

        /// <summary>
        /// Checks that the database exists and is usable
        /// </summary>
        /// <returns></returns>
        public override bool ChkIfDBExist()
        {
            // Gives three results. A registered database that accepts USE returns true. A
            // registered database that rejects USE returns false and its files are kept. An
            // unregistered database has its data and log files under m_strDBPath\Data deleted and
            // returns false. Connection failures are rethrown to the caller.
            try
            {
                //Check if connection Works
                using (SqlConnection objCnn = new SqlConnection(CnnString))
                {
                    objCnn.Open();
                    using (SqlCommand objCmd = objCnn.CreateCommand())
                    {
                        objCmd.CommandText = "SELECT name FROM MASTER..sysdatabases WHERE [name] = '" + APPConnstant.PAYLINQ_DBNAME + "'";
                        // ExecuteScalar returns null when the sysdatabases query finds no row,
                        // which selects the file-deleting branch below.
                        object objDBName = objCmd.ExecuteScalar();
                        if (objDBName != null)
                        {
                            try
                            {
                                //Check to see if database is usable
                                objCmd.CommandText = "USE " + APPConnstant.PAYLINQ_DBNAME + ";";
                                objCmd.ExecuteNonQuery();
                            }
                            catch
                            {
                                return false;
                            }

                            return true;
                        }
                        else
                        {
                            //Delete existing database and log files
                            if (File.Exists(Path.Combine(m_strDBPath, "Data", m_strDBFName)))
                                File.Delete(Path.Combine(m_strDBPath, "Data", m_strDBFName));
                            // Each file is checked and deleted separately, so a data file without
                            // a matching log file, or the reverse, is still removed.
                            if (File.Exists(Path.Combine(m_strDBPath, "Data", m_strLogFName)))
                                File.Delete(Path.Combine(m_strDBPath, "Data", m_strLogFName));

                            return false;
                        }
                    }
                }
            }
            catch { throw; }
        }

        /// <summary>
        /// Creates a new database
        /// </summary>
        /// <returns></returns>
        public override bool CreateDatabase()
        {
            // Same create, USE and script sequence as the LocalDB version, but without RebuildUser
            // or debug logging. A database created by this call is dropped on failure, and the
            // method then returns false.
            bool bNewDB = false;
            try
            {
                //Open Connection

                using (SqlConnection objCnn = new SqlConnection(CnnString))
                {
                    objCnn.Open();
                    using (SqlCommand objCmd = objCnn.CreateCommand())
                    {
                        try
                        {
                            //Called to create database and associated file
                            CreateNewDatabase(objCmd);

                            bNewDB = true;

                            //Use db
                            objCmd.CommandText = "USE " + APPConnstant.PAYLINQ_DBNAME;
                            objCmd.ExecuteNonQuery();

                            //Called to create tables, triggers and other object from DB script
                            CreateDBFromScript(objCmd);

                            return true;
                        }
                        catch
                        {
                            if (bNewDB)
                            {
                                //Remove db if error
                                objCmd.CommandText = "USE MASTER; DROP DATABASE " + APPConnstant.PAYLINQ_DBNAME;
                                // Moving to master first is required, because a connection cannot
                                // drop the database it is using.
                                objCmd.ExecuteNonQuery();
                            }
                            throw;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.WriteErrorLog(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// Uses the same rotation as LocalDBGeneration: delete the stale .old, rename .bak to .old,
        /// write the new .bak, then delete .old only on success. Exceptions are logged and
        /// swallowed.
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
                        objCmd.CommandText = "BACKUP DATABASE " + APPConnstant.PAYLINQ_DBNAME + " TO DISK=@BackupFile WITH SKIP, NOFORMAT, INIT";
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
        /// Restores only when the .bak file exists in the folder returned by GetBackupPath(false);
        /// otherwise, or after a logged exception, it returns false. REPLACE overwrites the
        /// existing database. The connection uses master so it is not itself using the database
        /// being restored.
        /// </summary>
        public override bool RunDBRestore()
        {
            string strDBBackupPath = GlobalParams.GetBackupPath(false);

            try
            {
                //Check if backup file exist
                if (File.Exists(Path.Combine(strDBBackupPath, BK_NAME)))
                {
                    using (SqlConnection objCnn = new SqlConnection(CnnString))
                    {
                        using (SqlCommand objCmd = objCnn.CreateCommand())
                        {
                            objCnn.Open();
                            objCmd.CommandText = "RESTORE DATABASE " + APPConnstant.PAYLINQ_DBNAME + " FROM DISK= @BackupFile WITH REPLACE";
                            objCmd.Parameters.AddWithValue("@BackupFile", Path.Combine(strDBBackupPath, BK_NAME));
                            objCmd.ExecuteNonQuery();
                            objCnn.Close();
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLog(ex);
            }
            return false;
        }

        /// <summary>
        /// Attempts to open a connection on the database configuration
        /// </summary>
        /// <returns>Returns true if sucessful in DB compatability check</returns>
        private bool GetIsDatabaseReady()
        {            
            // Any exception gives false; a successful Open gives true, and the using block closes
            // the connection.
            try
            {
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
