/*
 * Runs a console host that takes a port from its single launch argument, listens on that port
 * through MsgSvr, and answers each incoming request by handing its text to a new RequestProcessing
 * instance. Every instance is kept in a shared ArrayList under the client token that came with the
 * request. It leaves the list when its TokenID is "-1" after processing, when the listener reports
 * CLOSE_CLIENT for that token, or when Listen4Request returns and all remaining instances are
 * disposed. The static constructor hooks assembly resolution so referenced DLLs can be found in
 * folders above the executable's own directory.
 */
using System;
using System.Reflection;
using System.Collections;
using ZenbeVia;
using PayLTool;

namespace ElavonV1
{
    internal static class Program
    {
        /// <summary>
        /// Log level taken from the tenth '|' piece of the launch argument and copied onto every
        /// RequestProcessing; stays 0 when that piece is absent or not a number.
        /// </summary>
        internal static int intLogProc = 0;
        /// <summary>
        /// Live RequestProcessing objects. ProcessMessage adds one per request; ProcessMessage and
        /// RemoveClientToken dispose them and take them out.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        /// <summary>
        /// Looks for "&lt;simple name&gt;.dll" two directory levels above the running assembly's
        /// folder, then three levels above. For example, with the executable in C:\a\b\c, it tries
        /// C:\a\X.dll and then C:\X.dll.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            var assemblyPath1 = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!System.IO.File.Exists(assemblyPath1))
            {
                assemblyPath1 = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName,new AssemblyName(args.Name).Name + ".dll");
            }
            // Returning null tells the runtime that this handler could not supply the assembly, so
            // the normal load failure follows.
            if (!System.IO.File.Exists(assemblyPath1))
                return null;
            return Assembly.LoadFrom(assemblyPath1);
        }
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            MsgSvr cMsgListener;
            try
            {
                // The whole configuration arrives as one argument, so any other count ends the
                // process with exit code -1.
                if (args.Length != 1)
                {
                    PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.ALWAYS, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                // For "5000|x|y", piece 0 gives the listening port 5000. Piece 9, when present,
                // gives the log level. No other piece is read here, but at least two pieces are
                // required.
                string[] strBuilds = args[0].Split('|');
                int nPort;

                if (strBuilds.Length >= 2)
                {
                    if (!int.TryParse(strBuilds[0], out nPort))
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ALWAYS, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }
                    if (strBuilds.Length >= 10)
                    {
                        // The result of TryParse is ignored; a non-numeric piece leaves intLogProc
                        // at 0.
                        int.TryParse(strBuilds[9], out intLogProc);
                    }
                }
                else
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ALWAYS, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }
                cMsgListener = new MsgSvr { PortToListen = nPort };
                    cMsgListener.MessageProcessor += cMsgListener_MessageProcessor;
                    // Incoming requests, errors and client closes reach
                    // cMsgListener_MessageProcessor through this event.
                    cMsgListener.Listen4Request(false);
                
                
                    Environment.ExitCode = 0;
                    // Runs once Listen4Request returns. The empty token makes RemoveClientToken
                    // dispose and drop every instance still held.
                    RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ALWAYS, ex);
                Environment.ExitCode = -1;
            }
        }

        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {

            // Only LISTEN_REQ produces a reply, through e.ResponseValue. Connection errors are
            // logged, a client close releases that client's instances, and any other event is
            // written as a debug message.
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.LISTEN_REQ:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    return;
                case MsgDataEvent.MsgType.CONNECTION_ERR:
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ALWAYS, e.MsgValue);
                    return;
                case MsgDataEvent.MsgType.CLOSE_CLIENT:
                    RemoveClientToken(e.ClientToken);
                    return;
                default:
                    PayLTool.PayLLogger.WriteDebugMsg(e.MsgValue);
                    return;
            }
        }
        /// <summary>
        /// A null or empty TokenID disposes and clears every held instance. Any other value
        /// disposes and removes only the entries whose TokenID matches, including duplicates.
        /// Errors inside either loop are swallowed.
        /// </summary>
        static void RemoveClientToken(string TokenID)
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
                        catch { }
                    }
                    else
                    {
                        try
                        {
                            // The loop walks backwards so that RemoveAt does not shift entries
                            // that have not been checked yet.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                


            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ALWAYS, ex.Message);
            }
        }
        /// <summary>
        /// Builds a fresh RequestProcessing for every request and registers it under the client's
        /// token before running it. Its per-request log level is copied from intLogProc first.
        /// </summary>
        static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
           


            ProcessorRequestParamCrDB strctReq = new ProcessorRequestParamCrDB();
            strctReq.DeSerializeXMLRequest(MsgReq);

            RequestProcessing oReqPorcessing = null;
            try
            {
                if (oReqPorcessing == null)
                {
                    oReqPorcessing = new RequestProcessing { TokenID = ClientTokenID };
                    m_oClientTokensInstance.Add(oReqPorcessing);
                }

                oReqPorcessing.m_intLogProc = intLogProc;
                string MsgResp = oReqPorcessing.ProcessMessage(MsgReq);

                // An instance whose TokenID has become "-1" is released at once. Any other
                // instance stays in the list until its client closes or the host shuts down.
                if (oReqPorcessing.TokenID == "-1")
                {
                    oReqPorcessing.Dispose();
                    m_oClientTokensInstance.Remove(oReqPorcessing);
                }
                
                return MsgResp;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ALWAYS, ex);
                if (oReqPorcessing != null && oReqPorcessing.TokenID == "-1")
                {
                    m_oClientTokensInstance.Remove(oReqPorcessing);
                    try { oReqPorcessing.Dispose(); } catch { }
                }
                // Any exception from processing is logged and turns into an empty reply string for
                // the client.
                return "";
            }
            finally
            {
                oReqPorcessing = null;
            }
        }
    }
}
