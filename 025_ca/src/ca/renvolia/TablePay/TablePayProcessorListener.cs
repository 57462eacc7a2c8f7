using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Collections.Generic;

using PayLTool;

namespace ca.renvolia.TablePay
{
	/// <summary>
	/// Processor specific implementations of the TablePay Server.
	/// Processor implementation will implement this abstract class
	/// and handle HTTP and TCP requests into a TablePayProcessorDevice
	/// </summary>
	internal abstract class TablePayProcessorListener : TablePayConnector
	{
        #region public member variables

        public enum CommunicationMethods
        {
            HTTP,
            SERIAL,
            TCP
        }

        #endregion

        #region internal member variables
        
		// The IP Address the HTTPListener should listen on - Any
		// The IP Port number the HTTPListener should listen on
		internal IPAddress _listenerIpAddress;
		internal int _listenerIpPort;

		// Flag to signal when the should stop listening
		internal bool _shutDown;

		// The thread that spawns the HTTPListeners
		internal Thread _tablePayListenerThread;

		// The httpListener doing the real work
		internal HttpListener _tablePayHttpListener;

        // The tcpListener doing the real work
        internal TcpListener _tablePayTCPListener;

        // The terminalConnectionPool is a pool of connections to the terminals
        // used only if the processor implementation requires that the system 
        // maintain a pool of TCP connections to the terminals
        // separated at this level to remain agnostic of the implementation needs at this level
        internal static Dictionary<Guid, TablePayTcpClient> _terminalConnectionPool = new Dictionary<Guid,TablePayTcpClient>();

        #endregion

        #region internal classes

        internal class TablePayTcpClient
        {
            private TcpClient _tcpClient;
            internal bool AutoReconnect { get; set; }
            internal DateTime ConnectionTime { get; private set; }
            internal IPAddress IPAddress { get; set; }
            internal int IPPort { get; set; }
            internal DateTime LastUsed { get; set; }
            /// <summary>
            /// Every read of this property may block for up to about 30 seconds while GetTcpClient
            /// reconnects. Cache the result if it is needed more than once.
            /// </summary>
            internal TcpClient TcpClient { get { return GetTcpClient(); } set { _tcpClient = value; } }

            public TablePayTcpClient()
            {
                ConnectionTime = DateTime.Now;
                LastUsed = ConnectionTime;
            }

            // greatly encapsulate the connection to the client to allow for an automatic reconnect when connection is lost.
            // this is setable via nested code within the Ingenico PAT server project
            internal TcpClient GetTcpClient()
            {
                // With no client ever assigned there is nothing to reconnect to, so null is
                // returned even when AutoReconnect is set.
                if (_tcpClient == null)
                {
                    return _tcpClient;
                }
                if (_tcpClient!= null && _tcpClient.Connected)
                {
                    return _tcpClient;
                }
                else if (_tcpClient == null || (_tcpClient != null && !_tcpClient.Connected))
                {
                    if (AutoReconnect)
                    {
                        try
                        {
                            // Retries for about 29 seconds past the first attempt. A Connect that
                            // throws, such as when the terminal refuses, leaves the loop at once
                            // through the catch below, so the loop only repeats while Connect
                            // returns without connecting.
                            DateTime reconnectEndTime = DateTime.Now.AddSeconds(29);
                            
                            do
                            {
                                PayLLogger.WriteCommMsg(@"TablePayTcpClient.GetTcpClient: Client disconnected; attempting to reconnect",
                                    PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);

                                _tcpClient = new TcpClient();
                                _tcpClient.Connect(IPAddress, IPPort);
                                // Every attempt waits one second, even a successful one, so a
                                // reconnect always costs at least a second.
                                Thread.Sleep(1000);
                            } while (_tcpClient == null || (!_tcpClient.Connected && reconnectEndTime > DateTime.Now));

                            if (_tcpClient.Connected)
                            {
                                PayLLogger.WriteCommMsg(@"TablePayTcpClient.GetTcpClient: Reconnect successful",
                                    PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                            }
                            else
                            {
                                PayLLogger.WriteCommMsg(@"TablePayTcpClient.GetTcpClient: Failed to reconnect within 30 seconds",
                                    PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                            }
                        }
                        catch (Exception ex)
                        {
                            PayLLogger.WriteCommMsg(@"TablePayTcpClient.GetTcpClient: Exception while reconnecting" + Environment.NewLine + @":" + ex.ToString(),
                                PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                        }
                        // After a failed reconnect this hands back the new, unconnected client
                        // rather than null. Callers must check Connected themselves.
                        return _tcpClient;
                    }
                }
                // Reached only when the client is disconnected and AutoReconnect is off, so the
                // caller gets null instead of a dead connection.
                return null;
            }

            // encapsulate a reconnect mechanism that doesn't require changes at terminal server implemetnation layer
            internal void Reconnect()
            {
            }
        }

        #endregion
        
        #region abstract methods

        // when an http/tcp request comes across, start a thread that calls
        // this method to process the http/tcp request - request is abstracted
		internal abstract void ProcessHttpRequest(HttpListenerContext connection);
        internal abstract void ProcessTcpRequest(TcpClient connection);

        // each processor overrides this method to process the http/tcp response from
        // the TablePayProcessorDevice. This is called from the TablePayProcessorDevice itself
        // the response sent back from SendTablePayRequestToService
        // separated at this level instead of at the interface level to remain 
        // agnostic of the implementation/processor needs at this level
        internal abstract object ProcessTablePayResult(TablePayResponse response, object processorMessage);
        // response is an abstract object here which the processor will cast to 
        // whatever type is needed for the transmission

        internal abstract bool SendTablePayHttpResponseToTerminal(object response, HttpListenerContext connection);

        #endregion

        #region public methods

        #region internal use functions

        // standard init of HTTP/TCP listener
        protected bool InitializeListener(CommunicationMethods comMethod, string ipAddress, int port)
        {
            switch (comMethod)
            {
                case CommunicationMethods.HTTP:
                    return InitializeHttpListener(ipAddress, port);
                case CommunicationMethods.TCP:
                    return InitializeTcpListener(ipAddress, port);
                // SERIAL and any other value are not supported here and report failure.
                default:
                    return false;
            }
        }

        // for an HTTP listener, the prefix of the endpoint is 'http://' + the IP Address 
        // + the port number
        protected bool InitializeHttpListener(string ipAddress, int port)
        {
            try
            {
                // Any earlier HTTP listener is stopped before the new one starts, so a
                // re-initialize can bind the same prefix again.
                if (_tablePayHttpListener != null)
                {
                    _tablePayHttpListener.Stop();
                    _tablePayHttpListener = null;
                }

                _listenerIpAddress = IPAddress.Parse(ipAddress);
                _listenerIpPort = port;

                _tablePayHttpListener = new HttpListener();
                _tablePayHttpListener.Prefixes.Add(@"http://" + 
                    _listenerIpAddress.ToString() + @":" + 
                    _listenerIpPort + @"/");
                _tablePayHttpListener.Start();

                // A new listener thread is started on every call, and the field is overwritten.
                // The old thread keeps running its loop until _shutDown is set.
                _tablePayListenerThread = new Thread(this.ListenForHttpRequests);
                _tablePayListenerThread.Start();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                return false;
            }

            return (true);
        }

        // this converts string parameters into base types for the IPAddress and performs logic in a single location
        public bool InitializeTcpListener(string ipAddress, int port)
        {
            // IPAddress.Parse throws FormatException on a bad address. Unlike the overload below,
            // this call is outside any try, so the exception reaches the caller.
            return InitializeTcpListener(IPAddress.Parse(ipAddress), port);
        }

        // for a TCP listener, we can also simply use the IP Address and Port number
        public bool InitializeTcpListener(IPAddress ipAddress, int port)
        {
            try
            {
                // Stopping the old listener lets the new one bind the same endpoint. The old
                // accept thread then gets an exception from AcceptTcpClient and keeps looping.
                if (_tablePayTCPListener != null)
                {
                    _tablePayTCPListener.Stop();
                    _tablePayTCPListener = null;
                }

                _listenerIpAddress = ipAddress;
                _listenerIpPort = port;

                _tablePayTCPListener = new TcpListener(_listenerIpAddress, _listenerIpPort);
                _tablePayTCPListener.Start();

                _tablePayListenerThread = new Thread(this.ListenForTcpRequests);
                _tablePayListenerThread.Start();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                return false;
            }

            return (true);
        }

        // thread function for listening for HTTP connections 
        protected void ListenForHttpRequests()
		{
            while (_shutDown == false)
            {
                try
                {
                    // GetContext blocks, so setting _shutDown alone does not end this loop. The
                    // listener must also be stopped, which makes GetContext throw. The error is
                    // logged and the flag is then rechecked.
                    HttpListenerContext connection = _tablePayHttpListener.GetContext();
                    // Each HTTP request is processed on this listener thread, so the next
                    // GetContext waits until ProcessHttpRequest returns. A slow request delays
                    // every terminal using HTTP.
                    this.ProcessHttpRequest(connection);
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                }
            }
		}

        // thread function for listening for TCP connections
        protected void ListenForTcpRequests()
        {
            while (_shutDown == false)
            {
                try
                {
                    // Unlike HTTP, each accepted TCP connection gets its own thread, so a slow
                    // terminal does not hold up the accept loop.
                    TcpClient connection = _tablePayTCPListener.AcceptTcpClient();
                    Thread tcpProcessRequestThread = new Thread(
                        ()=>
                            {
                                // The first 8 hex characters of a new Guid give a short tag that
                                // pairs the start and completion log lines of one request.
                                var reqid = Guid.NewGuid().ToString().Substring(0, 8);
                                DateTime dtStart = DateTime.Now;

                                PayLLogger.WriteLog(PayLLogger.LogType.INFORMATION, string.Format("IngenicoPAT: Starting request at {0} [reqid: {1}]",
                                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"),reqid));
                                this.ProcessTcpRequest(connection);
                                // An exception from ProcessTcpRequest is not caught on this
                                // thread, so this completion line is then never written.
                                PayLLogger.WriteLog(PayLLogger.LogType.INFORMATION, string.Format("IngenicoPAT: Completed Request at  {0} (seconds to complete request {1}) [reqid: {2}]",
                                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"), (DateTime.Now-dtStart).TotalSeconds.ToString(), reqid));
                            }
                        );
                    tcpProcessRequestThread.Start();
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.ToString());
                }
            }
        }

        #endregion

        #region calling from implementation-containing project

        // parse the request type and call the appropriate method
        protected TablePayResponse ProcessRequest(TablePayRequest request)
        {
            // Returns null for request types that are not listed, so callers must handle a null
            // response.
            switch (request.RequestType)
            {
                case RequestTypes.ADMIN_CLOSEBATCH:
                    return this.ProcessRequest_Admin_BatchClose(request);
                case RequestTypes.query:
                    return this.ProcessRequest_QueryGeneric(request);
                case RequestTypes.QUERY_CHECKSBYSERVERNUMBER:
                    return this.ProcessRequest_Query_ByServer(request);
                case RequestTypes.QUERY_CHECKBYCHECKNUMBER:
                    return this.ProcessRequest_Query_ByCheckNumber(request);
                case RequestTypes.QUERY_CHECKSBYTABLENUMBER:
                    return this.ProcessRequest_Query_ByTable(request);
                case RequestTypes.QUERY_TABLESBYSERVERNUMBER:
                    // QUERY_TABLESBYSERVERNUMBER goes to ProcessRequest_Query_ChecksByTable, which
                    // despite its name sends the request on unchanged like every other handler
                    // here.
                    return this.ProcessRequest_Query_ChecksByTable(request);
                case RequestTypes.TRANSACTION_BEGIN:
                    return this.ProcessRequest_Transaction_Begin(request);
                case RequestTypes.TRANSACTION_CANCEL:
                    return this.ProcessRequest_Transaction_Cancel(request);
                case RequestTypes.TRANSACTION_COMPLETE:
                // postPayment is handled the same way as TRANSACTION_COMPLETE.
                case RequestTypes.postPayment:
                    return this.ProcessRequest_Transaction_Complete(request);
                default:
                    return null;
            }
        }

        // send off a batch close request to the Device manager
        protected TablePayResponse ProcessRequest_Admin_BatchClose(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // allows for echo such that UI hangups come back
        protected TablePayResponse ProcessRequest_QueryGeneric(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Query by Server request to the Device manager
        protected TablePayResponse ProcessRequest_Query_ByServer(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Query by Check Number request to the Device manager
        protected TablePayResponse ProcessRequest_Query_ByCheckNumber(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Query by Table Number request to the Device manager
        protected TablePayResponse ProcessRequest_Query_ByTable(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Query for all checks on a given table number to the Device manager
        protected TablePayResponse ProcessRequest_Query_ChecksByTable(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Transaction Begin request to the Device manager
        protected TablePayResponse ProcessRequest_Transaction_Begin(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // send off a Transaction Cancel request to the Device manager
        protected TablePayResponse ProcessRequest_Transaction_Cancel(TablePayRequest request)
        {
            // Cancel is the only request that passes false to SendTablePayRequestToService. All
            // other request types pass true.
            return this.SendTablePayRequestToService(request, false);
        }

        // send off a Transaction Complete request to the Device manager
        protected TablePayResponse ProcessRequest_Transaction_Complete(TablePayRequest request)
        {
            return this.SendTablePayRequestToService(request, true);
        }

        // standard TCP/IP communications streams
        protected MemoryStream ReadTablePayTcpRequest(TcpClient connection)
        {
            MemoryStream msBuff = new MemoryStream();

            try
            {
                if (connection != null && connection.Client.Connected)
                {
                    int readBytes = 0;

                    do
                    {
                        byte[] bytesReceived = new byte[1024];
                        // Receive blocks until at least one byte arrives or the peer closes. A
                        // return of 0 means the peer closed, and the loop stops.
                        readBytes = connection.Client.Receive(bytesReceived, bytesReceived.Length, SocketFlags.None);
                        msBuff.Write(bytesReceived, 0, readBytes);

                    }
                    // The request is framed by a 2-byte big-endian length: read until all of it has arrived.
                    while (readBytes != 0 && (msBuff.Length < 2 || msBuff.Length < 2 + (msBuff.GetBuffer()[0] << 8 | msBuff.GetBuffer()[1])));

                    PayLLogger.WriteCommMsg(@"TablePayListener.ReadTablePayTcpRequest: IP Address: " +
                        _listenerIpAddress + @":" + _listenerIpPort +
                        @" Message received: " + Encoding.UTF8.GetString(msBuff.GetBuffer()),
                        PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                }
                else
                {
                    PayLLogger.WriteCommMsg(@"TablePayListener.ReadTablePayTcpRequest: Connection Not Valid",
                        PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, string.Format(@"TablePayListener.ReadTablePayTcpRequest: Exception Thrown {0}", ex.ToString()));
            }

            // The stream is always returned, even after an error or an invalid connection. Its
            // length is 0 when nothing was read, and its position is at the end, so callers must
            // rewind before reading.
            return msBuff;
        }

        // standard TCP/IP communications streams
        protected bool SendTablePayTcpResponse(byte[] responseBytes, TcpClient connection)
        {
            try
            {
                // Null or empty responses and a closed connection all return false without
                // logging. Only an exception is logged.
                if (responseBytes != null)
                {
                    if (responseBytes.Length > 0)
                    {
                        if (connection != null && connection.Client.Connected)
                        {
                            PayLLogger.WriteCommMsg(@"TablePayListener.SendTablePayTcpResponse: IP Address: " +
                                _listenerIpAddress + @":" + _listenerIpPort +
                                @" Message sent: " + Encoding.ASCII.GetString(responseBytes),
                                PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly, PayLLogger.AppBehaviourEnum.OperationsAndErrorOnly);
                            // Send returns once the bytes are handed to the socket and does not
                            // wait for the terminal to read them. True below means sent, not
                            // received.
                            connection.Client.Send(responseBytes);
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, string.Format(@"TablePayListener.SendTablePayTcpResponse: Exception Thrown {0}", ex.ToString()));
                return false;
            }

            return true;
        }

        #endregion
        #endregion
	}
}
