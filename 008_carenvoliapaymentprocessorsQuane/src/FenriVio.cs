/*
 * Runs a payment processor helper process. Main reads a pipe-separated launch argument, may start
 * a TablePay TCP listener, and then hands control to a MsgSvr listening on a local port. Requests
 * from the message server, and from the TablePay side through
 * _tablePayListener_OnProcessNativeTransaction, all go through ProcessMessage. ProcessMessage
 * checks the XML request, creates a RequestProcessing for it and keeps that object in a shared
 * list tagged with the client token. Token-destroy events and shutdown dispose those objects, and
 * configuration-update events rewrite the shared static mode flags. A static constructor hooks
 * assembly resolution so dependencies can load from parent folders.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using System.Reflection;
using PayLTool;
using ZenbeVia;
using System.Xml.XPath;
using System.Collections;
using System.Linq;
using ca.renvolia.TablePay;
using System.Text.RegularExpressions;

namespace ca.renvolia.paymentprocessors.Quanedor
{
    //added to solve the dll resolving issue with IL code
    static class FenriVio
    {

        /// <summary>
        /// Runs once, before any member of the class is used, so every later failed assembly load
        /// in the domain falls back to ResolveAssemblyPath.
        /// </summary>
        static FenriVio()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        internal static bool TERMINALOPTION_PRINTATTERMINAL = true;
        internal static int intLogProc = 0;
        internal static bool m_PrintBatchClose = false;
        internal static int m_intServiceRequestNumber;  //used to identify request for the host sequentially

        /// <summary>
        /// Every element is a RequestProcessing, and the loops below cast each one back; entries
        /// stay here until their token is removed, they finish with token "-1", or the process
        /// shuts down.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

        internal static string __IP_ADDRESS = string.Empty;
        internal static int __IP_PORT = 0;

        /// <summary>
        /// Rewritten at runtime by ProcessConfigurationUpdate; it is the inverse of the
        /// offline-mode setting.
        /// </summary>
        internal static bool _isOnline = true;
        internal static bool _manualTransaction = false;
        internal static string _manualTransactionForRegisister = string.Empty;

        internal static bool _promptForTip = false;
        internal static bool _telephoneMailOrder = false;

        internal static FenriVioListener _tablePayListener;
        

        static void Main(string[] args)
        {
            try
            {
                // The whole configuration arrives as one argument whose fields are split on '|'.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.Both, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }
                string[] s = args[0].Split(new char[] { '|' });

                int localPort;
                // With fewer than two fields, the else branch logs and exits with -1, so localPort
                // is always assigned when the server is built.
                if (s.Length >= 2)
                {
                    if (!int.TryParse(s[0], out localPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.Both, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (s.Length >= 10)
                    {
                        // Field index 9 sets the log level only when at least ten fields exist; a
                        // failed parse leaves it at 0.
                        int.TryParse(s[9], out intLogProc);
                    }

                    if (s.Length >= 13)
                    {
                        // Indexes 11 and 12 are read only when at least thirteen fields exist; a
                        // value that is not "true" or "false" parses to false.
                        bool.TryParse(s[11], out _promptForTip);
                        bool.TryParse(s[12], out _telephoneMailOrder);
                    }

                    // Keeps the text after the last '=', so "tablepayport=5000" gives "5000" and
                    // "a=b=c" gives "c"; null, blank or '='-less input gives an empty string.
                    Func<string, string> parseKeySecondPart = new Func<string, string>((param) =>
                        {
                            return !string.IsNullOrWhiteSpace(param) && param.Contains('=')
                                        ? param.Substring(param.LastIndexOf('=') + 1) : string.Empty;
                        });

                    // check to see if TablePay is enabled
                    string tablePayEnabled = s.FirstOrDefault<string>(x => x.ToLower().StartsWith("enabletablepay="));
                    // Keys are found by a case-insensitive prefix at any position, and the first
                    // match wins. A value other than true or false makes Convert.ToBoolean throw,
                    // which ends in the outer catch with exit code -1.
                    if (!string.IsNullOrWhiteSpace(tablePayEnabled)
                        && Convert.ToBoolean(tablePayEnabled.Substring(tablePayEnabled.LastIndexOf('=') + 1)))
                    {
                        // The host IP and port are not among the checked values below; if either
                        // is absent or malformed, IPAddress.Parse or Convert.ToInt32 throws into
                        // the outer catch.
                        string tablePayHostIp = parseKeySecondPart(s.FirstOrDefault<string>(x => x.ToLower().StartsWith("tablepayhostip=")));
                        string tablePayHostPort = parseKeySecondPart(s.FirstOrDefault<string>(x => x.ToLower().StartsWith("tablepayhostport=")));

                        string tablePayAddress = parseKeySecondPart(s.FirstOrDefault<string>(x => x.ToLower().StartsWith("tablepayip=")));
                        string tablePayPort = parseKeySecondPart(s.FirstOrDefault<string>(x => x.ToLower().StartsWith("tablepayport=")));
                        string tablePayCommType = parseKeySecondPart(s.FirstOrDefault<string>(x => x.ToLower().StartsWith("tablepaycomtype=")));

                        // check to make sure all required info was supplied and initialize listener
                        if (string.IsNullOrWhiteSpace(tablePayAddress) || string.IsNullOrWhiteSpace(tablePayPort)
                            || !Regex.IsMatch(tablePayPort, "^[0-9]+$") || string.IsNullOrWhiteSpace(tablePayCommType))
                        {
                            // Only logs: startup goes on to the message server without a TablePay
                            // listener.
                            PayLLogger.WriteLog(PayLLogger.LogType.Both, "Table Pay enabled, but one or more required values not provided");
                        }
                        else
                        {
                            _tablePayListener = new FenriVioListener();

                            // The connector's host address and port are set before the listener
                            // starts.
                            TablePayConnector._tablePayHostIpAddress = IPAddress.Parse(tablePayHostIp);
                            TablePayConnector._tablePayHostPort = Convert.ToInt32(tablePayHostPort);

                            _tablePayListener.InitializeTcpListener(tablePayAddress, Convert.ToInt32(tablePayPort));
                        }
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.Both, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                ZenbeVia.MsgSvr svr = new MsgSvr
                {
                    PortToListen = localPort
                };
                svr.MessageProcessor += new EventHandler<ZenbeVia.MsgDataEvent>(cMsgListener_MessageProcessor);
                // Cleanup below runs only after this call returns.
                svr.Listen4Request(false);

                Environment.ExitCode = 0;

                // An empty token disposes every processor still tracked.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.Both, ex);
                Environment.ExitCode = -1;
            }
        }

        internal static string _tablePayListener_OnProcessNativeTransaction(string data)
        {
            // Passes an empty token, so processors made for TablePay requests match no specific
            // token destroy and are freed only by the all-tokens cleanup.
            return ProcessMessage(data, string.Empty);
        }

        private static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            switch (e.EventType) //can listen sevaral kinds of events
            {
                case MsgDataEvent.MsgType.Request: //server client request event: start processing
                    // The returned string becomes the server's reply; it is empty if the request
                    // failed.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.Communication: //some error came out
                    PayLLogger.WriteLog(PayLLogger.LogType.Both, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.TokenDestroy:
                    RemoveClientToken(e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.ConfigurationUpdate:
                    //Handle configuration udpate event.
                    //e.m_MsgValue will contain a xml message that defines the configuration that was updated 
                    ProcessConfigurationUpdate(e.MsgValue);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue); //some other events
                    break;
            }
        }

        /// <summary>
        /// A null or empty token disposes and clears all entries; otherwise only entries whose
        /// TokenID equals the token are disposed. Exceptions from Dispose are swallowed, and in the
        /// all-entries case such an exception stops the loop before Clear runs.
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
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        { }
                    }
                    else
                    {
                        try
                        {
                            // Walking backwards lets RemoveAt shift only entries that have already
                            // been visited.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                // Processors whose token matches are disposed and no longer
                                // tracked; those of other clients are kept.
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }
                        }
                        catch
                        { }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.Both, ex.Message);
            }
        }

        /// <summary>
        /// Looks for "&lt;name&gt;.dll" two, then three, directory levels above the executable's
        /// folder. For an executable in C:\a\b\c, it tries C:\a\Foo.dll and then C:\Foo.dll;
        /// returning null lets the runtime report the load failure.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string FolderPath;

            FolderPath = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName;
            string AssemblyPath = System.IO.Path.Combine(FolderPath, new AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(AssemblyPath))
            {
                FolderPath = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName;
                AssemblyPath = System.IO.Path.Combine(FolderPath, new AssemblyName(args.Name).Name + ".dll");
            }

            if (!File.Exists(AssemblyPath)) return null;
            return Assembly.LoadFrom(AssemblyPath);
        }

        internal static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            string strRespMsg = string.Empty;
            RequestProcessing oControl = null;

            try
            {
                ProcessorRequestParamCrDB param = new ProcessorRequestParamCrDB();
                // The parsed object is not used further; it only rejects a malformed request,
                // which returns an empty string before any processor is tracked.
                param.DeSerializeXMLRequest(MsgReq);

                // oControl is always null here, so every call creates and registers a new
                // processor.
                if (oControl == null)
                {
                    oControl = new RequestProcessing();
                    oControl.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(oControl);
                }
            }
            catch (Exception exc)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.Both, exc);
                return string.Empty;
            }

            try
            {
                oControl.m_intLogProc = intLogProc;
                strRespMsg = oControl.ProcessMessage(MsgReq);
                // A token of "-1" after processing means the processor is disposed and untracked
                // at once; any other token keeps it in the list.
                if (oControl.TokenID == "-1") //release the control
                {
                    oControl.Dispose();
                    m_oClientTokensInstance.Remove(oControl);
                }
            }
            catch (Exception ex)
            {
                // On failure the processor stays in the list until its token is removed or
                // shutdown runs.
                PayLLogger.WriteLog(PayLLogger.LogType.Both, ex);
                return string.Empty;
            }
            finally
            {
                oControl = null;
            }
            return strRespMsg;
        }

        /// <summary>
        /// Changes only the settings the update marks as present, and leaves the others as they
        /// were. For example, an update with UseOfflineMode true sets _isOnline to false. If a
        /// later step throws, changes already applied stay in place.
        /// </summary>
        private static void ProcessConfigurationUpdate(string configurationXml)
        {
            try
            {
                ProcessorRuntimeConfigurationUpdate runtimeConfigurationUpdate =
                    new ProcessorRuntimeConfigurationUpdate(configurationXml);

                if (runtimeConfigurationUpdate.HasUseOfflineUpdate)
                {
                    _isOnline = !runtimeConfigurationUpdate.UseOfflineMode;
                }

                if (runtimeConfigurationUpdate.HasUseManualCardEntryModeUpdate)
                {
                    _manualTransaction = runtimeConfigurationUpdate.UseManualCardEntryMode;
                }

                if (runtimeConfigurationUpdate.HasManualEntryModeForRegisterIdUpdate)
                {
                    _manualTransactionForRegisister = runtimeConfigurationUpdate.ManualCardEntryModeForRegisterId;
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.Both, ex);
            }
        }

    }//end of class
      
}
