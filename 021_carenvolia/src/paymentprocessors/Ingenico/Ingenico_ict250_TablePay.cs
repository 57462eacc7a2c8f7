/*
 * Runs a payment processor as its own process, configured entirely from one pipe-separated launch
 * argument. Main can start a table-pay TCP listener first, then listens on a local port through
 * MsgSvr, whose events reach cMsgListener_MessageProcessor. Card requests go to ProcessMessage,
 * which creates a RequestProcessing for each request and keeps it in a shared static list tagged
 * with the client token. A client disconnect, a "-1" token after processing, or shutdown disposes
 * entries in that list, and runtime configuration updates rewrite static flags such as online and
 * manual-entry mode.
 */
using ca.renvolia.TablePay;
using ZenbeVia;
using PayLTool;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    internal static class Ingenico_ict250_TablePay
    {
        internal static bool TERMINALOPTION_PRINTATTERMINAL = true;
        /// <summary>
        /// Parsed from field index 9 of the launch argument. ProcessMessage copies it onto every
        /// RequestProcessing before processing.
        /// </summary>
        internal static int intLogProc = 0;
        internal static bool m_PrintBatchClose = false;
        internal static int m_intServiceRequestNumber = 0;
        /// <summary>
        /// Shared by all handlers. It holds each RequestProcessing created by ProcessMessage until
        /// one of three things disposes and removes it: a disconnect for its token, a "-1" token
        /// after processing, or the empty-token cleanup at the end of Main.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        internal static string __IP_ADDRESS = "10.0.0.28";
        internal static int __IP_PORT = 9999;
        /// <summary>
        /// ProcessConfigurationUpdate writes this as the inverse of the UseOfflineMode setting.
        /// </summary>
        internal static bool _isOnline = true;
        internal static bool _manualTransaction = false;
        internal static string _manualTransactionForRegisister = string.Empty;
        internal static bool _promptForTip = false;
        internal static Ingenico_ict250_TablePayListener _tablePayListener;
        internal static bool _telephoneMailOrder = false;
        /// <summary>
        /// Defaults to true. Main overrides it only when table pay is enabled, the required values
        /// pass validation, and a usesslforterminals= value is present and parses.
        /// </summary>
        internal static bool _useSSLForTerminals = true;
        
        /// <summary>
        /// Registering here puts the resolver in place before Main or any other member runs.
        /// Dependencies that normal probing cannot find are then searched for in parent folders by
        /// ResolveAssemblyPath.
        /// </summary>
        static Ingenico_ict250_TablePay() { AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath); }

        static void Main(string[] args)
        {
            AppDomain.CurrentDomain.UnhandledException += GlobalUnhandledExceptionHandler;

            try
            {
                // All settings arrive packed into one argument, so any other argument count exits
                // with code -1.
                if (args.Length != 1) {
                    PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                string[] argsSplit = args[0].Split('|');
                // Field 0 is the local listening port. Positional settings are read by index,
                // while table-pay settings are key=value fields found in any position. With fewer
                // than two fields the else branch exits -1.
                if (argsSplit.Length >= 2) {
                    int localPort;
                    if (!int.TryParse(argsSplit[0], out localPort)) {
                        PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    // Field index 9 is optional; if it is not numeric, TryParse stores 0.
                    if (argsSplit.Length >= 10)
                        Int32.TryParse(argsSplit[9], out intLogProc);

                    // Indices 11 and 12 are read only when at least 13 fields exist. Unparseable
                    // text leaves the flag false, because bool.TryParse writes false on failure.
                    if (argsSplit.Length >= 13)
                    {
                        Boolean.TryParse(argsSplit[11], out _promptForTip);
                        Boolean.TryParse(argsSplit[12], out _telephoneMailOrder);
                    }

                    // Returns the text after the last '=', so "tablepayport=9000" yields "9000".
                    // Null, blank or '='-less input yields an empty string, which the checks below
                    // treat as missing.
                    Func<String, String> ExtractValue =
                        (String param) =>
                        {
                            if (!String.IsNullOrWhiteSpace(param) && param.Contains('='))
                                return param.Substring(param.LastIndexOf('=') + 1);

                            return String.Empty;
                        };

                    // Keys match by lowercased prefix in any position, and the first match wins,
                    // so "EnableTablePay=True" is found as well.
                    String tableEnabled = argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("enabletablepay="));

                    // Convert.ToBoolean accepts only "true" or "false" in any case. Any other text
                    // throws FormatException, which the outer catch turns into exit code -1.
                    if (!String.IsNullOrWhiteSpace(tableEnabled) &&
                         Convert.ToBoolean(tableEnabled.Substring(tableEnabled.LastIndexOf('=') + 1)))
                    {
                        // The host IP and port are not part of the check below. If either is empty
                        // or malformed, IPAddress.Parse or Convert.ToInt32 throws and Main exits
                        // -1 through the outer catch.
                        String tablePayIPAddressString = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("tablepayhostip=")));
                        String tablePayPortNumberString = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("tablepayhostport=")));
                        String tablePayRegisterIPAddressString = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("tablepayip=")));
                        String tablePayRegisterPortNumberString = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("tablepayport=")));
                        String tablePayCommType = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("tablepaycomtype=")));
                        String useSSLForTerminalsString = ExtractValue(argsSplit.FirstOrDefault(x => x.ToLower().StartsWith("usesslforterminals=")));

                        // A missing register address or a port that is not all digits only logs an
                        // error, and Main still opens the processor port. The register address is
                        // only checked for presence, because the listener binds to all interfaces.
                        // An all-digit port too large for Int32 throws and exits -1.
                        if (String.IsNullOrWhiteSpace(tablePayRegisterIPAddressString) ||
                            String.IsNullOrWhiteSpace(tablePayRegisterPortNumberString) ||
                            !Regex.IsMatch(tablePayRegisterPortNumberString, "^[0-9]+$"))
                        {
                            PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, "Table Pay enabled, but one or more required values not provided");
                        }
                        else {
                            if (!String.IsNullOrWhiteSpace(useSSLForTerminalsString))
                                Boolean.TryParse(useSSLForTerminalsString, out _useSSLForTerminals);
                            
                            // The SSL choice has to be final here, because the listener receives
                            // it at construction.
                            _tablePayListener = new Ingenico_ict250_TablePayListener(_useSSLForTerminals);

                            // These static connector settings are set after the listener is
                            // constructed, and before its listening is initialized.
                            TablePayConnector._tablePayHostIpAddress = IPAddress.Parse(tablePayIPAddressString);
                            TablePayConnector._tablePayHostPort = Convert.ToInt32(tablePayPortNumberString);

                            _tablePayListener.InitializeTcpListener(IPAddress.Any, Convert.ToInt32(tablePayRegisterPortNumberString));
                        }
                    }

                    // The processor port: the service's card requests reach ProcessMessage through this handler.
                    MsgSvr svr = new MsgSvr { PortToListen = localPort };
                    svr.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                    // Exit code 0 and the cleanup below run only after this call returns.
                    svr.Listen4Request(false);
                }
                else {
                    // Reached with fewer than two fields. The logged message is the SSL flag,
                    // still at its default, and the process exits -1.
                    PayLLogger.WriteLog(PayLLogger.LogType.LOG_DEBUG, String.Format("Terminal Connections using SSL => {0}", _useSSLForTerminals.ToString()));
                    Environment.ExitCode = -1;
                    return;
                }

                Environment.ExitCode = 0;
                // An empty token disposes and clears every tracked RequestProcessing on the way
                // out.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex) {
                PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, ex);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Forwards to ProcessMessage with an empty client token. The resulting entry matches no
        /// disconnect, so it leaves the list only through the empty-token cleanup or a "-1" token.
        /// </summary>
        static String _tablePayListener_OnProcessNativeTransaction(String data)
        {
            return ProcessMessage(data, String.Empty);
        }
        
        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            // Only the ProcessMessage case sets e.ResponseValue; errors and unrecognized event
            // types are only logged.
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.ProcessMessage:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.OnError:
                    PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, e.MsgValue); //To App Logger
                    break;
                case MsgDataEvent.MsgType.ClientDisconnected:
                    RemoveClientToken(e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.RuntimeConfigurationUpdate:
                    ProcessConfigurationUpdate(e.MsgValue);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue); //To debug
                    break;
            }
        }

        /// <summary>
        /// An empty TokenID disposes every tracked processor and clears the list. Otherwise only
        /// processors with a matching token are disposed and removed; other clients' stay tracked.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            // If any Dispose throws, the empty catch ends the loop early and Clear
                            // is skipped, leaving every entry in the list.
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                            }

                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else {
                        try
                        {
                            // Walks backwards so RemoveAt does not shift an unvisited entry into
                            // the current index. Every entry sharing the token is removed, not
                            // just the first.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex) { PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, ex.Message); }
        }

        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks for <simple name>.dll two folder levels above the executable's folder. For an
            // executable in base/app/bin, the candidate is base/<name>.dll. Version and culture
            // from args.Name are dropped, so whatever build sits there is loaded.
            string DependedAssemblyPath1 = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            // Falls back to one level higher still, the parent of that same base folder.
            if (!System.IO.File.Exists(DependedAssemblyPath1))
                DependedAssemblyPath1 = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            // Returning null leaves the load failure to the runtime.
            if (!System.IO.File.Exists(DependedAssemblyPath1))
                return null;
            else
                return Assembly.LoadFrom(DependedAssemblyPath1); 
        }

        internal static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB oReqParam = new ProcessorRequestParamCrDB();
            oReqParam.DeSerializeXMLRequest(MsgReq);

            RequestProcessing rp = null;

            string strXMLOut = string.Empty;

            try
            {
                if (rp == null)
                {
                    // Each call creates a new RequestProcessing and adds it to the shared list
                    // before processing. The entry therefore stays tracked even if processing
                    // throws.
                    rp = new RequestProcessing();
                    rp.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(rp);
                }

                // The log setting parsed at startup is pushed onto the instance before each
                // request.
                rp.m_intLogProc = intLogProc;
                strXMLOut = rp.ProcessMessage(MsgReq);

                // When processing leaves TokenID at "-1", the instance is disposed and untracked
                // immediately instead of waiting for a disconnect.
                if (rp.TokenID == "-1")
                {
                    rp.Dispose();
                    m_oClientTokensInstance.Remove(rp);
                }
            }
            catch (Exception ex) {
                // The exception is logged and the caller receives an empty response string. The
                // instance added above stays in the list.
                PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, ex);
                return ""; }
            finally {
                rp = null;
            }

            return strXMLOut;
        }

        private static void ProcessConfigurationUpdate(string configurationXml)
        {
            try
            {
                // Each flag changes only when the update carries that setting, so a partial update
                // leaves the others unchanged. Any exception is logged and not rethrown.
                ProcessorRuntimeConfigurationUpdate configuration =
                    new ProcessorRuntimeConfigurationUpdate(configurationXml);

                // The UseOfflineMode value is stored into _isOnline inverted.
                if (configuration.HasUseOfflineUpdate)
                    _isOnline = !configuration.UseOfflineMode;

                // _manualTransaction and _manualTransactionForRegisister are updated
                // independently, so one can change without the other.
                if (configuration.HasUseManualCardEntryModeUpdate)
                    _manualTransaction = configuration.UseManualCardEntryMode;

                if (configuration.HasManualEntryModeForRegisterIdUpdate)
                    _manualTransactionForRegisister = configuration.ManualCardEntryModeForRegisterId;
            }
            catch (Exception ex) { PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, ex); }
        }

        static void GlobalUnhandledExceptionHandler(object sender, UnhandledExceptionEventArgs args)
        {
            // Only logs the full exception text; the runtime still terminates the process after an
            // unhandled exception.
            Exception ex = (Exception)args.ExceptionObject;
            PayLLogger.WriteLog(PayLLogger.LogType.LOG_CRITICAL, "Fatal Exception: " + ex.ToString());
        }
    }
}
