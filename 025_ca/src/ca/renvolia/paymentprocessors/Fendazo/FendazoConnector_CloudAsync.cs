/*
 * Keeps one TLS connection to the cloud host open and answers table-pay requests that arrive on
 * it. InitializeCloudConnection loops until the TCP connect, the TLS handshake and an authenticate
 * exchange all succeed, then starts a 30-second echo timer and an asynchronous read loop. Every
 * message in either direction is a two-byte big-endian length followed by ASCII JSON.
 * ReceiveRequest reads each frame, re-arms the next read and hands the text to PreprocessRequest,
 * which filters out echoes and repeats before ProcessRequest gets a reply from the subscribed
 * handler and writes it back. The connection, stream, timer and tokens are static, so all
 * instances share them.
 */
using Fendazo5000.classes;
using Move5000;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Timers;
using ElapsedEventArgs = System.Timers.ElapsedEventArgs;

namespace ca.renvolia.paymentprocessors.Fendazo
{
    partial class FendazoConnector_CloudAsync
    {
        public const string                 __CONFIGCODE        = "C000107SI";

        #region Events
        /// <summary>
        /// A subscriber receives the raw request JSON and returns the JSON text that is framed and
        /// sent back to the host.
        /// </summary>
        public delegate string ProcessFendazoTablePayRequest(string jsonData);
        public event ProcessFendazoTablePayRequest OnProcessFendazoTablePayRequest;
        #endregion

        #region Methods
        /// <summary>
        /// With several subscribers, only the last one's return value is used. With none,
        /// ProcessRequest catches the NotImplementedException and no reply is written.
        /// </summary>
        internal virtual string RaiseProcessFendazoTablePayRequest(string jsonData)
        {
            if (OnProcessFendazoTablePayRequest != null)
                return OnProcessFendazoTablePayRequest(jsonData);

            throw new NotImplementedException("Processor must subscribe to FendazoConnector_Cloud.OnProcessFendazoTablePayRequest");
        }
        #endregion
    }

    #region FendazoCloudConnect

    /// <summary>
    /// THIS IS THE CLOUD VERSION
    /// Manages all Fendazo Cloud Sessions
    /// </summary>
    partial class FendazoConnector_CloudAsync
    {
        internal static string ApiId                                                        { get { return _apiId; } set { _apiId = value; } }
        private  static TcpClient                                                           _cloudConnection = null;
        /// <summary>
        /// The host name is used both to connect and as the target name the server certificate is
        /// checked against during the TLS handshake.
        /// </summary>
        private  static string                                                              _cloudHostAddress = "patpos.fendazo.com";
                                                                                            
        internal static string CloudHostAddress                                             { get { return _cloudHostAddress; } set { _cloudHostAddress = value; } }
        private static int                                                                  _cloudHostPort = 443;
        private static SslStream                                                            _cloudSslStream = null;

        internal static string MerchantId                                                   { get { return _merchantId; } set { _merchantId = value; } }

        private static string                                                               _apiId = string.Empty;
        private static string                                                               _merchantId = string.Empty;

        /// <summary>
        /// Echo requests are registered here before they are sent, and incoming messages are
        /// checked against it in PreprocessRequest.
        /// </summary>
        private static RequestTokens                                                        _requestTokens = new RequestTokens();
        private static bool _shutdown = false;
        /// <summary>
        /// Serializes writes from the keep-alive timer thread and from the read-callback thread so
        /// that their frames do not interleave on the stream.
        /// </summary>
        private static readonly object _writeLock = new object();

        #region Keep Alive
                                                                                            // KEEP THE CONNECTION ALIVE
        private static System.Timers.Timer                                                  _keepAliveTimer = null;

        /// <summary>
        /// KEEP ALIVE 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void _keepAliveTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Runs on a thread-pool thread every 30 seconds. It sends an echo request and
            // reconnects from within this callback if the write throws or if the socket or stream
            // reports it can no longer be used.
            Boolean Disconnected = false;

            try
            {
                var request = new CloudEchoRequest
                {
                    ApiToken = _apiId,
                    MerchantId = _merchantId,
                    RequestId = Guid.NewGuid().ToString()
                };

                _requestTokens.Add(request.RequestId, new RequestStateToken
                {
                    RequestId = request.RequestId
                });

                lock (_writeLock)
                {
                    _cloudSslStream.Write(GetMessageBytesWithHeader(request.JSONData));
                    _cloudSslStream.Flush();
                }
            }
            catch(Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.APPEND, "DISCONNECTED FROM FENDAZO HOST");
                
                Disconnected = true;
            }

            // The non-short-circuit | evaluates both sides; any of the three conditions triggers
            // ReinitializeCloudConnection, which blocks this timer callback until a new connection
            // is authenticated.
            if (((!_cloudConnection.Connected || !_cloudSslStream.CanWrite))
                                                                                            // PC WAKING UP FROM SLEEP, AND NETWORK CONNECTION IS NOT AVAILABLE
                                                                                            //    & I/O SOCKET WAS APPARENTLY TORN DOWN BY WINDOWS
                | Disconnected)
            {
                ReinitializeCloudConnection();
            }
        }
        #endregion

        /// <summary>
        /// Connects and authenticates to the cloud host, retrying until it succeeds
        /// </summary>
        /// <returns></returns>
        internal bool InitializeCloudConnection()
        {
            // This flag never changes, so the method returns true whenever it returns, and it
            // returns only after a connection has been authenticated.
            Boolean                 attemptNewConnect = true;

            while (true)
            {
                // close socket unless it has already been closed
                if (_cloudSslStream != null)
                {
                    _cloudSslStream.Close();
                    _cloudSslStream.Dispose();
                    _cloudSslStream = null;
                }

                // close socket unless it has already been closed
                if (_cloudConnection != null)
                {
                    if (_cloudConnection.Connected)
                        _cloudConnection.Client.Shutdown(SocketShutdown.Both);
                    _cloudConnection.Close();

                    _cloudConnection = null;
                }

                try
                {
                    // Sets the process-wide default protocol for ServicePointManager-based
                    // connections; the SslStream handshake below names TLS 1.2 on its own.
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

                    _cloudConnection                = new TcpClient();
                    IAsyncResult                    result = _cloudConnection.BeginConnect(_cloudHostAddress, _cloudHostPort, null, null);
                    // Waits up to five seconds for the connect. EndConnect then blocks until the
                    // connect finishes and throws on failure, which lands in the catch and retries
                    // after one second.
                    result.AsyncWaitHandle.WaitOne(5000);
                    _cloudConnection.EndConnect(result);

                    if (!_cloudConnection.Connected)
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "FENDAZO HOST CONNECT FAILURE");
                        continue;
                    }

                    // With leaveInnerStreamOpen set to true, closing the SslStream leaves the
                    // network stream to be closed along with the TcpClient. The 5000 ms read
                    // timeout covers the handshake and the authentication reply;
                    // InitRequestHandler later makes it infinite.
                    _cloudSslStream                 = new System.Net.Security.SslStream(_cloudConnection.GetStream(), true, new RemoteCertificateValidationCallback(VerifyServerCertificate));
                    _cloudSslStream.ReadTimeout     = 5000;

                    // EndAuthenticateAsClient throws when the handshake fails, including when the
                    // certificate is rejected, so failures go to the outer catch; the loop repeats
                    // only when it returns without IsAuthenticated set.
                    while (true)
                    {
                        IAsyncResult ar = _cloudSslStream.BeginAuthenticateAsClient(_cloudHostAddress, null, System.Security.Authentication.SslProtocols.Tls12, false, new AsyncCallback(OnAsyncClientConnect), null);
                        ar.AsyncWaitHandle.WaitOne(5000);
                        _cloudSslStream.EndAuthenticateAsClient(ar);                                // TRY TO AUTHENTICATE, IF IT FAILS THROW

                        if (_cloudSslStream.IsAuthenticated)
                            break;
                        else
                            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "SECURE CONNCTION FAILURE");
                    }

                    // Once the host accepts the credentials, the keep-alive timer and the read
                    // loop start. A rejection closes the stream and socket and waits 30 seconds
                    // before the next attempt.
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
                        Thread.Sleep(30000);
                        continue;
                    }
                }
                catch (Exception ex)
                {
                    Thread.Sleep(1000);
                    continue;
                }
                break;
            }

            return attemptNewConnect;
        }

        public void OnAsyncClientConnect(IAsyncResult ar)
        {
            
        }

        /// <summary>
        /// Sends the authentication request and checks the host's reply
        /// </summary>
        /// <returns></returns>
        private Boolean AuthenticateToServer()
        {
            // Runs synchronously before the read loop starts, so the reply read here is the first
            // frame on the stream. Any exception, not only a timeout, yields false.
            Boolean success = true;

            _cloudConnection.SendTimeout = 5000;
            _cloudConnection.ReceiveTimeout = 5000;

            try
            {
                var request = new CloudAuthenticationRequest
                {
                    Action = "authenticate",
                    ApiToken = _apiId,
                    MerchantId = _merchantId,
                    RequestId = Guid.NewGuid().ToString()
                };

                _cloudSslStream.Write(GetMessageBytesWithHeader(request.JSONData));
                _cloudSslStream.Flush();

                byte[] buffer = new byte[2];
                _cloudSslStream.Read(buffer, 0, buffer.Length);

                // Example: header bytes 0x01 0x2C reverse to 0x2C 0x01, which BitConverter on a
                // little-endian machine reads as 300, so 300 body bytes are requested.
                byte[] bytes = new byte[BitConverter.ToInt16(buffer.Reverse().ToArray(), 0)];
                _cloudSslStream.Read(bytes, 0, bytes.Length);
                string strData = Encoding.ASCII.GetString(bytes);

                CloudAuthenticationResponse response = new CloudAuthenticationResponse
                {
                    JSONData = strData
                };

                // IsAuthorized and StatusDesc come from the parsed reply; a refusal is logged
                // together with the host's description.
                if (!response.IsAuthorized)
                {
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "FENDAZO AUTHENTICATION REQUEST FAILED => " + response.StatusDesc);
                    success = false;
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "FENDAZO AUTHENTICATION FAILED (TIMEOUT)");
                success = false;
            }

            return success;
        }

        private byte[] GetMessageBytesWithHeader(string message)
        {
            // ASCII encoding writes one byte per character and replaces non-ASCII characters with
            // '?', so the byte count equals the string length.
            List<byte> bytelist = Encoding.ASCII.GetBytes(message).ToList();

            // The cast keeps the low 16 bits of the count, and reversing BitConverter's
            // little-endian output puts the high byte first. Example: a 300-byte message gets the
            // header 0x01 0x2C.
            byte[] lenByte = BitConverter.GetBytes((Int16)bytelist.Count).Reverse().ToArray();
            bytelist.Insert(0, lenByte[0]);
            bytelist.Insert(1, lenByte[1]);

            return bytelist.ToArray();
        }

        /// <summary>
        /// Keep sloket alive by sending a request every 30 seconds
        /// </summary>
        private void InitKeepAlive()
        {
            // A new timer is created on each successful connection; ReinitializeCloudConnection
            // stops and drops the old one before reconnecting. AutoReset keeps it firing every
            // 30000 ms.
            _keepAliveTimer = new System.Timers.Timer();
            _keepAliveTimer.Interval = 30000;
            _keepAliveTimer.AutoReset = true;
            _keepAliveTimer.Elapsed += _keepAliveTimer_Elapsed;
            _keepAliveTimer.Enabled = true;      
            _keepAliveTimer.Start();
        }

        /// <summary>
        /// Handle new requests on an interval
        /// </summary>
        private void InitRequestHandler()
        {
            // An infinite read timeout lets the pending header read wait for as long as the host
            // stays silent. The 2-byte buffer travels as AsyncState so that ReceiveRequest can
            // read it back.
            _cloudSslStream.ReadTimeout = -1;
            
            byte[] buffer = new byte[2];
            _cloudSslStream.BeginRead(buffer, 0, 2, new AsyncCallback(ReceiveRequest), buffer);
        }
        
        private void ReceiveRequest(IAsyncResult result)
        {
            int            n;
            try
            {
                n = _cloudSslStream.EndRead(result);
                // A header may arrive split; if EndRead returns one byte, the second is read
                // synchronously into the same buffer.
                if (n == 1)
                    n += _cloudSslStream.Read((byte[])result.AsyncState, 1, 1);
            }
            catch (Exception)
            {
                // Returning here without posting another read ends the receive loop; a new one
                // starts only after InitializeCloudConnection succeeds again.
                return;
            }

            if (n < 2)
                return;
  
            string strData = string.Empty;
            byte[] buffer = (byte[])result.AsyncState;
            // Example: header 0x00 0x05 gives a length of 5, and the loop below reads five body
            // bytes, which may arrive over several Read calls. A zero or negative length, or a
            // closed socket, leaves strData empty.
            int nUnknown = BitConverter.ToInt16(buffer.Reverse().ToArray(), 0);

            if ((nUnknown > 0) && (_cloudConnection.Connected))
            {
                byte[] bytes = new byte[nUnknown];
                int count = 0;

                while (count < nUnknown)
                {
                    int nBytesRead = _cloudSslStream.Read(bytes, count, nUnknown - count);

                    count += nBytesRead;

                    // A zero-byte read means the stream has ended; the loop stops and strData
                    // keeps whatever was decoded so far.
                    if (nBytesRead > 0)
                    {
                        strData = Encoding.ASCII.GetString(bytes, 0, count);                    
                    }
                    else
                        break;
                }
            }

            // The next header read is queued before this request is handled, so another frame can
            // be received on a different callback thread while this one is still being processed.
            byte[] buffer2 = new byte[2];
            _cloudSslStream.BeginRead(buffer2, 0, 2, new AsyncCallback(ReceiveRequest), buffer2);

            PreprocessRequest(strData);
        }

        private void PreprocessRequest(string request)
        {
            // The request is parsed only for RequestId, Session and Action; the raw text is what
            // gets passed on.
            FendazoTablePayRequest          mrequest = new FendazoTablePayRequest(){ JSONData = request };

            // Skips only messages that contain both a quoted "action" and a quoted "echo", which
            // covers the replies to keep-alive echoes; everything else goes through the token
            // check.
            if (!request.Contains("\"action\"") || (!request.Contains("\"echo\"")))
            {
                // The whole raw text is given to the token check. Messages it treats as already
                // known are logged as follow-ups and not processed, and new ones without a
                // requestId are dropped.
                if (_requestTokens.IsNewRequest(request))
                {
                    if (string.IsNullOrWhiteSpace(mrequest.RequestId))
                    {
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "NON-REQUEST RECEIVED => " + request);
                        return;
                    }
                    else
                        PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, $"(ID: {mrequest.RequestId}) NEW REQUEST RECEIVED => " + mrequest.Action);

                    // The token is marked RECEIVED before processing, and the handler then runs
                    // synchronously on this read-callback thread.
                    _requestTokens.UpdateToken(mrequest.RequestId, RequestStateToken.STATES.RECEIVED);
                    ProcessRequest(request, mrequest.Session, mrequest.RequestId);
                }
                else
                    PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, $"(ID: {mrequest.RequestId}) RESPONSE FOLLOWUP RECEIVED => " + mrequest.Action);
            }
        }

        private void ProcessRequest(string request, string sessionId, string requestId)
        {
            try
            {
                // Any exception, whether from a missing subscriber, the handler or the write, is
                // swallowed and no response is sent.
                string jsonResponse = RaiseProcessFendazoTablePayRequest(request);
                byte[] messageBytes = GetMessageBytesWithHeader(jsonResponse);

                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, $"(ID: {requestId}) RESPONSE SENT => " + jsonResponse);

                lock (_writeLock)
                {
                    _cloudSslStream.Write(messageBytes);
                    _cloudSslStream.Flush();
                }
            }
            catch (Exception ex)
            {

            }
        }

        // REINITIALIZE CONNECTION ON A WAKE UP FROM SLEEP
        private void ReinitializeCloudConnection()
        {
            // Called from the keep-alive callback. It stops and discards the timer so it does not
            // keep sending echoes on the lost stream, pauses 2.5 seconds, then blocks in
            // InitializeCloudConnection until reconnected and logs how long that took.
            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, "FENDAZO CLOUD CONNECTION LOST... RECONNECTING...");
            _keepAliveTimer.Enabled = false;
            _keepAliveTimer.Stop();
            _keepAliveTimer = null;

            _shutdown = true;
            Thread.Sleep(2500);

            DateTime now = DateTime.Now;
            InitializeCloudConnection();

            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INFORMATION, string.Format("FENDAZO CLOUD CONNECTION LOST... RECONNECTED (LAPSED SECONDS: {0})", (DateTime.Now - now).TotalSeconds));
        }

        /// <summary>
        /// The following method is invoked by the RemoteCertificateValidationDelegate.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="certificate"></param>
        /// <param name="chain"></param>
        /// <param name="sslPolicyErrors"></param>
        /// <returns></returns>
        static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            // Do not allow this client to communicate with unauthenticated servers.
            return sslPolicyErrors == SslPolicyErrors.None;
        }
    }
    #endregion
}
