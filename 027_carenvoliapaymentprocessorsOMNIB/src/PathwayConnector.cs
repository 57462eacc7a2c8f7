/*
 * Keeps one WebSocket link to the Pathway service, sends text over it on background tasks and
 * turns incoming frames into callbacks. SendMessage connects lazily through WebSocket_Connect,
 * which checks the identity properties, tears down any earlier socket, builds auth and identity
 * headers for simulator or register mode, opens the socket and starts a 30-second keepalive timer
 * that itself sends through SendMessage. Each received frame goes to ProcessMessage on a pool
 * task: single characters are ping or pong, and anything else is parsed as a JSON package. That
 * package is sent by its header service to the cashierpay or tablepay path, or reported as an
 * error. _webSocket and _keepAliveTimer are shared by caller, timer and task threads.
 */
using ca.renvolia.paymentprocessors.OMNIBridge.classes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PayLTool;
using ca.renvolia.TablePay;
using SuperSocket.ClientEngine;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using WebSocket4Net;

/// <summary>
/// Handles basic Pathway connectivity
/// </summary>
namespace ca.renvolia.paymentprocessors.OMNIBridge
{
    /// <summary>
    /// This class deals with the Pathway websocket service
    /// see http://www.websocket.org/protocol.html
    /// </summary>
    internal class PathwayConnector
    {
        /// <summary>
        /// Receives the header id and the "data" object of a cashierpay message, so the caller can
        /// match it to its request.
        /// </summary>
        public delegate void OnCashierPayResponseReceived(long id, JObject s);
        public delegate void OnPathwayErrorReceived(PathwayHeader header);
        /// <summary>
        /// The returned text becomes the tablepay reply; ProcessServiceRequest_TablePay drops its
        /// first six characters before building the response.
        /// </summary>
        public delegate string OnTablePayRequestReceived(JObject request);

        #region EVENTS
        /// <summary>
        /// These are plain delegate fields, not events, so assigning with = replaces any earlier
        /// handler; a null field means that kind of message is dropped.
        /// </summary>
        public OnCashierPayResponseReceived CashierPayResponseReceived;
        public OnPathwayErrorReceived PathwayErrorReceived;
        public OnTablePayRequestReceived TablePayRequestReceived;

        #endregion EVENTS

        #region CONSTANTS
        /// <summary>
        /// Sent as credentials only in register mode; simulator mode sends DeveloperId and
        /// DeveloperAPIKey instead.
        /// </summary>
        const string PATHWAY_DEVELOPER_ID = "YOUR_DEVELOPER_ID";
        const string PATHWAY_APIKEY = "YOUR_API_KEY";
        private const string SERVICES_CASHIERPAY = "cashierpay";
        private const string SERVICES_TABLEPAY = "tablepay";

        public const string NOT_CONNECTED = "300";
        #endregion CONSTANTS

        /// <summary>
        /// Fixed at construction; picks which identity WebSocket_Connect checks and which headers
        /// it sends.
        /// </summary>
        bool _isPOSSimulator = false;
        System.Timers.Timer _keepAliveTimer;
        WebSocket _webSocket;

        /// <summary>
        /// The Raise methods are virtual so a subclass can intercept a callback; each invokes the
        /// handler only if one is set.
        /// </summary>
        public virtual void RaiseCashierPayResponseReceived(long id, JObject s)
        {
            CashierPayResponseReceived?.Invoke(id, s);
        }

        public virtual void RaisePathwayErrorReceived(PathwayHeader header)
        {
            PathwayErrorReceived?.Invoke(header);
        }

        /// <summary>
        /// With no handler this returns null, and the Substring call in
        /// ProcessServiceRequest_TablePay then throws; ProcessMessage catches and logs it.
        /// </summary>
        public virtual string RaiseTablePayRequestReceived(JObject request)
        {
            return TablePayRequestReceived?.Invoke(request);
        }

        #region PROPERTIES

        /// <summary>
        /// Client ID to be used for Pathway communication
        /// </summary>
        public string ClientId { get; set; }

        /// <summary>
        /// Developer ID to be used for Pathway communication
        /// </summary>
        public string DeveloperId { get; set; }

        /// <summary>
        /// Developer API Key to be used for Pathway communication
        /// </summary>
        public string DeveloperAPIKey { get; set; }

        /// <summary>
        /// HOST ID to be used for Pathway communication, MUST be unique
        /// </summary>
        public string HostId { get; set; }

        /// <summary>
        /// HOST SERVER ID to be used for Pathway communication, used with HOST ID
        /// </summary>
        public string HostServerId { get; set; }

        /// <summary>
        /// Location ID to be used for Pathway communication
        /// </summary>
        public string LocationId { get; set; }

        /// <summary>
        /// Register ID to be used for Pathway communication
        /// </summary>
        public string RegisterId { get; set; }

        #endregion PROPERTIES

        #region CONSTRUCTOR

        /// <summary>
        /// The default is register mode, which needs ClientId, LocationId and RegisterId before any
        /// send.
        /// </summary>
        public PathwayConnector(bool isPOSSimulator = false)
        {
            _isPOSSimulator = isPOSSimulator;
        }

        #endregion CONSTRUCTOR

        #region METHODS
        /// <summary>
        /// Returns at once; connecting, waiting and sending run on a pool task, so the caller gets
        /// no result. An ArgumentException from WebSocket_Connect ends that task without reaching
        /// the caller.
        /// </summary>
        internal void SendMessage(string message)
        {
            Task.Factory.StartNew(() =>
             {
                 // A missing, Closed or Closing socket is rebuilt; an Open or Connecting one is
                 // reused as it is.
                 if (_webSocket == null)
                 {
                     WebSocket_Connect();
                 }
                 else switch (_webSocket.State)
                     {
                         case WebSocketState.Closed:
                             WebSocket_Connect();
                             break;
                         case WebSocketState.Closing:
                             WebSocket_Connect();
                             break;
                         case WebSocketState.None:
                             if (_webSocket.State != WebSocketState.Open)
                             {
                                 WebSocket_Connect();
                             }
                             break;
                     }
                 // Open is asynchronous: wait (up to 10 seconds) for a connect under way to finish;
                 // a link that does not open leaves this message logged as not sent.
                 DateTime connectTimeout = DateTime.Now.AddSeconds(10);
                 // Polls every 100 ms. For example, a socket still Connecting after 10 s falls
                 // through to the not-sent log line.
                 while (_webSocket != null && _webSocket.State == WebSocketState.Connecting && DateTime.Now < connectTimeout)
                 {
                     System.Threading.Thread.Sleep(100);
                 }
                 if (_webSocket != null && _webSocket.State == WebSocketState.Open)
                 {
                     _webSocket.Send(message);
                     PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Sent PATHWAY Message => {message}");
                 }
                 else
                 {
                     PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Cannot send message via PATHWAY (websocket not connected)");
                 }
             }
            );
        }

        /// <summary>
        /// open a pathway connection
        /// </summary>
        public void WebSocket_Connect()
        {
            // Blank or whitespace values count as missing. The values are logged, then
            // ArgumentException is thrown and no socket is built.
            if (_isPOSSimulator == true)
            {
                if (string.IsNullOrWhiteSpace(HostId))
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Cannot start PATHWAY connection, one or more values missing: HOST ID: {HostId}");
                    throw new ArgumentException("Required PATHWAY variables missing");
                }
            }
            else
            {
                if (string.IsNullOrWhiteSpace(ClientId)
                    || string.IsNullOrWhiteSpace(LocationId)
                    || string.IsNullOrWhiteSpace(RegisterId))
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Cannot start PATHWAY connection, one or more values missing: CLIENT ID: {ClientId},  LOCATION ID: {LocationId}, REGISTER ID: {RegisterId}");
                    throw new ArgumentException("Required PATHWAY variables missing");
                }
            }

            //disconnect if existing
            WebSocket_Disconnect();

            //prepare connection variables
            List<KeyValuePair<string, string>> _customHeaderItems = new List<KeyValuePair<string, string>>();


            if (_isPOSSimulator == true)
            {
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-AUTH-RENVOLIA-DEVELOPERID", DeveloperId));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-AUTH-RENVOLIA-APIKEY", DeveloperAPIKey));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-RENVOLIA-IDENT-HOSTID", HostId));
                // HostId has already passed the check above, so in simulator mode the host server
                // id header is always added, even when HostServerId is null.
                if (!string.IsNullOrWhiteSpace(HostId))
                {
                    _customHeaderItems.Add(new KeyValuePair<string, string>("X-RENVOLIA-IDENT-HOSTSERVERID", HostServerId));
                }
            }
            else
            {
                // Register mode sends the class constants as credentials and ignores DeveloperId
                // and DeveloperAPIKey.
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-AUTH-RENVOLIA-DEVELOPERID", PATHWAY_DEVELOPER_ID));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-AUTH-RENVOLIA-APIKEY", PATHWAY_APIKEY));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-RENVOLIA-IDENT-CLIENTID", ClientId));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-RENVOLIA-IDENT-LOCATION", LocationId));
                _customHeaderItems.Add(new KeyValuePair<string, string>("X-RENVOLIA-IDENT-REGISTER", RegisterId));
            }

            // Each connect builds a new WebSocket with an empty subprotocol and no cookies;
            // identity travels only in the custom headers.
            _webSocket = new WebSocket(
             "wss://socket-service.example", 
             "",
             null,
             _customHeaderItems
             );

            //established listen method
            _webSocket.MessageReceived += webSocket_MessageReceived;
            // Closed only logs. The link is reopened by the next SendMessage, which the keepalive
            // timer triggers within 30 s.
            _webSocket.Closed += delegate (object sender, EventArgs e)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY connection closed");
            };
            _webSocket.Opened += delegate (object sender, EventArgs e)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY connection opened (Identity => CLIENT ID: {ClientId},  LOCATION ID: {LocationId}, REGISTER ID: {RegisterId})");
            };
            _webSocket.Error += _webSocket_Error;
            // Open returns before the handshake finishes; SendMessage waits while the state is
            // Connecting.
            _webSocket.Open();
            // The timer starts whether or not the open succeeds, so its ticks keep retrying
            // through SendMessage.
            KeepaliveTimer_Start();
        }

        void _webSocket_Error(object sender, ErrorEventArgs e)
        {
            PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"PATHWAY error: {e.Exception.ToString()}");
        }

        /// <summary>
        /// disconnects from pathway websocket connection
        /// </summary>
        public void WebSocket_Disconnect()
        {
            // The timer is stopped first, so no keepalive tick calls SendMessage against a socket
            // being torn down.
            KeepAliveTimer_Stop();

            if (_webSocket != null)
            {
                // An Open socket is closed, a Closed or Connecting one is disposed, and Closing or
                // None are left alone. In every case the reference is dropped, so the next connect
                // builds a fresh socket.
                switch (_webSocket.State)
                {
                    case WebSocketState.Closed:
                        _webSocket.Dispose();
                        break;
                    case WebSocketState.Closing:

                        break;
                    case WebSocketState.Connecting:
                        _webSocket.Dispose();
                        break;
                    case WebSocketState.None:

                        break;
                    case WebSocketState.Open:
                        _webSocket.Close();
                        break;
                }
                _webSocket = null;
            }
        }

        #region KEEPALIVE

        /// <summary>
        /// Starts KeepAlive timer/loop
        /// </summary>
        private void KeepaliveTimer_Start()
        {
            // Any earlier timer is stopped and disposed, so only one keepalive loop runs after
            // each connect.
            if (_keepAliveTimer != null)
            {
                KeepAliveTimer_Stop();
            }

            _keepAliveTimer = new System.Timers.Timer();
            // The interval is 30,000 ms. Each tick sends one tab character through SendMessage,
            // which also reopens a dropped link.
            _keepAliveTimer.Interval = 30 * 1000; //30 seconds
            _keepAliveTimer.AutoReset = true;

            _keepAliveTimer.Elapsed += delegate
            {
                SendMessage(((char)0x09).ToString()); //(NON SECURED) -- HT
            };

            _keepAliveTimer.Start();
        }

        /// <summary>
        /// Does nothing when no timer has been created.
        /// </summary>
        private void KeepAliveTimer_Stop()
        {
            if (_keepAliveTimer != null)
            {
                _keepAliveTimer.Stop();
                _keepAliveTimer.Dispose();
            }
        }

        #endregion KEEPALIVE

        /// <summary>
        /// Runs on its own pool task for each frame, so frames can be handled at the same time and
        /// out of order. Any exception, such as bad JSON or a missing header, is logged and
        /// swallowed.
        /// </summary>
        private void ProcessMessage(string message)
        {
            try
            {
                // One-character frames are treated as control frames; a single character other
                // than tab or line feed is ignored.
                if (message.Length == 1)
                {
                    if (message.Equals(((char)0x09).ToString()))
                    {
                        //PING received, send PONG
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Received PING request, sending PONG");
                        // The reply goes straight onto the socket, without the reconnect and wait
                        // that SendMessage adds.
                        _webSocket.Send(((char)0x0a).ToString());//(NON SECURED) -- LF
                    }
                    else if (message.Equals(((char)0x0a).ToString()))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Received PONG response from PATHWAY");
                    }
                }
                else //normal message
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.DETAILEDFILE,  $"Received PATHWAY message => {message}");
                    PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Received PATHWAY message => {message}");

                    // The text is parsed twice: once typed, for the header fields, and once as a
                    // raw JObject, so "data" can be passed on without a fixed type.
                    var pathwayPackage = JsonConvert.DeserializeObject<PathwayPackage>(message);
                    var json = JsonConvert.DeserializeObject<JObject>(message);

                    // Dispatch needs both a service name and a "data" value; unknown services are
                    // ignored. Otherwise a result of "1" raises PathwayErrorReceived with the
                    // header, while a result of "0" with no data is dropped.
                    if (!string.IsNullOrWhiteSpace(pathwayPackage.pathway.service) && json.GetValue("data") != null)
                    {
                        switch (pathwayPackage.pathway.service)
                        {
                            case SERVICES_CASHIERPAY:
                                ProcessServiceRequest_CashierPay(pathwayPackage.pathway, json.GetValue("data") as JObject);
                                break;
                            case SERVICES_TABLEPAY:
                                ProcessServiceRequest_TablePay(pathwayPackage.pathway, json.GetValue("data") as JObject);
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        if (pathwayPackage.pathway.result != "0")
                        {
                            RaisePathwayErrorReceived(pathwayPackage.pathway);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.FILE, $"Error processing PATHWAY message: {ex.ToString()}");
            }
        }

        private void ProcessServiceRequest_CashierPay(PathwayHeader header, JObject message)
        {
            // Only the header id is passed on; the other header fields are not available to the
            // handler.
            RaiseCashierPayResponseReceived(header.id,message);
        }


        private void ProcessServiceRequest_TablePay(PathwayHeader header, JObject message)
        {
            var request = this.RaiseTablePayRequestReceived(message);

            // A handler reply shorter than six characters throws ArgumentOutOfRangeException here,
            // which ProcessMessage catches.
            var circuitTableXml = request.Substring(6);//remove table, the XmlParser takes care of it otherwise...

            // The nested initializer sets properties on the pathway object that PathwayPackage
            // already holds, copying the request's routing fields and id but not its result. The
            // JSON round trip turns the package into a JObject, so "data" can be added to it.
            var header_response = JsonConvert.DeserializeObject<JObject>(JsonConvert.SerializeObject(new PathwayPackage()
            {
                pathway =
                {
hostId=header.hostId,
clientId =header.clientId,
location =header.location,
register =header.register,
terminal =header.terminal,
id = header.id,
service =header.service
                }
            }));

            // Default-valued properties are left out of the JSON. The four removals below then
            // strip fields from the body before it becomes "data".
            var body_response = JsonConvert.DeserializeObject<JObject>(JsonConvert.SerializeObject(new TablePayResponse(circuitTableXml), new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore }));

            body_response.Remove("PaymentRequest");
            body_response.Remove("TerminalIp");
            body_response.Remove("TransactionToken");
            body_response.Remove("Xml");
            header_response.Add("data", body_response);

            // The reply goes through SendMessage, so a dropped link is reopened before the send.
            SendMessage(JsonConvert.SerializeObject(header_response));
        }
        #endregion METHODS

        /// <summary>
        /// Hands the frame to a task, so the socket's receive callback returns without waiting for
        /// processing.
        /// </summary>
        private void webSocket_MessageReceived(object sender, MessageReceivedEventArgs e)
        {
            Task.Factory.StartNew(() =>
            {
                ProcessMessage(e.Message);
            }
            );
        }

    }
}
