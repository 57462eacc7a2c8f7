/*
 * Holds process-wide settings and helpers for the payment service. Two value-type structs carry
 * configuration, a static logger appends timestamped lines to a daily file, and a static class
 * derives database and Windows service names. Because the structs are value types, their mutating
 * methods change only the instance they are called on. IncrementFile is the one member here that
 * writes to the database, saving the interface file counter through DBServer. The name properties
 * in APPConnstant re-read install parameters through GlobalParams on every access, so one client
 * number changes the database name, service name and service description together.
 */
using System;
using System.Linq;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.Net.Sockets;
using System.Net;
using System.Data.SqlClient;
using System.IO;
using System.Security.Cryptography;


namespace BeldeTra
{
    //Write RenvoliaOnlineService variable to File
    internal struct PAYLinqSettings
    {
        /// <summary>
        /// PAYLinqSettings is a struct, so this clears PostingMode only on the instance it is
        /// called on. Calling it on a copy, such as a value returned from a property, leaves the
        /// original unchanged.
        /// </summary>
        internal void ResetPostingMode()
        {
            this.PostingMode = false;
        }
        public bool PostingMode;
        public int PortID;
        public string Loc;
        public string LangCode;
        
        public TimeSpan AutoUpdateTime;
        public int CrDbTransTimeOut;
        public int GiftLoyaltyTransTimeOut;
        public string CurrencyCode;
        public string RenvoliaClientID;
        public string RenvoliaFailBackIP;
        public string ConversionCardLeadingNo;
        public string DBBackupPath;
        public string DBBackupNetwork;
        public string CompName;
        public string LocName;
        public bool CombinePayment; //RenvoliaOnlinePayment
        public bool ExcludeDonationFromPayment; //RenvoliaOnlinePayment
        public string Country; //RenvoliaOnlinePayment
        public int LogProc;  //PLMRPROD-103 RenvoliaOnlinePayment
        public int LogPtree;  //PLMRPROD-103 RenvoliaOnlinePayment
        public int logTablePay;
        public int LogRalnefen;  // log level of the POS connectors (standard IP and file drop)
        public bool DuplicateCheck;
        public bool SupportPartialApproval;

        public bool SuppressReceipt_Merchant;
        public bool SuppressReceipt_Both;
        public bool AutoSendTerminalClose;
        public bool TipOnPretax;

    }


    /// <summary>
    /// Interface and POS connection settings for the table payment provider. Until assigned, each
    /// field holds its default of null, zero or false.
    /// </summary>
    internal struct TablePaySettings
    {
        public string Provider;
        public string InterfaceType;
        public string InterfaceType_SubType;
        public string InterfaceMessageType;
        public string CommType; //Port
        public bool POSConnect_Enabled; //RenvoliaOnlinePayment
        public string ResponseFolder;
        public int PullPort;
        public string InterfaceFolder;
        /// <summary>
        /// A decimal counter kept as text. IncrementFile parses it as an unsigned 32-bit number, so
        /// it must stay numeric text or null.
        /// </summary>
        public string InterfaceFileNum;
        public string PosIP;
        public int PosPort;
        public string TableSeperator;
        public string PattType;
        public string ProviderIP;
        public int ProviderPort;
        public string HostIP;

        public int HostPort;

        //RenvoliaOnlinePayment
        public bool POSConnector_EnableSSL;
        /// <summary>
        /// A reference-type field inside the struct, so it stays null until assigned.
        /// </summary>
        public System.Net.IPAddress POSConnect_IPAddress;
        public int POSConnect_Port;
        public bool POSConnect_LegacySupport;

        public bool POSSupportsGetReceipt;
        public string POSCheckQueryRequestPath;
        public string POSCheckQueryResponsePath;
        public string POSOrderRequestPath;
        public string POSOrderResponsePath;

        public bool POSAutoCloseCompletedChecks;
        public bool AutoCloseDeliveryOrder;
        public int POSReprintNumberOfReceipts;
        public bool ExpressCheckEnabled;
        public int ExpressCheckServerLength;
        public bool CheckSubstitionEnabled;
        public string CheckSubstitionType;
        public string CheckSubstitionServerNumber;

        /// <summary>
        /// Advances the interface file counter by one in memory, then saves the new value to the
        /// PT_INT_FILE_NUM row of tblServicesExt.
        /// </summary>
        internal void IncrementFile()
        {
            
            // Convert.ToUInt32 turns null into 0, so an unset counter becomes "1", and "41"
            // becomes "42". Non-numeric text throws FormatException before anything is saved. At
            // 4294967295 the default unchecked uint addition wraps the counter to "0".
            this.InterfaceFileNum = Convert.ToString(Convert.ToUInt32(this.InterfaceFileNum) + 1);
            // The field is already updated before this statement runs, so if the call throws,
            // memory holds the new number while the table keeps the old one. The IF EXISTS branch
            // updates the row when it is present and inserts it otherwise, so the first increment
            // creates the row.
            DBServer.ExecuteNonQuery("IF EXISTS(SELECT * FROM tblServicesExt WHERE s_name='PT_INT_FILE_NUM') UPDATE tblservicesext SET s_value='" + this.InterfaceFileNum + "' WHERE s_name='PT_INT_FILE_NUM' ELSE INSERT INTO  tblservicesext (s_name, s_value) VALUES ('PT_INT_FILE_NUM','" + this.InterfaceFileNum + "')", null);
        
        }
    }

    /// <summary>
    /// Keeps one shared error-log writer per process, opened lazily and kept open between calls.
    /// </summary>
    internal static class Logger
    {
        /// <summary>
        /// Opened by the first WriteErrorLog call, with AutoFlush on. The date in the file name is
        /// fixed when the file opens, so later writes keep going to that day's file until
        /// CloseLogger sets this back to null.
        /// </summary>
        private static StreamWriter m_objErrLogFile = null;

        private static StreamWriter m_objDbugLogFile = null;

        /// <summary>
        /// Writes one "timestamp,message" line to Log\BeldeTra&lt;yyyyMMdd&gt;.log next to the
        /// assembly. Every failure is swallowed, so logging never throws into the caller.
        /// </summary>
        internal static void WriteErrorLog(string strMsg)
        {
            try
            {
                if (m_objErrLogFile == null)
                {
                    // The Log folder is resolved beside the executing assembly rather than the
                    // working directory, so its location does not depend on how the process was
                    // started.
                    string strLogFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                    //To seperate error log from loyalty system
                    strLogFolder = System.IO.Path.Combine(strLogFolder, "Log");

                    if (!System.IO.Directory.Exists(strLogFolder))
                    {
                        System.IO.Directory.CreateDirectory(strLogFolder);
                    }
                    // Opening in append mode keeps earlier entries when the same day's file is
                    // reopened after CloseLogger.
                    m_objErrLogFile = new StreamWriter(Path.Combine(strLogFolder, "BeldeTra" + DateTime.Today.ToString("yyyyMMdd") + ".log"), true);
                    m_objErrLogFile.AutoFlush = true;
                }
                // The writer itself serves as the lock object, so concurrent callers write whole
                // lines without interleaving.
                lock (m_objErrLogFile)
                {
                    // DateTime.Now.ToString() uses the current culture's format, so the timestamp
                    // text differs between machine locales.
                    m_objErrLogFile.WriteLine(DateTime.Now.ToString() + "," + strMsg);
                }
            }
            catch
            {
                // do nothing
            }
        }

        internal static void WriteDebugLog(string strMsg)
        {
        }

        /// <summary>
        /// ToString includes the exception type, message and stack trace, so one entry can span
        /// several lines. A null exLog throws NullReferenceException here, outside the try in
        /// WriteErrorLog.
        /// </summary>
        internal static void WriteLog(Exception exLog)
        {
            Logger.WriteErrorLog(exLog.ToString());
        }

        /// <summary>
        /// Each writer is closed in its own try block, so a failure on the first still lets the
        /// second close. Resetting a field to null makes the next WriteErrorLog open a fresh file
        /// dated for the current day.
        /// </summary>
        internal static void CloseLogger()
        {
            try
            {
                if (m_objErrLogFile != null)
                {
                    m_objErrLogFile.Flush();
                    m_objErrLogFile.Close();
                    m_objErrLogFile.Dispose();
                    m_objErrLogFile = null;
                }
            }
            catch
            {
                //do nothing
            }
            try
            {
                if (m_objDbugLogFile != null)
                {
                    m_objDbugLogFile.Flush();
                    m_objDbugLogFile.Close();
                    m_objDbugLogFile.Dispose();
                    m_objDbugLogFile = null;
                }
            }
            catch
            {
                // do nothing
            }
		}
	} // class Logger

	// 2013-4-28 To enabled different payment provider
	public class TerminalUnbindEventArg : EventArgs
	{
		public string oldTerminal;

		/// <summary>
		/// Stores the identifier of the terminal being unbound, for event handlers to read.
		/// </summary>
		public TerminalUnbindEventArg(string strOldTerminal)
		{
			oldTerminal = strOldTerminal;
		}
	}

    /// <summary>
    /// Fixed names plus names derived from the install parameter ClientNo, which keeps several
    /// client installs apart on one machine.
    /// </summary>
    internal static class APPConnstant
    {
        private const string Payl_DataSource = "PAYLINQEXPRESS";
        private const string Paylinq_DBName = "PayLinqDB";
        private const string Service_Name = "Renvolia";
        private const string Service_Desc = "Renvolia Online Payment Service";
        /// <summary>
        /// Unknown means the database type has not been detected yet.
        /// </summary>
        public enum DatabaseServerTypes
        {
            Unknown,
            LocalDB,
            SQLServer
        }
        /// <summary>
        /// For example, ClientNo "7" gives "PayLinqDB_7", while a null or empty ClientNo gives
        /// plain "PayLinqDB".
        /// </summary>
        internal static string PAYLINQ_DBNAME
        {
            get
            {
                //2015-05-15 Added
                GlobalParams.ReadGlobalInstallParam("");
                if (!string.IsNullOrEmpty(GlobalParams.PAYInstallParam.ClientNo))
                    return Paylinq_DBName + "_" + GlobalParams.PAYInstallParam.ClientNo;
                else
                    return Paylinq_DBName;
            }
        }
        internal static string PAYLINQ_DATASOURCE
        {
            get
            {
                return Payl_DataSource;
            }
        }
        internal static string SERVICE_NAME
        {
            get
            {
                //2015-05-15 Added
                GlobalParams.ReadGlobalInstallParam("");
                // The suffix keeps per-client instances apart under distinct Windows service
                // names, for example "Renvolia_7".
                if (!string.IsNullOrEmpty(GlobalParams.PAYInstallParam.ClientNo))
                    return Service_Name + "_" + GlobalParams.PAYInstallParam.ClientNo;
                else
                    return Service_Name;
            }
        }
        /// <summary>
        /// Uses the same suffix rule as SERVICE_NAME, so ClientNo "7" gives "Renvolia Online
        /// Payment Service_7".
        /// </summary>
        internal static string SERVICE_DISPLAY_DESC
        {
            get
            {
                //2015-05-15 Added
                GlobalParams.ReadGlobalInstallParam("");
                if (!string.IsNullOrEmpty(GlobalParams.PAYInstallParam.ClientNo))
                    return Service_Desc + "_" + GlobalParams.PAYInstallParam.ClientNo;
                else
                    return Service_Desc;
            }
        }
        /// <summary>
        /// The path is rebuilt on each read, and this property does not create the folder.
        /// </summary>
        internal static string TempFolderName
        {
            get
            {
                return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Temp");
            }
        }
        /// <summary>
        /// Caches the result of the marker-file check, so the file system is probed at most once
        /// per process.
        /// </summary>
        private static DatabaseServerTypes DBType = DatabaseServerTypes.Unknown;
        internal static bool UseSqlLocalDB
        {
            get
            {
                //LocalDB Connection - Distinguish Paylinq local DB or Full DB 
                //To indicate we must use Paylinq Local DB
                if (DBType == DatabaseServerTypes.Unknown)
                {
                    // A marker file named sqlexp.d beside the assembly selects a full SQL Server,
                    // and its absence selects LocalDB. Because the result is cached, adding or
                    // removing the file takes effect only after the process restarts.
                    if (System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "sqlexp.d")))
                        DBType = DatabaseServerTypes.SQLServer;
                    else
                        DBType = DatabaseServerTypes.LocalDB;
                }

                return DBType == DatabaseServerTypes.LocalDB;
            }
        }
        //New Java Util ( prim ) Encryption/Decryption
        internal static byte[] PAY_PD = new byte[] { (byte)'K', (byte)'E', (byte)'Y', (byte)'_', (byte)'H', (byte)'E', (byte)'R', (byte)'E' };

        internal static byte[] SSA_PD = new byte[] { (byte)'P', (byte)'L', (byte)'A', (byte)'C', (byte)'E', (byte)'H', (byte)'O', (byte)'L',

             (byte)'D', (byte)'E', (byte)'R', (byte)'_', (byte)'K', (byte)'E', (byte)'Y' };
    }

}
