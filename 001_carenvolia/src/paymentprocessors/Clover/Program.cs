/*
 * Main reads one '|'-separated argument into static settings, and when the unioenabled flag is on
 * it wires the UNIO controllers together. It then hands control to MsgSvr, which raises
 * cMsgListener_MessageProcessor for each request, error and client disconnect. Each request gets
 * its own RequestProcessing, kept in a list under the client's token until that client disconnects
 * or processing is finished. Clover connectors are cached per terminal IP behind a lock, and the
 * pairing callbacks are re-pointed on each request. The exit code is 0 when listening ends
 * normally and -1 when the argument is invalid or an exception escapes Main.
 */
using PayLTool;
using ZenbeVia;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using ca.renvolia.TablePay;
using ca.renvolia.UNIO;

namespace ca.renvolia.paymentprocessors.Clover
{
    /// <summary>
    /// Entry point as the service launches it: one '|' argument (port first, log flag at position 9, then name=value
    /// settings). Card transactions arrive on the processor port (MsgSvr) and go to the Clover device through the SDK,
    /// or, with UNIO enabled, to a UNIO terminal as a semi-integrated request. With UNIO enabled the terminals also
    /// connect to the UNIO listener (tablepayport, plain, and tablepayport + 10, TLS) for pay-at-table and their
    /// pending requests, and local apps log through the UNIO log listener.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The log level from launch field 9, copied into every RequestProcessing; it stays 0 when
        /// the field is missing or not a number.
        /// </summary>
        internal static int intLogProc = 0;
        internal static int m_intServiceRequestNumber = 0;

        internal static bool _promptForTip = false;
        internal static bool _disablePrintAtTerminal = false;
        internal static bool _unioCashierEnabled = false;

        /// <summary>Card entry methods allowed on the device (the SDK's flags), from the CardEntry setting.</summary>
        internal static int CardEntryMethods = com.clover.remotepay.sdk.CardEntryMethods.ALL;

        /// <summary>Pairing auth token by terminal IP (launch key pairingKeys "ip=token,ip=token", then each pairing).</summary>
        internal static Dictionary<string, string> __PAIRING_AUTH_KEYS = new Dictionary<string, string>();
        /// <summary>Terminal IPs whose device asked for pairing, and the code it showed.</summary>
        internal static List<string> __PAIRING_REQUIRED = new List<string>();
        internal static string __PAIRING_PIN = String.Empty;

        internal static UNIOSemiIntegratedController _unioSemiIntegratedController;
        internal static UNIOAppController _unioAppController;
        internal static UNIOProcessorTerminalConnector _unioTerminalConnector;
        internal static UNIOProcessorTablePayController _unioTablePayController;
        internal static UNIOLogger _unioLogger;
        /// <summary>
        /// Chooses how messages reach a terminal: the TLS send (TCPApp_) when true, the plain TCP
        /// send otherwise.
        /// </summary>
        internal static bool _useSSLForTerminals = false;
        internal const int __UNIO_LOGGER_PORT = 55555;

        /// <summary>
        /// One connector per terminal IP; it is only read or changed inside the lock in
        /// GetCloverConnectorForTerminal.
        /// </summary>
        private static Dictionary<string, com.clover.remotepay.sdk.CloverConnector> _cloverConnectors = new Dictionary<string, com.clover.remotepay.sdk.CloverConnector>();
        /// <summary>
        /// Holds the live RequestProcessing objects; each one's TokenID lets RemoveClientToken find
        /// and dispose it.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        /// <summary>
        /// Registered in the static constructor so the resolver is in place before Main runs and
        /// loads the assemblies it references.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        private static void Main(string[] args)
        {
            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                string[] astrArgs = args[0].Split('|');
                int intLocalPort;
                // At least two fields are needed and the first must parse as the port; otherwise
                // the process exits with -1 before anything starts.
                if (astrArgs.Length < 2 || !Int32.TryParse(astrArgs[0], out intLocalPort))
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                if (astrArgs.Length >= 10)
                {
                    // TryParse sets intLogProc to 0 when field 9 is not a number.
                    Int32.TryParse(astrArgs[9], out intLogProc);
                }

                // The value is the text after the first '=', so pairingKeys keeps its "ip=token" pairs.
                Func<string, string> getValue = (string name) =>
                {
                    // Matching is case-insensitive on the "name=" prefix, and the first match
                    // wins. For example, "cardentry=2" gives "2" for "CardEntry". A setting that
                    // is missing gives an empty string.
                    string param = astrArgs.FirstOrDefault(x => x.ToLower().StartsWith(name.ToLower() + "="));
                    return String.IsNullOrWhiteSpace(param) ? String.Empty : param.Substring(param.IndexOf('=') + 1);
                };
                Func<string, bool> getFlag = (string name) => getValue(name).Equals("true", StringComparison.InvariantCultureIgnoreCase);

                _promptForTip = getFlag("PromptForTip");
                _disablePrintAtTerminal = getFlag("DisableReceiptPrinting");
                _unioCashierEnabled = getFlag("unioenabled");
                _useSSLForTerminals = getFlag("useSSLForTerminals");

                // CardEntry names the first allowed method of MANUAL, SWIPE, CHIP, NFC: that one and those after it.
                int cardEntry;
                if (Int32.TryParse(getValue("CardEntry"), out cardEntry))
                {
                    int[] methods = { com.clover.remotepay.sdk.CardEntryMethods.MANUAL, com.clover.remotepay.sdk.CardEntryMethods.MAG_STRIPE,
                                      com.clover.remotepay.sdk.CardEntryMethods.ICC_CONTACT, com.clover.remotepay.sdk.CardEntryMethods.NFC_CONTACTLESS };
                    // The value is clamped to 0..3 before skipping. For example, 1 gives
                    // MAG_STRIPE|ICC_CONTACT|NFC_CONTACTLESS, 7 gives NFC_CONTACTLESS only, and -2
                    // gives all four. A value that is not a number keeps ALL.
                    CardEntryMethods = methods.Skip(Math.Max(0, Math.Min(cardEntry, 3))).Aggregate(0, (all, m) => all | m);
                }

                // An empty or missing setting gives no pairs, and RemoveEmptyEntries skips empty
                // items between commas.
                foreach (string pair in getValue("pairingKeys").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int sep = pair.IndexOf('=');
                    // A pair with no '=' or with nothing before it is ignored, and a later pair
                    // for the same IP replaces an earlier one.
                    if (sep > 0)
                    {
                        __PAIRING_AUTH_KEYS[pair.Substring(0, sep)] = pair.Substring(sep + 1);
                    }
                }

                // The service's host for pairing updates and TablePay queries.
                string tablePayHostIp = getValue("tablepayhostip");
                int tablePayHostPort;
                if (!String.IsNullOrWhiteSpace(tablePayHostIp))
                {
                    // An address that can't be parsed throws, and the outer catch then ends the
                    // program with exit code -1.
                    TablePayConnector._tablePayHostIpAddress = IPAddress.Parse(tablePayHostIp);
                }

                if (Int32.TryParse(getValue("tablepayhostport"), out tablePayHostPort))
                {
                    TablePayConnector._tablePayHostPort = tablePayHostPort;
                }

                // UNIO is wired before the message server starts listening, so its controllers
                // exist when the first request arrives.
                if (_unioCashierEnabled)
                {
                    StartUnio(getValue, getFlag);
                }

                MsgSvr oMsgSvr = new MsgSvr();
                oMsgSvr.PortToListen = intLocalPort;
                oMsgSvr.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                // The exit code and cleanup after this call run once Listen4Request has returned.
                oMsgSvr.Listen4Request(false);

                Environment.ExitCode = 0;
                // An empty token matches every entry in RemoveClientToken, so all remaining
                // RequestProcessing objects are disposed here.
                RemoveClientToken(String.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Creates the UNIO controllers and joins them: the terminal listener hands app requests to the app controller
        /// (semi-integrated results, pay-at-table, pending requests) and legacy service requests to pay-at-table;
        /// messages for a terminal go out through the terminal connector; POS queries go to the service.
        /// </summary>
        private static void StartUnio(Func<string, string> getValue, Func<string, bool> getFlag)
        {
            // One defaultlanguage setting sets the language of both the app controller and the
            // TablePay controller.
            string language = getValue("defaultlanguage");
            if (!String.IsNullOrWhiteSpace(language))
            {
                UNIOAppController.DefaultLanguage = language;
                UNIOProcessorTablePayController.DEFAULT_LANGUAGE = language;
            }

            TablePayConnector tablePayConnector = new TablePayConnector();
            _unioTerminalConnector = new UNIOProcessorTerminalConnector();
            _unioAppController = new UNIOAppController();
            _unioSemiIntegratedController = new UNIOSemiIntegratedController();
            _unioSemiIntegratedController.EnableTips = _promptForTip;

            _unioTablePayController = new UNIOProcessorTablePayController();
            _unioTablePayController.EnableServerPrompt = getFlag("serverpromptenabled");
            _unioTablePayController.EnableTablePrompt = getFlag("tablepromptenabled");
            _unioTablePayController.EnableCheckPrompt = getFlag("checkpromptenabled");
            _unioTablePayController.ExpressPrompts = getFlag("tablepayexpressprompts");
            _unioTablePayController.AutoPrintCashReceipt = getFlag("tablepayautoprintcashreceipt");
            _unioTablePayController.EnablePOSReceipts = getFlag("enableposreceipts");
            _unioTablePayController.ShowTableDetail = getFlag("showtabledetail");
            _unioTablePayController.ShowTableNames = getFlag("showtablenames");
            _unioTablePayController.EnablePaymentType_Cash = getFlag("tablepaypaymentmethod_cash");
            _unioTablePayController.EnablePaymentType_CreditDebit = getFlag("tablepaypaymentmethod_creditdebit");
            _unioTablePayController.EnablePaymentType_GiftCard = getFlag("tablepaypaymentmethod_giftcard");
            _unioAppController.SetAppStatus(UNIOAppController.__APP_ID_TABLEPAY, getFlag("enabletablepay"));

            // All four controllers send their log lines through Unio_OnUnioLoggingRequest, which
            // maps them to PayLLogger levels.
            foreach (UNIOBase unio in new UNIOBase[] { _unioTerminalConnector, _unioAppController, _unioSemiIntegratedController, _unioTablePayController })
            {
                unio.OnUnioLoggingRequest += Unio_OnUnioLoggingRequest;
            }

            _unioTerminalConnector.OnReceiveUnioRequestFromTerminal += (message) =>
            {
                UNIOMessage unioMessage = message as UNIOMessage;
                // A request that is a UNIOMessage goes to the app controller; any other object is
                // passed to the TablePay controller's legacy handling.
                return unioMessage != null ? _unioAppController.ProcessRequestFromTerminal(unioMessage) : _unioTablePayController.ProcessRequestFromTerminal(message);
            };
            _unioTerminalConnector.OnReceiveUnioMessageFromTerminal += (message) => _unioTablePayController.ProcessMessageFromTerminal(message);
            _unioTerminalConnector.OnReceivePaymentResponseFromTerminal += (message) => _unioTablePayController.ProcessMessageFromTerminal(message);

            _unioAppController.OnSendPendingRequestNoticeToTerminal += SendMessageToTerminal;
            // The semi-integrated controller fills the response through the ref parameter, and the
            // app controller returns that response to the terminal.
            _unioAppController.OnReceiveUnioSemiIntegratedRequestFromTerminal += (UNIOMessage request, ref UNIOMessage response) => _unioSemiIntegratedController.ProcessTransactionResponse(request, ref response);
            _unioAppController.OnReceiveUnioTablePayRequestFromTerminal += (UNIOMessage request, ref UNIOMessage response) => response = _unioTablePayController.ProcessRequestFromTerminal(request);

            // Transaction notices are not sent straight to the terminal; they are queued on the
            // app controller, which delivers them through OnSendPendingRequestNoticeToTerminal.
            _unioSemiIntegratedController.OnSendTransactionNotificationToTerminal += (message) => _unioAppController.QueueExternalRequestForTerminal(message);

            _unioTablePayController.OnSendUnioMessageToTerminal += (message, waitForResponse) =>
            {
                // Only the plain TCP send receives waitForResponse; the TLS send is given the
                // message alone.
                if (_useSSLForTerminals)
                    _unioTerminalConnector.TCPApp_SendMessageToTerminal(message);
                else
                    _unioTerminalConnector.TCP_SendMessageToTerminal(message, waitForResponse);
            };
            _unioTablePayController.OnSendTablePayTransactionRequest += (request, responseRequired) => tablePayConnector.SendTablePayRequestToService(request, responseRequired);
            // Table, check and query lookups always ask the service for a response (true), while
            // transaction requests pass on the controller's own responseRequired.
            _unioTablePayController.OnRequestTablesByServer += (request) => tablePayConnector.SendTablePayRequestToService(request, true);
            _unioTablePayController.OnRequestChecksByServer += (request) => tablePayConnector.SendTablePayRequestToService(request, true);
            _unioTablePayController.OnRequestChecksByTable += (request) => tablePayConnector.SendTablePayRequestToService(request, true);
            _unioTablePayController.OnTablePayQuery += (request) => tablePayConnector.SendTablePayRequestToService(request, true);
            _unioTablePayController.OnResetUNIOTerminalConnection += (ipAddress) => PayLLogger.WriteCommMsg("UNIO: Terminal connection reset for " + ipAddress);
            _unioTablePayController.OnTransactionCancelled += (ipAddress) => PayLLogger.WriteCommMsg("UNIO: TablePay transaction cancelled on " + ipAddress);

            int unioPort;
            // The port must parse and be above zero; otherwise the error is logged and no terminal
            // listener starts, but the log listener below still starts.
            if (Int32.TryParse(getValue("tablepayport"), out unioPort) && unioPort > 0)
            {
                _unioTerminalConnector.TCP_InitializeListener(unioPort);
            }
            else
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "UNIO enabled, but no valid tablepayport for the terminal listener");
            }

            // The log listener always uses the fixed port __UNIO_LOGGER_PORT, whatever the launch
            // settings say.
            _unioLogger = new UNIOLogger(__UNIO_LOGGER_PORT);
            _unioLogger.StartLoggerListener();
        }

        /// <summary>A message for a terminal: TLS (client certificate) when the terminals use SSL, else plain TCP.</summary>
        private static bool SendMessageToTerminal(UNIOMessage message)
        {
            if (_useSSLForTerminals)
            {
                // The TLS send returns its success flag directly.
                return _unioTerminalConnector.TCPApp_SendMessageToTerminal(message);
            }

            // For the plain TCP send, a null return counts as success, so any non-null result
            // reports failure to the app controller.
            return _unioTerminalConnector.TCP_SendMessageToTerminal(message) == null;
        }

        private static void Unio_OnUnioLoggingRequest(string message, bool isCommLog, bool isError)
        {
            // isError takes priority over isCommLog: both true gives ERROR, only isCommLog gives
            // COMM, and neither gives DEBUG.
            PayLLogger.WriteLog(isError ? PayLLogger.LogType.ERROR : (isCommLog ? PayLLogger.LogType.COMM : PayLLogger.LogType.DEBUG), message);
        }

        /// <summary>
        /// One connector per terminal IP, kept for the life of the program so that the device stays paired. Each call
        /// points the pairing callbacks at the caller's handlers, so a pairing reaches the request that started it.
        /// </summary>
        internal static com.clover.remotepay.sdk.CloverConnector GetCloverConnectorForTerminal(string ipAddress, int port,
            ref com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingCodeHandler onPairingCode,
            ref com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingSuccessHandler onPairingSuccess,
            ref com.clover.remotepay.transport.PairingDeviceConfiguration.OnPairingStateHandler onPairingState)
        {
            // The lock keeps two requests for the same IP from each creating and initializing
            // their own connector.
            lock (_cloverConnectors)
            {
                com.clover.remotepay.sdk.CloverConnector connector;
                // A cached connector keeps the endpoint it was built with, so the port given in a
                // later call is not used.
                if (_cloverConnectors.TryGetValue(ipAddress, out connector))
                {
                    // The last caller's handlers replace the earlier ones, so pairing events go
                    // only to the most recent request for that terminal.
                    connector.Configuration.OnPairingCode = onPairingCode;
                    connector.Configuration.OnPairingSuccess = onPairingSuccess;
                    connector.Configuration.OnPairingState = onPairingState;
                    return connector;
                }

                string authToken;
                // When the IP has no stored token, authToken stays null and the device is asked to
                // pair without one.
                __PAIRING_AUTH_KEYS.TryGetValue(ipAddress, out authToken);

                var configuration = new com.clover.remotepay.transport.PairingDeviceConfiguration
                {
                    Endpoint = String.Format("wss://{0}:{1}/remote_pay", ipAddress, port),
                    PosName = "Renvolia",
                    PairingAuthToken = authToken,
                    OnPairingCode = onPairingCode,
                    OnPairingSuccess = onPairingSuccess,
                    OnPairingState = onPairingState
                };

                connector = new com.clover.remotepay.sdk.CloverConnector(configuration);
                // The connector is cached before InitializeConnection runs, so the next request
                // for this IP reuses it instead of opening a second connection.
                _cloverConnectors.Add(ipAddress, connector);
                connector.InitializeConnection();
                return connector;
            }
        }

        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Request:
                    // The string returned by ProcessMessage is the reply that MsgSvr sends back to
                    // the client.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.Error:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.ClientDisconnect:
                    // A disconnect disposes every RequestProcessing that was made for that
                    // client's token.
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                // The loop walks backwards, so RemoveAt does not shift the entries that have not
                // been checked yet.
                for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                {
                    // A null or empty TokenID matches every entry.
                    if (String.IsNullOrEmpty(TokenID) || ((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                    {
                        ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                        m_oClientTokensInstance.RemoveAt(i);
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception stops the loop, and entries after the failing one stay in the list.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
            }
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            RequestProcessing oMsgRule = null;
            try
            {
                oMsgRule = new RequestProcessing();
                oMsgRule.TokenID = ClientTokenID;
                oMsgRule.m_intLogProc = intLogProc;
                // The instance is listed before processing, so a client that disconnects meanwhile
                // can still have it disposed.
                m_oClientTokensInstance.Add(oMsgRule);

                string strResp = oMsgRule.ProcessMessage(MsgReq);
                // A TokenID of "-1" after processing means the instance is not kept: it is
                // disposed and removed at once. Any other value keeps it until RemoveClientToken
                // matches it.
                if (oMsgRule.TokenID == "-1")
                {
                    oMsgRule.Dispose();
                    m_oClientTokensInstance.Remove(oMsgRule);
                }

                return strResp;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                // After an exception the client gets an empty string as its response.
                return String.Empty;
            }
        }

        /// <summary>Looks for a missing assembly two folders above the executable's folder, then three.</summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string exeFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // For example, with the executable in C:\A\B\C, the first look is for C:\A\Name.dll
            // and the second for C:\Name.dll.
            string path = Path.Combine(Directory.GetParent(Directory.GetParent(exeFolder).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(path))
            {
                path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(exeFolder).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }

            // Returning null lets the runtime raise its normal load failure.
            return File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }
    }
}
