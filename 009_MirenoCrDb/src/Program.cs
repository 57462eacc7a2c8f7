/*
 * Runs as a helper process that takes one '|'-separated launch argument, listens on the port named
 * in its first field, and answers each incoming request message with the serialized result of a
 * new RequestProcessing instance. Each instance is kept in a shared list together with its client
 * token, so that a later CloseServer message for that token can dispose it. An assembly resolver
 * registered before Main runs loads referenced DLLs from parent folders of the executable. Launch
 * failures are logged and reported as exit code -1.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using System.IO;

using PayLTool;
using PayLComm;
using ZenbeVia;

namespace MirenoCrDb
{
    static class Program
    {
        /// <summary>
        /// Trace level handed to every RequestProcessing. It stays 0 if the argument has fewer than
        /// ten fields or the tenth field is not an integer.
        /// </summary>
        internal static int intLogProc = 0;
        /// <summary>
        /// Holds the live RequestProcessing instances. ProcessMessage adds them, and they are
        /// removed either there or in RemoveClientToken.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        /// <summary>
        /// Registering the resolver in the static constructor means it is in place before Main
        /// first touches a type from a referenced library.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// For an executable in C:\a\b\c, this looks for C:\a\Name.dll and then C:\Name.dll. If
        /// neither file exists it returns null, and the runtime then raises its own load failure.
        /// </summary>
        private static System.Reflection.Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            // during dev environment, the second parameter will be use to build the file path
            // during production, the third will be used
            string strAsmPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName,
                new System.Reflection.AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(strAsmPath))
            {
                strAsmPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName,
                    new System.Reflection.AssemblyName(args.Name).Name + ".dll");
            }
            if (!File.Exists(strAsmPath))
            {
                return null;
            }
            return System.Reflection.Assembly.LoadFrom(strAsmPath);
        }
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                // For example, "5001|x" yields port 5001. Fields two to nine are not read here,
                // but at least two fields are required.
                string[] parameter = args[0].Split(new char[] { '|' });
                int commProcessorPort = -1;
                if (parameter.Length >= 2)
                {
                    if (!int.TryParse(parameter[0], out commProcessorPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }
                    if (parameter.Length >= 10)
                    {
                        int.TryParse(parameter[9], out intLogProc);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                MsgSvr cMsgListener = new MsgSvr();
                cMsgListener.PortToListen = commProcessorPort;
                cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                cMsgListener.Listen4Request(false);

                // Exit code 0 is set only if Listen4Request returns without throwing.
                Environment.ExitCode = 0;
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                Environment.ExitCode = -1;
            }
        }

        static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Request:
                    // Whatever is assigned to ResponseValue is the reply sent back to the client.
                    // An empty string means processing threw an exception.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.LogFromClient:
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.CloseServer:
                    // A null or empty token makes RemoveClientToken dispose every tracked
                    // instance.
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
                // An empty list skips both branches, so nothing is disposed or cleared.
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
                            // Walking backwards keeps RemoveAt from shifting entries that have not
                            // been checked yet. Every entry matching the token is disposed,
                            // including duplicates.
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
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }
        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
            m_strctReq.DeSerializeXMLRequest(MsgReq);

            RequestProcessing m_oProcess = null;
            string response = string.Empty;

            try
            {
                if (m_oProcess == null)
                {
                    m_oProcess = new RequestProcessing();
                    m_oProcess.TokenID = ClientTokenID;
                    // The instance is registered before processing so that it is still tracked,
                    // and can be closed by token, if processing throws.
                    m_oClientTokensInstance.Add(m_oProcess);
                }

                // Copied on every request so that each instance logs at the level given at launch.
                m_oProcess.m_intLogProc = intLogProc;

                response = m_oProcess.ProcessMessage(MsgReq);

                // RequestProcessing sets TokenID to "-1" when it cannot open the serial port. Such
                // an instance is disposed and dropped at once instead of waiting for CloseServer.
                if (m_oProcess.TokenID == "-1")
                {
                    m_oProcess.Dispose();
                    m_oClientTokensInstance.Remove(m_oProcess);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                // The instance added above stays in the list in this case, so it can only be
                // released later by a CloseServer message.
                return "";
            }
            finally
            {
                m_oProcess = null;
            }
            return response;
        }
    }
}
