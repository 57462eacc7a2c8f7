/*
 * Runs a local message listener on a port taken from a pipe-separated launch argument and answers
 * each request with a per-request RequestProcessing instance. The static constructor hooks
 * assembly resolution first, so PayLTool and ZenbeVia load from parent folders of the executable.
 * Main parses the port, manual-entry value and log setting, then hands incoming events to
 * cMsgListener_MessageProcessor. That handler routes requests to ProcessMessage, which adds each
 * processor to a shared list. Disconnects, and the end of listening, dispose those processors
 * through RemoveClientToken.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Resources;
using System.IO;

using PayLTool;
using ZenbeVia;

namespace PntMX915
{
    static class Program
    {
        /// <summary>
        /// Log setting from the tenth launch field. It stays 0 when that field is absent or not an
        /// integer, and is copied into every processor before it runs.
        /// </summary>
        internal static int intLogProc = 0;
        /// <summary>
        /// Live processors, one added per received request. Entries leave through
        /// RemoveClientToken, or at once when a processor finishes with TokenID "-1".
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        /// <summary>
        /// Sixth launch field, given to each new processor as ManualEntry.
        /// </summary>
        private static string m_strManualEntry;

        static Program()
        {
            // Registered in the static constructor so the resolver is in place before Main first
            // touches a type from PayLTool or ZenbeVia.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// Looks for "&lt;simple name&gt;.dll" two levels above the folder holding this assembly,
        /// then three levels above. For example, with the assembly in X\Y\Z\bin and a request for
        /// "PayLTool, Version=...", it tries X\Y\PayLTool.dll and then X\PayLTool.dll.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {

            string strPayQwikAssemPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(strPayQwikAssemPath))
                strPayQwikAssemPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            // Returning null lets the runtime fail the load as it would with no handler.
            if (!File.Exists(strPayQwikAssemPath))
                return null;

            return Assembly.LoadFrom(strPayQwikAssemPath);
        }

        /// <summary>
        /// Every rejected launch or caught exception logs an error and sets ExitCode to -1.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(1).");
                    System.Environment.ExitCode = -1;
                    return;
                }

                // For example, "5000|a|b|c|d|Y" gives port 5000 and manual entry "Y". With fewer
                // than ten fields, intLogProc keeps its value.
                string[] arrLaunchParameters = args[0].Split(new Char[] { '|' });
                int intLocalPort;
                if (arrLaunchParameters.Length >= 2)
                {
                    if (!int.TryParse(arrLaunchParameters[0], out intLocalPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid local port value");
                        System.Environment.ExitCode = -1;
                        return;
                    }

                    if (arrLaunchParameters.Length >= 10)
                    {
                        // A field that is not an integer is ignored, and TryParse leaves
                        // intLogProc at 0.
                        int.TryParse(arrLaunchParameters[9], out intLogProc);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Invalid launch parameter(2)");
                    System.Environment.ExitCode = -1;
                    return;
                }

                m_strManualEntry = arrLaunchParameters[5];
                MsgSvr objLocalMsgListener = new MsgSvr { PortToListen = intLocalPort };
                objLocalMsgListener.MessageProcessor += new System.EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                objLocalMsgListener.Listen4Request(false);

                // Runs once Listen4Request returns. The empty token disposes every processor still
                // held.
                System.Environment.ExitCode = 0;
                RemoveClientToken(string.Empty);
            }
            catch (Exception objErr)
            {               
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, objErr);
                System.Environment.ExitCode = -1;
                return;
            }
        }

        /// <summary>
        /// Called by the listener for each event. Only request events produce a response, written
        /// back into e.ResponseValue.
        /// </summary>
        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.MSGRequestReceived:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.EventLogger:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.SessionDisconnected:
                    // The disconnecting client's processors are disposed and dropped from the
                    // shared list.
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// A null or empty token disposes all handlers and clears the list; any other token disposes
        /// and removes only the handlers with that TokenID.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {            
            try
            {
                if (m_oClientTokensInstance.Count == 0)
                    return;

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
                    return;
                }

                try
                {
                    // Walks backwards so that RemoveAt does not shift entries still waiting to be
                    // checked.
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
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
            }
        }

        /// <summary>
        /// Returns the processor's reply text, or an empty string when processing throws.
        /// </summary>
        static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB payQwikRequest = new ProcessorRequestParamCrDB();
            payQwikRequest.DeSerializeXMLRequest(MsgReq);

            RequestProcessing reqProcessor = null;            
            string strResult = string.Empty;

            try
            {
                if (reqProcessor == null)
                {
                    // reqProcessor starts null, so each message gets a new processor carrying the
                    // client token and manual entry. It is registered so that a later disconnect
                    // can dispose it.
                    reqProcessor = new RequestProcessing { TokenID = ClientTokenID };
                    reqProcessor.ManualEntry = m_strManualEntry;
                    m_oClientTokensInstance.Add(reqProcessor);
                }

                reqProcessor.m_intLogProc = intLogProc;
                strResult = reqProcessor.ProcessMessage(MsgReq);

                // A processor whose token became "-1" during processing is disposed and
                // unregistered straight away.
                if (reqProcessor.TokenID == "-1")
                {
                    reqProcessor.Dispose();
                    m_oClientTokensInstance.Remove(reqProcessor);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);
                // The caller sends an empty response, and the processor stays listed until its
                // token is removed.
                return (string.Empty);
            }
            finally
            {                
                reqProcessor = null;
            }
            return strResult;
        }
    }
}
