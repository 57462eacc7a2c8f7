/*
 * Frames text messages with start and end characters (STX 0x2 and ETX 0x3 by default) and
 * exchanges them over TCP, either plain or TLS. MsgClient opens a new connection for each call,
 * sends a request, collects the reply by end character, by indicator strings or by a read loop,
 * and leaves the reply in TransResponse. MsgSvr listens on a port and hands each accepted socket
 * to a TLS connection object. That object reads one request, raises it as a MsgDataEvent through a
 * callback, and writes back the event's ResponseValue. Events reach subscribers through
 * RaiseMsgEvent, optionally marshalled via EventSyncInvoke.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Net.Security;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel;

namespace ZenbeVia
{
    #region " MsgClient:  Client for WelbeRio Transaction Processor (out-bound transaction processing)"
    /// <summary>
    /// Every Send method overwrites the one shared reply field, so TransResponse reflects only the
    /// most recent call made on this instance.
    /// </summary>
    public class MsgClient
    {
        struct ServerInfo
        {
            internal string IP;
            internal int Port;
        }
        /// <summary>
        /// Endpoint fixed by the constructor and used by every Send method, both for Connect and as
        /// the TLS target host name.
        /// </summary>
        private ServerInfo m_PCServer;
        private string m_strResponseData;
        /// <summary>
        /// Framing characters are wrapped around outgoing requests and stripped from replies; they
        /// default to STX and ETX.
        /// </summary>
        private char m_strMsgStartChar = (char)0x2;
        private char m_strMsgEndChar = (char)0x3;
        public MsgClient(string ServerIP, int ServerPort)
        {
            m_PCServer = new ServerInfo();
            // A host name equal to this machine's name is replaced with the loopback address, so
            // the TLS overloads then authenticate against the name 127.0.0.1.
            if (ServerIP  == System.Environment.MachineName)
            {
                m_PCServer.IP = "127.0.0.1";
            } else {
                m_PCServer.IP = ServerIP;
            }
            m_PCServer.Port = ServerPort;
        }
        /// <summary>
        /// Write-only. Setting either character to '\0' turns off framing and stripping in the
        /// ASCII SendRequest overload, which tests both characters for zero.
        /// </summary>
        public char MsgStartChar
        {
            set
            {
                m_strMsgStartChar = value;
            }
        }
        public char MsgEndChar
        {
            set
            {
                m_strMsgEndChar = value;
            }
        }
        /// <summary>
        /// Sends an ASCII request and reads the reply without waiting for an end character: one
        /// blocking Receive, then further reads only while bytes are already buffered. It returns
        /// true on completion, and connect, send and receive failures, timeouts included, surface
        /// as exceptions. Timeouts are applied after Connect, so they govern send and receive but
        /// not the connection attempt.
        /// </summary>
        public Boolean SendRequest(string strMsg, int intTOInMiliSec)
        {
            TcpClient PMTCS = new TcpClient();
            try
            {
                Byte[] ServerMsg;
                Byte[] ResponseMsg = new Byte[1024];
                int BytesRead = 0;
                // Cleared first, so a call that throws leaves TransResponse empty rather than
                // holding the previous reply.
                m_strResponseData = String.Empty;
                try
                {
                    PMTCS.Connect(m_PCServer.IP, m_PCServer.Port);
                    PMTCS.ReceiveTimeout = intTOInMiliSec;
                    PMTCS.SendTimeout = intTOInMiliSec;
                }
                catch
                {
                    throw;
                }
                if (m_strMsgStartChar != 0 && m_strMsgEndChar != 0)
                {
                    ServerMsg = System.Text.Encoding.ASCII.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());
                } else {
                    ServerMsg = System.Text.Encoding.ASCII.GetBytes(strMsg);
                }
                PMTCS.Client.Send(ServerMsg);
                // Blocks for up to ReceiveTimeout. With the 1024-byte buffer, a 3000-byte reply
                // that has fully arrived takes this read plus two more in the loop below (1024,
                // 1024, 952).
                BytesRead = PMTCS.Client.Receive(ResponseMsg);
                m_strResponseData = System.Text.Encoding.ASCII.GetString(ResponseMsg, 0, BytesRead);
                // Available counts only bytes already received, so data still in transit after the
                // first read is not waited for.
                if (PMTCS.Client.Available > 0)
                {
                    do
                    {
                        BytesRead = PMTCS.Client.Receive(ResponseMsg);
                        if (BytesRead > 0)
                        {
                            m_strResponseData += System.Text.Encoding.ASCII.GetString(ResponseMsg, 0, BytesRead);
                        }

                    } while (BytesRead > 0 && PMTCS.Client.Available > 0);
                }

                if (m_strMsgStartChar != 0 && m_strMsgEndChar != 0)
                {
                    // Framing characters become spaces and the result is trimmed, so those at the
                    // ends vanish while any inside the text remain as spaces; STX + "OK" + ETX
                    // yields "OK".
                    m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();
                }
                return true;
            }
            finally
            {
                // Runs on success and on exception, so each call releases its socket.
                PMTCS.Close();
            }
        }
        /// <summary>
        /// The framed request is built as UTF-8 and converted to dstEncoding, and ReadToEndChar
        /// decodes the reply with that same encoding. Unlike the ASCII overload, framing is always
        /// applied here, and timeouts and NoDelay are set before connecting.
        /// </summary>
        public Boolean SendRequest(string strMsg, Encoding dstEncoding, int intTOInMiliSec)
        {
            TcpClient PMTCS = new TcpClient();
            try
            {
                Byte[] ServerMsgUTF;
                byte[] ServerMsgTarget;
                m_strResponseData = String.Empty;
                try
                {
                    PMTCS.ReceiveTimeout = intTOInMiliSec;
                    PMTCS.SendTimeout = intTOInMiliSec;
                    PMTCS.NoDelay = true;
                    PMTCS.ReceiveBufferSize = 1024;
                    PMTCS.Connect(m_PCServer.IP, m_PCServer.Port);
                }
                catch
                {
                    throw;
                }
                ServerMsgUTF = System.Text.Encoding.UTF8.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());
                // Characters that dstEncoding cannot represent are handled by that encoding's
                // fallback; for ASCII the default replacement is '?'.
                ServerMsgTarget = Encoding.Convert(System.Text.Encoding.UTF8, dstEncoding, ServerMsgUTF);
                var oStream = PMTCS.GetStream();
                oStream.Write(ServerMsgTarget, 0, ServerMsgTarget.Length);
                oStream.Flush();
                // Blocks until the end character arrives or the peer closes; each individual Read
                // is bounded by ReceiveTimeout.
                m_strResponseData = ReadToEndChar(oStream, dstEncoding);
                m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();
                return true;
            }
            finally
            {
                PMTCS.Close();
            }
        }
        /// <summary>
        /// TLS variant of the framed exchange. Only boolPublicSSL true is accepted; otherwise it
        /// throws after the TCP connection is already open, and the finally block closes it. The
        /// server certificate is checked by ValidateServerCertificatePublicSSL against the
        /// configured IP, or the loopback address, as host name, without revocation checking.
        /// </summary>
        public Boolean SendSecureRequest(string strMsg, Encoding dstEncoding, int intTOInMiliSec, bool boolPublicSSL
            , SslProtocols sslProtocol = SslProtocols.Tls12)
        {
            TcpClient PMTCS = new TcpClient();
            try
            {
                Byte[] ServerMsgUTF;
                m_strResponseData = String.Empty;
                try
                {
                    PMTCS.ReceiveTimeout = intTOInMiliSec;
                    PMTCS.SendTimeout = intTOInMiliSec;
                    PMTCS.NoDelay = true;
                    PMTCS.ReceiveBufferSize = 1024;
                    PMTCS.Connect(m_PCServer.IP, m_PCServer.Port);
                }
                catch
                {
                    throw;
                }
                RemoteCertificateValidationCallback RmCallback;
                if (boolPublicSSL)
                {
                    RmCallback = new RemoteCertificateValidationCallback(ValidateServerCertificatePublicSSL);
                } else
                {
                    throw new Exception("Unsupported ssl type");
                }
                using (SslStream SslClient = new SslStream(PMTCS.GetStream(), false, RmCallback, null))
                {
                    // sslProtocol limits the handshake to the given version. A certificate
                    // rejected by the callback makes this call throw AuthenticationException.
                    SslClient.AuthenticateAsClient(m_PCServer.IP, null, sslProtocol, false);
                    ServerMsgUTF = System.Text.Encoding.UTF8.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());
                    var tmp = Encoding.Convert(System.Text.Encoding.UTF8, dstEncoding, ServerMsgUTF);
                    SslClient.Write(tmp, 0, tmp.Length);
                    SslClient.Flush();
                    // The reply is collected and stripped of framing characters exactly as in the
                    // plain encoding-aware overload.
                    m_strResponseData = ReadToEndChar(SslClient, dstEncoding);
                    m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();
                }
                return true;
            }
            finally
            {
                PMTCS.Close();
            }
        }
        /// <summary>Reads a reply up to its end character (or until the peer closes): it may arrive in several reads.</summary>
        private string ReadToEndChar(System.IO.Stream stream, Encoding encoding)
        {
            Byte[] ResponseMsg = new Byte[1024];
            System.IO.MemoryStream memStream = new System.IO.MemoryStream();
            string strResponse;
            int BytesRead;
            do
            {
                // Each read is appended to memStream and the whole buffer is decoded again, so a
                // multi-byte character split across two reads decodes correctly once both halves
                // are present. A 1500-byte reply is read as 1024 and then 476 bytes, and the loop
                // stops after the second read if it contains the end character. A Read of 0 (peer
                // closed) returns whatever arrived, whether or not it includes the end character.
                BytesRead = stream.Read(ResponseMsg, 0, ResponseMsg.Length);
                memStream.Write(ResponseMsg, 0, BytesRead);
                strResponse = encoding.GetString(memStream.ToArray());
            } while (BytesRead > 0 && strResponse.IndexOf(m_strMsgEndChar) < 0);
            return strResponse;
        }
        /// <summary>
        /// The request is sent as TargetEncoding bytes with no framing characters. The reply is
        /// polled every 200 ms until it contains both indicator strings or the deadline passes. The
        /// deadline is taken before connecting, so connect and handshake time count against
        /// intTOInMiliSec. If the deadline passes without both indicators, the method still returns
        /// true with whatever text arrived.
        /// </summary>
        public Boolean SendSecureRequest(string strMsg, Encoding TargetEncoding, int intTOInMiliSec, bool boolPublicSSL, string strRespIndStart
            , string strRespIndEnd, SslProtocols sslProtocol = SslProtocols.Tls12)
        {
            // Empty indicators are rejected because IndexOf on an empty string returns 0, which
            // would satisfy the search below at once.
            if (String.IsNullOrEmpty(strRespIndStart) || String.IsNullOrEmpty(strRespIndEnd))
            {
                throw new ArgumentException("Invalid reponse indicator");
            }

            Byte[] ServerMsgUTF;
            Byte[] ResponseMsg = new Byte[1024];
            DateTime TimeOut = DateTime.Now.AddMilliseconds(intTOInMiliSec);
            TcpClient SslTCPClient = new TcpClient();
            try
            {
                m_strResponseData = String.Empty;
                try
                {
                    SslTCPClient.ReceiveTimeout = intTOInMiliSec;
                    SslTCPClient.SendTimeout = intTOInMiliSec;
                    SslTCPClient.NoDelay = true;
                    SslTCPClient.ReceiveBufferSize = 1024;
                    SslTCPClient.Connect(m_PCServer.IP, m_PCServer.Port);
                }
                catch
                {
                    throw;
                }
                RemoteCertificateValidationCallback RmCallback;
                if (boolPublicSSL)
                {
                    RmCallback = new RemoteCertificateValidationCallback(ValidateServerCertificatePublicSSL);
                }
                else
                {
                    throw new Exception("Unsupported ssl type");
                }
                using (SslStream SslClient = new SslStream(SslTCPClient.GetStream(), false, RmCallback, null))
                {
                    SslClient.AuthenticateAsClient(m_PCServer.IP, null, sslProtocol, false);
                    ServerMsgUTF = TargetEncoding.GetBytes(strMsg);
                    SslClient.Write(ServerMsgUTF, 0, ServerMsgUTF.Length);
                    SslClient.Flush();
                    int BytesRead = 0;
                    // Reads happen only when data is known to be waiting, so an idle pass costs
                    // one 200 ms sleep rather than a blocking Read.
                    while (TimeOut > DateTime.Now)
                    {
                        // A read that fills the buffer may leave the rest of a TLS record decrypted inside
                        // SslStream, where the socket's Available does not count it.
                        if (SslTCPClient.Client.Available > 0 || BytesRead == ResponseMsg.Length)
                        {
                            BytesRead = SslClient.Read(ResponseMsg, 0, 1024);
                            m_strResponseData += TargetEncoding.GetString(ResponseMsg, 0, BytesRead);
                        }
                        // The start indicator may sit at position 0, but the end indicator must be
                        // found beyond position 0.
                        if (m_strResponseData.IndexOf(strRespIndStart) >= 0 && m_strResponseData.IndexOf(strRespIndEnd) > 0)
                            break;
                        System.Threading.Thread.Sleep(200);
                    }
                    int IdxStart = m_strResponseData.IndexOf(strRespIndStart);
                    int IdxEnd = m_strResponseData.IndexOf(strRespIndEnd);
                    if (IdxStart >= 0 && IdxEnd > IdxStart)
                    {
                        // Keeps the text from the start indicator through the end of the end
                        // indicator. For "xx<R>abc</R>yy" with "<R>" and "</R>": IdxStart 2,
                        // IdxEnd 8, length 8+4-2 = 10, giving "<R>abc</R>". If the end indicator
                        // occurs first, the text is left as received.
                        m_strResponseData = m_strResponseData.Substring(IdxStart, IdxEnd + strRespIndEnd.Length - IdxStart).Trim();
                    }
                }
                return true;
            }
            finally
            {
                SslTCPClient.Close();
            }
        }

        /// <summary>
        /// Accepts the server only when .NET reports no name mismatch, chain error or missing
        /// certificate; both TLS client overloads use it.
        /// </summary>
        public static bool ValidateServerCertificatePublicSSL(Object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        /// <summary>
        /// Reply from the most recent Send call; each call resets it to empty first.
        /// </summary>
        public string TransResponse
        {
            get
            {
                return m_strResponseData;
            }
        }

    }
    #endregion

    #region " MsgSvr:  Server for Payments Connection (incoming transaction processing)"
    /// <summary>
    /// Listen4Request does not return until the listener fails, so it occupies the calling thread
    /// for the life of the listener.
    /// </summary>
    public class MsgSvr
    {
        #region " Private Members "
        TcpListener m_objTCPListener;
        int m_intPort;
        /// <summary>
        /// Should we listen on SSL or TCP Sockets
        /// </summary>
        internal const Boolean USE_SECURE_COMMUNICATIONS = true;
        /// <summary>
        /// Callback type through which connection objects pass events to RaiseMsgEvent.
        /// </summary>
        internal delegate void raiseMsgToParent(MsgDataEvent e);
        #endregion

        #region " Public Members and Events "
        public event EventHandler<MsgDataEvent> MessageProcessor;
        /// <summary>
        /// When set, events are raised through its Invoke, which runs handlers on the target's
        /// thread and blocks the connection thread until they return. When null, handlers run on
        /// the connection thread. Either way, the reply is read only after the handlers finish.
        /// </summary>
        public ISynchronizeInvoke EventSyncInvoke { get; set; }
        /// <summary>
        /// Must be set before Listen4Request. Left at 0, TcpListener lets the operating system
        /// choose a port, and the status event reports "Listening on port 0".
        /// </summary>
        public int PortToListen
        {
            set
            {
                m_intPort = value;
            }
        }
        private void RaiseMsgEvent(MsgDataEvent e)
        {
            // The local copy means an unsubscription between the null check and the call cannot
            // cause a null invocation. With no subscribers, the event is dropped.
            EventHandler<MsgDataEvent> evtMessageProcessor = this.MessageProcessor;
            if (evtMessageProcessor == null)
                return;
            if (this.EventSyncInvoke == null)
            {
                evtMessageProcessor(this, e);
                return;
            }
            this.EventSyncInvoke.Invoke(evtMessageProcessor, new object[] { this, e });
        }
        #endregion
        public void Listen4Request(Boolean boolAsyncSendRec)
        {
            ListenForRequestsSecure(boolAsyncSendRec);
        }
        #region " Private Functions "
        /// <summary>
        /// Secure (SSL) Socket
        /// </summary>
        /// <param name="boolAsyncSendRec"></param>
        private void ListenForRequestsSecure(Boolean boolAsyncSendRec)
        {
            IPAddress IpAddress= null;
            try
            {
                IpAddress = IPAddress.Any;
                // IPAddress.Any accepts connections on every local interface.
                m_objTCPListener = new TcpListener(IpAddress, m_intPort);
                m_objTCPListener.Start();
                RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Status, "Listening on port " + m_intPort.ToString()));
                while (true)
                {
                    // Blocks until the next client connects.
                    TcpClient objClient = m_objTCPListener.AcceptTcpClient();
                    if (objClient.Client.Connected)
                    {
                        try
                        {
                            // The handler is not stored: its constructor starts the thread that
                            // serves the connection. A failure during construction is reported as
                            // an Error event, and the loop goes on to accept the next client.
                            MirenoSvcToProcessorCommSecure NewConnection = new MirenoSvcToProcessorCommSecure(objClient, RaiseMsgEvent);
                        }
                        catch (Exception ex)
                        {
                            RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Error, ex.ToString()));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures of Start or of Accept, such as a port already in use, end the loop;
                // they are reported as an Error event and the method returns.
                RaiseMsgEvent(new MsgDataEvent(MsgDataEvent.MsgType.Error, ex.ToString()));
            }
        }
        
        #endregion   
    }
    #endregion
    #region " PaymntSvcToProcessorCommSideBySideListenerClass "
    /// <summary>
    /// Plaintext TCP socket processor
    /// </summary>
    class MirenoSvcToProcessorComm
    {
        /// <summary>
        /// Plain TCP handler. Each asynchronous receive of up to 10240 bytes is treated as one
        /// whole request and answered with one framed reply.
        /// </summary>
        const int READ_SIZE = 10240;
        TcpClient m_objClient;
        byte[] m_bytRecData;
        string m_strClientToken;
        MsgSvr.raiseMsgToParent m_cMsgProcessor;
        public MirenoSvcToProcessorComm(TcpClient objClient, MsgSvr.raiseMsgToParent cMsgProcessor)
        {
            m_bytRecData = new byte[READ_SIZE];
            // Token: time as HHmmss, then MMddyy, then a random 0–999 appended without padding, so
            // tokens are 13 to 15 characters long. The random generator is seeded from the low 16
            // bits of the clock ticks.
            m_strClientToken = DateTime.Now.ToString("HHmmssMMddyy");
            m_cMsgProcessor = cMsgProcessor;
            m_objClient = objClient;
            Random randomnum = new Random((int)DateTime.Now.Ticks & 0x0000FFFF);
            m_strClientToken += randomnum.Next(0, 1000).ToString();
            // Starts the receive chain; each ReceiveData call arms the next receive.
            m_objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(this.ReceiveData), m_objClient);
        }
        private void ReceiveData(IAsyncResult ar)
        {
            try
            {
                int intChar = 0;
                string strData = string.Empty;
                if (ar.AsyncState == null)
                {
                    return;
                }
                // AsyncState is the same TcpClient that was passed to BeginReceive.
                m_objClient = (TcpClient)ar.AsyncState;
                intChar = m_objClient.Client.EndReceive(ar);
                // Zero bytes means the peer closed the connection. A disconnect is reported and no
                // new receive is armed, so the chain ends.
                if (intChar > 0)
                {
                    strData = System.Text.Encoding.ASCII.GetString(m_bytRecData, 0, intChar);
                    Array.Clear(m_bytRecData, 0, READ_SIZE);
                    // The next receive is armed before this request is processed.
                    m_objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(this.ReceiveData), m_objClient);
                    string ResponseMessage = ProcessMessage(strData);
                    // The reply is framed with STX/ETX and sent as UTF-8 on the same socket.
                    m_objClient.Client.Send(Encoding.UTF8.GetBytes((char)0x2 + ResponseMessage + (char)0x3));
                }
                else
                {
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, m_strClientToken) { ClientToken = m_strClientToken });
                }
            }
            catch (ObjectDisposedException)
            {
                // A disposed or reset socket ends the chain and is reported as a disconnect.
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, m_strClientToken) { ClientToken = m_strClientToken });
            }
            catch (SocketException)
            {
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, m_strClientToken) { ClientToken = m_strClientToken });
            }
            catch (Exception ex)
            {
                // Other failures report both a disconnect and the error. The empty inner catch
                // keeps a handler's exception from escaping this callback, where an unhandled
                // exception on a thread-pool thread would end the process.
                try
                {
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, m_strClientToken) { ClientToken = m_strClientToken });
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Error, ex.ToString()));
                }
                catch
                {
                }
            }
        }
        string ProcessMessage(string Msg)
        {
            int intStxPos = 0, intEtxPos = 0;
            string strMessage = null;
 
            // Upper-casing leaves control characters unchanged. For "\x02ABC\x03", STX is at 0 and
            // ETX at 4, so Substring(1, 3) gives "ABC". Only the first STX and the first ETX are
            // used.
            intStxPos = Msg.ToUpper().IndexOf((char)0x2);
            intEtxPos = Msg.ToUpper().IndexOf((char)0x3);
            if (intStxPos >= 0 && intEtxPos > intStxPos)
            {
                strMessage = Msg.ToString().Substring(intStxPos + 1, intEtxPos - intStxPos - 1);
                // A body containing "<" followed by the configuration root node name is raised as
                // Configuration; anything else is raised as Data.
                MsgDataEvent objMessage = new MsgDataEvent(strMessage.Contains("<" + ProcessorRuntimeConfigurationUpdate.__XMLROOTNODENAME) ? MsgDataEvent.MsgType.Configuration : MsgDataEvent.MsgType.Data, strMessage) { ClientToken = m_strClientToken };
                m_cMsgProcessor(objMessage);
                // Whatever the handlers leave in ResponseValue becomes the reply body.
                return objMessage.ResponseValue;
            } else
            {
                // Fixed reply for input lacking an STX before an ETX.
                return "-1^Invalid data format^^^^^";
            }
        }
    }
    #endregion
    #region "MirenoSvcToProcessorCommSecure:SSL Sockets"
    /// <summary>
    /// Serves one request per TLS connection on a dedicated thread: handshake, read a
    /// length-prefixed request, process it, write a length-prefixed reply, then close.
    /// </summary>
    class MirenoSvcToProcessorCommSecure
    {
        TcpClient _tcpClient;
        string _clientToken;
        MsgSvr.raiseMsgToParent _messageProcessor;
        public MirenoSvcToProcessorCommSecure(TcpClient tcpClient, MsgSvr.raiseMsgToParent cMsgProcessor)
        {
            this._clientToken = DateTime.Now.ToString("HHmmssMMddyy");
            this._messageProcessor = cMsgProcessor;
            this._tcpClient = tcpClient;
            Random randomnum = new Random((int)DateTime.Now.Ticks & 0x0000FFFF);
            this._clientToken += randomnum.Next(0, 1000).ToString();
            string receivedMessage = string.Empty;
            var Thread = new System.Threading.Thread(() =>
            {
                try
                {
                    using (SslStream sslStream = new SslStream(tcpClient.GetStream(), false
                        , new RemoteCertificateValidationCallback(MirenoSvcToProcessorCommSecure.VerifyServerCertificate)))
                    {
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                        // The server certificate comes from an embedded resource. Its password is
                        // the ASCII text of a comma-separated list of byte values held in
                        // resources.
                        var serverCertificate = new X509Certificate2(GlobalResources.RenvoliaInternal_Server
                            , System.Text.Encoding.ASCII.GetString(GlobalResources.__INTERNAL_KEY.Split(',').ToList().Select(x => Convert.ToByte(x)).ToArray()));
                        // TLS 1.2 only; no client certificate is requested and revocation is not
                        // checked.
                        sslStream.AuthenticateAsServer(serverCertificate, false, SslProtocols.Tls12, false);
                        int numReceived = 0;
                        // Wire format: six ASCII decimal digits giving the body length in bytes,
                        // followed by the body.
                        byte[] lenbuffer = new byte[6];
                        Byte[] buffer = new Byte[1024];
                        int msgSize = 0;
                        System.IO.MemoryStream memStream = new System.IO.MemoryStream();
                        do
                        {
                            if (msgSize == 0)
                            {
                                cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Status, "Retrieving message length"));
                                // A single Read may return fewer than 6 bytes. In that case
                                // msgSize stays 0 and the next pass reads a prefix again.
                                numReceived = sslStream.Read(lenbuffer, 0, lenbuffer.Length);
                                if (numReceived == 6)
                                {
                                    // "000012" sets msgSize to 12. A prefix that is not a number
                                    // makes Convert.ToInt32 throw, and the outer catch reports a
                                    // disconnect. "000000" leaves msgSize at 0, so another prefix
                                    // is read.
                                    msgSize = Convert.ToInt32(Encoding.UTF8.GetString(lenbuffer));
                                    cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Status, string.Format("Mesage length => {0}", msgSize)));
                                } else
                                {
                                    cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Status, string.Format("Expected to read 6 bytes for Message Legnth, read {0}", numReceived)));
                                }
                            } else
                            {
                                numReceived = sslStream.Read(buffer, 0, buffer.Length);
                                if (numReceived > 0)
                                {
                                    cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Status, string.Format("Read {0} bytes", numReceived)));
                                    memStream.Write(buffer, 0, numReceived);
                                    Array.Clear(buffer, 0, buffer.Length);
                                } else
                                {
                                    cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Status, string.Format("Expected to read {0} bytes, read zero", msgSize)));
                                }
                            }
                        } while (numReceived > 0 && (msgSize == 0 || memStream.ToArray().Length < msgSize));
                        // The body must itself contain STX...ETX for ProcessMessage to accept it.
                        receivedMessage = Encoding.UTF8.GetString(memStream.ToArray());
                        string ResponseMessage = ProcessMessage(receivedMessage);
                        ResponseMessage = '\x2' + ResponseMessage + '\x3';
                        // The prefix counts UTF-8 bytes of the framed reply: "OK" becomes 4 bytes,
                        // sent as "000004" followed by STX, "OK", ETX. PadLeft never truncates, so
                        // a count above 999999 gives a longer prefix.
                        sslStream.Write(Encoding.UTF8.GetBytes(Encoding.UTF8.GetByteCount(ResponseMessage).ToString().PadLeft(6, '0') + ResponseMessage));
                        sslStream.Flush();
                        // After the reply, leaving the using block disposes the SslStream, which
                        // also closes the inner network stream because leaveInnerStreamOpen is
                        // false.
                        cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this._clientToken) { ClientToken = this._clientToken });
                    }
                }
                catch (Exception)
                {
                    // Any failure (handshake, a bad prefix, a handler exception) is reported only
                    // as a disconnect, with no Error event.
                    cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this._clientToken) { ClientToken = this._clientToken });
                }
            });
            Thread.Start();
        }

        /// <summary>
        /// Same extraction and event choice as the plain handler's ProcessMessage, tagged with this
        /// connection's token.
        /// </summary>
        string ProcessMessage(string Msg)
        {
            int intStxPos = 0, intEtxPos = 0;
            string strMessage = null;

            intStxPos = Msg.ToUpper().IndexOf((char)0x2);
            intEtxPos = Msg.ToUpper().IndexOf((char)0x3);
            if (intStxPos >= 0 && intEtxPos > intStxPos)
            {
                strMessage = Msg.ToString().Substring(intStxPos + 1, intEtxPos - intStxPos - 1);
                MsgDataEvent objMessage = new MsgDataEvent(strMessage.Contains("<" + ProcessorRuntimeConfigurationUpdate.__XMLROOTNODENAME) ? MsgDataEvent.MsgType.Configuration : MsgDataEvent.MsgType.Data, strMessage) { ClientToken = this._clientToken };
                this._messageProcessor(objMessage);
                return objMessage.ResponseValue;
            }
            else
            {
                return "-1^Invalid data format^^^^^";
            }
        }
        private static bool VerifyServerCertificate(object sender,
                                                    X509Certificate certificate,
                                                    X509Chain chain,
                                                    SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

    }
    #endregion
}
