/*
 * Reads the '|'-separated launch argument both by position (port in [0], log level in [9]) and
 * through "key=value" fields. From these it sets the TablePay host address and the PATHWAY
 * identity, then serves each listener message with a new RequestProcessing session. Depending on
 * those fields, PATHWAY may be connected and a TablePay passthrough started. PATHWAY cashier
 * answers and errors are matched by message id to sessions waiting in _pathwayCashierRequests, and
 * each session is removed from that map as its answer is delivered.
 */
using ZenbeVia;
using PayLTool;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using Newtonsoft.Json.Linq;
using ca.renvolia.TablePay;
using ca.renvolia.paymentprocessors.OMNIBridge.classes;
using static ca.renvolia.SynoRex.RenvoliaPlatform;

namespace ca.renvolia.paymentprocessors.OMNIBridge
{
    static class Program
    {
        /// <summary>
        /// Holds the log level from positional field [9]; it is 0 when the field is absent or not a
        /// number.
        /// </summary>
        internal static int _loggingLevel = 0;
        /// <summary>
        /// Holds the live sessions; every access locks on the list itself.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();

        /// <summary>LOCAL: the terminal is reached over TCP; CLOUD: through the PATHWAY relay.</summary>
        internal static TablePayHostLocales _connectionType = TablePayHostLocales.LOCAL;
        /// <summary>
        /// One connector serves the whole process; Main sets its identity and event handlers before
        /// any connect.
        /// </summary>
        internal static PathwayConnector _pathwayConnector = new PathwayConnector();
        /// <summary>Cashier requests sent over PATHWAY and waiting for their answer, by PATHWAY message id.</summary>
        internal static Dictionary<long, RequestProcessing> _pathwayCashierRequests = new Dictionary<long, RequestProcessing>();
        /// <summary>The service that TablePay requests are relayed to.</summary>
        internal static string __IP_ADDRESS = "127.0.0.1";
        /// <summary>
        /// Default port, replaced when tablepayhostport parses as an integer.
        /// </summary>
        internal static int __IP_PORT = 32000;
        /// <summary>
        /// Stays null unless enabletablepay parses as true.
        /// </summary>
        internal static TablePayPassthroughController _tablePayPassthroughController;

        static Program()
        {
            // Set in the static constructor so the resolver exists before Main first needs the
            // referenced assemblies.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(GetAssemblyPath);
        }

        private static Assembly GetAssemblyPath(object sender, ResolveEventArgs args)
        {
            // Looks two folders above the executable's folder, then three: with the executable in
            // \r\a\b\bin it tries \r\a\Name.dll, then \r\Name.dll.
            var path = Path.Combine(Directory.GetParent(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName).FullName, new AssemblyName(args.Name).Name + @".dll");
            if (!File.Exists(path))
            {
                path = Path.Combine(Directory.GetParent(Directory.GetParent((Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName)).FullName).FullName, new AssemblyName(args.Name).Name + @".dll");
            }

            return File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }

        [STAThread]
        static void Main(string[] args)
        {
            int _port2Listen = 0;

            // Returns the text after the last '=': "key=a=b" gives "b". Null, blank or '='-less
            // input gives an empty string.
            Func<string, string> _getValue = (param) =>
                (!string.IsNullOrWhiteSpace(param)) && (param.Contains('=')) ? param.Substring(param.LastIndexOf('=') + 1) : string.Empty;

            try
            {
                if (args.Length != 1)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                string[] _startUpParams = args[0].Split('|');
                // Needs at least two fields and a numeric port in [0]; otherwise it logs and exits
                // with -1.
                if (_startUpParams.Length < 2 || !Int32.TryParse(_startUpParams[0], out _port2Listen))
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(2) or local port value");
                    Environment.ExitCode = -1;
                    return;
                }
                if (_startUpParams.Length >= 10)
                {
                    Int32.TryParse(_startUpParams[9], out _loggingLevel);
                }

                // Finds the first field whose lower-cased text starts with key plus '=', so keys
                // must be passed in lower case. For example, "TablePayHostPort=32001" matches
                // "tablepayhostport" and yields "32001". A missing key makes FirstOrDefault return
                // null, which yields an empty string.
                Func<string, string> _named = (key) => _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith(key + "=")));

                int _value;
                // Any integer is cast to the locale; a missing or non-numeric value keeps LOCAL.
                if (Int32.TryParse(_named("tablepayhostlocale"), out _value))
                    _connectionType = (TablePayHostLocales)_value;
                if (!string.IsNullOrWhiteSpace(_named("tablepayhostip")))
                    __IP_ADDRESS = _named("tablepayhostip");
                if (Int32.TryParse(_named("tablepayhostport"), out _value))
                    __IP_PORT = _value;
                // IPAddress.Parse throws FormatException on a malformed host value; the outer
                // catch then logs it and sets exit code -1.
                TablePayConnector._tablePayHostIpAddress = IPAddress.Parse(__IP_ADDRESS);
                TablePayConnector._tablePayHostPort = __IP_PORT;

                // PATHWAY identity: the installation's client id and the location/register bound to this instance
                _pathwayConnector.ClientId = _named("clientid");
                _pathwayConnector.LocationId = _named("location");
                _pathwayConnector.RegisterId = _named("register");
                // Handlers are attached before WebSocket_Connect so that messages arriving right
                // after connecting find them.
                _pathwayConnector.CashierPayResponseReceived += PathwayConnector_CashierPayResponseReceived;
                _pathwayConnector.PathwayErrorReceived += PathwayConnector_PathwayErrorReceived;
                _pathwayConnector.TablePayRequestReceived += PathwayConnector_TablePayRequestReceived;

                // Only these two locales open the PATHWAY socket; LOCAL never connects it.
                if (_connectionType == TablePayHostLocales.CLOUD || _connectionType == TablePayHostLocales._10_23_4_or_later_tablepay)
                {
                    try
                    {
                        _pathwayConnector.WebSocket_Connect();
                    }
                    catch (ArgumentException ex)
                    {
                        // An ArgumentException from connecting is only logged and startup goes on.
                        // Any other exception reaches the outer catch and ends the process with
                        // -1.
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY not started: {ex.Message}");
                    }
                }

                bool _enableTablePay;
                if (bool.TryParse(_named("enabletablepay"), out _enableTablePay) && _enableTablePay)
                {
                    // Listens on tablepayport when it parses to a positive number, and on 33000
                    // otherwise.
                    _tablePayPassthroughController = Int32.TryParse(_named("tablepayport"), out _value) && _value > 0
                        ? new TablePayPassthroughController(_value)
                        : new TablePayPassthroughController(33000);
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "TablePay passthrough enabled");
                }

                MsgSvr _appMessageListener = new MsgSvr();
                _appMessageListener.MessageProcessor += new EventHandler<MsgDataEvent>(MsgListener_MessageProcessor);
                _appMessageListener.PortToListen = _port2Listen;
                _appMessageListener.Listen4Request(false);

                Environment.ExitCode = 0;
                // When listening ends, the empty token disposes every session left in the list.
                RemoveClientToken("");
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                Environment.ExitCode = -1;
            }
        }

        #region PATHWAY

        /// <summary>
        /// Looks up and removes under one lock, so a response and an error for the same id reach a
        /// session only once. Returns null when no request waits under that id.
        /// </summary>
        private static RequestProcessing TakePendingCashierRequest(long id)
        {
            lock (_pathwayCashierRequests)
            {
                RequestProcessing request;
                if (_pathwayCashierRequests.TryGetValue(id, out request))
                    _pathwayCashierRequests.Remove(id);
                return request;
            }
        }

        private static void PathwayConnector_CashierPayResponseReceived(long id, JObject s)
        {
            var request = TakePendingCashierRequest(id);
            // A late or unknown id is only logged.
            if (request == null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY cashierpay response {id} matches no pending request");
                return;
            }
            // Converts the PATHWAY payload straight into the processor response and hands it to
            // the waiting session.
            request.SetCashierResponse(s.ToObject<ProcessorResponseParam>());
        }

        private static void PathwayConnector_PathwayErrorReceived(PathwayHeader header)
        {
            PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY error {header.result} for message {header.id}");
            var request = TakePendingCashierRequest(header.id);
            if (request != null)
            {
                // Delivers a PATHWAY error for a pending request as an UnableToConnectToService
                // response whose verbiage carries the PATHWAY result.
                request.SetCashierResponse(new ProcessorResponseParam
                {
                    ResponseCode = ((int)BeldeTra.ResponseCodes.UnableToConnectToService).ToString(),
                    Verbiage = $"PATHWAY error {header.result}"
                });
            }
        }

        /// <summary>
        /// A TablePay request from a terminal over PATHWAY: relayed to the service; the answer goes back
        /// length-prefixed, as the passthrough sends it to a local terminal.
        /// </summary>
        private static string PathwayConnector_TablePayRequestReceived(JObject request)
        {
            var response = new TablePayConnector().SendTablePayRequestToService(request.ToObject<TablePayRequest>(), true).Xml;
            // Prefixes the reply with its length as at least six zero-padded digits, so a
            // 245-character reply is sent as "000245" followed by the XML. PadLeft never
            // truncates, so a reply of a million characters or more gets a longer prefix.
            return response.Length.ToString().PadLeft(6, '0') + response;
        }

        #endregion

        private static void MsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.Data:
                    // The return value becomes the reply to the client, including the empty string
                    // given on failure.
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.Error:
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.ClientDisconnect:
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        private static void RemoveClientToken(String tokenID)
        {
            try
            {
                lock (m_oClientTokensInstance)
                {
                    // Walks backwards so RemoveAt does not shift entries not yet visited. A null
                    // or empty token matches every session.
                    for (int count = m_oClientTokensInstance.Count - 1; count >= 0; count--)
                    {
                        if (String.IsNullOrEmpty(tokenID) || ((RequestProcessing)m_oClientTokensInstance[count]).TokenID == tokenID)
                        {
                            ((RequestProcessing)m_oClientTokensInstance[count]).Dispose();
                            m_oClientTokensInstance.RemoveAt(count);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception ends the sweep, and only its message is logged.
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }

        private static String ProcessMessage(String requestData, String clientTokenID)
        {
            // Created before the try, one session per message. It is tagged with the client token
            // so that a disconnect can dispose it.
            RequestProcessing _oRequestProcessing = new RequestProcessing();
            try
            {
                _oRequestProcessing.TokenID = clientTokenID;
                _oRequestProcessing.m_intLogProc = _loggingLevel;
                lock (m_oClientTokensInstance) m_oClientTokensInstance.Add(_oRequestProcessing);

                return _oRequestProcessing.ProcessMessage(requestData);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                // On failure the client gets an empty reply; a session already added stays listed
                // until disconnect or shutdown.
                return "";
            }
        }
    }
}
