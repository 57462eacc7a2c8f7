using System;
using System.Collections;
using PayLTool;
using ZenbeVia;
using System.Reflection;
using System.IO;
using System.Collections.Generic;

namespace FendazoV1
{
    /// <summary>
    /// Entry point of the bridge. It validates the launch string, then serves requests on the local
    /// port until the listener returns.
    /// </summary>
    static class Program
    {
        internal static int intLogProc = 0;

        private static ArrayList m_oClientTokensInstance = new ArrayList();

        /// <summary>
        /// Hooks assembly resolution before Main runs, so shared libraries that are not beside the
        /// executable can still load on first use.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve +=
                new ResolveEventHandler(ResolveAssemblyPath);
        }

        /// <summary>
        /// Returns null when the library is in neither parent folder, which lets the runtime raise
        /// its usual load failure.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            //Look for the library two folders above the executable, then three folders above it.
            string assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(assemblyPath))
            {
                assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }

            if (!File.Exists(assemblyPath))
                return null;

            return Assembly.LoadFrom(assemblyPath);
        }

        /// <summary>
        /// Main entry point of the processor service. It accepts local port number as
        /// a command line argument. Upon starting, it open the specified local port to
        /// listen for request
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                //Check arguments
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode,
                                          "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                //args[0]: {LocalPort}|{TransactionID}|{EquipmentID}|{Amount}|{ReferenceNumber}
                //         {DisplayMessage}|{ProcessorIP/Serial}|{ProcessorPort/Baud}|{ProcessorOption}|{LogProc}
                //Separate the launch parameters
                string[] arrParam = args[0].Split('|');
                int intPortNo;
                // Only the local port is required. The remaining fields are optional and need not
                // be present.
                if (arrParam.Length >= 2)
                {
                    if (!int.TryParse(arrParam[0], out intPortNo))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode,
                                            "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }
                    // The log level is read only when all ten fields are present. If it does not
                    // parse, TryParse sets it to 0.
                    if (arrParam.Length >= 10)
                    {
                        int.TryParse(arrParam[9], out intLogProc);
                    }
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode,
                                          "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                // Listen4Request blocks this thread until the listener stops. Only after that are
                // the exit code set and the processors disposed.
                MsgSvr msgSvr = new MsgSvr();
                msgSvr.PortToListen = intPortNo;
                msgSvr.MessageProcessor += cMsgListener_MessageProcessor;
                msgSvr.Listen4Request(false);

                Environment.ExitCode = 0;
                // An empty token disposes the processors of every client that is still tracked.
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode, ex);
                Environment.ExitCode = -1;
            }
        }

        /// <summary>
        /// Event handler to process any received message through network comm
        /// Can be message of any of the three types defined in MsgType enumerator
        /// type
        /// </summary>
        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.MsgData:
                    // Only data messages produce a response. The other event types are just logged
                    // or release resources.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.MsgEmergencyStop:
                    PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.MsgDisconnectClient:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// Dispose the request processors of a client, or of all clients when no token is given,
        /// and remove them from the list
        /// </summary>
        static void RemoveClientToken(string TokenID)
        {
            // For a given token, only the processors of that token are disposed and removed from
            // the list.
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (string.IsNullOrEmpty(TokenID))
                    {
                        try
                        {
                            // A failed Dispose in this loop ends the loop early, and the catch
                            // below swallows the error. The list is then not cleared.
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
                PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode, ex.Message);
            }
        }

        /// <summary>
        /// Pass the parameter string to a new request processor to process the payment
        /// request.
        /// Returns an empty string if processing fails
        /// </summary>
        /// <param name="MsgReq"></param>
        /// <returns></returns>
        static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            RequestProcessing oRequestProcessing = null;
            string strToken = string.Empty;

            try
            {
                // This result is thrown away. If the XML is malformed, the exception is raised
                // here and logged below.
                new ProcessorRequestParamCrDB().DeSerializeXMLRequest(MsgReq);
                if (oRequestProcessing == null)
                {
                    // Each message gets a new processor, which opens its own terminal connection.
                    // The processor stays in the list until its client disconnects or the process
                    // exits.
                    oRequestProcessing = new RequestProcessing();
                    oRequestProcessing.TokenID = ClientTokenID;

                    m_oClientTokensInstance.Add(oRequestProcessing);
                }

                oRequestProcessing.m_intLogProc = intLogProc;
                strToken = oRequestProcessing.ProcessMessage(MsgReq);

                //Termination of process has been requested. Exit normally.
                if (oRequestProcessing.TokenID == "-1")
                {
                    oRequestProcessing.Dispose();
                    m_oClientTokensInstance.Remove(oRequestProcessing);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.LogFileWithOutErrorCode, ex);
                // An empty string is the failure signal to the caller, in place of serialized
                // response XML.
                return "";
            }
            finally
            {
                oRequestProcessing = null;
            }

            return strToken;
        }
    }
}
