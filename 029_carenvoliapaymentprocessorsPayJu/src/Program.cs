/*
 * Runs a message-server process that parses one '|'-separated launch string into a listening port,
 * a log setting and host credentials, stores them in static fields, and then listens for a client
 * request on that port. Incoming events reach cMsgListener_MessageProcessor. A Request event
 * creates a RequestProcessing, keeps it in m_oClientTokensInstance under the client token and
 * returns its serialized reply. A Done event disposes that client's instances, and when listening
 * ends every remaining instance is disposed. The static constructor hooks assembly resolution so
 * that dependencies can be loaded from directories above the executable.
 */
using PayLTool;
using ZenbeVia;
using System;
using System.Linq;
using System.Text;
using ca.renvolia.paymentprocessors.PayJunction;
using System.Collections;
using System.Reflection;
using System.IO;

namespace ca.renvolia.paymentprocessors.PayJunction
{
    static class Program
    {
        #region "Constants/Data Members (vars first so we have use in static class constructor)"
        internal const string __APP_ID = "Renvolia, Inc.";

        internal static string __API_AUTH_KEY            // PayJunction variables
            = string.Empty;
        internal static string __COMPANY_NUMBER
            = string.Empty;
        internal static string __MERCHANT_ID
            = string.Empty;

        /// <summary>
        /// Log setting taken from the tenth '|' field (index 9) in Main and copied into every
        /// RequestProcessing before it runs. It stays 0 when that field is missing, and becomes 0
        /// when the field is not an integer.
        /// </summary>
        internal static int intLogProc = 0;

        internal static bool m_PrintBatchClose = false;
        /// <summary>
        /// Read by RequestProcessing.GetNextRequestNumber, which pads it to at least two digits.
        /// </summary>
        internal static int m_intServiceRequestNumber = 0;

        /// <summary>
        /// Untyped list of live RequestProcessing instances, so every read casts back.
        /// ProcessMessage adds a fresh instance per request, so one client token can appear several
        /// times, and RemoveClientToken disposes and removes every match.
        /// </summary>
        static ArrayList m_oClientTokensInstance = new ArrayList();

        internal static string __IP_ADDRESS = string.Empty;
        internal static int __IP_PORT = 0;
        internal static bool _isOnline = true;
        internal static bool _manualTransaction = false;
        internal static string _manualTransactionForRegisister = string.Empty;
        internal static bool _promptForTip = false;

        /// <summary>
        /// Sent as the X-PJ-Application-Key header by every HTTP helper in RequestProcessing. It
        /// stays null unless the apiauthkey= field has a non-empty value.
        /// </summary>
        internal static string APIKey;
        /// <summary>
        /// Basic authorization value: base64 of "user:password". For example, user a and password b
        /// give "a:b" and then "YTpi". It stays null unless both hostuserid= and hostuserpassword=
        /// are non-empty.
        /// </summary>
        internal static string APILogin;
        #endregion

        static Program()
        {
            // Registering in the static constructor puts the handler in place before Main runs, so
            // a dependency the runtime cannot find on its own is looked up by ResolveAssemblyPath.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveAssemblyPath);
        }

        #region "Properties/Enumerations"
        /// <summary>
        /// Entry point for the payment processor service.
        /// args[0] holds '|' separated launch parameters: the local port first, the log flag at position 10,
        /// and the apiauthkey=, gcserver=, hostuserid= and hostuserpassword= values.
        /// </summary>
        /// <param name="args"></param>
        private static void Main(string[] args)
        {
            try
            {
                // Exactly one argument is accepted, because all settings travel inside it joined
                // by '|'. Any other count ends the process with exit code -1.
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ELOG, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }
                string[] astrArgs = args[0].Split('|');
                int intLocalPort;
                // At least two fields are required, so a port alone is rejected even though the
                // named fields are optional.
                if (astrArgs.Length >= 2)
                {
                    // Returns the text after the first '=', so "gcserver=a=b" yields "a=b". A null
                    // field (one FirstOrDefault did not find) or a field with no '=' yields an
                    // empty string.
                    Func<string, string> getValue = (string param)
                        => string.IsNullOrWhiteSpace(param) || param.Contains('=') == false
                        ? string.Empty : param.Substring(param.IndexOf('=') + 1);

                    // The first field must be the integer listening port; anything else exits with
                    // -1.
                    if (!Int32.TryParse(astrArgs[0], out intLocalPort))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ELOG, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    // On a failed parse TryParse writes 0 into intLogProc, so a bad value also
                    // resets the log setting.
                    if (astrArgs.Length >= 10)
                        Int32.TryParse(astrArgs[9], out intLogProc);

                    // parse host configuration from hostparm
                    string strHostParms = getValue(astrArgs.FirstOrDefault(x => x.ToLower().StartsWith("apiauthkey=")));
                    // Names match case-insensitively on their prefix and the first match wins, so
                    // apart from the port and log fields their position does not matter.
                    string gcServerOrHostName = getValue(astrArgs.FirstOrDefault(x => x.ToLower().StartsWith("gcserver=")));
                    string hostUserID = getValue(astrArgs.FirstOrDefault(x => x.ToLower().StartsWith("hostuserid=")));
                    string hostPswd = getValue(astrArgs.FirstOrDefault(x => x.ToLower().StartsWith("hostuserpassword=")));
                    
                    // An empty key leaves APIKey as it was rather than clearing it.
                    if (!string.IsNullOrEmpty(strHostParms))
                    {
                        APIKey = strHostParms;
                    }

                    if (!string.IsNullOrEmpty(hostUserID) && !string.IsNullOrEmpty(hostPswd))
                    {
                        APILogin = Convert.ToBase64String(Encoding.UTF8.GetBytes(hostUserID + ":" + hostPswd));
                    }

                    // Assigned even when empty; RequestProcessing builds every https URL from this
                    // host name.
                    EndPoints.EndPointHostName = gcServerOrHostName;
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ELOG, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                // The server hands each event to cMsgListener_MessageProcessor, which is where
                // requests are actually handled.
                ZenbeVia.MsgSvr oMsgSvr = new ZenbeVia.MsgSvr();
                oMsgSvr.PortToListen = intLocalPort;

                // register "MessageProcessor" event function ()
                oMsgSvr.MessageProcessor += new EventHandler<ZenbeVia.MsgDataEvent>(cMsgListener_MessageProcessor);

                // Listen for 1 request, this way the client can close and reload the assembly if it detects changes
                oMsgSvr.Listen4Request(false);

                // Once listening returns, an empty token disposes and drops every
                // RequestProcessing still in the list.
                Environment.ExitCode = 0;
                RemoveClientToken(string.Empty);
            }
            catch (Exception ex)
            {
                // Any failure while parsing or listening is logged and turns into exit code -1.
                PayLLogger.WriteLog(PayLLogger.LogType.ELOG, ex);
                Environment.ExitCode = -1;
            }
        }

        #endregion

        #region "Event Handlers"

        //event will fire when a message is received from the client
        private static void cMsgListener_MessageProcessor(object sender, ZenbeVia.MsgDataEvent e)
        {
            // Only Request events produce a response. Done releases the client's instances, Error
            // is logged, Configuration is ignored and anything else goes to the debug log.
            switch (e.EventType)
            {
                case ZenbeVia.MsgDataEvent.MsgType.Request:   //only do if client makes Request call
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.Error:
                    PayLLogger.WriteLog(PayLLogger.LogType.ELOG, e.MsgValue);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.Done:
                    //if successful, remove the client token from the collection
                    //as the client is no longer is munning
                    RemoveClientToken(e.ClientToken);
                    break;
                case ZenbeVia.MsgDataEvent.MsgType.Configuration:
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;

            }
        }


        #endregion

        #region "Methods"
        /// <summary>
        /// An empty token disposes every instance and clears the list. A named token disposes and
        /// removes only matching ones. Errors inside are ignored.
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
                            // A cast or Dispose failure leaves the loop before Clear runs, so the
                            // list stays intact, and the empty catch hides the failure.
                            for (int i = 0; i < m_oClientTokensInstance.Count; i++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[i]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        try
                        {
                            // Walks backward so that RemoveAt does not shift entries that are
                            // still to be checked.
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
                PayLLogger.WriteLog(PayLLogger.LogType.ELOG, ex.Message);
            }
        }

        /// <summary>
        /// Looks for "&lt;simple name&gt;.dll" two directory levels above the folder of the
        /// executing assembly, then three levels above. For an assembly in D:\srv\svc\bin\x it
        /// tries D:\srv\svc, then D:\srv. Taking AssemblyName.Name drops version and culture from
        /// the requested name.
        /// </summary>
        private static Assembly ResolveAssemblyPath(object sender, ResolveEventArgs args)
        {
            string path = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            if (!File.Exists(path))
            {
                path = Path.Combine(Directory.GetParent(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName).FullName, new AssemblyName(args.Name).Name + ".dll");
            }
            // Returning null lets the runtime report the load failure as usual.
            if (!File.Exists(path))
                return null;
            return Assembly.LoadFrom(path);
        }

        #endregion



        #region "Message Processing Methods"
        /// <summary>
        /// The MessageProcessor event on the cMsgListener_MessageProcessor will call this method (to execute the request)
        /// </summary>
        /// <param name="MsgReq"> Packet received from the client</param>
        /// <param name="ClientTokenID"> Transaction ID of the Request</param>
        /// <returns>The serialized response</returns>
        private static string ProcessMessage(string MsgReq, string ClientTokenID)
        {
            //break apart the request values
            ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();

            m_strctReq.DeSerializeXMLRequest(MsgReq);

            RequestProcessing oMsgRule = null;
            string strResp = string.Empty;

            try
            {
                #region AuthMessage

                // oMsgRule is always null at this point, so every message gets a new instance
                // registered under the client token.
                if (oMsgRule == null)
                {
                    oMsgRule = new RequestProcessing();
                    oMsgRule.TokenID = ClientTokenID;
                    m_oClientTokensInstance.Add(oMsgRule);
                }

                // The log setting must be copied before ProcessMessage runs for the instance to
                // use it.
                oMsgRule.m_intLogProc = intLogProc;

                strResp = oMsgRule.ProcessMessage(MsgReq);

                // A token of "-1" marks a one-off request: the instance is disposed and removed at
                // once instead of waiting for a Done event.
                if (oMsgRule.TokenID == "-1")
                {
                    oMsgRule.Dispose();
                    m_oClientTokensInstance.Remove(oMsgRule);
                }

                #endregion
            }
            catch (Exception ex)
            {
                // On failure the client gets an empty response, and the instance stays in the list
                // until a Done event or shutdown removes it.
                PayLLogger.WriteLog(PayLLogger.LogType.ELOG, ex);
                return string.Empty;
            }
            finally
            {
                oMsgRule = null;
            }
            return strResp;
        }

        private static void ProcessConfigurationUpdate(string configurationXml)
        {
            
        }
        #endregion
    }
}
