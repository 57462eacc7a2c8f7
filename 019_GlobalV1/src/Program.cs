/*
 * Runs a console process that takes a pipe-separated launch argument, starts a message listener on
 * the local TCP port it names, and serves that listener's events until the listener returns. Each
 * request event is parsed into a new RequestProcessing object, which is stored in a shared list
 * under the client's token and asked to produce the serialized reply. Client-disconnect events
 * dispose and drop every stored object with that token, and once listening ends every remaining
 * object is disposed. Log events and unknown event types go to the file log and the debug log.
 */
using System;
using System.Collections;
using System.Reflection;
using System.IO;
using ZenbeVia;
using PayLTool;

namespace GlobalV1
{
    internal static class Program
    {
        /// <summary>
        /// Log level passed to each RequestProcessing before it runs a request. It stays 0 unless
        /// the launch argument has ten or more fields; int.TryParse writes 0 on failure, so a
        /// non-numeric tenth field also leaves it at 0.
        /// </summary>
        internal static int intLogProc = 0;
        /// <summary>
        /// RequestProcessing objects created by ProcessMessage, each tagged with its client's
        /// TokenID. RemoveClientToken disposes and removes them, and ProcessMessage removes one at
        /// once when its TokenID comes back as "-1".
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        /// <summary>
        /// Registering the handler in the static constructor hooks it up before Main runs, so any
        /// dependency load after that can use the fallback search.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// Searches two folders above the executable's folder for "&lt;name&gt;.dll", then three
        /// folders above. For an executable in root\a\b\c, it tries root\a\Name.dll and then
        /// root\Name.dll.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string myDLLFilePath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (File.Exists(myDLLFilePath) == false)
            {
                myDLLFilePath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }
            // Returning null tells the runtime this handler could not supply the assembly, so the
            // original load failure stands.
            if (File.Exists(myDLLFilePath) == false)
            {
                return null;
            }
            else
            {
                return Assembly.LoadFrom(myDLLFilePath);
            }
        }

        /// <summary>
        /// Entry point for the application
        /// </summary>
        /// <param name="args">Launching parameters:
        /// args[0]: local TCP port for listener
        /// </param>
        private static void Main(string[] args)
        {
            try
            {
                // Exactly one argument is accepted. Its fields are separated by '|'; field 0 is
                // the port and field 9 the optional log level. For "5000|x|...|2" the port is 5000
                // and, with at least ten fields, the log level is 2.
                if (args.Length == 1)
                {
                    string[] launchingArgument = args[0].Split('|');
                    int intPortToListen;
                    if (launchingArgument.Length >= 2)
                    {

                        if (int.TryParse(launchingArgument[0], out intPortToListen) == false)
                        {
                            PayLLogger.WriteLog(PayLLogger.LogType.ToFile, "Invalid local port value");
                            Environment.ExitCode = -1;
                            return;
                        }
                        if (launchingArgument.Length >= 10)
                        {
                            int.TryParse(launchingArgument[9], out intLogProc);
                        }
                    }
                    else
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ToFile, "Invalid launch parameter(2)");
                        Environment.ExitCode = -1;
                        return;
                    }
                    // The handler is attached before Listen4Request, so no event is raised with no
                    // subscriber.
                    MsgSvr cMsgListener = new MsgSvr();
                    cMsgListener.PortToListen = intPortToListen;
                    cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                    cMsgListener.Listen4Request(false);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ToFile, "Invalid launch parameter(1).");

                    Environment.ExitCode = -1;
                    return;
                }
                Environment.ExitCode = 0;

                // An empty token makes RemoveClientToken dispose every object still held, which
                // releases their serial port objects before exit.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ToFile, ex);
                Environment.ExitCode = -1;
            }
        }


        /// <summary>
        /// Message event transaction 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                // The reply written to ResponseValue is the serialized response from
                // ProcessMessage, or an empty string if it threw.
                case MsgDataEvent.MsgType.MSG_REQ:
                    //token id settings
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.MSG_LOG:
                    PayLLogger.WriteLog(PayLLogger.LogType.ToFile, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.MSG_CLIENT_DISCONNECT:
                    // A disconnect disposes every object that was created for that client's token.
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// An empty or null TokenID disposes every instance. Otherwise only instances with a
        /// matching token are disposed and removed from the list.
        /// </summary>
        private static void RemoveClientToken(string TokenID)
        {
            try
            {
                // With an empty list nothing happens, whatever the token.
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        //all clients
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
                            // Matches are removed in place, and i-- steps back so the element that
                            // moved into slot i is checked next. Without it, two adjacent matches
                            // would leave the second one in the list.
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                    i--;
                                }
                            }
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ToFile, ex.Message);
            }
        }

        /// <summary>
        /// Every call builds a new RequestProcessing for the client token, adds it to the shared
        /// list and runs the request on it. The object stays in the list, with its serial port
        /// object, until the client disconnects or the process ends. The exception is when TokenID
        /// comes back as "-1", the signal that the serial port could not be opened, and then it is
        /// removed at once. An exception is logged and yields an empty reply.
        /// </summary>
        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB objReq = new ProcessorRequestParamCrDB();
            objReq.DeSerializeXMLRequest(MsgReq);
            RequestProcessing cRequestProcessing = null;
            string strResult = string.Empty;
            try
            {
                if (cRequestProcessing == null)
                {
                    cRequestProcessing = new RequestProcessing();
                    cRequestProcessing.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(cRequestProcessing);
                }
                // Copied on every request, so the log level from the launch argument applies to
                // the communication log.
                cRequestProcessing.m_intLogProc = intLogProc;
                strResult = cRequestProcessing.ProcessMessage(MsgReq);
                // RequestProcessing sets "-1" only when constructing its serial port object fails.
                if (cRequestProcessing.TokenID == "-1")
                {
                    cRequestProcessing.Dispose();
                    m_oClientTokensInstance.Remove(cRequestProcessing);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ToFile, ex);
                return "";
            }
            finally
            {
                cRequestProcessing = null;
            }
            return strResult;
        }
    }
}
