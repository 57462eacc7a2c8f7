/*
 * Runs a console host that listens on a local port for messages and keeps one RequestProcessing
 * object per client token, so each client's terminal link lives across messages. The static
 * constructor hooks assembly resolution before Main runs. Main reads the port from the single
 * launch argument, attaches cMsgListener_MessageProcessor to a MsgSvr and calls Listen4Request.
 * Received messages go through ProcessMessage, which finds or creates the client's processor and
 * returns its serialized reply. Socket-close events dispose that client's processor, and once
 * listening returns, all remaining processors are disposed.
 */
using System;
using System.IO;
using System.Reflection;
using System.Collections;
using PayLTool;
using ZenbeVia;

namespace GLBTABV1
{

   /// <summary>
   /// This module will handle all Global Credit/Debit transactions and return
   /// an equivalent response.
   /// </summary>
    static class Program
    {
        /// <summary>
        /// Holds RequestProcessing instances, at most one per TokenID as kept by ProcessMessage.
        /// Entries are added there and disposed and removed by RemoveClientToken, or right after a
        /// message when a processor's TokenID reads "-1".
        /// </summary>
        static ArrayList m_oClientTokensInstance;
        /// <summary>
        /// Initialize Object
        /// </summary>
        static Program()
        {
            m_oClientTokensInstance = new ArrayList();
            // Registered in the static constructor so the handler is in place before Main runs.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }
        //Look for Assembly path on launch
        static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            AssemblyName sAsmName = null;
            string sAsmLocation = string.Empty;
            string strAppLocation = string.Empty;

            strAppLocation = Assembly.GetExecutingAssembly().Location;
            sAsmName = new AssemblyName(args.Name);
            // Probes two directory levels above the executable's folder. For an executable in
            // C:\a\b\c, GetDirectoryName gives C:\a\b\c, the two GetParent calls give C:\a, and a
            // request for assembly Foo resolves to C:\a\Foo.dll. Only the simple name is used, so
            // version and culture in args.Name play no part.
            sAsmLocation = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(strAppLocation)).FullName).FullName, (sAsmName.Name + ".dll"));

            if (File.Exists(sAsmLocation))
            {
                return Assembly.LoadFrom(sAsmLocation);
            }
            // Returning null lets the runtime report the load failure as usual.
            return null;
        }

        static void Main(string[] args)
        {
            MsgSvr oMsgSvr;
            int intListenerPort = 0;
            string[] strParams;

            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                strParams = args[0].Split('|');

                // At least two pipe-separated fields are required, but only the first, the
                // listener port, is read here; for "5000|x" the port is 5000. A non-numeric first
                // field exits with -1.
                if (strParams.Length >= 2)
                {
                    if(!int.TryParse(strParams[0], out intListenerPort))
                    { 
                        PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                oMsgSvr = new MsgSvr();
                oMsgSvr.PortToListen = intListenerPort; 
                oMsgSvr.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                // The handler is attached before listening starts and detached once Listen4Request
                // returns.
                oMsgSvr.Listen4Request(false);
                oMsgSvr.MessageProcessor -= new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                Environment.ExitCode = 0;
                // An empty token makes RemoveClientToken dispose every processor still held,
                // closing their terminal links before exit.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, ex);
                Environment.ExitCode = -1;
            }           
        }

        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            // Only MSG_RECIEVED sets ResponseValue; the other event types log or drop a client's
            // processor.
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.MSG_RECIEVED:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.LOG_TXT:
                    PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.CLOSE_SOCKET:
                    // A closed client socket disposes that client's processor, so a reconnect with
                    // the same token gets a fresh one.
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }

        }

        private static void RemoveClientToken(string TokenID)
        {
            int i;

            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    // Null or empty means all: every entry is disposed and the list cleared.
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            for (i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        {
                            //do nothing
                        }
                    }
                    else
                    {
                        try
                        {
                            for (i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                // Only matching entries are disposed and removed; other clients
                                // keep their processor.
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                    // RemoveAt shifts later entries down one place, so the index
                                    // steps back to test the entry that moved into slot i.
                                    i--;
                                }
                            }
                        }
                        catch
                        {
                            //do nothing
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, ex.Message);
            }
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            int i;
            ProcessorRequestParamCrDB oProcessorReqParam;
            RequestProcessing oRequestProcessing = null;
            string strRespMsg = string.Empty;
            
            oProcessorReqParam = new ProcessorRequestParamCrDB();
            oProcessorReqParam.DeSerializeXMLRequest(MsgReq);

            try
            {
                // Linear search by token; the first match is reused, keeping its connection object
                // and request and response fields across messages.
                for (i = 0; i < m_oClientTokensInstance.Count; i++)
                {
                    if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == ClientTokenID)
                    {
                        oRequestProcessing = (RequestProcessing)m_oClientTokensInstance[i];
                        break;
                    }
                }

                // First message from a token: a new processor is created and kept in the list.
                if (oRequestProcessing == null)
                {
                    oRequestProcessing = new RequestProcessing();
                    oRequestProcessing.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(oRequestProcessing);
                }

                strRespMsg = oRequestProcessing.ProcessMessage(MsgReq);

                // A processor whose TokenID is "-1" is disposed and dropped after one message, so
                // it is never reused.
                if (oRequestProcessing.TokenID == "-1")
                {
                    oRequestProcessing.Dispose();
                    m_oClientTokensInstance.Remove(oRequestProcessing);
                }
                return strRespMsg;

            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, ex);
                // Any failure here yields an empty reply string rather than a serialized response.
                return "";
            }
            finally
            {
                oRequestProcessing = null;
            }
        }
    }
}
