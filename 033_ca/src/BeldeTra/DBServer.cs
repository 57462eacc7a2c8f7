/*
 * Static data-access helpers run SQL against the application database, using a connection string
 * built once from DBGateway, and an instance routine checks, shrinks and backs up that database.
 * The query helpers open a fresh connection per call from DBCnn. On any exception they wrap it in
 * ExtendedException and read CanRetry, which defers to the static exHandler delegate; a true
 * answer re-runs the same call recursively with the same arguments, otherwise the original
 * exception is rethrown. The response-code and card-type lookups query typed table adapters over
 * that connection and fall back to a second lookup when the first finds nothing. RunDBBackup must
 * find a completed configuration before it shrinks, checks or copies anything.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;
using ca.renvolia.SynoRex;

namespace BeldeTra
{
    /// <summary>
    /// Every member except RunDBBackup is static, so the cached connection string and the retry
    /// handler are shared by all callers in the process.
    /// </summary>
    class DBServer
    {
        /// <summary>
        /// Carries a failed database call to the retry decision; the helpers below create one only
        /// to read CanRetry and never throw it themselves.
        /// </summary>
        public class ExtendedException : Exception
        {
            /// <summary>
            /// Set while the handler runs, so a handler that itself hits a failing database call
            /// gets CanRetry false from the nested exception instead of recursing into itself;
            /// being static, the flag is shared process-wide.
            /// </summary>
            private static bool ExecutingHandler;

            /// <summary>
            /// Returns the handler's verdict for this exception, or false when no handler is set or
            /// one is already running; the finally resets the flag even if the handler throws.
            /// </summary>
            public bool CanRetry
            {
                get
                {
                    if (DBServer.exHandler != null && !ExecutingHandler)
                    {
                        ExecutingHandler = true;
                        try { return DBServer.exHandler(this); }
                        finally { ExecutingHandler = false; }
                    }
                    else return false;
                }
            }
            [Obsolete]
            public ExtendedException() : base() { }
            [Obsolete]
            public ExtendedException(string message) : base(message) { }
            [Obsolete]
            public ExtendedException(string message, Exception inner) : base(message, inner) { }
            public ExtendedException(string message, Exception inner, ExceptionHandler exHandler) : base(message, inner) { }
        }

        /// <summary>
        /// Receives the ExtendedException, whose InnerException is the original failure, and
        /// returns true when the failed call should be repeated.
        /// </summary>
        public delegate bool ExceptionHandler(Exception ex);
        /// <summary>
        /// Cached result of DBConnString; null until the first read.
        /// </summary>
        private static string m_strConnString = null;
        /// <summary>
        /// Built on first read by replacing the upper-case text MASTER in DBGateway's connection
        /// string with APPConnstant.PAYLINQ_DBNAME, so helpers connect to the application database
        /// instead. For example, Initial Catalog=MASTER becomes Initial Catalog followed by that
        /// name. An empty result is rebuilt on the next read.
        /// </summary>
        private static string DBConnString
        {
            get
            {
                if (string.IsNullOrEmpty(m_strConnString))
                {
                    DBGateway dbgtw = new DBGateway();
                    m_strConnString = dbgtw.CnnString.Replace("MASTER", APPConnstant.PAYLINQ_DBNAME);
                }
                return m_strConnString;
            }
        }

        /// <summary>
        /// Optional retry policy read by every ExtendedException.CanRetry; while it is null,
        /// failures are rethrown at once.
        /// </summary>
        internal static ExceptionHandler exHandler { get; set; }

        /// <summary>
        /// Returns a new, unopened connection on each read; the caller opens it and owns its
        /// disposal, as the using blocks here do.
        /// </summary>
        internal static SqlConnection DBCnn
        {
            get { return new SqlConnection(DBConnString); }
        }

        /// <summary>
        /// The adapter opens and closes its own connection from the connection string, so no
        /// SqlConnection is managed here. A query that returns no rows gives a table with zero rows
        /// rather than null.
        /// </summary>
        internal static DataTable RunSelectSQL(string strSQL)
        {
            try
            {
                DataTable dt = new DataTable();
                using (SqlDataAdapter da = new SqlDataAdapter(strSQL, DBConnString))
                {
                    da.Fill(dt);
                    return dt;
                }
            }
            catch (Exception ex)
            {
                // A true verdict re-enters this method with the same SQL, so retries go on for as
                // long as the handler keeps approving them; throw; rethrows the original exception
                // with its stack trace, not the wrapper.
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                    return RunSelectSQL(strSQL);
                else
                    throw;
            }
        }

        /// <summary>
        /// Returns the affected-row count reported by SqlCommand.ExecuteNonQuery, which is -1 for
        /// statements that report no count; sqlParams may be null for plain SQL.
        /// </summary>
        internal static int ExecuteNonQuery(string strSQL, SqlParameter[] sqlParams = null)
        {
            int retVal = 0;
            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    using (SqlCommand cmd = cnn.CreateCommand())
                    {
                        if (sqlParams != null)
                        {
                            cmd.Parameters.AddRange(sqlParams);
                        }
                        cmd.CommandText = strSQL;
                        // The clearing runs in finally so the parameters are detached even when
                        // the statement throws, which is exactly the case that leads to the retry
                        // below.
                        try { retVal = cmd.ExecuteNonQuery(); }
                        finally { cmd.Parameters.Clear(); }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                {
                    // The retry passes the same parameters; they were detached from the
                    // previous command so they can be added again.
                    return ExecuteNonQuery(strSQL, sqlParams);
                }
                else throw;
            }

            return retVal;
        }

        /// <summary>
        /// Splits a script on "--GO--" when that marker is present, otherwise on lines holding only
        /// "GO". Returns false on the
        /// first failing batch, with no retry; earlier batches stay applied.
        /// </summary>
        internal static bool ExecuteSQLScript(string sql)
        {
            string[] commands;
            // With the marker, "A--GO--B" yields "A" and "B"; RemoveEmptyEntries drops only
            // zero-length pieces, so text between two adjacent markers that is only whitespace is
            // still sent as a batch.
            if (sql.Contains("--GO--"))
            {
                commands = sql.Split(new string[] { "--GO--" }, StringSplitOptions.RemoveEmptyEntries);
            }
            else 
            {
                // Multiline makes ^ and $ match at each line, so a line holding only GO, with
                // optional spaces or tabs and a trailing \r, is the separator. For "A\r\nGO\r\nB"
                // the match is "GO\r", leaving "A\r\n" and "\nB". Matching is case-sensitive, so a
                // line reading go stays inside its batch; whitespace-only pieces are then removed.
                commands = Regex.Split(sql, @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline)
                    .Where(c => !string.IsNullOrWhiteSpace(c)).ToArray();
            }
            
            using (SqlConnection cnn = DBCnn)
            {
                // Open sits outside the try, so a connection failure propagates as an exception
                // instead of returning false.
                cnn.Open();
                
                try
                {
                    // Batches run in order on the one open connection, so temporary tables and SET
                    // options from an earlier batch remain visible to later ones.
                    foreach (string command in commands)
                    {
                        using (SqlCommand cmd = new SqlCommand(command, cnn))
                        {
                            cmd.ExecuteNonQuery();
                        }
                    }
                }
                catch (Exception)
                {
                    // Returning inside the using still disposes the connection.
                    return false;
                }

                cnn.Close();
            }

            return true;
        }



        /// <summary>
        /// ExecuteScalar returns the first column of the first row; it gives null when the query
        /// returns no rows and DBNull.Value when that cell is NULL, so callers must handle both.
        /// </summary>
        internal static object LookUpValue(string strSQL)
        {
            object retVal = null;
            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    using (SqlCommand cmd = cnn.CreateCommand())
                    {
                        cmd.CommandText = strSQL;
                        retVal = cmd.ExecuteScalar();
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                    return LookUpValue(strSQL);
                else
                    throw;
            }

            return retVal;

        }

        /// <summary>
        /// Maps a provider response code to the application's own code and fills PayLinqMsg with
        /// its description in GlobalParams.PAYLSetup.LangCode. The first lookup uses ActionCode; if
        /// it finds nothing, it is repeated with action "A". Example: no row for action "S" but a
        /// row for "A" mapping to 12 returns "12" and the description of 12. With no match at all,
        /// defaultRespCode is returned and PayLinqMsg stays empty.
        /// </summary>
        internal static string PayLinqRespCodeFromProviderCode(string ProviderCode,
            string ProviderRespCode, string ActionCode, string defaultRespCode, 
            out string PayLinqMsg)
        {
            object retval = null;
            object tmpval2 = null;
            PayLinqMsg = "";

            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    // Both adapters use the connection already opened above, so all the lookups
                    // share it instead of opening their own.
                    using (dtsOtherSettingsTableAdapters.tblErrorLookupTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblErrorLookupTableAdapter())
                    {
                        mTA.Connection = cnn;
                        retval = mTA.PLRespCodeFromProviderCodeAndAction(ProviderCode, ProviderRespCode, ActionCode);
                        // Try with another default action
                        if (retval == null)
                        {
                            retval = mTA.PLRespCodeFromProviderCodeAndAction(ProviderCode, ProviderRespCode, "A");
                        }
                    }

                    if (retval != null)
                    {
                        using (dtsOtherSettingsTableAdapters.tblRetCodeTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblRetCodeTableAdapter())
                        {
                            mTA.Connection = cnn;
                            // The cast requires the mapped code to come back as a boxed int; a
                            // missing description leaves PayLinqMsg as the empty string set at the
                            // start.
                            tmpval2 = mTA.PayLinqRespDesc((int)retval, GlobalParams.PAYLSetup.LangCode);
                            if (tmpval2 != null) PayLinqMsg = (string)tmpval2;
                        }
                    }
                    cnn.Close();

                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                // The retry assigns PayLinqMsg again through its own out parameter, so the caller
                // sees the message from the retried lookup.
                if (exEx.CanRetry)
                    return PayLinqRespCodeFromProviderCode(ProviderCode, ProviderRespCode, ActionCode, defaultRespCode, out PayLinqMsg);
                else
                    throw;
            }

            if (retval == null)
                return defaultRespCode;
            else
            {
                return retval.ToString();
            }

        }

        /// <summary>
        /// Returns the client card code for a card code. When no mapping exists it falls back to
        /// the row for "UNKNOWN", and it returns the empty string when neither lookup yields a
        /// value.
        /// </summary>
        internal static string ClientCodeFromPayLinqCardCode(string PLCardCode)
        {
            string retval = null;
            dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter();
            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    mTA.Connection = cnn;
                    retval = mTA.GetClientCrdCodeFromPLCrdCode(PLCardCode);

                    if (retval == null)
                    {
                        retval = mTA.GetClientCrdCodeFromPLCrdCode("UNKNOWN");
                    }
                    mTA.Dispose();
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                    return ClientCodeFromPayLinqCardCode(PLCardCode);
                else
                    throw;
            }
            
            // retval is already a string, so ToString returns the same text; null and empty both
            // become String.Empty.
            if (String.IsNullOrEmpty(retval)) return String.Empty;
            else return retval.ToString();
        }

        /// <summary>
        /// Same pattern as ClientCodeFromPayLinqCardCode, but keyed on the card description; the
        /// fallback still looks up the card code "UNKNOWN", not a description.
        /// </summary>
        internal static string ClientCodeFromPayLinqCardName(string PLCardName)
        {
            string retval = null;
            dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter();
            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    mTA.Connection = cnn;
                    retval = mTA.GetClientCrdCodeFromPaylCardDesc(PLCardName);

                    if (retval == null)
                    {
                        retval = mTA.GetClientCrdCodeFromPLCrdCode("UNKNOWN");
                    }

                    mTA.Dispose();
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                    return ClientCodeFromPayLinqCardName(PLCardName);
                else
                    throw;
            }

            if (String.IsNullOrEmpty(retval)) return String.Empty;
            else return retval.ToString();
        }

        /// <summary>
        /// Returns the card name for a card code, with the same "UNKNOWN" fallback and empty-string
        /// result as the client-code lookups above.
        /// </summary>
        internal static string CardNameFromPayLinqCardCode(string PLCardCode)
        {
            string retval = null;
            dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter mTA = new dtsOtherSettingsTableAdapters.tblPayLToClientCardTypeTableAdapter();
            try
            {
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    mTA.Connection = cnn;
                    retval = mTA.GetCardNameFromPLCardCode(PLCardCode);

                    if (retval == null)

                    {
                        retval = mTA.GetCardNameFromPLCardCode("UNKNOWN");

                    }

                    mTA.Dispose();
                    cnn.Close();

                }
            }
            catch (Exception ex)
            {
                ExtendedException exEx = new ExtendedException("Extended exception", ex, exHandler);
                if (exEx.CanRetry)
                    return CardNameFromPayLinqCardCode(PLCardCode);
                else
                    throw;
            }

            if (String.IsNullOrEmpty(retval)) return String.Empty;
            else return retval.ToString();
        }

        /// <summary>
        /// Run DB online backup.
        /// The DB backup will be saved to the specified <DBBackupPath> folder for local backup and the <DBBackupNetwork> for network backup.
        /// </summary>
        internal void RunDBBackup(string DBBackUpPath)
        {
            // Shrink log file. For simple recovery model (default on Express install),
            // ldf will be reused. Only shink log file on avery bac. Do not shink buf file
            string strPath;
            string strDBFileSpec;
            // Names the phase in progress so the outer catch can log where maintenance stopped.
            string strCurrentStep = string.Empty;

            // Check if database modification is allowed without a backup
            try
            {                
                string FileID = string.Empty;
                // The first phase lets the backup go ahead only when tblAppInfo has a row whose
                // configurationLevel equals the Complete level. No row, a NULL or any other level
                // logs the reason and returns before any shrink runs.
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    using (SqlCommand cmd = new SqlCommand(string.Empty, cnn))
                    {
                        // Check configurationLevel
                        cmd.CommandText = "SELECT [configurationLevel] FROM [tblAppInfo]";
                        using (SqlDataReader dr = cmd.ExecuteReader())
                        {
                            if (!dr.HasRows)
                            {
                                // No configuration check (cannot find configuration)
                                Logger.WriteErrorLog("RunDBBackup: Configuration details could not be loaded");
                                return;
                            }
                            // Only the first row of tblAppInfo is read.
                            dr.Read();

                            // Cannot find configuration (consider configurationLevel = NULL means terminal has just been upgraded)
                            if (dr["configurationLevel"] == DBNull.Value)
                            {
                                // No configuration check (cannot find configuration)
                                Logger.WriteErrorLog("RunDBBackup: Backup Aborted; ConfigurationLevel Not Set");
                                return;
                            }

                            // Cannot find configuration (consider configurationLevel > Completed as corrupted configuration loaded)
                            if (Convert.ToInt32(dr["configurationLevel"]) != (int)GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.Complete)
                            {
                                // No configuration check (cannot find configuration)
                                Logger.WriteErrorLog(string.Format("RunDBBackup: Backup Aborted; ConfigurationLevel={0}", 
                                    ((GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS)Convert.ToInt32(dr["configurationLevel"])).ToString()));
                                return;
                            }
                        }

                        // FILE_ID returns NULL when no logical file named PayLinqDB exists;
                        // Convert.ToString turns that DBNull into an empty string, which skips the
                        // file shrink.
                        cmd.CommandText = "SELECT FILE_ID('PayLinqDB')AS 'File ID'";
                        FileID = Convert.ToString(cmd.ExecuteScalar());
                        if (!string.IsNullOrEmpty(FileID))
                        {
                            // With TRUNCATEONLY, the server releases unused space at the end of
                            // the file without moving pages, and the target size 0 is ignored.
                            cmd.CommandText = "DBCC SHRINKFILE (" + FileID + ", 0, TRUNCATEONLY)";
                            cmd.ExecuteNonQuery();
                        }
                        // The 10 asks SHRINKDATABASE to leave ten percent free space in the
                        // database files.
                        cmd.CommandText = "DBCC SHRINKDATABASE (" + APPConnstant.PAYLINQ_DBNAME + ", 10)";
                        cmd.ExecuteNonQuery();
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                // No configuration check
                Logger.WriteErrorLog("RunDBBackup: Exception checking ConfigurationLevel; " + ex.ToString()); 
                // Any failure in this phase, including the shrink commands, ends the method
                // without a backup.
                return;
            }

            strPath = System.IO.Path.GetDirectoryName(
                System.Reflection.Assembly.GetExecutingAssembly().Location);
            // The 24-hour test below reads the creation time of this .MDF file in the backup
            // folder.
            strDBFileSpec = System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, APPConnstant.PAYLINQ_DBNAME + ".MDF");

            // last backup within 24hrs
            try
            {

                if (!System.IO.Directory.Exists(GlobalParams.PAYLSetup.DBBackupPath))
                {
                    GlobalParams.CreateBackupDir(GlobalParams.PAYLSetup.DBBackupPath);
                }

                if (System.IO.File.Exists(strDBFileSpec))
                {
                    System.IO.FileInfo oFI = new System.IO.FileInfo(strDBFileSpec);

                    if (oFI != null)
                    {
                        // Example: a file created 23.5 hours ago gives TotalHours 23.5, so the
                        // method returns before any check or copy; at 24 hours or more the backup
                        // runs.
                        if (DateTime.Now.Subtract(oFI.CreationTime).TotalHours < 24)
                            return;
                    }
                }

                strCurrentStep = "Connecting to database";
                using (SqlConnection cnn = DBCnn)
                {
                    cnn.Open();
                    using (SqlCommand cmd = cnn.CreateCommand())
                    {
                        // A CHECKDB failure is logged here and swallowed, so the backup still runs
                        // after it.
                        strCurrentStep = "Executing DBCC";
                        // Run DBCC CHECKDB to check and repair database.
                        try
                        {
                            cmd.CommandText = "DBCC CHECKDB";
                            cmd.ExecuteNonQuery();
                        }
                        catch (Exception Ex)
                        {
                            Logger.WriteErrorLog("Database maintenance failed on " + strCurrentStep);
                            Logger.WriteErrorLog(Ex.Message);
                        }
                    }
                    cnn.Close();
                }

                // Database backup
                DBGateway dbgw = new DBGateway();
                // DBGateway performs the backup itself; an exception from it reaches the outer
                // catch, logged under the DBCC step name, and skips the file copies below.
                dbgw.BackupDatabase();

                // Save setting file
                if (System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                    + @"\Renvolia\Renvolia\Renvolia.ini"))
                {
                    // The settings file is copied with overwrite, so each run replaces the
                    // previous copy in the backup folder.
                    System.IO.File.Copy(
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                            + @"\Renvolia\Renvolia\Renvolia.ini",
                       System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "Renvolia.ini"), true);
                }

                // Save to network path i specified
                if (!String.IsNullOrEmpty(GlobalParams.PAYLSetup.DBBackupNetwork))
                {
                    // Network copy errors are only logged, so the method does not fail, and the
                    // local backup already made stays in place.
                    try
                    {
                        if (!System.IO.Directory.Exists(GlobalParams.PAYLSetup.DBBackupNetwork))
                        {
                            System.IO.Directory.CreateDirectory(GlobalParams.PAYLSetup.DBBackupNetwork);
                        }

                        // Each file is copied only if it exists locally, overwriting any copy
                        // already on the network path.
                        if (System.IO.File.Exists(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PTreeDB.bak")))
                        {
                            System.IO.File.Copy(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "PTreeDB.bak"),
                                System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupNetwork, "PTreeDB.bak"), true);
                        }
                            
                        // Save setting file
                        if (System.IO.File.Exists(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "Renvolia.ini")))
                        {
                            System.IO.File.Copy(System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupPath, "Renvolia.ini"),
                                System.IO.Path.Combine(GlobalParams.PAYLSetup.DBBackupNetwork, "Renvolia.ini"), true);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteErrorLog("Failed saving backup to network. " + ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                Logger.WriteErrorLog("Database maintenance failed on " + strCurrentStep);
                Logger.WriteErrorLog(Ex.Message);
            }
        }
    }
}
