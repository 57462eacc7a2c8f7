/*
 * Starts a payment message service from one pipe-separated launch argument. It parses the listen
 * port, logging level and named settings, and may set up a TablePay connector. The connector is
 * either a cloud connection or a local TCP listener, and both hand JSON requests to one shared
 * FendazoTablePayController. The app then listens on the port for messages through a MsgSvr. Each
 * synchronous request gets its own RequestProcessing instance, held in a shared list by client
 * token so a KillService message or shutdown can dispose it. The static constructor hooks assembly
 * resolution and fatal-exception logging before Main's body runs.
 */
using ZenbeVia;
using System;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Collections;
using System.Windows.Forms;
using System.Threading;
using ca.renvolia.TablePay;
using ca.renvolia.paymentprocessors.Fendazo;
using static ca.renvolia.SynoRex.RenvoliaPlatform;
using System.Net;
using System.Text.RegularExpressions;
using PayLTool;

namespace Fendazo5000
{
    static class Program
    {
        /// <summary>
        /// Set from the tenth pipe field (index 9) and copied onto every RequestProcessing before
        /// it handles a message. A field that does not parse resets it to 0, because TryParse
        /// writes 0 on failure.
        /// </summary>
        internal static int _loggingLevel = 0;
        /// <summary>
        /// Holds live RequestProcessing instances. ProcessMessage adds to it and RemoveClientToken
        /// removes from it. The list is non-generic, so entries are cast back to RequestProcessing
        /// when removed.
        /// </summary>
        private static ArrayList m_oClientTokensInstance = new ArrayList();
        /// <summary>
        /// Created only when TablePay is enabled and its IP and port pass the checks in Main; both
        /// connector handlers forward to it.
        /// </summary>
        internal static FendazoTablePayController _fendazoTablePayController;
        /// <summary>
        /// At most one of these two listeners is assigned, chosen by _tablePayHostLocale in Main.
        /// </summary>
        internal static FendazoConnector_Local _tablePayListener_Local = null;
        internal static FendazoConnector_Cloud _tablePayListener_Cloud = null;
        /// <summary>
        /// Stays LOCAL when tablepayhostlocale is missing or not a number.
        /// </summary>
        internal static TablePayHostLocales _tablePayHostLocale = TablePayHostLocales.LOCAL;

        /// <summary>
        /// Registers the resolver and the two fatal-exception loggers so they are in place before
        /// Main's body runs.
        /// </summary>
        static Program()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(GetAssemblyPath);

            Application.ThreadException += new ThreadExceptionEventHandler(Application_ThreadException);
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
        }

        /// <summary>
        /// Passes the local listener's JSON unchanged to the controller with an empty second
        /// argument and returns the controller's reply as the response.
        /// </summary>
        private static string _tablePayListener_Local_OnProcessFendazoTablePayRequest(string jsonData)
        {
            return _fendazoTablePayController.ProcessFendazoRequest(jsonData, "");
        }

        /// <summary>
        /// Does the same for the cloud connection, sharing the same controller instance.
        /// </summary>
        private static string _tablePayListener_Cloud_OnProcessFendazoTablePayRequest(string jsonData)
        {
            return _fendazoTablePayController.ProcessFendazoRequest(jsonData, "");
        }

        /// <summary>
        /// Writes the exception and one level of inner exception to the log file only, and does not
        /// rethrow or set an exit code.
        /// </summary>
        private static void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            if (e != null && e.Exception != null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, String.Format("FATAL THREAD EXCEPTION => {0}", e.Exception.ToString()));
                if (e.Exception.InnerException != null)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, String.Format("FATAL THREAD EXCEPTION (INNER EXCEPTION) => {0}", e.Exception.InnerException.ToString()));
                }
            }
            else
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "FATAL THREAD EXCEPTION (ThredExceptionEventArgs is NULL)");
            }
        }

        /// <summary>
        /// Logs the same way as the thread handler, but for exceptions raised on any thread in the
        /// domain.
        /// </summary>
        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            if (e != null && e.ExceptionObject != null)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, String.Format("FATAL UNHANDLED EXCEPTION => {0}", (e.ExceptionObject as Exception).ToString()));
                if ((e.ExceptionObject as Exception).InnerException != null)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, String.Format("FATAL UNHANDLED EXCEPTION (INNER EXCEPTION) => {0}", (e.ExceptionObject as Exception).InnerException.ToString()));
                }
            }
            else
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, "FATAL UNHANDLED EXCEPTION (UnhandledExceptionEventArgs is NULL)");
            }
        }

        /// <summary>
        /// Resolves an assembly by its simple name plus ".dll", looking two folders above the
        /// executable's folder and then three. For example, if the executable is in
        /// C:\app\bin\Release, it tries C:\app\Foo.dll and then C:\Foo.dll.
        /// </summary>
        static Assembly GetAssemblyPath(object sender, ResolveEventArgs args)
        {
            string _assemblyPath = Path.Combine(
                    Directory.GetParent(
                        Directory.GetParent(
                            Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                        ).FullName
                    ).FullName,
                    new AssemblyName(args.Name).Name + ".dll"
                );

            if (!File.Exists(_assemblyPath))
            {
                /// Appdomain started from root, go one further
                _assemblyPath = Path.Combine(
                    Directory.GetParent(
                        Directory.GetParent(
                            Directory.GetParent(
                                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                            ).FullName
                        ).FullName
                    ).FullName,
                    new AssemblyName(args.Name).Name + ".dll"
                );
            }

            // Returning null tells the runtime this resolver could not supply the assembly, so the
            // original load failure stands.
            if (!File.Exists(_assemblyPath))
            {
                /// Dll not found!
                return null;
            }

            return Assembly.LoadFrom(_assemblyPath);
        }


        [STAThread]
        static void Main(string[] args)
        {
            // These keep their defaults when a named setting is absent: port 0 and empty strings.
            int _port2Listen = 0;
            string _apiId = string.Empty, _merchantId = string.Empty, _gatewayServer = string.Empty;

            Func<string, string> _getValue;
            _getValue = ((param) =>
                {
                    // The text after the first '=' is kept, so a value that itself contains '='
                    // (such as base64 padding) stays whole. A missing or null parameter gives an empty string.
                    return (!string.IsNullOrWhiteSpace(param)) && (param.Contains('=')) ? param.Substring(param.IndexOf('=') + 1) : string.Empty;
                });

            try
            {
                // All settings arrive as a single argument, such as
                // "9000|apiauthkey=abc|merchantid=42|...", so any other argument count ends
                // startup with exit code -1.
                if (args.Length != 1)
                {
                    /// Invalid parameters
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(1).");
                    Environment.ExitCode = -1;
                    return;
                }

                string[] _startUpParams = args[0].Split('|');
                // The port and logging level are read by position (fields 0 and 9), so the first
                // field must be an integer and at least two fields are required.
                if (_startUpParams.Length >= 2)
                {
                    if (!Int32.TryParse(_startUpParams[0], out _port2Listen))
                    {
                        /// Invalid parameters
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid local port value");
                        Environment.ExitCode = -1;
                        return;
                    }

                    if (_startUpParams.Length >= 10)
                    {
                        /// Set the logging level
                        Int32.TryParse(_startUpParams[9], out _loggingLevel);
                    }
                }
                else
                {
                    /// Invalid parameters
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, "Invalid launch parameter(2)");
                    Environment.ExitCode = -1;
                    return;
                }

                // Named settings are matched by a case-insensitive prefix in any field position,
                // and the first match wins. The value keeps its original case.
                _apiId = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("apiauthkey=")));
                _merchantId = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("merchantid=")));
                _gatewayServer = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("gcserver=")));

                /// Init TablePay connection
                var _enableTablePay = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("enabletablepay=")));
                // _getValue has already stripped the name and its '=', so this second Substring
                // leaves a "true"/"false" value unchanged. Convert.ToBoolean accepts only "true" or "false" in
                // any case. Any other text throws and ends startup through the outer catch.
                if (!string.IsNullOrWhiteSpace(_enableTablePay) && Convert.ToBoolean(_enableTablePay.Substring(_enableTablePay.LastIndexOf('=') + 1)))
                {
                    // The host IP and port are not checked here. IPAddress.Parse and
                    // Convert.ToInt32 below throw on empty or malformed values, which ends startup
                    // through the outer catch with exit code -1.
                    var _tablePayHostIp = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepayhostip=")));
                    var _tablePayHostPort = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepayhostport=")));
                    var _tablePayIp = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepayip=")));
                    var _tablePayPort = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepayport=")));
                    var _tablePayComType = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepaycomtype=")));
                    var _tablePayHostLocaleValue = _getValue(_startUpParams.FirstOrDefault(x => x.ToLower().StartsWith("tablepayhostlocale=")));

                    // Only tablepayip and tablepayport are required, and the port must be digits
                    // only. If the check fails, a log line is written, startup continues, and no
                    // TablePay connector is created.
                    if (string.IsNullOrWhiteSpace(_tablePayIp) || string.IsNullOrWhiteSpace(_tablePayPort) || !Regex.IsMatch(_tablePayPort, @"^[0-9]+$"))
                    {
                        /// Configuration for TablePay is wrong/incomplete

                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, "TablePay enabled, but one or more required values not provided");
                    }
                    else
                    {
                        // The controller is created before the locale is chosen, so it exists even
                        // when the cloud branch rejects its credentials.
                        _fendazoTablePayController = new FendazoTablePayController();

                        int _locale = 0;
                        // A numeric value is cast straight to the enum. A number that matches
                        // neither CLOUD nor LOCAL passes through the switch, and no connector is
                        // created.
                        if (Int32.TryParse(_tablePayHostLocaleValue, out _locale))
                            _tablePayHostLocale = (TablePayHostLocales)_locale;

                        // Both locales reach the service's TablePay host at the launch's tablepayhostip/tablepayhostport.
                        TablePayConnector._tablePayHostIpAddress = IPAddress.Parse(_tablePayHostIp);
                        TablePayConnector._tablePayHostPort = Convert.ToInt32(_tablePayHostPort);

                        switch (_tablePayHostLocale)
                        {
                            case TablePayHostLocales.CLOUD:
                                {
                                    // The cloud locale needs both merchantid and apiauthkey.
                                    // Without them only a log line is written, and the message
                                    // listener still starts.
                                    if (string.IsNullOrWhiteSpace(_merchantId) || string.IsNullOrWhiteSpace(_apiId))
                                    {
                                        PayLLogger.WriteLog(PayLLogger.LogType.FILE_CONSOLE, "Merchant Id and API ID is required configured as Cloud locale");
                                    }
                                    else
                                    {
                                        FendazoConnector_Cloud.ApiId = _apiId;
                                        FendazoConnector_Cloud.MerchantId = _merchantId;

                                        // gcserver replaces the cloud host address only when it is
                                        // given.
                                        if(!string.IsNullOrEmpty(_gatewayServer))
                                            FendazoConnector_Cloud.CloudHostAddress = _gatewayServer;

                                        _tablePayListener_Cloud = new FendazoConnector_Cloud();
                                        // The connection is initialized, and then the handler is
                                        // attached that routes incoming TablePay requests to the
                                        // controller.
                                        _tablePayListener_Cloud.InitializeCloudConnection();
                                        _tablePayListener_Cloud.OnProcessFendazoTablePayRequest += new FendazoConnector_Cloud.ProcessFendazoTablePayRequest(_tablePayListener_Cloud_OnProcessFendazoTablePayRequest);

                                        PayLLogger.WriteLog(PayLLogger.LogType.FILE_CONSOLE, "TablePay enabled (Cloud)");
                                    }

                                    break;
                                }
                            case TablePayHostLocales.LOCAL:
                                {
                                    // The listen port passed the digits-only check, but a digit
                                    // string beyond the Int32 range still makes Convert.ToInt32
                                    // throw, which ends startup through the outer catch.
                                    _tablePayListener_Local = new FendazoConnector_Local();

                                    // The listener binds on all interfaces. The host IP and port
                                    // are set on TablePayConnector statics before the switch.
                                    _tablePayListener_Local.InitializeTcpListener(IPAddress.Any, Convert.ToInt32(_tablePayPort));
                                    _tablePayListener_Local.OnProcessFendazoTablePayRequest += new FendazoConnector_Local.ProcessFendazoTablePayRequest(_tablePayListener_Local_OnProcessFendazoTablePayRequest);

                                    PayLLogger.WriteLog(PayLLogger.LogType.FILE_CONSOLE, "TablePay enabled (Local)");

                                    break;
                                }
                        }
                    }
                }

                // Start Listener
                MsgSvr _appMessageListener = new MsgSvr();
                // The handler is attached and the port is set before Listen4Request, so the
                // listener starts fully configured.
                _appMessageListener.MessageProcessor += new EventHandler<MsgDataEvent>(MsgListener_MessageProcessor);
                _appMessageListener.PortToListen = _port2Listen;
                _appMessageListener.Listen4Request(false);

                System.Environment.ExitCode = 0;
                // An empty token makes RemoveClientToken dispose and clear every tracked instance
                // once Listen4Request has returned.
                RemoveClientToken("");
            }
            catch (Exception ex)
            {
                // Any failure during startup or listening is logged, and the process exits with
                // code -1.
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                System.Environment.ExitCode = -1;
                return;
            }
        }

        private static void MsgListener_MessageProcessor(object sender, MsgDataEvent e)
        {
            // Only SyncReq produces a response value. Notifications are logged, kill requests
            // dispose the token's instances, and any other type goes to the debug log.
            switch (e.EventType)
            {
                case MsgDataEvent.MsgType.SyncReq:
                    e.ResponseValue = ProcessMessage(e.MsgValue, e.ClientToken);
                    break;
                case MsgDataEvent.MsgType.MsgNotify:
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, e.MsgValue);
                    break;
                case MsgDataEvent.MsgType.KillService:
                    // An empty ClientToken here would remove every tracked instance, not just one
                    // client's.
                    RemoveClientToken(e.ClientToken);
                    break;
                default:
                    PayLLogger.WriteDebugMsg(e.MsgValue);
                    break;
            }
        }

        /// <summary>
        /// A null or empty tokenID disposes all instances. Any other value disposes only those
        /// whose TokenID matches exactly.
        /// </summary>
        private static void RemoveClientToken(String tokenID)
        {
            try
            {
                if (m_oClientTokensInstance.Count > 0)
                {
                    if (String.IsNullOrEmpty(tokenID))
                    {
                        //remove all
                        try
                        {
                            // If a Dispose throws, the inner catch swallows the error and Clear is
                            // skipped, so the list keeps every entry.
                            for (int count = 0; count < m_oClientTokensInstance.Count; count++)
                            {
                                ((RequestProcessing)m_oClientTokensInstance[count]).Dispose();
                            }
                            m_oClientTokensInstance.Clear();
                        }
                        catch { }
                    }
                    else
                    {
                        //remove selected tokens
                        try
                        {
                            // The loop walks backwards so RemoveAt does not shift indexes still to
                            // be visited. For example, removing A from [A,B,A] takes index 2,
                            // keeps index 1, then takes index 0.
                            for (int count = m_oClientTokensInstance.Count - 1; count >= 0; count--)
                            {
                                if (((RequestProcessing)m_oClientTokensInstance[count]).TokenID == tokenID)
                                {
                                    ((RequestProcessing)m_oClientTokensInstance[count]).Dispose();
                                    m_oClientTokensInstance.RemoveAt(count);
                                }
                            }
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged; the stack trace is not.
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex.Message);
            }
        }

        /// <summary>
        /// Handles one synchronous request and returns the response text, or an empty string if
        /// processing throws.
        /// </summary>
        private static String ProcessMessage(String requestData, String clientTokenID)
        {
            ProcessorRequestParamCrDB _reqParams = new ProcessorRequestParamCrDB();
            _reqParams.DeSerializeXMLRequest(requestData);
            RequestProcessing _oRequestProcessing = null;
            String _responseData = String.Empty;

            try
            {
                if (_oRequestProcessing == null)
                {
                    // Each call creates a fresh instance tagged with the caller's token and
                    // tracked, so KillService or shutdown can dispose it later.
                    _oRequestProcessing = new RequestProcessing();
                    _oRequestProcessing.TokenID = clientTokenID;
                    m_oClientTokensInstance.Add(_oRequestProcessing);
                }
                _oRequestProcessing._loggingLevel = _loggingLevel;
                _responseData = _oRequestProcessing.ProcessMessage(requestData);

                // If processing sets TokenID to "-1", the instance is disposed and untracked at
                // once. Otherwise it stays in the list until its token is removed.
                if (_oRequestProcessing.TokenID == "-1")
                {
                    _oRequestProcessing.Dispose();
                    m_oClientTokensInstance.Remove(_oRequestProcessing);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, ex);
                // On failure the caller gets an empty response, and an instance added before the
                // throw stays in the list.
                return "";
            }
            finally
            {
                // This clears only the local reference; the list still holds the instance unless
                // it was removed above.
                _oRequestProcessing = null;
            }
            return _responseData;
        }
    }
}
