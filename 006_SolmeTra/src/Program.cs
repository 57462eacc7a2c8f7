/*
 * Runs as a launched helper process that reads one '|'-separated launch string, keeps the port,
 * log flag, future flags, country code and terminal options from it, then listens on that port
 * through MsgSvr. Each request event is deserialized into a new RequestProcessing instance, which
 * is tracked per client token in a shared list and given the settings parsed at launch. Disconnect
 * events dispose and drop the instances for that token, and after listening returns every tracked
 * instance is disposed. A static constructor hooks assembly resolution so dependent DLLs can be
 * found in folders above the executable.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Collections;
using System.IO;
using ZenbeVia;
using PayLTool;

namespace SolmeTra
{
    static class Program
    {
        /// <summary>
        /// Copied into each RequestProcessing instance; stays 0 unless field 9 of the launch string
        /// parses.
        /// </summary>
        internal static int intLogProc = 0;
        internal static int intFutureFlags = 3; //reserved in IRIS; keep any POS version to make Assembly.Method detection in IRIS
        internal static string m_strCountryCode = "USA";

        /// <summary>
        /// Holds RequestProcessing instances whose TokenID is the client token they were created
        /// for; read and changed by ProcessMessage and RemoveClientToken.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

        /// <summary>
        /// The static constructor runs before Main, so the resolver is registered before any later
        /// load of a dependent assembly can fail.
        /// </summary>
        static Program()
        {
            
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssemblyPath;
        }

        /// <summary>
        /// Probes two folders above the executable's folder, then three. With the exe in
        /// root\a\b\bin, a request for Foo is tried as root\a\Foo.dll, then root\Foo.dll; null is
        /// returned when neither exists, so the load fails as it would without the handler.
        /// </summary>
        static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");

            if (!File.Exists(assemblyPath))
            {
                assemblyPath = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }
            
            if (!File.Exists(assemblyPath))
            {
                return null;
            }
            return Assembly.LoadFrom(assemblyPath);
        }

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                int intLPort = 0;

                if (args.Length != 1)
                {
                    // The whole launch string must arrive as one argument; any other count lands
                    // in the catch and exits with -1.
                    throw new Exception("Invalid launch parameter(1). ");
                }

                //IRIS POSDirect TransModuleAddEx adds launch arguments separated by '|':
                //"port,iTenderCode,strTransBytesRequired,szMsgType,szTransType,szResponseFlag,szTestFlag,.ConnectionInnerIP,strUserId,processLogs,strMagic8,strCommunicationIP,saleId,Lang,Future,CountryCode")

                string[] arrArgs = args[0].Split('|');
                // Two or more fields are required, even though only index 0 is read here.
                if (arrArgs.Length >= 2) //at least port is expected
                {
                    if (!int.TryParse(arrArgs[0], out intLPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (arrArgs.Length >= 10) //if POSdirect is not used, index 9 'processLogs' may not be provided
                    {
                        // A failed TryParse sets intLogProc to 0 rather than keeping its earlier
                        // value.
                        Int32.TryParse(arrArgs[9], out intLogProc);
                    }

                    if (arrArgs.Length >= 14)
                    {
                        // A non-numeric field 13 sets intFutureFlags to 0, not the default 3.
                        Int32.TryParse(arrArgs[13], out intFutureFlags);
                    }

                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                //IRIS POSDirect TransModuleAddEx optionally adds launch
                //parameter CountryCode as "countrycode=<value>"
                Func<string, string> fnStripValuePartString = (string param) => !string.IsNullOrWhiteSpace(param) && param.Contains('=') ? param.Substring(param.LastIndexOf('=') + 1) : string.Empty;
                // The key is matched case-insensitively and the value is whatever follows the last
                // '='. "CountryCode=CAN" gives "CAN", while "countrycode=" gives an empty string
                // and a field without '=' cannot match.
                var strCountryCode = fnStripValuePartString(arrArgs.FirstOrDefault(x => x.ToLower().StartsWith("countrycode=")));
                if (!string.IsNullOrEmpty(strCountryCode))
                {
                    //only change the default "USA" if a value is actually present.
                    m_strCountryCode = strCountryCode;
                }
                // Indices 7 and 10 are read only when present; a launch string with fewer
                // than 11 fields skips the terminal options.
                if (arrArgs.Length >= 11)
                {
                    // Uses a throwaway RequestProcessing instance that is not added to the token
                    // list.
                    SetTerminalOptions(arrArgs[7], arrArgs[10]);
                }

                // The handler is attached before Listen4Request so that no request event is raised
                // without a processor.
                MsgSvr cMsgListener = new MsgSvr();
                cMsgListener.PortToListen = intLPort;
                cMsgListener.MessageProcessor += new EventHandler<MsgDataEvent>(cMsgListener_MessageProcessor);
                cMsgListener.Listen4Request(false);

                Environment.ExitCode = 0;

                // An empty token makes RemoveClientToken dispose and clear every tracked instance.
                RemoveClientToken(string.Empty);
           
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, ex);
                Environment.ExitCode = -1;
            }

        }


        private static void SetTerminalOptions(string strReqBy, string strIPs)
        {
            RequestProcessing objProcessVal = new RequestProcessing();
            objProcessVal.m_intLogProc = intLogProc;
            objProcessVal.SetTerminal(strReqBy, strIPs);
        }

        /// <summary>
        /// Only REQUEST_OPR sets ResponseValue; the other event types only log or drop instances.
        /// </summary>
        private static void cMsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.REQUEST_OPR:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.STATUS_INFO:
                    PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.DISCONNECT:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }



        /// <summary>
        /// An empty or null TokenID disposes all instances; otherwise only those with a matching
        /// TokenID go. An empty list does nothing. Errors while disposing are swallowed, so one
        /// failing Dispose stops that pass without being logged.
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
                                var item = (RequestProcessing)m_oClientTokensInstance[i];

                                item.Dispose();
                            }

                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        {
                            //DO NOTHING
                        }


                    }
                    else
                    {
                        try
                        {
                            // Walking backwards keeps RemoveAt from shifting unvisited items; with
                            // matches at 1 and 3, index 3 is removed first and index 1 still
                            // points to the same item.
                            for (int i = m_oClientTokensInstance.Count - 1; i >= 0; i--)
                            {
                                //EndPoint is used as token id, so the same instance is used whenever the endpoint is the same.
                                if (((RequestProcessing)m_oClientTokensInstance[i]).TokenID == TokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(i);
                                }
                            }


                            // Only the instances of the disconnected token are removed; instances
                            // kept for other tokens stay in the list.
                        }
                        catch
                        {
                            //DO NOTHING
                        }


                    }
                }
            }
            catch(Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, ex.Message);
            }

           
        }

        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            ProcessorRequestParamCrDB objRequestVal = new ProcessorRequestParamCrDB();
            // The deserialized object is not used further in this method.
            objRequestVal.DeSerializeXMLRequest(MsgReq);

            RequestProcessing objProcessVal = null;
            string strMsgRespRet = string.Empty;

            try
            {
                if (objProcessVal == null)
                {
                    objProcessVal = new RequestProcessing();
                    objProcessVal.TokenID = ClientTokenID;
                    // The instance is registered under the caller's token before processing, so a
                    // disconnect for that token can dispose it later.
                    m_oClientTokensInstance.Add(objProcessVal);
                }

                objProcessVal.m_intLogProc = intLogProc;
                objProcessVal.m_intFutureFlags = intFutureFlags;
                objProcessVal.__CountryCode = m_strCountryCode;
                
                strMsgRespRet = objProcessVal.ProcessMessage(MsgReq);

                // A TokenID of "-1" after processing means the instance is disposed and dropped at
                // once instead of waiting for a disconnect.
                if (objProcessVal.TokenID == "-1")
                {
                    objProcessVal.Dispose();
                    m_oClientTokensInstance.Remove(objProcessVal);
                }

            }
            catch(Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LOG_LEVEL_DEBUG, ex);
                // An exception returns an empty response; an instance already added stays in the
                // list until its token disconnects or the final cleanup runs.
                return "";
            }
            finally
            {
                objProcessVal = null;
            }
            return strMsgRespRet;
        }
    }
}
