/*
 * Keeps one TLS connection open to the cloud host, authenticates over it, and turns JSON requests
 * arriving on it into calls to whatever handler subscribes to OnProcessFendazoTablePayRequest.
 * InitializeCloudConnection connects, completes the TLS handshake and sends an authenticate
 * message, then starts a 30-second keep-alive timer and a listener thread. The listener reads
 * messages framed by a two-byte big-endian length and drops echoes. It uses RequestTokens to tell
 * new request IDs from repeats and hands each new request to its own worker thread, whose reply is
 * framed and written back. Socket, stream, timer, thread and tokens live in static fields shared
 * by every instance, and writes made after authentication go through _writeLock. When an echo
 * write fails or the socket reports itself disconnected, the timer thread tears everything down
 * and reconnects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fendazo5000.classes;
using System.Net.Sockets;
using System.Net.Security;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Security.Authentication;


using Move5000;
using PayLTool;

namespace ca.renvolia.paymentprocessors.Fendazo
{
    class FendazoConnector_Cloud
    {
        /// <summary>
        /// Only one string comes back as the reply: with several subscribers, invoking the
        /// multicast delegate returns the last handler's result.
        /// </summary>
        public event ProcessFendazoTablePayRequest OnProcessFendazoTablePayRequest;
        /// <summary> Raises the ProcessFendazoTablePayRequest Event for Cloud Implementation </summary>
        internal virtual string RaiseProcessFendazoTablePayRequest(string jsonData)
        {
            if (OnProcessFendazoTablePayRequest != null)
            {
                return OnProcessFendazoTablePayRequest(jsonData);
            }
            else
            {
                // When this is reached from a ProcessRequest worker, the worker's catch absorbs
                // the exception and no reply is written for that request.
                throw new NotImplementedException("Processor must subscribe to FendazoConnector_Cloud.OnProcessFendazoTablePayRequest");
            }
        }

        public const string __CONFIGCODE = "C000107SI";
        /// <summary>
        /// Sent as ApiToken in both the authenticate and the echo messages, and read on every
        /// connect, so it must be set before InitializeCloudConnection runs.
        /// </summary>
        private static string _apiId = string.Empty;

        internal static String ApiId
        {
            get { return _apiId; }
            set { _apiId = value; }
        }
        private static TcpClient _cloudConnection = null;
        /// <summary>
        /// Used both for the TCP connect and as the TLS target name in BeginAuthenticateAsClient,
        /// so the server certificate must match it.
        /// </summary>
        private static string _cloudHostAddress = "patpos.fendazo.com";
        private static int _cloudHostPort = 443;
        private static SslStream _cloudSslStream = null;
        /// <summary>
        /// Sent as MerchantId in the authenticate and echo messages.
        /// </summary>
        private static string _merchantId = string.Empty;

        internal static string MerchantId
        {
            get { return FendazoConnector_Cloud._merchantId; }
            set { FendazoConnector_Cloud._merchantId = value; }
        }
        /// <summary>
        /// Shared by the keep-alive timer thread, which adds echo IDs, and the listener thread,
        /// which checks and records incoming request IDs.
        /// </summary>
        private static RequestTokens _requestTokens = new RequestTokens();
        private static Thread _requestListenerThread = null;
        /// <summary>
        /// Loop flag for ListenForRequests: cleared after a successful authenticate and set by
        /// ReinitializeCloudConnection.
        /// </summary>
        private static bool _shutdown = false;
        private static System.Timers.Timer _keepAliveTimer = null;
        /// <summary>
        /// Serialises writes from the keep-alive timer thread and the per-request worker threads so
        /// that two framed messages are never interleaved on the stream.
        /// </summary>
        private static readonly object _writeLock = new object();

        internal static string CloudHostAddress
        {
            get { return _cloudHostAddress; }
            set { _cloudHostAddress = value; }
        }

        /// <summary> Delegate for the ProcessFendazoTablePayRequest Event </summary>
        public delegate string ProcessFendazoTablePayRequest(string jsonData);

         /// <summary>
         /// Runs on a thread-pool thread every 30 seconds and sends an echo to prove the link still
         /// works.
         /// </summary>
         void _keepAliveTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            bool needReconnect = false;
            try
            {
                CloudEchoRequest echo = new CloudEchoRequest();
                echo.ApiToken = _apiId;
                echo.MerchantId = _merchantId;
                echo.RequestId = Guid.NewGuid().ToString();
                // Registering the echo's ID in the shared token table means any later message
                // carrying this ID is seen as already known by IsNewRequest.
                _requestTokens.Add(echo.RequestId, new RequestStateToken() { RequestId = echo.RequestId });
                lock (_writeLock)
                {
                    _cloudSslStream.Write(GetMessageBytesWithHeader(echo.JSONData));
                    _cloudSslStream.Flush();
                }
                
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.WARNING, "DISCONNECTED FROM FENDAZO HOST");
                needReconnect = true;
            }
            // Reconnects after a failed write, and also when the socket or stream already reports
            // itself unusable.
            if (!_cloudConnection.Connected || !_cloudSslStream.CanWrite || needReconnect)
            {
                ReinitializeCloudConnection();
            }
        }

        /// <summary>
        /// Blocks the calling thread until a connection is fully set up, retrying without limit: 1
        /// second after any exception, 30 seconds after a rejected authentication. The loop is only
        /// left after success, so it returns true.
        /// </summary>
        internal bool InitializeCloudConnection()
        {
            bool initSuccess = true;
            while (true)
            {
                // Any previous stream and socket are released first, so each pass of the loop
                // starts from a new TcpClient.
                if (_cloudSslStream != null)
                {
                     _cloudSslStream.Close();
                     _cloudSslStream.Dispose();
                    _cloudSslStream = null;
                }
                if (_cloudConnection != null)
                {
                    if (_cloudConnection.Connected)
                    {
                        _cloudConnection.Client.Shutdown(SocketShutdown.Both);
                    }
                    _cloudConnection.Close();
                    _cloudConnection = null;
                }
               
                try
                {
                   
                    // This is a process-wide setting that other ServicePointManager-based HTTP
                    // clients also see; the SslStream below takes its protocol from its own
                    // SslProtocols argument.
                    ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                   
                    _cloudConnection = new TcpClient();
                    var result = _cloudConnection.BeginConnect(_cloudHostAddress, _cloudHostPort, null, null);
                    // Waits up to 5 seconds; EndConnect then completes the attempt and throws if
                    // the connect failed, which lands in the catch below.
                    result.AsyncWaitHandle.WaitOne(5000);
                    _cloudConnection.EndConnect(result);

                    if (!_cloudConnection.Connected)
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "FENDAZO HOST CONNECT FAILURE");
                        continue;
                    }
                    // The true argument leaves the NetworkStream open when the SslStream is
                    // closed; the socket is closed separately through _cloudConnection.
                    // VerifyServerCertificate decides whether the server's certificate is
                    // accepted.
                    _cloudSslStream = new SslStream(_cloudConnection.GetStream(), true, new RemoteCertificateValidationCallback(VerifyServerCertificate));
                    // The 5-second read timeout covers the authentication reply; ListenForRequests
                    // later sets it to infinite.
                    _cloudSslStream.ReadTimeout = 5000;
                    while (true)
                    {
                        // Offers only TLS 1.2, sends the host name for certificate matching, and
                        // passes false so certificate revocation is not checked.
                        var asyncResult = _cloudSslStream.BeginAuthenticateAsClient(_cloudHostAddress, null, SslProtocols.Tls12, false, new AsyncCallback(OnAsyncClientConnect), null);
                        asyncResult.AsyncWaitHandle.WaitOne(5000);
                        // EndAuthenticateAsClient throws when the handshake fails, so a failed
                        // handshake normally leaves through the outer catch rather than repeating
                        // this inner loop.
                        _cloudSslStream.EndAuthenticateAsClient(asyncResult);
                        if (_cloudSslStream.IsAuthenticated)
                        {
                            break;
                        }
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "SECURE CONNCTION FAILURE");
                    }
                    // Authentication must finish before InitRequestHandler starts the listener,
                    // because AuthenticateToServer reads its reply straight from the stream and a
                    // running listener would consume it.
                    if (AuthenticateToServer())
                    {
                        _shutdown = false;
                        InitKeepAlive();
                        InitRequestHandler();
                    }
                    else
                    {
                        _cloudSslStream.Close();
                        _cloudConnection.Client.Shutdown(SocketShutdown.Both);
                        // A refusal backs off for 30 seconds before the loop reconnects from
                        // scratch.
                        System.Threading.Thread.Sleep(30000);
                        continue;
                    }
                }
                catch (Exception EX)
                {
                    // Any failure in connecting, handshaking or reading waits 1 second before the
                    // next attempt.
                    System.Threading.Thread.Sleep(1000);
                    continue;
                }
                break;
            }
            return initSuccess;
        }

        /// <summary>
        /// Left empty: the handshake's completion is awaited through the wait handle and
        /// EndAuthenticateAsClient in InitializeCloudConnection.
        /// </summary>
        public void OnAsyncClientConnect(System.IAsyncResult ar)
        {
        }
        /// <summary>
        /// Authenticates our client to the Fendazo Cloud Web Service
        /// </summary>
        /// <returns>Authentication Status</returns>
        private bool AuthenticateToServer()
        {
            // Returns false on a refusal or on any exception, including a read timing out after 5
            // seconds, so it never throws to InitializeCloudConnection.
            bool success = true;
            _cloudConnection.SendTimeout = 5000;
            _cloudConnection.ReceiveTimeout = 5000;
            try
            {

                // Send Authentication Request
                CloudAuthenticationRequest authRequest = new CloudAuthenticationRequest();
                authRequest.Action = "authenticate";
                authRequest.ApiToken = _apiId;
                authRequest.MerchantId = _merchantId;
                authRequest.RequestId = Guid.NewGuid().ToString();
                _cloudSslStream.Write(GetMessageBytesWithHeader(authRequest.JSONData));
                _cloudSslStream.Flush();

                // Interpret message size
                byte[] messageHeader = new byte[2];
                ReadFully(messageHeader);
                // The header is big-endian, so reversing it before BitConverter.ToInt16 gives the
                // right value on a little-endian machine, e.g. bytes 01 2C become 300.
                int messageLength = BitConverter.ToInt16(messageHeader.Reverse().ToArray(), 0);

                // Receive message
                byte[] inResponseBuffer = new byte[messageLength];
                ReadFully(inResponseBuffer);
                string inResponse = ASCIIEncoding.ASCII.GetString(inResponseBuffer);
                CloudAuthenticationResponse authResponse = new CloudAuthenticationResponse();
                // The ASCII payload is parsed by CloudAuthenticationResponse, whose IsAuthorized
                // decides the result.
                authResponse.JSONData = inResponse;
                if (!authResponse.IsAuthorized)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "FENDAZO AUTHENTICATION REQUEST FAILED => " + authResponse.StatusDesc);
                    success = false;
                }

            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "FENDAZO AUTHENTICATION FAILED (TIMEOUT)");
                success = false;
            }
            return success;
        }
        /// <summary>
        /// Calculate the message header as two bytes and place it at the beginning of the byte array for the outbound message.
        /// </summary>
        /// <param name="message">Payload for the outbound message</param>
        /// <returns>Byte array with header added</returns>
        private byte[] GetMessageBytesWithHeader(string message)
        {
            // ASCII encoding turns characters outside that range into '?' before the length is
            // counted. The length is cast to short, so a body over 32767 bytes cannot be
            // represented. Example: a 300-byte body has length 0x012C; GetBytes yields 2C 01 on a
            // little-endian machine, Reverse makes 01 2C, and those two bytes go ahead of the
            // body, giving a 302-byte frame.
            List<byte> messageBuilder = ASCIIEncoding.ASCII.GetBytes(message).ToList<byte>();
            byte[] messageHeader = BitConverter.GetBytes((short)messageBuilder.Count).Reverse().ToArray();
            messageBuilder.Insert(0, messageHeader[0]);
            messageBuilder.Insert(1, messageHeader[1]);
            return messageBuilder.ToArray();
        }

        private int ReadFully(byte[] buffer)
        {
            // Loops because one Read can return fewer bytes than asked for. It stops early only
            // when Read returns 0 at end of stream, and returns the count actually filled, which
            // ListenForRequests compares with the buffer length.
            int total = 0;
            while (total < buffer.Length)
            {
                int n = _cloudSslStream.Read(buffer, total, buffer.Length - total);
                if (n <= 0)
                {
                    break;
                }
                total += n;
            }
            return total;
        }

        private void InitKeepAlive()
        {

            _keepAliveTimer = new System.Timers.Timer();
            _keepAliveTimer.Interval = 30000; // 30 seconds
            // AutoReset keeps it firing every 30 seconds until ReinitializeCloudConnection stops
            // it.
            _keepAliveTimer.AutoReset = true;
            _keepAliveTimer.Elapsed += new System.Timers.ElapsedEventHandler(_keepAliveTimer_Elapsed);
            _keepAliveTimer.Enabled = true;
            _keepAliveTimer.Start();
        }
        private void InitRequestHandler()
        {
            // One listener thread per connection; a new one is made each time
            // InitializeCloudConnection succeeds.
            _requestListenerThread = new System.Threading.Thread(() => ListenForRequests());
            _requestListenerThread.Name = "FENDAZO REQUEST LISTENER";
            _requestListenerThread.Start();
        }
        private void ListenForRequests()
        {
            // The listener may wait indefinitely between requests; the 5-second timeout left from
            // authentication would otherwise throw on every quiet period.
            _cloudSslStream.ReadTimeout = System.Threading.Timeout.Infinite;

            while (!_shutdown)
            {
                try
                {
                    byte[] header = new byte[2];

                    ReadFully(header);
                    int messageSize = BitConverter.ToInt16(header.Reverse().ToArray(), 0);

                    // A zero or negative size is skipped without reading a body; any header from
                    // 80 00 upward reads as negative.
                    if (messageSize > 0 && _cloudConnection.Connected)
                    {
                        byte[] inResponseBuffer = new byte[messageSize];
                        int bytesRead = ReadFully(inResponseBuffer);
                        // A short read means the stream ended mid-message, so the partial payload
                        // is dropped.
                        if (bytesRead == inResponseBuffer.Length)
                        {
                            string newRequest = ASCIIEncoding.ASCII.GetString(inResponseBuffer);
                            // Runs on the listener thread; PreprocessRequest only starts a worker,
                            // so the loop returns to reading quickly.
                            PreprocessRequest(newRequest);
                        }
                    }
                    if (!_cloudConnection.Connected)
                    {
                        break;
                    }
                }
                catch (System.Exception ex)
                {
                    // Reconnect if connection dropped
                    if (!_cloudConnection.Connected)
                    {
                        // The thread just exits; reconnecting is left to the keep-alive timer's
                        // check.
                        break;
                    }
                }
            }
        }
        /// <summary>
        /// A message containing both the quoted strings "action" and "echo" counts as an echo and
        /// is ignored. Any other message is checked against RequestTokens: a new non-blank ID is
        /// marked RECEIVED and dispatched, a blank ID is logged and dropped, and a known ID is only
        /// logged as a follow-up.
        /// </summary>
        private void PreprocessRequest(string request)
        {
            FendazoTablePayRequest newRequest = new FendazoTablePayRequest();
            newRequest.JSONData = request;
            // Weed out
            if (request.Contains("\"action\"") && request.Contains("\"echo\""))
            {

            }
            else
            {
                if(_requestTokens.IsNewRequest(newRequest.RequestId ?? string.Empty))
                {    
                    if(String.IsNullOrWhiteSpace(newRequest.RequestId))
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "NON-REQUEST RECEIVED => " + request);
                        return;
                    }
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "(ID: " + newRequest.RequestId + ") NEW REQUEST RECEIVED => " + request);
                    // Recording the ID before dispatch sends a second copy of the same request
                    // into the follow-up branch instead of processing it twice. Tokens older than
                    // a minute are pruned in UpdateToken, after which the same ID counts as new
                    // again.
                    _requestTokens.UpdateToken(newRequest.RequestId, RequestStateToken.STATES.RECEIVED);
                    ProcessRequest(request, newRequest.Session, newRequest.RequestId);
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "(ID: " + newRequest.RequestId + ") RESPONSE FOLLOWUP RECEIVED => " + request);
                }
            }
        }

        private void ProcessRequest(string request, string sessionId, string requestId)
        {
            // Each request runs on its own thread, so a slow handler does not block the listener.
            // The handler's JSON is framed and written under _writeLock; any exception, including
            // the one raised when nothing subscribes, ends the thread with no reply sent.
            System.Threading.Thread requestProcessorThread = new Thread(new ThreadStart(() => {
                try
                {
                    string jsonResponse = RaiseProcessFendazoTablePayRequest(request);
                    byte[] outResponseBuffer = GetMessageBytesWithHeader(jsonResponse);
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "(ID: " + requestId + ") RESPONSE SENT => " + jsonResponse);
                    lock (_writeLock)
                    {
                        _cloudSslStream.Write(outResponseBuffer);
                        _cloudSslStream.Flush();
                    }
                }
                catch (Exception ex)
                {
                }
            }));
            requestProcessorThread.Name = "REQUEST PROCESSOR (SESSION => " + sessionId + ", REQID => " + requestId + ")";
            requestProcessorThread.Start();
        }

        private void ReinitializeCloudConnection()
        {
            // Runs on the keep-alive timer's thread. It aborts the listener, stops and drops the
            // timer, sets _shutdown and waits 2.5 seconds. It then blocks in
            // InitializeCloudConnection until a new session is up, which starts a fresh timer and
            // listener; the logged seconds cover only that reconnect, not the pause.
            PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "FENDAZO CLOUD CONNECTION LOST... RECONNECTING...");
            _requestListenerThread.Abort();
            _requestListenerThread = null;
            _keepAliveTimer.Enabled = false;
            _keepAliveTimer.Stop();
            _keepAliveTimer = null;
            _shutdown = true;
            Thread.Sleep(2500);
            var reconnectStart = DateTime.Now;
            InitializeCloudConnection();
            PayLLogger.WriteLog(PayLLogger.LogType.ERROR, String.Format("FENDAZO CLOUD CONNECTION LOST... RECONNECTED ({0} LAPSED SECONDS)", (DateTime.Now - reconnectStart).TotalSeconds));
        }


        /// <summary>
        /// Any policy error, such as a name mismatch, a chain error or a missing certificate, makes
        /// the handshake fail.
        /// </summary>
        static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            // Do not allow this client to communicate with unauthenticated servers.
            return sslPolicyErrors == SslPolicyErrors.None;
        }
    }
}
