/*
 * Runs a console host that listens on a local port and answers each client request with the string
 * built by a RequestProcessing instance. Main reads one pipe-delimited argument for the port, the
 * TMS host and port, a log level and two boolean flags, then wires the listener's event to
 * cMsgListener_MessageProcessor. Each request creates a processor that is given these settings and
 * stored in a shared list under its client token. Entries leave the list on a CLOSE event, when
 * the token reads "-1" after processing, or all at once after Listen4Request returns.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace TD_Noire
{
    internal class Program
    {
		//Variable declarations
        internal static int intLogProc = 0;
        /// <summary>
        /// Shared by ProcessMessage, which adds entries, and RemoveClientToken, which disposes and
        /// removes them; entries are untyped, so every read casts to RequestProcessing.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        internal static bool _UseSuppliedTrans = false;
        /// <summary>
        /// Starts true, but Main sets it false when no disablereceiptprinting= field is supplied,
        /// so the effective default is false.
        /// </summary>
        internal static bool _DisableReceiptPrinting = true;
        private static string TMSHostIP = "";
        private static int TMSHostPort = 0;

        /// <summary>
        /// Registers the fallback assembly lookup as soon as Program is initialized, so later
        /// failed loads of dependent assemblies reach ResolveAssemblyPath.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        /// <summary>
        /// Looks for "&lt;simple name&gt;.dll" two folders above the executable's folder, then
        /// three; for an exe in C:\a\b\c\bin it tries C:\a\b\X.dll then C:\a\X.dll. Returning null
        /// lets the normal load failure proceed.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string path = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(path))
            {
                path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }
            if (File.Exists(path)) return Assembly.LoadFrom(path);
            return null;
        }

		//Main function
        private static void Main(string[] args)
        {
            try
            {
                // The whole configuration must arrive as a single argument; any other count ends
                // the process with exit code -1.
                if (args.Length != 1)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    System.Environment.ExitCode = -1;
                    return;
                }

                // Fields are positional, e.g. "9000|host|8000": [0] local port, [1] TMS host, [2]
                // TMS port, [9] log level; the two flags are found by prefix anywhere.
                string[] argPORT = args[0].Split('|');

                int LocalPORT;
                if (argPORT.Length >= 2)
                {
                    if (!int.TryParse(argPORT[0], out LocalPORT))
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid local port value");
                        System.Environment.ExitCode = -1;
                        return;
                    }

                    if (argPORT.Length >= 10)
                    {
                        // Read only when at least ten fields exist; a non-numeric value leaves
                        // intLogProc at 0 because TryParse writes 0 on failure.
                        int.TryParse(argPORT[9], out intLogProc);
                    }

                    TMSHostIP = argPORT[1];
                    int.TryParse(argPORT[2], out TMSHostPort);
                }
                else
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    System.Environment.ExitCode = -1;
                    return;
                }

                // Returns the text after the first '='; for "UseSuppliedTransNo=true" that is
                // "true", and a null or blank field yields an empty string.
                Func<string, string> func = delegate(string param) {
                    return !string.IsNullOrWhiteSpace(param) && param.Contains('=') ? param.Substring(param.IndexOf('=') + 1) : string.Empty;
                };
                // The prefix test is case-insensitive through ToLower and the first matching field
                // wins; text bool.TryParse cannot read sets the flag false.
                string value = func(argPORT.FirstOrDefault(x => x.ToLower().StartsWith("usesuppliedtransno=")));
                if (!string.IsNullOrWhiteSpace(value))
                {
                    bool.TryParse(value, out _UseSuppliedTrans);
                }
                string str = func(argPORT.FirstOrDefault(x => x.ToLower().StartsWith("disablereceiptprinting=")));
                if (!string.IsNullOrWhiteSpace(str))
                {
                    bool.TryParse(str, out _DisableReceiptPrinting);
                }
                else
                {
                    _DisableReceiptPrinting = false;
                }

                // The handler is attached before Listen4Request so requests raised during
                // listening are processed.
                ZenbeVia.MsgSvr cMsgListener = new ZenbeVia.MsgSvr();
                cMsgListener.PortToListen = LocalPORT;
                cMsgListener.MessageProcessor += new EventHandler<ZenbeVia.MsgDataEvent>(cMsgListener_MessageProcessor);
                cMsgListener.Listen4Request(false);
                System.Environment.ExitCode = 0;
                // An empty token makes RemoveClientToken dispose every remaining processor.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex);
                System.Environment.ExitCode = -1;
            }
        }

		//Handle message received event
        static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case ZenbeVia.MsgDataEvent.MsgType.MSGREQ: // Process Request
                    {
                        // The reply travels back through the event's ResponseValue; an empty
                        // string means processing threw.
                        e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                        break;
                    }
                case ZenbeVia.MsgDataEvent.MsgType.ERRORMSG:
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, e.MsgValue);
                        break;
                    }
                case ZenbeVia.MsgDataEvent.MsgType.CLOSE: // Close
                    {
                        RemoveClientToken(e.ClientToken);
                        break;
                    }
                default:
                    PayLTool.PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

		//Dispose the request processors of a client token (all when no token is given)
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                // Without a token the entire list is disposed and cleared; with one only that
                // token's entries are disposed and removed. A failing Dispose skips the remaining
                // entries (and, without a token, the Clear).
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
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // Walks backwards so RemoveAt only shifts entries already visited; a
                            // forward loop would skip the entry after each removal.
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
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex.Message);
            }
        }

		//Process message received from a client
        private static string ProcessMessage(String MsgReq, String ClientTokenID)
        {
            ZenbeVia.ProcessorRequestParamCrDB params1 = new ZenbeVia.ProcessorRequestParamCrDB();
            params1.DeSerializeXMLRequest(MsgReq);

            RequestProcessing ProcessReq = null;
            String respMsg = string.Empty;
            try
            {
                if (ProcessReq == null)
                {
                    // A fresh processor per message, so a client that sends several messages holds
                    // several entries until its CLOSE arrives.
                    ProcessReq = new RequestProcessing();
                    ProcessReq.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(ProcessReq);
                }
                // The settings are copied onto the processor before every call.
                ProcessReq.m_intLogProc = intLogProc;
                ProcessReq.m_TMSHortIP = TMSHostIP;
                ProcessReq.m_TMSHortPort = TMSHostPort;
                respMsg = ProcessReq.ProcessMessage(MsgReq);
                // Whether the token was passed in as "-1" or changed during processing, the
                // processor is disposed and dropped at once instead of waiting for CLOSE.
                if (ProcessReq.TokenID == "-1")
                {
                    ProcessReq.Dispose();
                    m_oClientTokensInstance.Remove(ProcessReq);
                }
            }
            catch (Exception ex)
            {
                // Logs the exception and replies with an empty string; the processor added above
                // stays in the list until its token is removed.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.FILE, ex);
                return "";
            }
            finally
            {
                ProcessReq = null;
            }
            return respMsg;
        }
    }
}
