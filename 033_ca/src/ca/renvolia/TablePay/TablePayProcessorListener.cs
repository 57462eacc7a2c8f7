/*
 * Accepts payment-terminal connections over HTTP or TCP and hands each one to abstract handlers
 * that subclasses supply. A caller picks the transport with InitializeListener, which starts a
 * listener and one background thread. That thread loops until _shutDown is set: each HTTP context
 * goes to ProcessHttpRequest on the same thread, and each TCP client goes to ProcessTcpRequest on
 * a new thread per connection. ProcessRequest routes a request by its type to
 * SendTablePayRequestToService, and the TCP helpers read length-framed requests and write raw
 * replies. Both transports share the address, port and thread fields, so starting one replaces the
 * thread reference the other set.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Data;
using System.Text;

using System.Threading;
using System.Net;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using PayLTool;
using ca.renvolia.TablePay.Status;
using ca.renvolia.POS;
using System.Linq;


namespace ca.renvolia.TablePay
{
    /// <summary>
    /// Base class to implement listeners
    /// </summary>
    internal abstract class TablePayProcessorListener : TablePayConnector
    {
        #region ENUMS
        /// <summary>
        /// Provides a list of methods available for listening
        /// </summary>
        public enum CommunicationMethods
        {
            HTTP = 0,
            SERIAL = 1,
            TCP = 2
        }
        #endregion

        #region CUSTOM CLASSES
        /// <summary>
        /// Wraps one outgoing TCP connection with its target address and port. Reading the
        /// TcpClient property goes through GetTcpClient, so any read may block while a reconnect is
        /// tried.
        /// </summary>
        internal class TablePayTcpClient
        {
            #region GETTERS & SETTERS
            /// <summary>
            /// Indicates whether or not the connection should be re-established in the event it is lost.
            /// </summary>
            internal bool AutoReconnect { get; set; }

            /// <summary>
            /// The time at which the first connection was established (or most recent connection).
            /// </summary>
            internal DateTime ConnectionTime { get; private set; }

            /// <summary>
            /// The IP Address of the possible terminals
            /// </summary>
            internal IPAddress IPAddress { get; set; }

            /// <summary>
            /// The port on which the terminals communicate.
            /// </summary>
            internal int IPPort { get; set; }

            /// <summary>
            /// The time at which the TCP connection was most recently used.
            /// </summary>
            internal DateTime      LastUsed { get; set; }

            /// <summary>
            /// The representation of the TCP connection
            /// </summary>
            internal TcpClient TcpClient { get { return GetTcpClient(); } set { _tcpClient = value; } }
            #endregion
            #region ATTRIBUTES
            /// <summary>
            /// Backing field for TcpClient. The property setter stores a value here directly and
            /// makes no connect attempt.
            /// </summary>
            private TcpClient _tcpClient = null;
            #endregion
            #region CONSTRUCTORS
            /// <summary>
            /// ConnectionTime has a private setter and only this constructor sets it, so it keeps
            /// the construction time even after a reconnect. LastUsed starts out equal to it.
            /// </summary>
            public TablePayTcpClient() { ConnectionTime = DateTime.Now; LastUsed = ConnectionTime; }
            #endregion

            #region METHODS
            /// <summary>
            /// Obtains the TCP client; auto-reconnects if so enabled.
            /// </summary>
            /// <returns></returns>
            internal TcpClient      GetTcpClient()
            {
                // With no client assigned, null comes back at once. The reconnect below therefore
                // runs only for a client that exists but is disconnected.
                if (this._tcpClient == null) { return this._tcpClient; }
                if (this._tcpClient != null && this._tcpClient.Connected) { return this._tcpClient; }

                // if client is non-existent or not connected and reconnect is enabled, reconnect
                if ((this._tcpClient == null || (this._tcpClient != null && !this._tcpClient.Connected)) && AutoReconnect)
                {
                    // Reached only with an existing, disconnected client and AutoReconnect set.
                    try
                    {
                        // The retry window is measured from this point. Each pass creates a fresh
                        // TcpClient, and Connect blocks until it either connects or throws.
                        DateTime spinExpiration = DateTime.Now.AddSeconds(29);
                        do
                        {
                            PayLLogger.WriteCommMsg("TablePayTcpClient.GetTcpClient: Client disconnected; attempting to reconnect", 1, 1);
                            this._tcpClient = new TcpClient();
                            // A Connect that throws, for example on a refused connection, jumps
                            // straight to the catch and ends all retries. The time window
                            // therefore only bounds passes where Connect returns without
                            // connecting.
                            this._tcpClient.Connect(this.IPAddress, this.IPPort);
                            // The one-second pause follows every attempt, including a successful
                            // one, so a reconnect takes at least a second.
                            Thread.Sleep(1000);

                        } while (this._tcpClient == null || (!this._tcpClient.Connected && spinExpiration > DateTime.Now));

                        if (this._tcpClient.Connected) { PayLLogger.WriteCommMsg("TablePayTcpClient.GetTcpClient: Reconnect successful", 1, 1); }
                        else { PayLLogger.WriteCommMsg("TablePayTcpClient.GetTcpClient: Failed to reconnect within 30 seconds", 1, 1); }
                    }
                    catch(Exception ex)
                    {
                        PayLLogger.WriteCommMsg("TablePayTcpClient.GetTcpClient: Exception while reconnecting\r\n:" + ex.ToString(), 1, 1);
                    }

                    // The new client is returned even when it failed to connect, so its Connected
                    // may be false.
                    return this._tcpClient;
                }

                // Reached when the client exists, is disconnected and AutoReconnect is off.
                return null;
            }

            /// <summary>
            /// Re-establishes a dropped connection
            /// </summary>
            internal void           Reconnect()
            {
                if (!AutoReconnect) { return; }
            }
            #endregion
        }
        #endregion

        /// <summary>
        /// Static, so a single pool keyed by Guid is shared by every listener instance in the
        /// process.
        /// </summary>
        internal static Dictionary<Guid, TablePayTcpClient> _terminalConnectionPool = new Dictionary<Guid,TablePayTcpClient>();

        #region ATTRIBUTES
        // listener configuration
        internal IPAddress      _listenerIpAddress    = null;
        internal int            _listenerIpPort       = 0;
        /// <summary>
        /// Read only at the top of each listener loop pass. A pass already blocked in GetContext or
        /// AcceptTcpClient keeps waiting until a connection arrives or the call throws.
        /// </summary>
        internal bool           _shutDown           = false;

        // listener threads
        internal Thread      _tablePayListenerThread   = null;

        // communication means
        internal HttpListener   _tablePayHttpListener   = null;

        internal TcpListener _tablePayTCPListener = null;
        #endregion


        #region METHODS
        #region VIRTUAL METHODS
        /// <summary>
        /// Called on the listener thread itself, so the next HTTP request is not accepted until
        /// this returns.
        /// </summary>
        internal abstract void ProcessHttpRequest(HttpListenerContext connection);

        /// <summary>
        /// Handles a TCP connection
        /// </summary>
        /// <param name="connection"></param>
        internal abstract void ProcessTcpRequest(TcpClient connection);

        /// <summary>
        /// Receives the response from Renvolia and converts the content to the appropriate response to a terminal
        /// </summary>
        /// <param name="response"></param>
        /// <param name="processorMessage"></param>
        /// <returns></returns>
        internal abstract object ProcessTablePayResult(TablePayResponse response, object processorMessage);

        /// <summary>
        /// Sends the JSON response to the terminal after being converted by the processor from Renvolia's JSON data
        /// to the protocol dependant message format.
        /// </summary>
        /// <param name="response"></param>
        /// <param name="connection"></param>
        /// <returns></returns>
        internal abstract bool SendTablePayHttpResponseToTerminal(object response, HttpListenerContext connection);
        #endregion

        #region ALL NON-VIRTUAL METHODS
        /// <summary>
        /// Only HTTP and TCP start a listener. SERIAL, and any other value, returns false without
        /// touching any field.
        /// </summary>
        protected bool InitializeListener(CommunicationMethods comMethod, string ipAddress, int port)
        {
            switch (comMethod)
            {
                case CommunicationMethods.HTTP:
                    return InitializeHttpListener(ipAddress, port);
                case CommunicationMethods.TCP:
                    return InitializeTcpListener(ipAddress, port);
            }

            return false;
        }

        protected bool InitializeHttpListener(string ipAddress, int port)
        {
            try
            {
                // An existing HTTP listener is stopped before a new one registers its prefix.
                if (this._tablePayHttpListener != null) { this._tablePayHttpListener.Stop(); this._tablePayHttpListener = null; };

                // Parse sits inside the try here, so a malformed address is logged and the method
                // returns false.
                this._listenerIpAddress = IPAddress.Parse(ipAddress);
                this._listenerIpPort = port;

                this._tablePayHttpListener = new HttpListener();
                this._tablePayHttpListener.Prefixes.Add(string.Format("http://{0}:{1}/", this._listenerIpAddress.ToString(), this._listenerIpPort));
                this._tablePayHttpListener.Start();

                // The thread starts only after Start succeeds, so a failed bind never starts a
                // loop calling GetContext.
                this._tablePayListenerThread = new Thread(ListenForHttpRequests);
                this._tablePayListenerThread.Start();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                return false;
            }

            return true;
        }
        public bool InitializeTcpListener(string ipAddress, int port)
        {
            // This Parse runs outside any try, so a malformed string throws FormatException to the
            // caller instead of returning false.
            return InitializeTcpListener(IPAddress.Parse(ipAddress), port);
        }
        public bool InitializeTcpListener(IPAddress ipAddress, int port)
        {
            try
            {
                // Any previous TCP listener is stopped before the new one binds, which frees its
                // port.
                if (this._tablePayTCPListener != null) { this._tablePayTCPListener.Stop(); this._tablePayTCPListener = null; };

                this._listenerIpAddress = ipAddress;
                this._listenerIpPort = port;

                this._tablePayTCPListener = new TcpListener(_listenerIpAddress, _listenerIpPort);
                // Start binds the socket. A port already in use throws here, and the method logs
                // the error and returns false.
                this._tablePayTCPListener.Start();

                this._tablePayListenerThread = new Thread(ListenForTcpRequests);
                this._tablePayListenerThread.Start();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Handles HTTP requests one at a time: each context is processed fully before the next
        /// GetContext call.
        /// </summary>
        protected void ListenForHttpRequests()
        {
            while (!this._shutDown)
            {
                try
                {
                    HttpListenerContext connection      = this._tablePayHttpListener.GetContext();
                    ProcessHttpRequest(connection);
                }
                catch (Exception ex)
                {
                    // Logging and continuing keeps one failing request from ending the loop.
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                }
            }
        }

        protected void ListenForTcpRequests()
        {
            while (!this._shutDown)
            {
                try
                {
                    // Blocks until a terminal connects.
                    TcpClient   connection      = this._tablePayTCPListener.AcceptTcpClient();
                    // Each connection gets its own thread, so a slow request does not hold up the
                    // next accept. The surrounding try covers only the accept and the thread
                    // start, not the work inside this lambda.
                    Thread      requestHandler  = new Thread(() => {
                        // The first eight characters of a new GUID tag the start and end log lines
                        // so the two can be paired.
                        string requestId = Guid.NewGuid().ToString().Substring(0, 8);
                        DateTime startTime = DateTime.Now;
                        PayLLogger.WriteLog(PayLLogger.LogType.WARNING, string.Format("IngenicoPAT: Starting request at {0} [reqid: {1}]", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"), requestId));
                        ProcessTcpRequest(connection);
                        // Elapsed seconds are measured from startTime, which is set before
                        // ProcessTcpRequest runs.
                        PayLLogger.WriteLog(PayLLogger.LogType.WARNING, string.Format("IngenicoPAT: Completed Request at  {0} (seconds to complete request {1}) [reqid: {2}]", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"), (DateTime.Now - startTime).TotalSeconds.ToString(), requestId));
                    });
                    requestHandler.Start();
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                }
            }
        }
        #endregion

        #region PROCESS REQUEST
        /// <summary>
        /// Request types not listed here return null, which callers must be ready for.
        /// </summary>
        protected TablePayResponse ProcessRequest(TablePayRequest request)
        {
            switch (request.RequestType)
            {
                case RequestTypes.ADMIN_CLOSEBATCH: return ProcessRequest_Admin_BatchClose(request);

                case RequestTypes.query: return ProcessRequest_QueryGeneric(request);

                case RequestTypes.QUERY_CHECKSBYSERVERNUMBER: return ProcessRequest_Query_ByServer(request);
                case RequestTypes.QUERY_CHECKBYCHECKNUMBER: return ProcessRequest_Query_ByCheckNumber(request);
                case RequestTypes.QUERY_CHECKSBYTABLENUMBER: return ProcessRequest_Query_ByTable(request);
                case RequestTypes.QUERY_TABLESBYSERVERNUMBER: return ProcessRequest_Query_ChecksByTable(request);

                case RequestTypes.TRANSACTION_BEGIN: return ProcessRequest_Transaction_Begin(request);
                case RequestTypes.TRANSACTION_CANCEL: return ProcessRequest_Transaction_Cancel(request);

                case RequestTypes.TRANSACTION_COMPLETE:
                // TRANSACTION_COMPLETE and postPayment share one handler.
                case RequestTypes.postPayment:          return ProcessRequest_Transaction_Complete(request);
            }

            return null;
        }

        /// <summary>
        /// Every handler in this region passes true to SendTablePayRequestToService; only
        /// ProcessRequest_Transaction_Cancel passes false.
        /// </summary>
        protected TablePayResponse ProcessRequest_Admin_BatchClose(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }

        protected TablePayResponse ProcessRequest_QueryGeneric(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }

        protected TablePayResponse ProcessRequest_Query_ByServer(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }
        protected TablePayResponse ProcessRequest_Query_ByCheckNumber(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }
        protected TablePayResponse ProcessRequest_Query_ByTable(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }

        protected TablePayResponse ProcessRequest_Query_ChecksByTable(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }

        protected TablePayResponse ProcessRequest_Transaction_Begin(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }

        protected TablePayResponse ProcessRequest_Transaction_Cancel(TablePayRequest request)
        {
            // not being processed
            return SendTablePayRequestToService(request, false);
        }

        protected TablePayResponse ProcessRequest_Transaction_Complete(TablePayRequest request)
        {
            return SendTablePayRequestToService(request, true);
        }
        #endregion

        #region TCP CLIENT DEPENDENT METHODS
        /// <summary>
        /// Reads in 1024-byte chunks until the whole request, framed by a 2-byte big-endian length,
        /// has arrived or the peer closes. On an invalid connection or an exception, whatever has
        /// been read so far (possibly nothing) is returned. The stream's position is left at the end, so callers
        /// must rewind before reading.
        /// </summary>
        protected MemoryStream ReadTablePayTcpRequest(TcpClient connection)
        {
            // Created before the try so that it is returned even when the read throws.
            MemoryStream ms = new MemoryStream();
            try
            {
                if (connection != null && connection.Client.Connected)
                {
                    int bytesRead = 0;
                    // Example: if the first two bytes are 0x00 and 0x1A, the body is 26 bytes
                    // long. Reading stops once 28 bytes, prefix included, are in the stream.
                    do
                    {

                        Byte[] bytes = new Byte[1024];
                        // Receive blocks until data arrives. A return of 0 means the peer closed,
                        // which ends the loop even when the frame is still short.
                        bytesRead = connection.Client.Receive(bytes);
                        // Only the bytes actually received are written, so a short Receive adds no
                        // padding.
                        ms.Write(bytes, 0, bytesRead);
                    }
                    while (bytesRead != 0 && (ms.Length < 2 || ms.Length < 2 + (ms.GetBuffer()[0] << 8 | ms.GetBuffer()[1])));
                    // The logged text decodes GetBuffer, the stream's internal buffer, so it
                    // includes the two length-prefix bytes.
                    PayLLogger.WriteCommMsg(string.Format("TablePayListener.ReadTablePayTcpRequest: IP Address: {0}:{1} Message received: {2}", this._listenerIpAddress, this._listenerIpPort, Encoding.UTF8.GetString(ms.GetBuffer())), 1, 1);
                }
                else
                { PayLLogger.WriteCommMsg("TablePayListener.ReadTablePayTcpRequest: Connection Not Valid", 1, 1); }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, string.Format("TablePayListener.ReadTablePayTcpRequest: Exception Thrown {0}", ex.ToString()));
            }
            return ms;
        }

        protected bool SendTablePayTcpResponse(byte[] responseBytes, TcpClient connection)
        {
            try
            {
                // Any of these conditions returns false without sending or logging anything.
                if (responseBytes == null || responseBytes.Length == 0 || connection == null || !connection.Client.Connected) { return false; }

                PayLLogger.WriteCommMsg(string.Format("TablePayListener.SendTablePayTcpResponse: IP Address: {0}:{1} Message sent: {2}", this._listenerIpAddress, this._listenerIpPort, Encoding.ASCII.GetString(responseBytes)), 1, 1);

                // Sends the bytes exactly as given. No length prefix is added here, so the caller
                // must include any framing.
                connection.Client.Send(responseBytes);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, string.Format("TablePayListener.SendTablePayTcpResponse: Exception Thrown {0}", ex.ToString()));
                return false;
            }

            return true;
        }
        #endregion
        #endregion
    }
}
