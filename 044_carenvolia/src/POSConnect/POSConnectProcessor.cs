/*
 * Runs a TCP listener that takes requests from a point-of-sale system, hands each one to a POS
 * interface object and writes the XML response back on the same socket. Init calls
 * InitInterfaceListener, which first runs LoadSettings to pick the port and active interface from
 * an XML settings file. If the file is missing or incomplete, it reads them from the database and
 * writes them back to the file through ConvertPOSConnectSettings, and only then starts listening.
 * The accept callback re-arms itself before it calls ProcessRequest, so requests can run at the
 * same time. OnNotifyActivty needs a subscriber before Init and OnTransactionReceived one before
 * the first request, because raising either with none throws.
 */
#region References

using ca.renvolia.POS;
using ca.renvolia.POS.ThirdPartyPOS;
using ca.renvolia.EvriBex;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;

#endregion

namespace ca.renvolia.POSConnect
{
    /// <summary>
    /// Communicates with the parameterized POS and sends/retreives data about the transaction
    /// </summary>
    internal class POSConnectProcessor
    {
        #region 'Constants

        /// <summary>
        /// Static, so it is shared by every processor; Program sets it to true for the /diagnostics
        /// argument.
        /// </summary>
        public static bool DIAGNOSTICS = false;

        #endregion

        #region 'Properties & Members

        /// <summary>
        /// Interface that will be used to communicate with the POS for this transaction
        /// </summary>
        private POSInterfaces _activeInterface;
        /// <summary>
        /// Set by LoadSettings; ProcessRequest switches on it to decide which POS object handles a
        /// request.
        /// </summary>
        public POSInterfaces ActiveInterface
        {
            get { return _activeInterface; }
        }

        /// <summary>
        /// Created in InitInterfaceListener; ListenForRequests compares the callback's listener
        /// against this field, so a listener that is no longer this one stops re-arming.
        /// </summary>
        private TcpListener _listener;
        /// <summary>
        /// Comes from POSCONNECT_PORT in the INI file or from the database; InitInterfaceListener
        /// refuses to start when it is zero or negative.
        /// </summary>
        private int         _listenerPort;

        /// <summary>
        /// Determines if information about the messages received and the messages responded to with
        /// are logged to the POSConnect Interface Window
        /// </summary>
        private bool _verboseLogging;

        /// <summary>
        /// Static counter of requests in flight across all instances: ProcessRequest increments it
        /// on entry and decrements it in its finally block.
        /// </summary>
        public static int ActiveTransactions = 0;

        /// <summary>
        /// Static; Program sets it when an argument starts with /forcetranslogging.
        /// </summary>
        public static bool ForceTransLogging = false;

        #endregion

        #region 'Delegates & Raising the Events

        /// <summary>
        /// The critical flag marks messages that Init sends during startup; most other callers
        /// leave it at false.
        /// </summary>
        public delegate void NotifyActivity(string activityText, bool critical);
        public event NotifyActivity OnNotifyActivty;
        /// <summary>
        /// Throws when nothing is subscribed, and most callers sit inside try blocks whose catch
        /// calls this method again, so a missing subscriber surfaces as an exception out of that
        /// catch.
        /// </summary>
        internal virtual void RaiseNotifyActivity(string activityText, bool critical = false)
        {
            if (OnNotifyActivty != null)
            {
                OnNotifyActivty(activityText, critical);
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to POSConnectProcessor.OnNotifyActivty");
            }
        }

        public delegate void TransactionReceived();
        public event TransactionReceived OnTransactionReceived;
        /// <summary>
        /// Raised once per request in ProcessRequest after the payload is parsed; with no
        /// subscriber it throws, the outer catch there logs it, and no response is sent.
        /// </summary>
        internal virtual void RaiseTransactionReceived()
        {
            if (OnTransactionReceived != null)
            {
                OnTransactionReceived();
            }
            else
            {
                throw new NotImplementedException("Processor must subscribe to POSConnectProcessor.RaiseTransactionReceived");
            }
        }

        #endregion

        #region 'Public properties

        /// <summary>
        /// Determines if a listener has successfully been established to listen for requests
        /// from the POS
        /// </summary>
        public static bool IsRunning { get; set; }
        public static bool IsStopped { get; set; }
        /// <summary>
        /// Static and set only by Shutdown in this class.
        /// </summary>
        public static bool IsShutdown { get; set; }

        /// <summary>
        /// Starts at 1 and is replaced by POSCONNECT_LOGTABLEPAY when that value parses as an
        /// integer; it is passed to each POS_JalsaLixPOS and written back by
        /// ConvertPOSConnectSettings.
        /// </summary>
        private int _tablepayLogging = 1;

        /// <summary>
        /// Determines if a request is waiting to be processed
        /// </summary>
        public bool HasPendingConnection
        {
            // Needs the listener that InitInterfaceListener creates; before Init the field is
            // still null.
            get { return _listener.Pending(); }
        }

        /// <summary>
        /// Write-only; when true, ProcessRequest also logs the full request and response XML.
        /// </summary>
        public bool VerboseLogging
        {
            set { _verboseLogging = value; }
        }

        #endregion

        #region 'Constructor and destructor

        /// <summary>
        /// Does no setup; the listener and settings are prepared only when Init is called.
        /// </summary>
        public POSConnectProcessor()
        {
        }

        /// <summary>
        /// Cleans up the connection to the active interface
        /// </summary>
        ~POSConnectProcessor()
        {
            //Release COM object for JalsaLixPOS
            if (_activeInterface == POSInterfaces.JalsaLixPOS)
                POS_JalsaLixPOS.CloseCOMConnection();
        }

        #endregion

        #region 'Public methods

        /// <summary>
        /// Initialize general settings and the communication between this POS-Connect application and
        /// the POS that will be used for the transaction
        /// </summary>
        public bool Init()
        {
            // The result is the listener's result: false when the port is missing or starting the
            // listener threw.
            if (!InitInterfaceListener())
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// IsRunning is cleared before the listener stops, so the pending accept callback sees it
        /// as false and does not re-arm; any exception that callback then gets is caught and
        /// reported there.
        /// </summary>
        public void Shutdown()
        {
            IsRunning = false;

            if (_listener != null)
            {
                _listener.Stop();
            }

            IsShutdown = true;
        }

        /// <summary>
        /// Writes the POSConnect settings to the INI file
        /// </summary>
        private void ConvertPOSConnectSettings(string ip, int port, bool enableSSL, string interfceSubtype, int TablepayLog)
        {
            // Called from LoadSettings only when the settings came from the database, so that
            // later starts can read them from the file.
            try
            {
                // The file sits under the common application data folder; despite its .ini name,
                // its contents are parsed as XML.
                string sIniPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), 
                    "Renvolia",
                    "Renvolia",
                    "renvolia.ini");

                XmlDocument xd = new XmlDocument();

                // An existing file is parsed as a whole, and invalid XML lands in the catch below;
                // otherwise a new document gets an empty Settings root.
                if (File.Exists(sIniPath))
                    xd.InnerXml = File.ReadAllText(sIniPath);
                else
                    xd.AppendChild(xd.CreateElement("Settings"));

                var xSettings = xd["Settings"];

                // Each setting is created only if it is missing and then overwritten, so other
                // elements already in the file are kept.
                if (xSettings["POSCONNECT_IP"] == null)
                    xSettings.AppendChild(xd.CreateElement("POSCONNECT_IP"));
                xSettings["POSCONNECT_IP"].InnerText = ip;

                if (xSettings["POSCONNECT_PORT"] == null)
                    xSettings.AppendChild(xd.CreateElement("POSCONNECT_PORT"));
                xSettings["POSCONNECT_PORT"].InnerText = port.ToString();

                if (xSettings["POSCONNECT_ENABLESSL"] == null)
                    xSettings.AppendChild(xd.CreateElement("POSCONNECT_ENABLESSL"));
                // bool.ToString writes True or False, which Boolean.TryParse in LoadSettings reads
                // back.
                xSettings["POSCONNECT_ENABLESSL"].InnerText = enableSSL.ToString();

                if (xSettings["POSCONNECT_INTERFACE"] == null)
                    xSettings.AppendChild(xd.CreateElement("POSCONNECT_INTERFACE"));
                xSettings["POSCONNECT_INTERFACE"].InnerText = interfceSubtype;

                if (xSettings["POSCONNECT_LOGTABLEPAY"] == null)
                    xSettings.AppendChild(xd.CreateElement("POSCONNECT_LOGTABLEPAY"));
                xSettings["POSCONNECT_LOGTABLEPAY"].InnerText = TablepayLog.ToString();

                // Inserts a line break between every pair of adjacent tags so the saved file has
                // one element per line.
                File.WriteAllText(sIniPath, xd.InnerXml.Replace("><", ">\r\n<"));

                RaiseNotifyActivity("Settings successfully converted to INI file");
            }
            catch (Exception ex)
            {
                // Failures are only reported, so LoadSettings carries on with the database values
                // already set.
                RaiseNotifyActivity("Error converting settings to INI file: " + ex.ToString());
            }
        }

        /// <summary>
        /// Initializes the TCP listener on the port and any other settings that we require to listen for requests from the POS
        /// </summary>
        private bool InitInterfaceListener()
        {
            bool bSuccess = true;

            try
            {
                RaiseNotifyActivity("Initializing Listener...", true);
                RaiseNotifyActivity("Loading Settings...", true);
                // LoadSettings catches its own exceptions, so a failure there shows up here only
                // as a port that is still zero.
                LoadSettings();

                if (_listenerPort <= 0)
                {
                    RaiseNotifyActivity("Listener Port not configured", true);
                    return false;
                }

                // Set before the listener starts so that the first accept callback can re-arm
                // itself.
                IsRunning = true;

                // Binds to every local address on the port; the IP read from the settings plays no
                // part in binding.
                _listener = new TcpListener(IPAddress.Any, _listenerPort);

                _listener.Start();
                // The listener is passed as async state so the callback knows which listener
                // accepted the client.
                _listener.BeginAcceptTcpClient(ListenForRequests, _listener);

                RaiseNotifyActivity(string.Format("Initialization Complete, listening for requests on port {0}", _listenerPort), true);
            }
            catch (Exception ex)
            {
                RaiseNotifyActivity(string.Format("Initializing Listener: Exception Thrown => {0}", ex), true);
                bSuccess = false;
            }

            return bSuccess;
        }

        /// <summary>
        /// Receives a request over a tcp connection with the POS system
        /// </summary>
        private void ListenForRequests(IAsyncResult asyncResult)
        {
            try
            {
                TcpListener listener = (TcpListener)asyncResult.AsyncState;
                TcpClient tcpConnection;
                // The finally re-arms even when EndAcceptTcpClient throws, so one bad accept does
                // not stop listening, and re-arming before ProcessRequest lets the next client
                // connect while this one is handled.
                try
                {
                    tcpConnection = listener.EndAcceptTcpClient(asyncResult);
                }
                finally
                {
                    if (IsRunning && listener == _listener)
                        listener.BeginAcceptTcpClient(ListenForRequests, listener);
                }

                // A null or already-disconnected client is dropped without a response.
                if (tcpConnection != null && tcpConnection.Connected)
                {
                    ProcessRequest(tcpConnection);
                }
            }
            catch (Exception ex)
            {
                // Reported as non-critical; by this point the listener has already been re-armed.
                RaiseNotifyActivity(string.Format("Exception: {0}", ex), false);
            }
        }

        /// <summary>
        /// Loads the POSConnect settings
        /// </summary>
        private void LoadSettings()
        {
            // Fills _listenerPort, _activeInterface, _tablepayLogging and, for POSitouch, several
            // static paths, using the INI file when it has IP, port, SSL and interface, and the
            // database otherwise.
            try
            {
                string sIniPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),  
                    "Renvolia",
                    "Renvolia",
                    "renvolia.ini");

                // Falls back to a file next to the executable only when the shared one is missing;
                // any error during this check keeps the shared path.
                try
                {
                    if (!File.Exists(sIniPath))
                        sIniPath = System.IO.Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "renvolia.ini");
                }
                catch (Exception)
                {
                }

                XmlDocument xd = new XmlDocument();

                bool bIniLoaded = false;

                // Null means not found or not parseable; all four of IP, port, SSL and interface
                // must be non-null for the INI file to be used.
                string sIp = null;
                int? nPort = null;
                bool? bEnableSSL = null;
                string sInterfceSubtype = null;
                POSInterfaces? poiInterface = null;

                if (File.Exists(sIniPath))
                {
                    xd.InnerXml = File.ReadAllText(sIniPath);

                    if (xd["Settings"] != null)
                    {
                        if (xd["Settings"]["POSCONNECT_IP"] != null)
                            sIp = xd["Settings"]["POSCONNECT_IP"].InnerText;

                        if (xd["Settings"]["POSCONNECT_PORT"] != null)
                        {
                            // A port that does not parse leaves nPort null, which sends
                            // LoadSettings to the database instead.
                            int nTempPort = 0;
                            if (Int32.TryParse(xd["Settings"]["POSCONNECT_PORT"].InnerText, out nTempPort))
                                nPort = nTempPort;
                        }

                        // Applied whenever it parses, even if the INI file is later rejected for
                        // missing other settings.
                        if (xd["Settings"]["POSCONNECT_LOGTABLEPAY"] != null)
                        {
                            int nTempLogTablePay = 1;
                            if (Int32.TryParse(xd["Settings"]["POSCONNECT_LOGTABLEPAY"].InnerText, out nTempLogTablePay))
                                _tablepayLogging = nTempLogTablePay;
                        }

                        if (xd["Settings"]["POSCONNECT_ENABLESSL"] != null)
                        {
                            bool bTempEnableSSL = false;
                            if (Boolean.TryParse(xd["Settings"]["POSCONNECT_ENABLESSL"].InnerText, out bTempEnableSSL))
                                bEnableSSL = bTempEnableSSL;
                        }

                        if (xd["Settings"]["POSCONNECT_INTERFACE"] != null)
                        {
                            sInterfceSubtype = xd["Settings"]["POSCONNECT_INTERFACE"].InnerText;

                            // Matching is exact and case-sensitive: for example PIXEL gives
                            // JalsaLixPOS, UNIVERSAL gives IngenicoPAT, and a lowercase jalsalix
                            // falls to Undefined.
                            switch (sInterfceSubtype)
                            {
                                case("JALSALIX"):
                                case("PIXEL"):
                                    poiInterface = POSInterfaces.JalsaLixPOS;
                                    break;
                                case("STD"):
                                    poiInterface = POSInterfaces.RenvoliaIP;
                                    break;
                                case("SIMP"):
                                    poiInterface = POSInterfaces.MaitreD;
                                    break;
                                case("BRIVIVO"):
                                case("UNIVERSAL"): //legacy support
                                case("RMPOS"): //legacy support
                                    poiInterface = POSInterfaces.IngenicoPAT;
                                    break;
                                // POSitouch also reads a reprint count and four request and
                                // response paths into static members; these are applied before the
                                // completeness check below, so they take effect even if the
                                // database is used afterwards.
                                case("POSITOUCH"):
                                    RaiseNotifyActivity("Settings set for POSitouch");
                                    poiInterface = POSInterfaces.POSitouch;

                                    int nAutoReprintCheckCopies = 0;
                                    if (xd["Settings"]["POSCONNECT_POSITOUCH_XML_AUTOREPRINTCHECKCOPIES"] != null && Int32.TryParse(xd["Settings"]["POSCONNECT_POSITOUCH_XML_AUTOREPRINTCHECKCOPIES"].InnerText, out nAutoReprintCheckCopies))
                                        POS_POSitouch.UpdateOrder.AutoReprintCheckCopies = nAutoReprintCheckCopies;

                                    if (xd["Settings"]["POSCONNECT_POSITOUCH_XML_ORDERREQUESTS"] != null)
                                        AbstractPOS.OrderRequestPath = xd["Settings"]["POSCONNECT_POSITOUCH_XML_ORDERREQUESTS"].InnerText;

                                    if (xd["Settings"]["POSCONNECT_POSITOUCH_XML_ORDERRESPONSES"] != null)
                                        AbstractPOS.OrderResponsePath = xd["Settings"]["POSCONNECT_POSITOUCH_XML_ORDERRESPONSES"].InnerText;

                                    if (xd["Settings"]["POSCONNECT_POSITOUCH_XML_CHECKREQUESTS"] != null)
                                        AbstractPOS.OpenChecksRequestPath = xd["Settings"]["POSCONNECT_POSITOUCH_XML_CHECKREQUESTS"].InnerText;

                                    if (xd["Settings"]["POSCONNECT_POSITOUCH_XML_CHECKRESPONSES"] != null)
                                        AbstractPOS.OpenChecksResponsePath = xd["Settings"]["POSCONNECT_POSITOUCH_XML_CHECKRESPONSES"].InnerText;
                                    
                                    break;
                                default:
                                    // Undefined, like RenvoliaIP, MaitreD and IngenicoPAT, is not
                                    // handled by ProcessRequest, which returns early for them.
                                    poiInterface = POSInterfaces.Undefined;
                                    break;
                            }
                        }

                        // poiInterface.Value cannot fail here, because a non-null interface string
                        // means the switch above has assigned some value, Undefined included.
                        if (sIp != null && nPort != null && bEnableSSL != null && sInterfceSubtype != null)
                        {
                            bIniLoaded = true;
                            _listenerPort = nPort.Value;
                            _activeInterface = poiInterface.Value;
                            RaiseNotifyActivity(string.Format("Settings loaded from INI: Interface: {0}, Port: {1}", _activeInterface.ToString(), _listenerPort.ToString()));
                        }
                    }
                }

                //Stop-gap until set IP and SSL is all set up in the INI settings
                if (!bIniLoaded)
                {
                    // Database fallback: the port and interface come from DBConnector, while IP
                    // and SSL get fixed values.
                    _listenerPort = DBConnector.GetPOSConnectListenerPort();
                    _activeInterface = DBConnector.GetActivePOSInterface();
                    sIp = "127.0.0.1";
                    bEnableSSL = false;

                    RaiseNotifyActivity(string.Format("Settings loaded from DATABASE: Interface: {0}, Port: {1}", _activeInterface.ToString(), _listenerPort.ToString()));

                    // Writes these values to the INI file so the next start can load from it; the
                    // interface string comes from the database, not from _activeInterface.
                    ConvertPOSConnectSettings(sIp, _listenerPort, bEnableSSL.Value, DBConnector.GetInterfaceSubtype(), _tablepayLogging);
                }
            }
            catch (Exception ex)
            {
                // Only reported; InitInterfaceListener then decides based on whatever port was
                // set.
                RaiseNotifyActivity(string.Format("Exception Loading Settings: {0}", ex));
            }
        }

        /// <summary>
        /// Processes the requests received from the POS and sends the response
        /// </summary>
        internal void ProcessRequest(TcpClient connection, string requestXml = null)
        {
            // Matched by the decrement in finally, which also runs on the early returns below.
            ActiveTransactions++;

            try
            {
                string xmlPayload;

                bool bTimedOut = false;
                bool bIsFastJalsaLixRequest = false;
                // The read deadline is 1500 seconds, i.e. 25 minutes after the request starts.
                DateTime dtExpiry = DateTime.Now.AddSeconds(1500);

                // With requestXml given, the socket is not read and the method returns before
                // sending anything, but the finally still closes connection, so it must not be
                // null.
                if (!String.IsNullOrWhiteSpace(requestXml))
                    xmlPayload = requestXml;
                else
                {
                    bIsFastJalsaLixRequest = false;

                    //Retrieve the POS request
                    StringBuilder sb = new StringBuilder();

                    // Framed requests start with a 6-character decimal length, for example 000245
                    // for a 245-byte body.
                    var payloadLengthBuffer = new Byte[6];
                    connection.Client.Receive(payloadLengthBuffer, 6, SocketFlags.None);

                    int nMessageLen = 0;
                    // If the prefix does not parse, the six bytes are discarded and nothing more
                    // is read, so the request is built from an empty string and the reply goes out
                    // unframed.
                    if (Int32.TryParse(Encoding.UTF8.GetString(payloadLengthBuffer), out nMessageLen))
                    {
                        //Expected length was successfully interpreted from payload
                        bIsFastJalsaLixRequest = true;

                        int nAccumulatedLen = 0;
                        var buffer = new Byte[1024];
                        // Reads up to 1024 bytes at a time until the declared length is reached,
                        // the peer closes (0 bytes), or the deadline passes; for example, 2500
                        // bytes take at least three reads.
                        do
                        {
                            int nBytesReceived = connection.Client.Receive(buffer);
                            if (nBytesReceived == 0)
                                break;
                            sb.Append(Encoding.UTF8.GetString(buffer, 0, nBytesReceived));
                            Array.Clear(buffer, 0, buffer.Length);
                            nAccumulatedLen += nBytesReceived;
                            if (nAccumulatedLen >= nMessageLen)
                                break;
                        }
                        while (DateTime.Now < dtExpiry);
                    }
                    else
                    {
                        RaiseNotifyActivity("Using Legacy Connection => Please update Renvolia POSConnect");
                    }

                    // Only this read path can set it; checked after the loop, so a request that
                    // finished just before the deadline still counts as on time.
                    bTimedOut = (DateTime.Now > dtExpiry);

                    xmlPayload = sb.ToString();

                    RaiseNotifyActivity("Received request");

                    if (_verboseLogging)
                        RaiseNotifyActivity(string.Format("Request XML: {0}", xmlPayload));
                }

                POSRequest posRequest = new POSRequest(xmlPayload);
                POSResponse posResponse = new POSResponse();

                RaiseTransactionReceived();

                // A late request is not processed; it gets the corrupt-message response,
                // overridden to ERROR_COMMUNICATION with a timeout message.
                if (bTimedOut)
                {
                    RaiseNotifyActivity(string.Format("Timed out Request XML received: {0}", xmlPayload));
                    posResponse = POSResponse.GetCorruptMessageResponse();
                    posResponse.ErrorCode = POS.ResultCodes.ERROR_COMMUNICATION;
                    posResponse.ErrorMessage = "Timed out receiving request";
                    RaiseNotifyActivity("Timed out - received message is invalid, incomplete or corrupt");
                }
				else if (posRequest.TransactionCode == POSRequest.TransactionCodes.Undefined)
                {
					// An Undefined transaction code gets the corrupt-message response with its own
					// message and is not passed to any POS object.
					RaiseNotifyActivity(string.Format("Invalid Request XML: {0}", xmlPayload));
                    posResponse = POSResponse.GetCorruptMessageResponse();
					posResponse.ErrorMessage = "Incoming Message Corrupt";
					RaiseNotifyActivity("Received message is invalid, incomplete or corrupt");
                }
                else
                {
                    RaiseNotifyActivity(string.Format("Processing request type: {0}", posRequest.TransactionCode.ToString()));

                    IPOS simpPOS = null;

                    bool closeCheck = false;

                    // Only JalsaLixPOS and POSitouch are handled; any other interface logs UNKNOWN
                    // INTERFACE and returns without sending a response, though the finally still
                    // closes the socket.
                    switch (ActiveInterface)
                    {
						case POSInterfaces.JalsaLixPOS:

                            RaiseNotifyActivity("Creating JalsaLixPOS interface");
                            // The JalsaLixPOS object gets the TablePay logging level loaded from
                            // settings.
                            simpPOS = new POS_JalsaLixPOS(_tablepayLogging);
						    ((POS_JalsaLixPOS)simpPOS).OnAnnounceLogging += POSConnectProcessor_OnAnnounceLogging;

						    break;

                        case POSInterfaces.POSitouch:
                            RaiseNotifyActivity("Creating POSitouch interface");
                            // For POSitouch, requests that carry payments skip the normal
                            // processing below.
                            closeCheck = true;
                            simpPOS = new POS_POSitouch();
						    ((POS_POSitouch)simpPOS).OnAnnounceLogging += POSConnectProcessor_OnAnnounceLogging;

						    break;

	                    default:
                            RaiseNotifyActivity("UNKNOWN INTERFACE");
                            return;
                    }

                    // When skipped, posResponse stays the default new POSResponse(), and closing
                    // is attempted only further down, for PostPaymentToPOS requests.
                    if(closeCheck && posRequest.PaymentResponseCollection.Count > 0)
                    {
                        RaiseNotifyActivity("Cash payment(s), will close check");
                    }
                        
                    else
                        posResponse = simpPOS.ProcessRequest(posRequest);
                
                    // Requests passed in as XML stop here, so they get none of the logging below
                    // and no response on the socket.
                    if (!String.IsNullOrWhiteSpace(requestXml))
                        return;

                    // Reports the static connect-failure count and every exception collected by
                    // the POS object during this request.
                    if (simpPOS is POS_JalsaLixPOS)
                    {
                        if (POS_JalsaLixPOS.CONNECT_FAIL_COUNT > 0)
                            RaiseNotifyActivity("Connect Failures: " + POS_JalsaLixPOS.CONNECT_FAIL_COUNT.ToString());

                        foreach (Exception e in ((POS_JalsaLixPOS)simpPOS).Exceptions)
                        {
                            RaiseNotifyActivity("Exception: " + e.ToString());
                        }
                    }

                    else if (simpPOS is POS_JalsaLixLORVIRIX)
                    {
                        if (POS_JalsaLixLORVIRIX.CONNECT_FAIL_COUNT > 0)
                            RaiseNotifyActivity("Connect Failures: " + POS_JalsaLixLORVIRIX.CONNECT_FAIL_COUNT.ToString());

                        foreach (Exception e in ((POS_JalsaLixLORVIRIX)simpPOS).Exceptions)
                        {
                            RaiseNotifyActivity("Exception: " + e.ToString());
                        }
                    }
					
					else if(simpPOS is POS_POSitouch && posRequest.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
					{
						// A new POSitouch object does the check-closing step; removing a handler
						// that is not attached does nothing, so the later unsubscribe is harmless
						// for this object.
						string server = posRequest.Server;
						string checkNum = posRequest.Check;
						RaiseNotifyActivity(String.Format("POSitouch, checking to close check {0} for server {1}", posRequest.Check, server));

						simpPOS = new POS_POSitouch();                 
						((POS_POSitouch)simpPOS).OnAnnounceLogging += POSConnectProcessor_OnAnnounceLogging;
					    // Blocks this request's thread for 1.5 seconds before checking whether the
					    // check is paid in full.
					    Thread.Sleep(1500);
						((POS_POSitouch)simpPOS).CloseTableIfPaidInFull(server, checkNum, posRequest.PaymentResponseCollection);
						((POS_POSitouch)simpPOS).OnAnnounceLogging -= POSConnectProcessor_OnAnnounceLogging;
					}

					RaiseNotifyActivity(string.Format("Received response: {0}", posResponse.ErrorCode));

                    if (_verboseLogging)
                        RaiseNotifyActivity(string.Format("Response XML: {0}", posResponse.XML));

                    if(simpPOS is POS_POSitouch)
						((POS_POSitouch)simpPOS).OnAnnounceLogging -= POSConnectProcessor_OnAnnounceLogging;

                    // Disposal happens after logging and before the reply, and only for POS
                    // objects that implement IDisposable.
                    if(simpPOS is IDisposable)
                        ((IDisposable) simpPOS).Dispose();
                }

                // Framed replies repeat the request format: the UTF-8 byte length padded to 6
                // digits, then the XML; a 245-byte reply goes out as 000245 followed by the XML.
                if (bIsFastJalsaLixRequest)
                {
                    string sXmlResponsePayload = posResponse.XML;
                    sXmlResponsePayload = (Encoding.UTF8.GetBytes(sXmlResponsePayload).Length.ToString()).PadLeft(6, '0') + sXmlResponsePayload;
                    connection.Client.Send(Encoding.UTF8.GetBytes(sXmlResponsePayload));
                }
                else
                {
                    //Send the response back to the POS
                    connection.Client.Send(Encoding.UTF8.GetBytes(posResponse.XML));
                }
            }
            catch (Exception ex)
            {
                // Any failure is only reported, and the client gets no reply before the socket is
                // closed.
                RaiseNotifyActivity(string.Format("Exception: {0}", ex));
            }
            finally
            {
                // Always shuts down and releases the socket and decrements the counter, whether
                // processing succeeded, failed or returned early.
                connection.Client.Shutdown(SocketShutdown.Both);
                connection.Client.Dispose();
                connection.Close();

                ActiveTransactions--;
            }
        }

	    /// <summary>
	    /// Forwards POS log messages as non-critical activity; the log type is not used.
	    /// </summary>
	    private void POSConnectProcessor_OnAnnounceLogging(AbstractPOS.LogType logType, string message)
	    {
		    RaiseNotifyActivity(message);
	    }

        #endregion
    }
}
