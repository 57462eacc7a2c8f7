/*
 * Runs a message-listening process for the IngenicoTETRA platform. The static constructor hooks
 * assembly resolution so dependent DLLs are found in parent folders. Main then parses one
 * pipe-delimited launch argument into a port and optional settings and hands control to a MsgSvr
 * listener. Each REQUEST event creates a RequestProcessing object tagged with the client token,
 * keeps it in a shared list and returns its XML response, and a CLOSECONNECTION event disposes the
 * objects for that token. Once Listen4Request returns, every remaining object is disposed.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using ZenbeVia;
using PayLTool;

namespace IngenicoTETRA
{
    internal static class Program
    {
        /// <summary>
        /// Log level copied into each RequestProcessing before it handles a request; it comes from
        /// the tenth launch field when present and stays 0 otherwise.
        /// </summary>
        internal static int intLogProc = 0;

        /// <summary>
        /// Holds RequestProcessing objects, one added per request. Entries leave when their token
        /// is closed, when the processor sets its token to "-1", or all at once at shutdown.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        internal static bool UseInvoiceNumberForTransactions = false;

        /// <summary>
        /// Default of 200, kept when the delayinterval= field is absent and restored when its value
        /// does not parse.
        /// </summary>
        internal static int DelayInterval = 200;

        /// <summary>
        /// The static constructor runs before Main, so the resolver is registered before Main
        /// touches any types from ZenbeVia or PayLTool.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// Delegate for loading assembly from specified path
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks two folders above the executing assembly's folder for "<simple name>.dll". For
            // example, "ZenbeVia, Version=..." run from root\a\b gives root\ZenbeVia.dll.
            string assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            // Falls back to three folders up, which is root\ZenbeVia.dll for an assembly in
            // root\a\b\c.
            if (!File.Exists(assemblyPath))
                assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            // Returning null lets the runtime report its usual load failure.
            if (!File.Exists(assemblyPath))
                return null;

            return Assembly.LoadFrom(assemblyPath);
        }

        static void Main(string[] args)
        {
            int port;

            try
            {
                // Exactly one argument is required; none or several exit with code -1.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                PayLLogger.WriteCommMsg("STARTING PLATFORM IngenicoTETRA");
                // Fields are positional at the front and key=value further on, e.g.
                // "9000|...|2|delayinterval=500".
                string[] strPararmeters = args[0].Split('|');

                if (strPararmeters.Length >= 2)
                {
                    // Returns the text after the first '=', so "delayinterval=500" gives "500". A
                    // null, blank or '='-free field gives an empty string, which covers
                    // FirstOrDefault finding no match.
                    Func<string, string> ReadValue = (param) => !string.IsNullOrWhiteSpace(param) && param.Contains('=') ? param.Substring(param.IndexOf('=') + 1) : string.Empty;

                    if (!int.TryParse(strPararmeters[0], out port))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    // A non-numeric tenth field leaves intLogProc at 0, because TryParse writes 0
                    // on failure.
                    if (strPararmeters.Length >= 10)
                        int.TryParse(strPararmeters[9], out intLogProc);

                    // The key is matched by a case-insensitive prefix anywhere among the fields,
                    // and the first match wins. Any value other than true or false parses to
                    // false.
                    string UseInvoiceNumberForTransactionsFromConfig = ReadValue(strPararmeters.FirstOrDefault(x => x.ToLower().StartsWith("useinvoicenumberfortransactions=")));
                    if (!string.IsNullOrWhiteSpace(UseInvoiceNumberForTransactionsFromConfig))
                        bool.TryParse(UseInvoiceNumberForTransactionsFromConfig, out UseInvoiceNumberForTransactions);

                    string DelayIntervalFromConfig = ReadValue(strPararmeters.FirstOrDefault(x => x.ToLower().StartsWith("delayinterval=")));
                    // TryParse writes 0 when it fails, so the default of 200 has to be restored
                    // explicitly.
                    if (!string.IsNullOrWhiteSpace(DelayIntervalFromConfig) && !int.TryParse(DelayIntervalFromConfig, out DelayInterval))
                        DelayInterval = 200;
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                PayLLogger.WriteCommMsg("PLATFORM IngenicoTETRA startup complete");

                MsgSvr cMsgListener = new MsgSvr { PortToListen = port };
                cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                cMsgListener.Listen4Request(false);

                Environment.ExitCode = 0;
                // An empty token makes RemoveClientToken dispose and clear every entry left after
                // listening ends.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Only REQUEST events set ResponseValue. Other event types are logged, or they release
        /// that client's processors.
        /// </summary>
        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.REQUEST:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;

                case MsgDataEvent.MsgType.EXCEPTIONG:
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, e.MsgValue);
                    break;

                case MsgDataEvent.MsgType.CLOSECONNECTION:
                    RemoveClientToken(e.ClientToken);
                    break;

                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// A null or empty token disposes every entry and then clears the list. Any other token
        /// disposes and removes each entry with that token, including duplicates. An exception from
        /// Dispose ends its loop silently, and the list is left as it stands.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (String.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();

                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Walking backwards keeps the indexes still to be visited valid after
                            // RemoveAt shifts later entries down.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }
                        }
                        catch (Exception) { }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB objProcessorRequestParameters = new ProcessorRequestParamCrDB();
            objProcessorRequestParameters.DeSerializeXMLRequest(MsgReq);
            RequestProcessing oPerformTransaction = null;
            string strProcessorResponseParameterInXML = string.Empty;
            try
            {
                if (oPerformTransaction == null)
                {
                    // Each request gets a fresh processor that is registered under the caller's
                    // token, so a later close event can dispose it.
                    oPerformTransaction = new RequestProcessing { TokenID = ClientTokenID };
                    m_oClientTokensInstance.Add(oPerformTransaction);
                }

                oPerformTransaction.m_intLogProc = intLogProc;

                strProcessorResponseParameterInXML = oPerformTransaction.ProcessMessage(MsgReq);

                // A token of "-1" after processing releases the processor at once, without waiting
                // for the connection to close.
                if (oPerformTransaction.TokenID == "-1")
                {
                    oPerformTransaction.Dispose();
                    m_oClientTokensInstance.Remove(oPerformTransaction);
                }

                return strProcessorResponseParameterInXML;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                // On failure the caller gets an empty response. Any processor already added stays
                // in the list until its token closes or shutdown.
                return "";
            }
            finally
            {
                oPerformTransaction = null;
            }
        }
    }
}
