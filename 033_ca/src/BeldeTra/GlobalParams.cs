/*
 * Holds the process-wide settings and shared state of the payment service, and the helpers that
 * act on them. Code-table checks decide, from a two-character request type and action code,
 * whether a request is logged, receipted, duplicate-checked or needs a transaction number.
 * Location and license gating is read from the database, and terminal bookkeeping is written back
 * to it. LoadLocationStatusDetails must run before AllowTransactionForLocation can reject
 * anything, and PAYLSetup, Platforms and TABLEPAYSetup must be set before LaunchProviderProcessor
 * builds a processor's pipe-separated command line. Backup, temp and interface folders are created
 * on demand and given extra access rules.
 */
using System.Runtime.InteropServices;
using System;
using System.Diagnostics;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Xml;
using System.Collections.Generic;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Reflection;
using System.Linq;
using ca.renvolia.SynoRex;
using ca.renvolia.SynoRex.Global;
using ca.renvolia.TorsaNor;
using ca.renvolia.TablePay;

namespace BeldeTra
{
    internal static class GlobalParams
    {
        public const bool ENABLE_SECURE_COMMUNICATIONS = true;
        public static RenvoliaRuntimeConfiguration RenvoliaRuntimeConfiguration = null;
        public static string DefaultCRDBMerchantID = "";
        public static string DefaultCRDBProvider = string.Empty;
        public static bool DisableTerminalReceiptPrinting = false;
        /// <summary>
        /// Install parameters filled once by ReadGlobalInstallParam from AppConfig.mireno; its
        /// Initialize flag is what stops later calls from reading the file again.
        /// </summary>
        static internal InstanceParam PAYInstallParam = new InstanceParam();

        // POS Access list: Terminals In Use
        public static List<PattTerminal> TerminalInUse = new List<PattTerminal>();

        /// <summary>
        /// Event invoker for Event Synchronization
        /// </summary>
        public static ISynchronizeInvoke EventSyncInvoke { get; set; }

        public static PLicence PAYLLicence { get; set; }
        /// <summary>
        /// Service settings that LaunchProviderProcessor reads for LogProc, Country,
        /// RenvoliaClientID, RenvoliaFailBackIP, LangCode, PortID and Loc, so this must be assigned
        /// before any processor is launched or the launch ends in that method's silent catch.
        /// </summary>
        public static PAYLinqSettings PAYLSetup { get; set; }
        /// <summary>The service settings under the name the receipt code uses.</summary>
        public static PAYLinqSettings WELBERIOSetup { get { return PAYLSetup; } }
        /// <summary>
        /// Read by LaunchProviderProcessor for PosIP, POSSupportsGetReceipt, InterfaceType and
        /// InterfaceFolder whenever the platform being launched enables TablePay or UNIO.
        /// </summary>
        public static TablePaySettings TABLEPAYSetup;
        public static TablePayTransSettings TABLEPAYTransSetup;

        /// <summary>
        /// Threads keyed by a string; nothing in this class creates the dictionary, so it stays
        /// null until some caller assigns it.
        /// </summary>
        public static Dictionary<string, System.Threading.Thread> TablePayChargeThread { get; set; }

        #region Events

        /// <summary>
        /// Raised through RaiseTableTerminalChangeEvent, always with a null sender and the old
        /// terminal ID in the argument.
        /// </summary>
        public static event EventHandler<TerminalUnbindEventArg> TerminalUnbindEvent;

        #endregion

        #region Transaction Commit
        
        public static bool POS_LOG_NATIVE_RESPONSES = true;
        /// <summary>
        /// Commit flags keyed by service type and consulted by ImmediateCommit; while this is null
        /// ImmediateCommit returns false for every input.
        /// </summary>
        public static Dictionary<string, BeldeTra.ServiceTransCommittmentFlags> TransCommitFlag { get; set; }

        /// <summary>
        /// Location IDs added by LoadLocationStatusDetails and checked by
        /// AllowTransactionForLocation; both lists start empty, so every location is allowed until
        /// that load runs.
        /// </summary>
        public static List<string> LocationsExpired = new List<string>();
        public static List<string> LocationsInactive = new List<string>();

        #endregion

        #region Platform Enabling

        public static bool WEBSERVICES_COMMUNICATIONENABLED = true;

        /// <summary>
        /// Determines if the Host Payment Processor to be loaded (Bank Connectors...)
        /// </summary>
        public static Dictionary<string, RenvoliaPlatform> Platforms { get; set; }
        public static RenvoliaPlatform TablePayPlatform;
        public static RenvoliaPlatform CRDBPlatform;

        #endregion

        #region Receipting

        public static bool ReceiptPrintMIDTID = false;
        public static bool ReceiptPrintHostResponse = false;
        public static string ReceiptTemplate = "ECR";
        public static bool ExcludeReceiptCopyIndicator = false;
        public static bool TrimReceiptHeaderFooterBlankLines = false;
        public static bool UseTerminalReceipts = false;
        public static bool ReceiptCustomerAddEndorsement = false;

        #endregion

        #region Transaction Logging

        /// <summary>
        /// Gates a transaction on the location lists loaded by LoadLocationStatusDetails, logging a
        /// debug line with the reason whenever it rejects. A location ID found in neither list,
        /// including null or an unknown ID, is allowed.
        /// </summary>
        internal static bool AllowTransactionForLocation(string locationId)
        {
            // The expired list is checked first, so an inactive seasonal location, which the load
            // puts on both lists, is logged as a seasonal expiry rather than as inactive.
            if (LocationsExpired.Contains(locationId))
            {
                Logger.WriteDebugLog(string.Format("Rejecting transaction for Location ID {0}: Seasonal Location Expired", locationId));
                return false;
            }
            else if (LocationsInactive.Contains(locationId))
            {
                Logger.WriteDebugLog(string.Format("Rejecting transaction for Location ID {0}: Location Inactive", locationId));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns true only when the request type is one of 00, 10, 11, 20, 15, 16 or 17 and the
        /// action code is one of 01, 00, 10, 12 or 11; every other pair, null included, gives
        /// false.
        /// </summary>
        internal static bool CheckDupplicate(string RequestType, string ActionCode)
        {
            switch (RequestType)
            {
                case "00":
                case "10":
                case "11":
                case "20":
                case "15":
                case "16":
                case "17":
                    // A listed request type with an unlisted action code breaks out to the final
                    // false; for example request 10 with action 05 is false here although
                    // CreateReceipt accepts that pair.
                    switch (ActionCode)
                    {
                        case "01":
                        case "00":
                        case "10":
                        case "12":
                        case "11":
                            return true;
                    }
                    break;
            }
            return false;
        }

        /// <summary>
        /// Returns the setup value unchanged, with no scaling, clamping or default applied to zero
        /// or negative values.
        /// </summary>
        internal static int ClientTimeoutFromTimeout(int intSetupValue)
        {
            return intSetupValue;
        }

        /// <summary>
        /// Decides whether a receipt is produced for a request/action pair. Request types 00, 10,
        /// 11, 20, 25, 15, 16 and 17 accept action codes 01, 00, 17, 19, 18, 10, 12, 11, 05, 30,
        /// 32, 80 and 81; request type 30 accepts only action 00. Anything else returns false.
        /// </summary>
        internal static bool CreateReceipt(string RequestType, string ActionCode)
        {
            switch (RequestType)
            {
                case "00":
                case "10":
                case "11":
                case "20":
                case "25":
                case "15":
                case "16":
                case "17":
                    switch (ActionCode)
                    {
                        case "01":
                        case "00":
                        case "17":
                        case "19":
                        case "18":
                        case "10":
                        case "12":
                        case "11":
                        case "05":
                        case "30":
                        case "32":
                        case "80":
                        case "81":
                            return true;
                    }
                    break;
                // Request type 30 has its own single accepted action code, so 30 with 01, which
                // the list above would accept for other request types, returns false.
                case "30":
                    if (ActionCode == "00")
                        return true;
                    break;
            }
            return false;
        }

        /// <summary>
        /// handle case when cardholder selects a transaction and must approve before its processed
        /// on Renvolia version so that receipt is created when its completed after approval, and
        /// on POSLink version tied to config item
        /// </summary>
        /// <param name="ServiceType"></param>
        /// <param name="TransType"></param>
        /// <returns></returns>
        internal static bool ImmediateCommit(string ServiceType, string TransType)
        {
            // The initial instance is only a placeholder; TryGetValue overwrites it, and the flags
            // are read only when the lookup succeeds.
            ServiceTransCommittmentFlags f = new ServiceTransCommittmentFlags();
            // A null flag table or a service type with no entry skips every check and falls to the
            // final false, so the transaction is not committed immediately.
            if (null != TransCommitFlag && TransCommitFlag.TryGetValue(ServiceType, out f))
            {
                // Each enabled flag opens its own group of transaction types: Sale covers 00 and
                // 80, Void covers 30, Refund covers 10, 12, 53, 04, 05, 11 and 81. For example,
                // with only Sale set, type 30 returns false and type 80 returns true.
                if ((f.Sale && (TransType == "00" || TransType == "80")) ||
                    (f.Void && TransType == "30") ||
                    (f.Refund && (TransType == "10"
                                ||  TransType == "12"
                                ||  TransType == "53" ||
                                    TransType == "04" ||
                                    TransType == "05" ||
                                    TransType == "11" ||
                                    TransType == "81"))
                    )
                {
                    return true;
                }
            }
            return false;
        }

        //for Seasonable locations & Inactive ones
        internal static void LoadLocationStatusDetails()
        {
            // Any failure, such as an unreachable database or a NULL in a column cast to bool or
            // string, is swallowed, leaving the location lists with whatever rows were added
            // before the failure.
            try
            {
                // Only the command is disposed here; the connection from DBServer.DBCnn is opened
                // if it is not already open and is left as it is afterwards.
                using (SqlCommand cmdRead = new SqlCommand(string.Empty, DBServer.DBCnn))
                {
                    if (cmdRead.Connection.State != ConnectionState.Open) cmdRead.Connection.Open();
                    cmdRead.CommandText = "SELECT [isActive], [isSeasonalLocation], [locationId], [seasonalEffectiveDate], [seasonalExpirationDate] FROM [tblLocations]";
                    using (SqlDataReader drd = cmdRead.ExecuteReader())
                    {
                        while (drd.Read())
                        {
                            // A seasonal location counts as enabled only if it is active, both
                            // season dates are present and today's date lies within them,
                            // inclusive at both ends. A season that ends today is still enabled;
                            // one that ended yesterday, or has a missing date, goes on the expired
                            // list.
                            if ((bool)drd["isSeasonalLocation"])
                            {
                                bool enabled = ((bool)drd["isActive"]) && drd["seasonalEffectiveDate"] != DBNull.Value && drd["seasonalExpirationDate"] != DBNull.Value && (((DateTime)drd["seasonalEffectiveDate"]).Date <= DateTime.Now.Date && ((DateTime)drd["seasonalExpirationDate"]).Date >= DateTime.Now.Date);
                                if (!enabled)
                                {
                                    LocationsExpired.Add((string)drd["locationId"]);
                                }
                            }

                            // Checked independently of the seasonal test, so an inactive seasonal
                            // location lands on both lists.
                            if (!(bool)drd["isActive"])
                            {
                                LocationsInactive.Add((string)drd["locationId"]);
                            }
                        }
                    }
                }

            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Decides whether a request is written to the request log. Request types 25, 00, 10, 11,
        /// 20, 15, 16 and 17 accept action codes 00, 01, 10, 12, 11, 30, 32, 51, 58, 05, 80, 81 and
        /// 04; request type 30 accepts 00 and 15. The location and register arguments take no part
        /// in the decision.
        /// </summary>
        internal static bool LogToRequest(string RequestType, string ActionCode, string location = "", string register = "")
        {
            switch (RequestType)
            {
                case "25":
                case "00":
                case "10":
                case "11":
                case "20":
                case "15":
                case "16":
                case "17":
                    switch (ActionCode)
                    {
                        case "00":
                        case "01":
                        case "10":
                        case "12":
                        case "11":
                        case "30":
                        case "32":
                        case "51":
                        case "58":
                        case "05":
                        case "80":
                        case "81":
                        case "04":
                            return true;
                    }
                    break;
                case "30":
                    if (ActionCode == "00" ||
                        ActionCode == "15")
                        return true;
                    break;
            }
            return false;
        }

        /// <summary>
        /// Uses the same request and action tables as LogToRequest, so both always agree for the
        /// same pair; the only difference is the debug line written before the decision.
        /// </summary>
        internal static bool LogToResponse(string RequestType, string ActionCode, string location = "", string register = "")
        {
            // Logged on every call, whatever the outcome, so the debug log records each pair that
            // was tested.
            Logger.WriteDebugLog("request type: " + RequestType + "   Action: " + ActionCode);
            switch (RequestType)
            {
                case "25":
                case "00":
                case "10":
                case "11":
                case "20":
                case "15":
                case "16":
                case "17":
                    switch (ActionCode)
                    {
                        case "00":
                        case "01":
                        case "10":
                        case "12":
                        case "11":
                        case "30":
                        case "32":
                        case "51":
                        case "58":
                        case "05":
                        case "80":
                        case "81":
                        case "04":
                            return true;
                    }
                    break;
                case "30":
                    if (ActionCode == "00" ||
                        ActionCode == "15")
                    {
                        return true;
                    }
                    break;
            }
            return false;
        }

        #endregion

        /// <summary>
        /// This function will launch autoupdate.exe with specified parameters to kick off the auto-update process
        /// </summary>
        /// <param name="strUpdateParam"></param>
        internal static void LaunchAutoUpdate(string strUpdateParam)
        {
            // Starts the updater without waiting for it to finish.
            LaunchAutoUpdate(strUpdateParam, false);
        }

        /// <summary>
        /// This function will launch autoupdate.exe with specified parameters to kick off the auto-update process
        /// </summary>
        /// <param name="strUpdateParam"></param>
        internal static void LaunchAutoUpdate(string strUpdateParam, bool waitForExit)
        {
            Process p = new Process();
            // The updater is expected beside the running assembly; if it is missing, Process.Start
            // throws and, with no catch here, the exception reaches the caller.
            p.StartInfo.FileName = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "paylupdater.exe");
            // The caller's parameters always get the /SyncLastConnect switch appended after a
            // single space.
            p.StartInfo.Arguments = strUpdateParam + " /SyncLastConnect";
            p.Start();

            if (waitForExit)
            {
                // Waits at most 30 seconds; if the updater is still running after that, the call
                // returns and leaves it running.
                p.WaitForExit(30000);
            }
        }

        /// <summary>
        /// The running copies of a processor program of this installation that Mono hosts: under Mono a managed exe
        /// runs as the mono program, so Process.GetProcessesByName does not find it; its command line names the exe.
        /// </summary>
        internal static List<Process> MonoHostedProcesses(string fileName)
        {
            // The existence of /proc/self/cmdline is used to tell a Linux-style /proc system
            // apart; elsewhere an empty list is returned and no process is examined.
            if (!File.Exists("/proc/self/cmdline")) return new List<Process>();
            string exePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileName) + ".exe";
            // Each process's command line is read from /proc and matched by substring against the
            // full exe path under this installation's folder, so a copy started from another
            // folder is not counted. Processes whose command line cannot be read are treated as
            // non-matching.
            return Process.GetProcesses().Where(x => { try { return File.ReadAllText("/proc/" + x.Id + "/cmdline").Contains(exePath); } catch (Exception) { return false; } }).ToList();
        }

        /// <summary>
        /// Starts a processor program for a platform unless a copy from this installation is
        /// already running. The program is passed a long pipe-separated argument string built from
        /// the platform settings, PAYLSetup and TABLEPAYSetup. An empty FileName does nothing, and
        /// any failure while building or starting the program is swallowed.
        /// </summary>
        internal static void LaunchProviderProcessor(RenvoliaPlatform oPlatformInfo)
        {
            string terminalinfo = string.Empty;
            string DefaultHostName;
            string DefaultHostPort = string.Empty;

            if (oPlatformInfo.FileName != string.Empty)
            {
                int retryCount = 0;
                // The running check is retried on exceptions: up to five attempts in all, with a
                // 500 ms pause and an error log before each of the four retries; after the fifth
                // failure the launch is abandoned rather than risking a second copy.
                while (true)
                {
                    try
                    {
                        /* first check if its already running, else you get muliple Renvolia.exe launches */
                        string instanceInstallPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                        // Processes with the program's name are kept only if their main module
                        // lies under this installation's folder, so copies belonging to other
                        // installations do not block the launch. Reading MainModule can throw for
                        // processes the service may not inspect, which is what the retry loop
                        // catches.
                        List<Process> processes = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(oPlatformInfo.FileName)).Where(x => x != null && x.MainModule.FileName.StartsWith(instanceInstallPath, StringComparison.InvariantCultureIgnoreCase)).ToList<Process>();
                        if (processes.Count == 0)
                        {
                            // When no native process matches, the Mono check runs, because a
                            // managed exe hosted by Mono appears under the mono process name.
                            processes = MonoHostedProcesses(oPlatformInfo.FileName);
                        }
                        if (processes.Count > 0)
                        {
                            /* same Renvolia process is already running for this Renvolia instance, do not launch a new one... */
                            return;
                        }
                    }
                    catch
                    {
                        retryCount++;
                        if (retryCount < 5)
                        {
                            Thread.Sleep(500);
                            Logger.WriteErrorLog(string.Format("LaunchProviderProcessor exception checking whether Processor {0} is already running, retrying...", oPlatformInfo.FileName));
                            continue;

                        }
                        else
                        {
                            Logger.WriteErrorLog(string.Format("LaunchProviderProcessor failed to identify whether Processor {0} is already running", oPlatformInfo.FileName));
                            return;
                        }
                    }
                    // Reached only when the check succeeded and found no running copy, leaving the
                    // loop to go on with the launch.
                    break;
                }

                // Everything from here to Process.Start sits in a catch that discards all
                // exceptions, so a missing setting, a failed query or a failed start ends the
                // launch with nothing logged.
                try
                {
                    string strPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), oPlatformInfo.FileName) + ".exe";

                    // Credit and debit permissions are packed into a small bit value: credit adds
                    // 1 and debit adds 2, so credit only gives "1", debit only gives "2", both
                    // give "3" and neither stays "0".
                    String strTransEnabled = "0";
                    if (oPlatformInfo.AllowCredit)
                    {
                        strTransEnabled = Convert.ToString(Convert.ToInt16(strTransEnabled) + 1);
                    }

                    if (oPlatformInfo.AllowDebit)
                    {
                        strTransEnabled = Convert.ToString(Convert.ToInt16(strTransEnabled) + 2);
                    }

                    if (oPlatformInfo.PlatformEnabled.TablePay)
                    {
                        // Terminal details are gathered only for TablePay platforms, and only for
                        // Ethernet terminals not marked deleted; the left join keeps terminals
                        // with no key row, whose key field then comes out empty.
                        System.Data.DataTable dt = DBServer.RunSelectSQL("SELECT tblTerminal.ethernet_ip, tblTerminal.port_number, tblTerminalKey.AuthKey, tblTerminal.terminal_id FROM tblTerminal LEFT JOIN tblTerminalKey ON tblTerminal.terminal_id=tblTerminalKey.terminal_id WHERE tblTerminal.comm_type='ETHERNET' AND isDeleted=0");

                        foreach (System.Data.DataRow dr in dt.Rows)
                        {
                            // Each terminal becomes one quoted entry of IP, port, auth key and
                            // terminal ID joined by colons and followed by a semicolon, so two
                            // terminals give "\"ip:port:key:id\";\"ip:port:key:id\";".
                            terminalinfo = terminalinfo + "\"" + Convert.ToString(dr[0]) + ":" + Convert.ToString(dr[1]) + ":" + Convert.ToString(dr[2]) +":"+ Convert.ToString(dr[3]) + "\";";
                        }
                    }

                    ProcessStartInfo si = new ProcessStartInfo();
                    si.FileName = strPath;

                    //For Backwards SQL Server Compatibility
                    //Allow for handling of None as well...
                    if (String.IsNullOrEmpty(oPlatformInfo.GCHostServer))
                    {
                        // The default host is GCHostServer and GCHostPort when a server is set,
                        // otherwise InitializeAddress and InitializePort, and otherwise both
                        // fields are left empty.
                        if (String.IsNullOrEmpty(oPlatformInfo.InitializeAddress))
                        {
                            DefaultHostName = String.Empty;
                            DefaultHostPort = String.Empty;
                        }
                        else
                        {
                            DefaultHostName = oPlatformInfo.InitializeAddress;
                            DefaultHostPort = oPlatformInfo.InitializePort.ToString();
                        }
                    }
                    else
                    {
                        DefaultHostName = oPlatformInfo.GCHostServer;
                        DefaultHostPort = oPlatformInfo.GCHostPort.ToString();
                    }

                    // The leading part is positional: port, host, host port, backup host,
                    // conversion number, manual entry, TablePay, two empty fields from the "|||",
                    // LogProc, terminal list, tip prompt, mail/telephone order and the
                    // credit/debit bit value. Empty settings still keep their slot, so the field
                    // order stays fixed; the booleans here are written as TRUE or FALSE.
                    si.Arguments = oPlatformInfo.PlatformPort + "|" +
                        DefaultHostName + "|" +
                        DefaultHostPort + "|" +
                        (String.IsNullOrEmpty(oPlatformInfo.GCHostBackup) ? "" : oPlatformInfo.GCHostBackup) + "|" +
                        (String.IsNullOrEmpty(oPlatformInfo.PtreeConversionNumber) ? "" : oPlatformInfo.PtreeConversionNumber) + "|" +
                        (oPlatformInfo.ManualEntry ? "TRUE" : "FALSE") + "|" +
                        (oPlatformInfo.PlatformEnabled.TablePay ? "TRUE" : "FALSE") + "|||" +
                        Convert.ToString(PAYLSetup.LogProc) + "|" +
                        (String.IsNullOrEmpty(terminalinfo) ? "" : Convert.ToString(terminalinfo)) + "|" +
                        (oPlatformInfo.PromptForTip ? "TRUE" : "FALSE") + "|" +
                        (oPlatformInfo.TelephoneMailOrder ? "TRUE" : "FALSE") + "|" +
                        strTransEnabled;

                    // Generic Connector
                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.AuthKey))
                    {
                        // From here on, settings are appended as "|name=value" pairs after the
                        // positional part; the optional ones are added only when the setting has a
                        // value, while the pairing keys, client ID and processor port are always
                        // added.
                        si.Arguments += String.Format("|{0}={1}", "apiAuthKey", oPlatformInfo.AuthKey);
                    }

                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.CompanyID))
                    {
                        si.Arguments += String.Format("|{0}={1}", "companyId", oPlatformInfo.CompanyID);
                    }

                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.MerchantID))
                    {
                        si.Arguments += String.Format("|{0}={1}", "merchantId", oPlatformInfo.MerchantID);
                    }
                    
                    if (!String.IsNullOrWhiteSpace(PAYLSetup.Country))
                    {
                        si.Arguments += String.Format("|{0}={1}", "CountryCode", PAYLSetup.Country);
                    }
                    
                    // disables Renvolia (.NET) processor from doing the print job
                    if (oPlatformInfo.DisableReceiptPrinting)
                    {
                        si.Arguments += String.Format("|{0}={1}", "DisableReceiptPrinting", oPlatformInfo.DisableReceiptPrinting.ToString());
                    }

                    // Renvolia pairing keys for ETS stuff
                    si.Arguments += String.Format("|{0}={1}", "pairingKeys",GetTerminalPairingKeys());

                    // New command-line parameters
                    // then pass to Renvolia Processors
                    si.Arguments += String.Format("|{0}={1}", "clientId", PAYLSetup.RenvoliaClientID);
                    si.Arguments += String.Format("|{0}={1}", "processorPort", oPlatformInfo.PlatformPort);
                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.GCHostServer))
                    {
                        si.Arguments += String.Format("|{0}={1}", "GCServer", oPlatformInfo.GCHostServer);
                    }

                    if (oPlatformInfo.GCHostPort != 0)
                    {
                        si.Arguments += String.Format("|{0}={1}", "GCPort", oPlatformInfo.GCHostPort);
                    }

                    // The host user ID and password are each added only when non-empty,
                    // independently of each other.
                    if (!String.IsNullOrEmpty(oPlatformInfo.GCHostUser))
                    {
                        si.Arguments += String.Format("|{0}={1}", "HostUserID", oPlatformInfo.GCHostUser);
                    }

                    if (!String.IsNullOrEmpty(oPlatformInfo.GCHostPassword))
                    {
                        si.Arguments += String.Format("|{0}={1}", "HostUserPassword", oPlatformInfo.GCHostPassword);
                    }

                    if (!String.IsNullOrWhiteSpace(PAYLSetup.RenvoliaFailBackIP))
                    {
                        si.Arguments += String.Format("|{0}={1}", "PTreeBackup", PAYLSetup.RenvoliaFailBackIP);
                    }

                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.PtreeConversionNumber))
                    {
                        si.Arguments += String.Format("|{0}={1}", "GCConversionNo", oPlatformInfo.PtreeConversionNumber);
                    }

                    // Booleans in the named pairs come from Convert.ToString, so they read True or
                    // False, unlike the upper-case TRUE or FALSE of the positional fields.
                    si.Arguments += String.Format("|{0}={1}", "manualEntry", Convert.ToString(oPlatformInfo.ManualEntry));
                    si.Arguments += String.Format("|{0}={1}", "enablecashierpay", Convert.ToString(oPlatformInfo.PlatformEnabled.CashierPay));
                    si.Arguments += String.Format("|{0}={1}", "enabletablepay", Convert.ToString(oPlatformInfo.PlatformEnabled.TablePay));
                    si.Arguments += String.Format("|{0}={1}", "enablegiftcard", Convert.ToString(oPlatformInfo.PlatformEnabled.GiftCard));
                    si.Arguments += String.Format("|{0}={1}", "unioenabled", Convert.ToString(oPlatformInfo.PlatformEnabled.UNIO));
                    si.Arguments += String.Format("|{0}={1}", "LogProcessor", Convert.ToString(PAYLSetup.LogProc));

                    // Terminal Info for TCP processors
                    // tabletpay terminal info
                    if (!String.IsNullOrWhiteSpace(terminalinfo))
                    {
                        si.Arguments += String.Format("|{0}={1}", "Terminals", terminalinfo);
                    }

                    si.Arguments += String.Format("|{0}={1}", "PromptForTip", Convert.ToString(oPlatformInfo.PromptForTip));
                    si.Arguments += String.Format("|{0}={1}", "TelephoneMail", Convert.ToString(oPlatformInfo.TelephoneMailOrder));
                    si.Arguments += String.Format("|{0}={1}", "AllowCredit", Convert.ToString(oPlatformInfo.AllowCredit));
                    si.Arguments += String.Format("|{0}={1}", "AllowDebit", Convert.ToString(oPlatformInfo.AllowDebit));
                    si.Arguments += String.Format("|{0}={1}", "CardEntry", Convert.ToString(oPlatformInfo.CardEntry));

                    if (!string.IsNullOrWhiteSpace(Convert.ToString(oPlatformInfo.UseSuppliedTrans)))
                    {
                        si.Arguments += String.Format("|{0}={1}", "UseSuppliedTransNo", Convert.ToString(oPlatformInfo.UseSuppliedTrans));
                    }

                    if (!String.IsNullOrWhiteSpace(oPlatformInfo.InitializeAddress))
                    {
                        si.Arguments += String.Format("|{0}={1}", "InitializeAddress", oPlatformInfo.InitializeAddress);
                    }

                    if (oPlatformInfo.InitializePort != 0)
                    {
                        si.Arguments += String.Format("|{0}={1}", "InitializePort", oPlatformInfo.InitializePort);
                    }

                    if (oPlatformInfo.UseInvoiceNumberForTransactions)
                    {
                        si.Arguments += String.Format("|{0}={1}", "useinvoicenumberfortransactions", oPlatformInfo.UseInvoiceNumberForTransactions);
                    }

                    // The cash and credit/debit payment-method flags are always true. The
                    // gift-card flag appended next is true when any entry in Platforms has ID
                    // PTREE, GIVEX, GIFT-CAN or GIFT-US; if Platforms is null, that test throws
                    // and the launch ends in the silent catch.
                    si.Arguments += String.Format("|{0}={1}", "tablepaypaymentmethod_creditdebit", Convert.ToString(true));
                    si.Arguments += String.Format("|{0}={1}", "tablepaypaymentmethod_cash", Convert.ToString(true));

                    //make true here because giftcan and giftus use PAXRenvoliaLink.dll for communications and we need a way to activate that
                    //to do that, inform Payment Tree so it will initialize that dll to handle communications
                    si.Arguments += String.Format("|{0}={1}", "tablepaypaymentmethod_giftcard", Convert.ToString(Platforms.Any(p => p.Value.ID.Equals("PTREE") || p.Value.ID.Equals("GIVEX") || p.Value.ID.Equals("GIFT-CAN") || p.Value.ID.Equals("GIFT-US"))));
                    si.Arguments += String.Format("|{0}={1}", "DelayInterval", Convert.ToString(oPlatformInfo.DelayInterval));

                    // Only ENG and FRA map to a default language; any other code adds no
                    // defaultlanguage pair at all.
                    switch (PAYLSetup.LangCode)
                    {
                        case "ENG":
                            si.Arguments += String.Format("|{0}={1}", "defaultlanguage", "en");
                            break;

                        case "FRA":
                            si.Arguments += String.Format("|{0}={1}", "defaultlanguage", "fr");
                            break;
                    }

                    //tabletpay processor
                    si.Arguments += String.Format("|{0}={1}", "tablepayhostlocale", (int)oPlatformInfo.TablePayHostLocale);
                    si.Arguments += String.Format("|{0}={1}", "useSSLForTerminals", Convert.ToString(oPlatformInfo.UseSSLForTerminals));

                    // The table detail and table name switches are passed only for TablePay
                    // platforms, and only when each is on.
                    if (oPlatformInfo.PlatformEnabled.TablePay)
                    {
                        if (oPlatformInfo.ShowTableDetail)
                        {
                            si.Arguments += String.Format("|{0}={1}", "showtabledetail", "true");
                        }

                        if (oPlatformInfo.ShowTableName)
                        {
                            si.Arguments += String.Format("|{0}={1}", "showtablenames", "true");
                        }
                    }//tablepay

                    // TablePay and UNIO platforms get the block of host connection settings.
                    // tablepayhostip is always the loopback address, paired with PAYLSetup.PortID
                    // as the port, while the POS side comes from TABLEPAYSetup.PosIP and the
                    // platform's TablePayPort. The UNIO prompt switches are appended at the end of
                    // this block.
                    if (oPlatformInfo.PlatformEnabled.TablePay || oPlatformInfo.PlatformEnabled.UNIO)
                    {
                        string unifiedOptions = string.Empty;


                        //UNIO stuff
                        if (oPlatformInfo.PlatformEnabled.UNIO)
                        {
                            // decide if we're prompting for cashier/server

                            if (oPlatformInfo.PATTCashier)
                            {
                                // The server, table and check prompt switches are collected only
                                // for UNIO and only when each one is on; for a platform with
                                // TablePay alone, unifiedOptions stays empty.
                                unifiedOptions += String.Format("|{0}={1}", "serverpromptenabled", "true");
                            }

                            if (oPlatformInfo.PATTTable)
                            {
                                unifiedOptions += String.Format("|{0}={1}", "tablepromptenabled", "true");
                            }

                            if (oPlatformInfo.PATTCheck)
                            {
                                unifiedOptions += String.Format("|{0}={1}", "checkpromptenabled", "true");
                            }
                        }//UNIO

                        si.Arguments += String.Format("|{0}={1}", "tablepayhostip", "127.0.0.1") +
                                        String.Format("|{0}={1}", "tablepayhostport", PAYLSetup.PortID) +
                                        String.Format("|{0}={1}", "tablepayip", TABLEPAYSetup.PosIP) +
                                        String.Format("|{0}={1}", "tablepayport", oPlatformInfo.TablePayPort) +
                                        String.Format("|{0}={1}", "tablepaycomtype", TablePayProcessorListener.CommunicationMethods.TCP.ToString() +
                                        String.Format("|{0}={1}", "tablepayhostport", PAYLSetup.PortID) +
                                        String.Format("|{0}={1}", "tablepayexpressprompts", oPlatformInfo.ExpressPrompts.ToString()) +
                                        String.Format("|{0}={1}", "tablepayautoprintcashreceipt", oPlatformInfo.AutoPrintCashReceipt.ToString()) +
                                        String.Format("|{0}={1}", "enableposreceipts", TABLEPAYSetup.POSSupportsGetReceipt.ToString().ToLower()) +
                                        unifiedOptions);//UNIO stuff
                    }

                    // Only for OMNIBRIDGE platforms on that TablePay host locale are the location
                    // and a register passed, so the processor can bind its terminal to a register.
                    if (oPlatformInfo.ID.StartsWith("OMNIBRIDGE") && oPlatformInfo.TablePayHostLocale == RenvoliaPlatform.TablePayHostLocales._10_23_4_or_later_tablepay)
                    {
                        //use first valid register to terminal bind Verifone terminal to OmniBridge instance
                        string register = "";
                        // Picks the alphabetically first active register code; a NULL or
                        // non-string result makes the cast throw and the launch end in the catch,
                        // while no row at all, or a blank code, uses the fallback below.
                        object testval = (string)DBServer.LookUpValue("SELECT TOP 1 [reg_code] FROM [tblRegisterTerminal] WHERE [inactive]=0 ORDER BY [reg_code] ASC");
                        if (testval != null && testval is string && !String.IsNullOrWhiteSpace((string)testval))
                        {
                            register = (string)testval;
                        }
                        else
                        {
                            // Used when no usable active register code exists, so the register
                            // pair is never empty.
                            register = "TABLEPAY"; //OMNIBRIDGE
                        }
                        
                        //patch to tablepay
                        si.Arguments += String.Format("|{0}={1}", "location", PAYLSetup.Loc);
                        si.Arguments += String.Format("|{0}={1}", "register", register);
                    }

                    // For the SIMP interface type the exchange folder must exist before the
                    // processor starts; an existing folder is left as it is.
                    if (oPlatformInfo.PlatformEnabled.TablePay && TABLEPAYSetup.InterfaceType == "SIMP")
                    {
                        if (!Directory.Exists(TABLEPAYSetup.InterfaceFolder))
                        {
                            //create folder for SIMP filesystem transactions
                            Directory.CreateDirectory(TABLEPAYSetup.InterfaceFolder);

                            //change folder permissions so any other process can use file system files
                            DirectorySecurity isSecurity = Directory.GetAccessControl(TABLEPAYSetup.InterfaceFolder);
                            // The world SID is the Everyone group. The rule grants read, write,
                            // append, delete, execute and attribute rights, inherited by
                            // subfolders and files, so any process can create and remove
                            // transaction files there.
                            SecurityIdentifier everyoneSi = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                            isSecurity.AddAccessRule(
                                new FileSystemAccessRule(
                                    everyoneSi,
                                        FileSystemRights.ReadData |
                                        FileSystemRights.WriteData |
                                        FileSystemRights.AppendData |
                                        FileSystemRights.ReadExtendedAttributes |
                                        FileSystemRights.WriteExtendedAttributes |
                                        FileSystemRights.ExecuteFile |
                                        FileSystemRights.ReadAttributes |
                                        FileSystemRights.WriteAttributes |
                                        FileSystemRights.Delete |
                                        FileSystemRights.ReadPermissions |
                                        FileSystemRights.Synchronize,
                                    InheritanceFlags.ContainerInherit |
                                        InheritanceFlags.ObjectInherit,
                                        PropagationFlags.None,
                                        AccessControlType.Allow));

                            Directory.SetAccessControl(TABLEPAYSetup.InterfaceFolder, isSecurity);
                        }
                    }

                    // Arguments are not quoted, so a space would make the processor receive the
                    // string split into separate arguments; this is only logged, and the start
                    // goes ahead anyway.
                    if (si.Arguments.Contains(" "))
                    {
                        Logger.WriteErrorLog("Startup Arguments for " + oPlatformInfo.FileName + " contain a space.");
                    }

                    // Starts the processor and returns at once, without waiting or checking that
                    // it stays up.
                    Process.Start(si);

                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Asks the Windows task scheduler to run the scheduled task named "Renvolia POSConnect"
        /// and returns without waiting; only a failure to start schtasks itself is logged, not the
        /// task's own result.
        /// </summary>
        internal static void StartPOSConnect()
        {
            try
            {
                Process p = new Process();
                // A fixed system path is used instead of a search of PATH, so this works only
                // where Windows lives under C:\Windows.
                p.StartInfo.FileName = @"C:\Windows\System32\schtasks.exe";
                p.StartInfo.Arguments = "/RUN /TN \"Renvolia POSConnect\"";
                p.Start();
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(@"Error starting POSConnect: " + ex.ToString());
            }
        }

        /// <summary>
        /// handles case with missing XMLSetup
        /// </summary>
        /// <param name="intSetupValue"></param>
        /// <returns></returns>
        internal static int ProviderTransTimeOut(int intSetupValue)
        {
            // Returns the setup value unchanged; no default is substituted.
            return intSetupValue;
        }

        /// <summary>
        /// Notifies subscribers that a table terminal was unbound, passing the old terminal ID;
        /// with no subscribers it does nothing.
        /// </summary>
        internal static void RaiseTableTerminalChangeEvent(string oldTerminalID)
        {

            // The handler is copied to a local first, so a subscriber removed between the null
            // check and the call cannot leave a null delegate to invoke.
            EventHandler<TerminalUnbindEventArg> handler = TerminalUnbindEvent;
            if (handler != null)
            {
                TerminalUnbindEventArg eventArg = new TerminalUnbindEventArg(oldTerminalID);
                // Without a synchronizing object, the handlers run on the calling thread.
                if (EventSyncInvoke == null)
                {
                    handler(null, eventArg);
                }
                else
                {
                    // ISynchronizeInvoke.Invoke runs the handlers on the object's own thread and
                    // blocks the caller until they finish.
                    EventSyncInvoke.Invoke(handler, new object[] { null, eventArg });
                }
            }
        }

        /// <summary>
        /// Returns true only for request types 00, 10, 11, 20, 15, 16 and 17 combined with action
        /// codes 01, 00, 10, 12, 11, 90, 91 or 30; every other pair, request type 30 included,
        /// gives false.
        /// </summary>
        internal static bool RequireTransNo(string RequestType, string ActionCode)
        {
            switch (RequestType)
            {
                case "00":
                case "10":
                case "11":
                case "20":
                case "15":
                case "16":
                case "17":
                    switch (ActionCode)
                    {
                        case "01":
                        case "00":
                        case "10":
                        case "12":
                        case "11":
                        case "90":
                        case "91":
                        case "30":
                            return true;
                    }
                    break;
            }
            return false;
        }

        /// <summary>
        /// This function look for the license expiration date and returns its value
        /// </summary>
        /// <returns></returns>
        internal static bool IsLicenseExpired()
        {
            // Compares dates only: a license expiring today is still valid and one that expired
            // yesterday is not. A missing date comes back as DateTime.MinValue and so always
            // counts as expired.
            return GetLicenseExpirationDate().Date < DateTime.Now.Date;
        }

        internal static DateTime GetLicenseExpirationDate()
        {
            // Any stored value that is not a DateTime, such as NULL or a missing row, takes the
            // else branch.
            object licenseExpiryDt = DBServer.LookUpValue("SELECT [licenseExpirationDate] FROM [tblAppInfo]");
            if (licenseExpiryDt is DateTime)
            {
                return (DateTime)licenseExpiryDt;
            }
            else
            {
                Logger.WriteErrorLog("License expiration date does not exist");
                // The minimum date makes IsLicenseExpired report true, so a missing date blocks as
                // an expired license would.
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// The database setting is read only when boolBackup is true; otherwise, or when the lookup
        /// fails or returns nothing, the path is a DBBackup folder beside the assembly. A missing
        /// folder is created through CreateBackupDir.
        /// </summary>
        public static String GetBackupPath(bool boolBackup = false)
        {
            object path = null;
            if (boolBackup)
            {
                try
                {
                    path = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_BACKUP_PATH'");
                }
                catch
                {

                }
            }

            string result;
            // Convert.ToString turns both null and DBNull into an empty string, so an absent row
            // and a NULL value both fall back to the default folder.
            if (string.IsNullOrEmpty(Convert.ToString(path)))
            {
                result = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "DBBackup");
            }
            else
            {
                result = Convert.ToString(path);
            }

            // Check to make sure that the path actually exists
            if (!Directory.Exists(result))
            {
                // If creating the configured folder fails, the default path is returned instead;
                // this fallback is not created or checked again, so the returned folder may still
                // not exist.
                try
                {
                    //This may raise an exception as well if the path cannot be created.
                    CreateBackupDir(result);
                }
                catch
                {
                    Logger.WriteErrorLog("Cannot create Backup path");
                    //Catch the error here just in incase we cannot create a default path... then revert to old system.
                    result = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "DBBackup");
                }
            }
            return result;
        }
        /// <summary>
        /// Returns the PT_BACKUP_NETWORK setting, or an empty string when it is absent, NULL or the
        /// lookup throws.
        /// </summary>
        public static String GetBackupNetwork()
        {
            object path = null;
            string network = string.Empty;
            try
            {
                path = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_BACKUP_NETWORK'");
                if (!string.IsNullOrEmpty(Convert.ToString(path)))
                {
                    network = Convert.ToString(path);
                }
            }
            catch
            {

            }
            return network;
        }

        /// <summary>
        /// Builds a comma-separated list of "ip=authkey" pairs for terminals that have a non-empty
        /// auth key, and returns an empty string when none do. LaunchProviderProcessor passes the
        /// result as its pairingKeys value.
        /// </summary>
        internal static string GetTerminalPairingKeys()
        {
            var dt = DBServer.RunSelectSQL("SELECT t.ethernet_ip + '=' + tk.authkey as [pairing] FROM tblTerminal t LEFT JOIN tblTerminalKey tk ON t.terminal_id=tk.terminal_id WHERE tk.AuthKey IS NOT NULL AND tk.AuthKey != ''");
            return string.Join(",", dt.Rows.Cast<DataRow>().Select(dr => dr[0].ToString()));
        }

        /// <summary>
        /// Creates the folder if needed and adds an allow rule for Everyone; an empty or null path
        /// does nothing. Errors propagate to the caller, which is what lets GetBackupPath fall back
        /// to its default.
        /// </summary>
        internal static void CreateBackupDir(String strPath)
        {
            if (!string.IsNullOrEmpty(strPath))
            {
                if (!Directory.Exists(strPath))
                {
                    Directory.CreateDirectory(strPath);
                }

                FileSecurity fs = File.GetAccessControl(strPath);
                // This rule is built without inheritance flags, so it covers the folder entry
                // itself and is not passed on to files created in it, unlike the SIMP folder rule.
                fs.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.ReadData | FileSystemRights.WriteData | FileSystemRights.AppendData | FileSystemRights.ReadExtendedAttributes | FileSystemRights.WriteExtendedAttributes | FileSystemRights.ReadAttributes | FileSystemRights.WriteAttributes | FileSystemRights.ReadPermissions, AccessControlType.Allow));
                File.SetAccessControl(strPath, fs);
            }
        }

        /// <summary>
        /// This method read from the application's AppConfig file to get the necessary installation parameters.
        /// In this case it will read the ClientNo and assign it to the GlobalParams.
        /// </summary>
        /// <param name="SrchPath"></param>
        internal static void ReadGlobalInstallParam(string SrchPath = "")
        {
            // Runs once per process: after the first completed call, later calls return at once,
            // even with a different search path.
            if (PAYInstallParam.Initialize) return;

            string installPath = "";

            if (SrchPath == "")
                installPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            else
                installPath = SrchPath;

            //check what was set in the AppConfig.mireno
            string strAppConfig = Path.Combine(installPath, @"AppConfig.mireno");

            if (File.Exists(strAppConfig))
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver set, the XML loader does not fetch external DTDs or entities
                // named in the file.
                xmlDoc.XmlResolver = null;
                xmlDoc.Load(strAppConfig); //load the app config file

                // Only the direct children of the document's first node are scanned; the name
                // match ignores case, and if ClientNo appears more than once, the last one wins.
                foreach (XmlNode n in xmlDoc.ChildNodes[0].ChildNodes)
                {
                    if (n.Name.ToLower() == "clientno")
                        PAYInstallParam.ClientNo = n.InnerText;
                }
            }

            // Marked initialized even when the file is missing, so a missing file is not looked
            // for again. If loading throws, the exception reaches the caller and the flag stays
            // unset, so a later call tries again.
            PAYInstallParam.Initialize = true;
        }

        //removing use of dll...using a table to store IP address
        internal static void SetRenvoliaServicesIp(string ipAddress)
        {
            // Writes the address as a PT_WEBSERVICES_IP row of tblServicesExt through a parameter,
            // turning null into an empty string.
            DBServer.ExecuteNonQuery("INSERT INTO [tblServicesExt] ([s_name], [s_value]) VALUES ('PT_WEBSERVICES_IP', @ipAddress)", new SqlParameter[] { new SqlParameter("@ipAddress", ipAddress ?? string.Empty) });
        }

        /// <summary>
        /// Creates the folder if needed, then adds one access rule for the given account with the
        /// given rights, inheritance, propagation and allow or deny type, keeping the folder's
        /// existing rules.
        /// </summary>
        internal static void SetDirSecurity(string dirName, SecurityIdentifier account, FileSystemRights rights, AccessControlType controlType, InheritanceFlags inheritFlags, PropagationFlags propaFlag)
        {
            //create folder if not exists
            if (!Directory.Exists(dirName)) Directory.CreateDirectory(dirName);

            //Create new folder rules
            DirectorySecurity isSecurity = Directory.GetAccessControl(dirName);
            SecurityIdentifier everyoneSi = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
            isSecurity.AddAccessRule(
                    new FileSystemAccessRule(
                        account,
                        rights,
                        inheritFlags,
                        propaFlag,
                        controlType
                    )
                );

            Directory.SetAccessControl(dirName, isSecurity);
        }

        internal static bool TransNoIsRequired(string RequestType, string ActionCode)
        {
            switch (RequestType)
            {
                case "00":
                case "10":
                case "11":
                case "20":
                case "15":
                case "16":
                case "17":
                    switch (ActionCode)
                    {
                        case "30":
                            return false;
                    }
                    break;
            }
            return false;
        }

        /// <summary>
        /// function provided a means of validating files/folders security permissions thru a remote reference
        /// </summary>
        internal static void ValidateSysFolders()
        {
            // Grants authenticated users read, write, delete and execute rights on the temp
            // folder, inherited by its subfolders and files, creating the folder first if it does
            // not exist.
            string strPath = APPConnstant.TempFolderName;
            SetDirSecurity(strPath, new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null),
                            FileSystemRights.ReadData | FileSystemRights.WriteData | FileSystemRights.AppendData | FileSystemRights.ReadExtendedAttributes |
                            FileSystemRights.WriteExtendedAttributes | FileSystemRights.ExecuteFile | FileSystemRights.ReadAttributes
                            | FileSystemRights.WriteAttributes | FileSystemRights.Delete | FileSystemRights.ReadPermissions
                            | FileSystemRights.Synchronize,
                            AccessControlType.Allow,
                            InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                            PropagationFlags.None);
        }

        /// <summary>
        /// Finds a tag's text by plain string search, ignoring case in the tag name but returning
        /// the text in its original case. For "&lt;a&gt;&lt;Name&gt;Bob&lt;/Name&gt;&lt;/a&gt;" and
        /// tag "name", the opening tag is at 3 and the closing at 12; the text starts at 3 + 4 + 2
        /// = 9 and runs 12 − 9 = 3 characters, giving "Bob".
        /// </summary>
        internal static string GetXMLTagValue(string XMLText, string strTagName)
        {
            int iStart = 0;
            int iEnd = 0;

            iStart = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");
            if (iStart >= 0)
            {
                iEnd = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                // A missing closing tag, or one found before the opening tag, returns empty. Only
                // the first opening and first closing tags are used, so nesting and attributes are
                // not handled: "<Name id='1'>" is never matched.
                if (iEnd > iStart)
                    return XMLText.Substring(iStart + strTagName.Length + 2, iEnd - (iStart + strTagName.Length + 2));
            }
            return string.Empty;
        }

        /// <summary>
        /// Resolves a host name through DNS and returns the first address as text; a blank name, an
        /// empty result or any resolution error gives an empty string.
        /// </summary>
        internal static string GetFQNIp(string serverName)
        {
            // return the IP address for the machine name
            if (String.IsNullOrWhiteSpace(serverName))
            {
                return String.Empty;
            }
            try
            {
                IPHostEntry hEntry = Dns.GetHostEntry(serverName);
                if (hEntry.AddressList.Count() > 0)
                {
                    // The first entry is taken in whatever order the resolver returned, so it may
                    // be an IPv6 address.
                    return hEntry.AddressList[0].ToString();  // Return first for now
                }
                else
                {
                    return String.Empty;  // Could not resolve.
                }
            }
            catch
            {
                // Could not resolve.
                return String.Empty;
            }
        }

        /// <summary>
        /// Stores only the date part of the expiration, and returns false after logging if the
        /// database update throws, true otherwise.
        /// </summary>
        internal static bool SetLicenseExpirationDate(DateTime expirationDate)
        {
            bool returnStatus = true;

            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    if (cnn.State != ConnectionState.Open) cnn.Open();

                    using (SqlCommand cmdUpdate = new SqlCommand(string.Empty, cnn))
                    {
                        cmdUpdate.Parameters.AddWithValue("@licenseExpirationDate", expirationDate.Date);
                        // The update has no WHERE clause, so every row of tblAppInfo gets the same
                        // date.
                        cmdUpdate.CommandText = @"UPDATE [tblAppInfo] SET [licenseExpirationDate]=@licenseExpirationDate";
                        cmdUpdate.ExecuteNonQuery();
                    }
                }

            }
            catch (Exception e)
            {
                Logger.WriteErrorLog(@"Exception setting License Expiration Date: " + e.ToString());
                returnStatus = false;
            }
            return returnStatus;
        }

        /// <summary>
        /// Reports whether a terminal ID is not deleted; any failure to check, including a database
        /// error, answers true.
        /// </summary>
        internal static bool IsTerminalIdActive(string terminalId)
        {
            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    if (cnn.State != ConnectionState.Open) cnn.Open();

                    using (SqlCommand cmdSelect = new SqlCommand(string.Empty, cnn))
                    {
                        cmdSelect.Parameters.AddWithValue("@terminalId", terminalId);
                        // With several rows for the same ID, ordering by createdOn makes the
                        // oldest row decide.
                        cmdSelect.CommandText = @"SELECT TOP 1 [isDeleted] FROM [tblTerminal] where [terminal_id]=@terminalId ORDER BY [createdOn]";

                        // No matching row makes ExecuteScalar return null, which Convert.ToBoolean
                        // turns into false, so an unknown ID reports active. A NULL isDeleted
                        // comes back as DBNull, whose conversion throws and is caught, also ending
                        // in true.
                        return !Convert.ToBoolean(cmdSelect.ExecuteScalar());
                    }
                }
            }
            catch (Exception)
            {
            }
            return true; //assume true if we cannot check...
        }

        /// <summary>
        /// Same check as IsTerminalIdActive, but keyed by serial number: the oldest row decides,
        /// and an unknown serial or any error reports active.
        /// </summary>
        internal static bool IsTerminalSerialActive(string serial)
        {
            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    if (cnn.State != ConnectionState.Open) cnn.Open();

                    using (SqlCommand cmdSelect = new SqlCommand(string.Empty, cnn))
                    {
                        cmdSelect.Parameters.AddWithValue("@serial", serial);
                        cmdSelect.CommandText = @"SELECT TOP 1 [isDeleted] FROM [tblTerminal] where [serialNumber]=@serial ORDER BY [createdOn]";

                        return !Convert.ToBoolean(cmdSelect.ExecuteScalar());
                    }
                }
            }
            catch (Exception)
            {
            }
            return true; //assume true if we cannot check...
        }

        /// <summary>
        /// Records a terminal's last-used date through a shared SQL statement that takes all three
        /// identifiers; with all three blank, the call only logs an error.
        /// </summary>
        internal static void UpdateTerminalLastUsedDate(string terminalId = null, string pathwayId = null, string serialNumber = null)
        {
            if (String.IsNullOrWhiteSpace(terminalId) && String.IsNullOrWhiteSpace(pathwayId) && String.IsNullOrWhiteSpace(serialNumber))
            {
                Logger.WriteErrorLog("Globals.UpdateTerminalLastUsedDate: No valid Id to set Last Used");
                return;
            }

            try
            {
                List<SqlParameter> parms = new List<SqlParameter>();

                // Only one identifier is sent, chosen by priority: terminal ID, then pathway ID,
                // then serial number. The other two are sent as DBNull so the statement always
                // receives all three parameters.
                if (!String.IsNullOrWhiteSpace(terminalId))
                {
                    parms.Add(new SqlParameter("@terminalId", terminalId));
                    parms.Add(new SqlParameter("@pathwayId", DBNull.Value));
                    parms.Add(new SqlParameter("@serialNumber", DBNull.Value));
                }
                else if (!String.IsNullOrWhiteSpace(pathwayId))
                {
                    parms.Add(new SqlParameter("@terminalId", DBNull.Value));
                    parms.Add(new SqlParameter("@pathwayId", pathwayId));
                    parms.Add(new SqlParameter("@serialNumber", DBNull.Value));
                }
                else if (!String.IsNullOrWhiteSpace(serialNumber))
                {
                    parms.Add(new SqlParameter("@terminalId", DBNull.Value));
                    parms.Add(new SqlParameter("@pathwayId", DBNull.Value));
                    parms.Add(new SqlParameter("@serialNumber", serialNumber));
                }
                else
                {
                    return;
                }

                SqlParameter[] parameters = parms.ToArray();
                // Database errors are logged and not rethrown, so callers cannot tell whether the
                // date was written.
                DBServer.ExecuteNonQuery(__SQL_Statements.TERMINALS_SETLASTUSEDDATE, parameters);
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog(String.Format("GlobalParams.UpdateTerminalLastUsedDate: EXCEPTION => {0}", ex.ToString()));
            }
        }

        /// <summary>
        /// Sets a terminal's usage type with the same identifier priority as
        /// UpdateTerminalLastUsedDate. The type is stored as its integer value, defaulting to 0,
        /// and errors are logged rather than thrown.
        /// </summary>
        internal static void SetTerminalUsageType(string terminalId = null, string pathwayId = null, string serialNumber = null, GlobalEnums.TerminalUsageTypes usageType = 0)
        {
            if (String.IsNullOrWhiteSpace(terminalId) && String.IsNullOrWhiteSpace(pathwayId) && String.IsNullOrWhiteSpace(serialNumber))
            {
                Logger.WriteErrorLog("Globals.SetTerminalUsageType: No valid Id to set Usage Type");
                return;
            }

            try
            {
                using (SqlConnection cnn = DBServer.DBCnn)
                {
                    if (cnn.State != ConnectionState.Open) cnn.Open();

                    using (SqlCommand cmdUpdate = new SqlCommand(string.Empty, cnn))
                    {
                        // The usage type parameter is added before the identifiers, and the
                        // statement text is set only after one identifier has been chosen.
                        cmdUpdate.Parameters.AddWithValue("@usageType", (int)usageType);

                        if (!String.IsNullOrWhiteSpace(terminalId))
                        {
                            cmdUpdate.Parameters.AddWithValue("@terminalId", terminalId);
                            cmdUpdate.Parameters.AddWithValue("@pathwayId", DBNull.Value);
                            cmdUpdate.Parameters.AddWithValue("@serialNumber", DBNull.Value);
                        }
                        else if (!String.IsNullOrWhiteSpace(pathwayId))
                        {
                            cmdUpdate.Parameters.AddWithValue("@terminalId", DBNull.Value);
                            cmdUpdate.Parameters.AddWithValue("@pathwayId", pathwayId);
                            cmdUpdate.Parameters.AddWithValue("@serialNumber", DBNull.Value);
                        }
                        else if (!String.IsNullOrWhiteSpace(serialNumber))
                        {
                            cmdUpdate.Parameters.AddWithValue("@terminalId", DBNull.Value);
                            cmdUpdate.Parameters.AddWithValue("@pathwayId", DBNull.Value);
                            cmdUpdate.Parameters.AddWithValue("@serialNumber", serialNumber);
                        }
                        else
                        {
                            return;
                        }

                        cmdUpdate.CommandText = __SQL_Statements.TERMINALS_SETTERMINALUSAGETYPE;
                        cmdUpdate.ExecuteNonQuery();
                    }
                }

            }
            catch (Exception e)
            {
                Logger.WriteErrorLog(@"Exception setting Terminal Usage Type: " + e.ToString());
            }
        }
    }
}
