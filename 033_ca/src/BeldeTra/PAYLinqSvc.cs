/*
 * Runs the payment Windows service. OnStart calls StartService, which checks or creates the
 * database, fills GlobalParams from the settings tables (LoadSettings, ending in LoadPlatforms),
 * refreshes and applies the licence, opens the POS listener on a background thread and launches
 * each platform's processor. The listener thread adds one TCPClientReq per accepted connection to
 * a list that it, ConnectionReset and StopService share under a lock. StopService sets the
 * stopping flag before stopping the listener, so the blocked accept ends the loop quietly.
 * Settings are name/value rows of tblServicesExt, read with typed defaults for missing or
 * unreadable values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceProcess;
using System.Threading;
using System.Threading.Tasks;
using ca.renvolia.SynoRex;
using ca.renvolia.TorsaNor;
using NetFwTypeLib;
using PayLTool;

namespace BeldeTra
{
    /// <summary>
    /// The payment service: it makes sure the database exists, loads the installation's settings,
    /// licence and platforms, launches the processor of each platform and serves the POS port,
    /// handing each connection to a TCPClientReq.
    /// </summary>
    public class PAYLinqSvc : ServiceBase
    {
        /// <summary>How long a forced manual card entry stays on when no card transaction follows.</summary>
        private const int MANUAL_CARD_ENTRY_RESET_MS = 60000;

        /// <summary>
        /// Reads GlobalParams on every access, so it follows the new object that StartService
        /// assigns rather than keeping an earlier one.
        /// </summary>
        internal static RenvoliaRuntimeConfiguration m_RuntimeConfiguration
        {
            get { return GlobalParams.RenvoliaRuntimeConfiguration; }
        }

        /// <summary>
        /// Static and one-shot: AutoReset is false, so each Start of the timer raises Elapsed once,
        /// 60 seconds later.
        /// </summary>
        internal static System.Timers.Timer m_ManualCardEntryResetTimer = new System.Timers.Timer(MANUAL_CARD_ENTRY_RESET_MS) { AutoReset = false };

        private TcpListener m_Listener;
        private Thread m_ListenThread;
        /// <summary>
        /// Shared by the listener thread, ConnectionReset and StopService; every access below takes
        /// a lock on this list.
        /// </summary>
        private readonly List<TCPClientReq> m_Clients = new List<TCPClientReq>();
        /// <summary>
        /// Volatile so the listener thread sees the flag that StopService sets on another thread.
        /// </summary>
        private volatile bool m_Stopping;

        public PAYLinqSvc()
        {
            ServiceName = APPConnstant.SERVICE_NAME;
            CanStop = true;
            // The handler only turns forced manual entry off if it is still on, so a change made
            // by other code in the meantime is not logged twice.
            m_ManualCardEntryResetTimer.Elapsed += (s, e) =>
            {
                if (m_RuntimeConfiguration != null && m_RuntimeConfiguration.ForceManualCardEntry)
                {
                    m_RuntimeConfiguration.ForceManualCardEntry = false;
                    PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Runtime Configuration Update: Use Manual Card Entry reset to False");
                }
            };
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                StartService();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Service start failed: " + ex);
                // Rethrown after logging so the service start fails instead of running without a
                // database, settings or listener.
                throw;
            }
        }

        protected override void OnStop()
        {
            StopService();
        }

        /// <summary>The POS port that the service listens on (0 before the start).</summary>
        internal int ListeningPort { get; private set; }

        internal void StartService()
        {
            // Cleared so that a service started again after StopService runs its listen loop.
            m_Stopping = false;
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Service starting: " + ServiceName);

            DBGateway db = new DBGateway();
            // An unreachable instance stops the start here; OnStart logs the exception and
            // rethrows it.
            if (!db.ValidateDBIntance())
            {
                throw new InvalidOperationException("The database server instance is not available");
            }
            if (!db.ChkIfDBExist())
            {
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Creating database " + APPConnstant.PAYLINQ_DBNAME);
                if (!db.CreateDatabase())
                {
                    throw new InvalidOperationException("The database could not be created");
                }
            }

            // The runtime configuration is created before LoadSettings, which copies its ClientId
            // into PAYLSetup.RenvoliaClientID.
            GlobalParams.RenvoliaRuntimeConfiguration = new RenvoliaRuntimeConfiguration();
            GlobalParams.TablePayChargeThread = new Dictionary<string, Thread>();
            LoadSettings();
            GlobalParams.LoadLocationStatusDetails();
            // Needs PAYLSetup from LoadSettings for the client id, and must run before LoadLicence
            // so that the expiry date is current when the licence is computed.
            RefreshLicenceFromWebServices();
            LoadLicence();

            // The port comes from PL_PORT (32000 when missing or unreadable); a stored 0 lets the
            // system pick a free port.
            m_Listener = new TcpListener(IPAddress.Any, GlobalParams.PAYLSetup.PortID);
            m_Listener.Start();
            // The port is read back from the bound endpoint, so it is the actual port even when 0
            // was asked for.
            ListeningPort = ((IPEndPoint)m_Listener.LocalEndpoint).Port;
            // A background thread, so a blocked AcceptTcpClient does not keep the process alive.
            m_ListenThread = new Thread(Listen) { IsBackground = true, Name = "POS listener" };
            m_ListenThread.Start();
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Listening for POS requests on port " + ListeningPort);

            foreach (RenvoliaPlatform platform in GlobalParams.Platforms.Values)
            {
                GlobalParams.LaunchProviderProcessor(platform);
                // Only the cgi.html terminals' processors (005, 006, 017, by the program launched) leave tablepay_port to this HTTP
                // host; the other TablePay processors (008, 021, 025, 027, 001) are launched to listen on it themselves.
                if (platform.PlatformEnabled.TablePay && platform.TablePayPort > 0 && new[] { "Calmevik", "SolmeTra", "GlobalCalmevikPATTZSeries" }.Contains(platform.FileName, StringComparer.OrdinalIgnoreCase))
                {
                    // The file name test ignores case; a platform without TablePay or with a
                    // TablePayPort of 0 gets no HTTP host.
                    TablePayWebServiceHost.Listen4TerminalReq(platform);
                }
            }
            if (GlobalParams.TABLEPAYSetup.POSConnect_Enabled)
            {
                // Started only after every platform's processor has been launched.
                GlobalParams.StartPOSConnect();
            }
        }

        internal void StopService()
        {
            // Set before the listener stops, so the SocketException that ends the blocked accept
            // is read as a shutdown and the loop returns.
            m_Stopping = true;
            try
            {
                if (m_Listener != null) m_Listener.Stop();
            }
            catch (SocketException) { }
            lock (m_Clients)
            {
                foreach (TCPClientReq client in m_Clients)
                {
                    client.CancelConnection();
                }
                // Handlers are cancelled and dropped under the same lock the listener uses, so no
                // connection accepted during shutdown is left in the list.
                m_Clients.Clear();
            }
            TablePayWebServiceHost.ShutdownTabSvrHost();
            m_ManualCardEntryResetTimer.Stop();
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Service stopped: " + ServiceName);
        }

        private void Listen()
        {
            // Each accepted connection gets its own TCPClientReq; the loop only waits for the next
            // one.
            while (!m_Stopping)
            {
                try
                {
                    TcpClient client = m_Listener.AcceptTcpClient();
                    lock (m_Clients)
                    {
                        m_Clients.Add(new TCPClientReq(client, ConnectionReset));
                    }
                }
                catch (SocketException)
                {
                    // Outside a shutdown a SocketException is ignored and the loop goes on
                    // accepting.
                    if (m_Stopping) return;
                }
                catch (ObjectDisposedException)
                {
                    // Thrown when the listener has been stopped, so the thread ends.
                    return;
                }
                catch (Exception ex)
                {
                    // Any other error is logged and accepting continues.
                    Logger.WriteErrorLog("PAYLinqSvc.Listen: " + ex);
                }
            }
        }

        /// <summary>A POS connection ended: the handlers of closed connections are let go.</summary>
        private void ConnectionReset(string clientIP)
        {
            lock (m_Clients)
            {
                // Removal goes by connection state for every handler in the list: one whose
                // TcpClient or socket is gone, or no longer connected, is dropped.
                m_Clients.RemoveAll(c => c.TPCClient == null || c.TPCClient.Client == null || !c.TPCClient.Connected);
            }
        }

        private static Dictionary<string, string> ReadServicesExt()
        {
            // Names are matched without regard to case; if two rows share a name, the later row's
            // value wins.
            Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow row in DBServer.RunSelectSQL("SELECT [s_name], [s_value] FROM [tblServicesExt]").Rows)
            {
                // Convert.ToString turns a database null into an empty string, which the typed
                // readers below treat as missing.
                values[Convert.ToString(row["s_name"])] = Convert.ToString(row["s_value"]);
            }
            return values;
        }

        private static string Value(Dictionary<string, string> values, string name, string defaultValue = "")
        {
            string value;
            // The default is returned for a missing name or a null value; a stored empty string is
            // returned as it is.
            return values.TryGetValue(name, out value) && value != null ? value : defaultValue;
        }

        private static int IntValue(Dictionary<string, string> values, string name, int defaultValue)
        {
            int value;
            // Missing, empty or non-numeric text gives the default: PL_PORT "abc" yields 32000,
            // while a stored "0" yields 0.
            return int.TryParse(Value(values, name), out value) ? value : defaultValue;
        }

        private static bool BoolValue(Dictionary<string, string> values, string name)
        {
            string value = Value(values, name);
            // Only "1" or "true" in any case count as true; "yes", "0", an empty value or a
            // missing row all give false.
            return value == "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Fills GlobalParams from tblServicesExt (PL_* service, PT_* TablePay settings),
        /// tblServiceOption and tblPlatform.
        /// </summary>
        internal static void LoadSettings()
        {
            Dictionary<string, string> ext = ReadServicesExt();

            PAYLinqSettings setup = new PAYLinqSettings();
            setup.PortID = IntValue(ext, "PL_PORT", 32000);
            setup.Loc = Value(ext, "PL_LOC");
            setup.LangCode = Value(ext, "PL_LANG", "ENG");
            setup.PostingMode = BoolValue(ext, "PL_POSTMODE");
            setup.CurrencyCode = Value(ext, "PL_CURRENCY", "CAD");
            setup.CompName = Value(ext, "PL_COMP");
            setup.LocName = Value(ext, "PL_CNAME");
            setup.CrDbTransTimeOut = IntValue(ext, "PL_CRDB_TIMEOUT", 120000);
            setup.GiftLoyaltyTransTimeOut = IntValue(ext, "PL_GIFT_TIMEOUT", 60000);
            // TimeSpan text such as "02:30" gives 2 h 30 min; anything unparsable gives midnight
            // (zero).
            setup.AutoUpdateTime = TimeSpan.TryParse(Value(ext, "PL_MAINT_TIME"), out TimeSpan maintenance) ? maintenance : TimeSpan.Zero;
            setup.Country = Value(ext, "PT_COUNTRY", "CAN");
            setup.LogProc = IntValue(ext, "PT_LOG_COMM", 0);
            setup.LogPtree = IntValue(ext, "PT_LOG_PTREE", 0);
            setup.logTablePay = IntValue(ext, "PT_LOG_TABLEPAY", 0);
            setup.LogRalnefen = IntValue(ext, "PT_LOG_POS", 0);
            setup.DBBackupPath = Value(ext, "PT_BACKUP_PATH");
            setup.DBBackupNetwork = Value(ext, "PT_BACKUP_NETWORK");
            setup.DuplicateCheck = BoolValue(ext, "PL_DUPCHECK");
            setup.SupportPartialApproval = BoolValue(ext, "PL_PARTIAL_APPROVAL");
            setup.RenvoliaFailBackIP = Value(ext, "PT_WEBSERVICES_IP");
            // Empty when the runtime configuration has not been created, as happens if
            // LoadSettings runs before StartService has set it.
            setup.RenvoliaClientID = GlobalParams.RenvoliaRuntimeConfiguration != null ? GlobalParams.RenvoliaRuntimeConfiguration.ClientId : string.Empty;
            GlobalParams.PAYLSetup = setup;

            TablePaySettings tablePay = new TablePaySettings();
            // Left empty here; LoadPlatforms fills it with the code of the first TablePay
            // platform.
            tablePay.Provider = string.Empty;
            tablePay.InterfaceType = Value(ext, "PT_INTERFACE");
            tablePay.InterfaceType_SubType = Value(ext, "PT_INTERFACE_SUB");
            tablePay.InterfaceMessageType = Value(ext, "PT_INTERFACE_MSG", "1");
            tablePay.PosIP = Value(ext, "PT_INT_IP");
            tablePay.PosPort = IntValue(ext, "PT_INT_PORT", 0);
            tablePay.InterfaceFolder = Value(ext, "PT_STD_FD");
            tablePay.InterfaceFileNum = Value(ext, "PT_INT_FILE_NUM", "0");
            tablePay.POSConnect_Enabled = BoolValue(ext, "PT_POSCONNECT");
            IPAddress posConnectIp;
            // An empty or unparsable address falls back to the loopback address.
            tablePay.POSConnect_IPAddress = IPAddress.TryParse(Value(ext, "PT_POSCONNECT_IP"), out posConnectIp) ? posConnectIp : IPAddress.Loopback;
            tablePay.POSConnect_Port = IntValue(ext, "PT_POSCONNECT_PORT", 0);
            tablePay.POSConnector_EnableSSL = BoolValue(ext, "PT_POSCONNECT_ENABLESSL");
            tablePay.PullPort = IntValue(ext, "PT_PULL_PORT", 0);
            tablePay.POSCheckQueryRequestPath = Value(ext, "PT_POSITOUCH_XML_CHECKREQUESTS");
            tablePay.POSCheckQueryResponsePath = Value(ext, "PT_POSITOUCH_XML_CHECKRESPONSES");
            tablePay.POSOrderRequestPath = Value(ext, "PT_POSITOUCH_XML_ORDERREQUESTS");
            tablePay.POSOrderResponsePath = Value(ext, "PT_POSITOUCH_XML_ORDERRESPONSES");
            // PT_ + the field's name in capitals; a missing row leaves the field as it was (false, 0, null).
            tablePay.PattType = BoolValue(ext, "PT_PATTTYPE").ToString();
            tablePay.ExpressCheckEnabled = BoolValue(ext, "PT_EXPRESSCHECKENABLED");
            tablePay.ExpressCheckServerLength = IntValue(ext, "PT_EXPRESSCHECKSERVERLENGTH", 0);
            tablePay.CheckSubstitionEnabled = BoolValue(ext, "PT_CHECKSUBSTITIONENABLED");
            // A null default makes a missing row give null rather than an empty string.
            tablePay.CheckSubstitionType = Value(ext, "PT_CHECKSUBSTITIONTYPE", null);
            tablePay.CheckSubstitionServerNumber = Value(ext, "PT_CHECKSUBSTITIONSERVERNUMBER", null);
            tablePay.POSSupportsGetReceipt = BoolValue(ext, "PT_POSSUPPORTSGETRECEIPT");
            tablePay.POSAutoCloseCompletedChecks = BoolValue(ext, "PT_POSAUTOCLOSECOMPLETEDCHECKS");
            tablePay.AutoCloseDeliveryOrder = BoolValue(ext, "PT_AUTOCLOSEDELIVERYORDER");
            tablePay.POSReprintNumberOfReceipts = IntValue(ext, "PT_POSREPRINTNUMBEROFRECEIPTS", 0);
            tablePay.POSConnect_LegacySupport = BoolValue(ext, "PT_POSCONNECT_LEGACYSUPPORT");
            tablePay.ResponseFolder = Value(ext, "PT_RESPONSEFOLDER", null);
            GlobalParams.TABLEPAYSetup = tablePay;

            // One set of commit flags per service_type; a repeated service_type keeps the last
            // row.
            Dictionary<string, ServiceTransCommittmentFlags> commit = new Dictionary<string, ServiceTransCommittmentFlags>();
            foreach (DataRow row in DBServer.RunSelectSQL("SELECT [service_type], [commit_sale], [commit_refund], [commit_void] FROM [tblServiceOption]").Rows)
            {
                commit[Convert.ToString(row["service_type"])] = new ServiceTransCommittmentFlags
                {
                    Sale = Convert.ToBoolean(row["commit_sale"]),
                    Refund = Convert.ToBoolean(row["commit_refund"]),
                    Void = Convert.ToBoolean(row["commit_void"])
                };
            }
            GlobalParams.TransCommitFlag = commit;

            // Runs last so that its Provider update lands on the TablePaySettings just stored.
            LoadPlatforms();
        }

        /// <summary>The enabled rows of tblPlatform, each as a RenvoliaPlatform under its code.</summary>
        internal static void LoadPlatforms()
        {
            // Reads the settings again, so the method also works when it is called on its own.
            Dictionary<string, string> ext = ReadServicesExt();
            Dictionary<string, RenvoliaPlatform> platforms = new Dictionary<string, RenvoliaPlatform>(StringComparer.OrdinalIgnoreCase);
            // The defaults are cleared first, so a platform disabled since the last load does not
            // stay chosen.
            GlobalParams.CRDBPlatform = null;
            GlobalParams.TablePayPlatform = null;
            GlobalParams.DefaultCRDBProvider = string.Empty;
            GlobalParams.DefaultCRDBMerchantID = string.Empty;
            // Rows come in whatever order the query returns, and the first rows with CashierPay or
            // TablePay become the defaults.
            foreach (DataRow row in DBServer.RunSelectSQL("SELECT * FROM [tblPlatform] WHERE [platform_enable] <> 0").Rows)
            {
                RenvoliaPlatform p = new RenvoliaPlatform();
                p.ID = Convert.ToString(row["platform_code"]);
                p.DisplayName = Convert.ToString(row["platform_name"]);
                p.FileName = Convert.ToString(row["file_name"]);
                p.PlatformPort = Convert.ToInt32(row["platform_port"]);
                // A null tablepay_port or host_port becomes 0, which StartService treats as no
                // TablePay HTTP host.
                p.TablePayPort = row["tablepay_port"] is DBNull ? 0 : Convert.ToInt32(row["tablepay_port"]);
                p.SetPlatformAvailable = Convert.ToInt64(row["platform_available"]);
                p.SetPlatformEnabled = Convert.ToInt64(row["platform_enable"]);
                p.AllowCredit = Convert.ToBoolean(row["allow_credit"]);
                p.AllowDebit = Convert.ToBoolean(row["allow_debit"]);
                p.AllowCashback = Convert.ToBoolean(row["allow_cashback"]);
                p.MerchantID = Convert.ToString(row["merchant_id"]);
                p.CompanyID = Convert.ToString(row["company_id"]);
                p.AuthKey = Convert.ToString(row["auth_key"]);
                p.GCHostServer = Convert.ToString(row["host_server"]);
                p.GCHostPort = row["host_port"] is DBNull ? 0 : Convert.ToInt32(row["host_port"]);
                p.GCHostBackup = Convert.ToString(row["host_backup"]);
                p.GCHostUser = Convert.ToString(row["host_user"]);
                p.GCHostPassword = Convert.ToString(row["host_password"]);
                p.GCClientID = Convert.ToString(row["client_id"]);
                p.PtreeConversionNumber = Convert.ToString(row["conversion_no"]);
                p.ManualEntry = Convert.ToBoolean(row["manual_entry"]);
                p.PromptForTip = Convert.ToBoolean(row["prompt_for_tip"]);
                p.TelephoneMailOrder = Convert.ToBoolean(row["telephone_mail_order"]);
                p.TablePayHostLocale = (RenvoliaPlatform.TablePayHostLocales)Convert.ToInt32(row["tablepay_host_locale"]);
                // The terminal prompts of the table-pay host (a missing setting asks, as the host reads it).
                p.PATTCashier = !ext.ContainsKey("PT_REQ_CASHIER") || BoolValue(ext, "PT_REQ_CASHIER");
                p.PATTTable = !ext.ContainsKey("PT_REQ_TABLE") || BoolValue(ext, "PT_REQ_TABLE");
                p.PATTCheck = !ext.ContainsKey("PT_REQ_CHECK") || BoolValue(ext, "PT_REQ_CHECK");
                // Cleared after every field is set, so a freshly loaded platform starts out
                // unchanged.
                p.Changed = false;
                // Codes are compared without regard to case; a repeated code replaces the earlier
                // platform in the dictionary.
                platforms[p.ID] = p;

                if (GlobalParams.CRDBPlatform == null && p.PlatformEnabled.CashierPay)
                {
                    GlobalParams.CRDBPlatform = p;
                    GlobalParams.DefaultCRDBProvider = p.ID;
                    GlobalParams.DefaultCRDBMerchantID = p.MerchantID;
                }
                if (GlobalParams.TablePayPlatform == null && p.PlatformEnabled.TablePay)
                {
                    GlobalParams.TablePayPlatform = p;
                    TablePaySettings tablePay = GlobalParams.TABLEPAYSetup;
                    tablePay.Provider = p.ID;
                    // Read, changed and assigned back, so the Provider change is kept whether
                    // GlobalParams hands out a copy or the stored object.
                    GlobalParams.TABLEPAYSetup = tablePay;
                }
            }
            GlobalParams.Platforms = platforms;
        }

        /// <summary>
        /// Asks the central web service for the licence expiry of this client and stores what it
        /// grants. A service that does not answer, or refuses, leaves the stored date as it is.
        /// </summary>
        private static void RefreshLicenceFromWebServices()
        {
            string clientId = GlobalParams.PAYLSetup.RenvoliaClientID;
            // The web service calls run on a pool thread so that the start can stop waiting for
            // them after a time limit.
            Task<DateTime?> call = Task.Run(() =>
            {
                if (!Program.WebServices.IsAlive()) return (DateTime?)null;
                return Program.WebServices.GetLicenseExpiration(clientId);
            });
            try
            {
                // Waits at most 15 seconds; on a timeout the task keeps running, but its result is
                // no longer used.
                if (call.Wait(15000) && call.Result.HasValue)
                {
                    GlobalParams.SetLicenseExpirationDate(call.Result.Value);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.INFO, "No licence granted by the web services for client '" + clientId + "'");
                }
            }
            catch (AggregateException ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Licence request failed: " + ex.InnerException);
            }
        }

        /// <summary>
        /// The services the installation may sell: each needs an unexpired licence and an enabled
        /// platform that offers it.
        /// </summary>
        internal static void LoadLicence()
        {
            // Evaluated after RefreshLicenceFromWebServices, so a date granted by the service
            // counts.
            bool licensed = !GlobalParams.IsLicenseExpired();
            IEnumerable<RenvoliaPlatform> platforms = GlobalParams.Platforms.Values;
            PLicence licence = new PLicence();
            licence.DBCR = licensed && platforms.Any(p => p.PlatformEnabled.CashierPay);
            licence.Gift = licensed && platforms.Any(p => p.PlatformEnabled.GiftCard);
            // Loyalty only needs a platform under the code RALNEFEN; when Platforms is the
            // dictionary LoadPlatforms builds, the code is matched without regard to case.
            licence.Loyalty = licensed && GlobalParams.Platforms.ContainsKey("RALNEFEN");
            GlobalParams.PAYLLicence = licence;
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, string.Format("Licence: expired={0}, DBCR={1}, Gift={2}, Loyalty={3}", !licensed, licence.DBCR, licence.Gift, licence.Loyalty));
        }

        /// <summary>An installation without a POS interface: the terminal is used on its own.</summary>
        internal static bool IsStandaloneInstall()
        {
            // Null, empty or whitespace-only interface types all count as standalone.
            return string.IsNullOrWhiteSpace(GlobalParams.TABLEPAYSetup.InterfaceType);
        }

        /// <summary>
        /// Opens (or closes) the POS port in the Windows firewall. Where there is no Windows
        /// firewall (no HNetCfg.FwPolicy2 class) nothing is done.
        /// </summary>
        internal static void UpdateFirewallRules(bool add)
        {
            const string ruleName = "Renvolia POS port";
            // GetTypeFromProgID returns null when the COM class is not registered, which is how a
            // system without the firewall is detected.
            Type policyType = Type.GetTypeFromProgID("HNetCfg.FwPolicy2");
            Type ruleType = Type.GetTypeFromProgID("HNetCfg.FWRule");
            if (policyType == null || ruleType == null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, "No firewall to update on this system");
                return;
            }
            INetFwPolicy2 policy = (INetFwPolicy2)Activator.CreateInstance(policyType);
            try
            {
                // The rule is removed first so that adding it again does not create a duplicate; a
                // failed removal is ignored.
                policy.Rules.Remove(ruleName);
            }
            catch (Exception) { }
            // With add false only the removal above takes place.
            if (add)
            {
                INetFwRule rule = (INetFwRule)Activator.CreateInstance(ruleType);
                rule.Name = ruleName;
                // Protocol 6 is TCP, matching the TcpListener of the POS port.
                rule.Protocol = 6;
                // A port of 0 or less falls back to 32000, the same default LoadSettings uses for
                // PL_PORT.
                rule.LocalPorts = GlobalParams.PAYLSetup.PortID > 0 ? GlobalParams.PAYLSetup.PortID.ToString() : "32000";
                rule.Direction = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN;
                rule.Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW;
                rule.Enabled = true;
                policy.Rules.Add(rule);
            }
        }
    }
}
