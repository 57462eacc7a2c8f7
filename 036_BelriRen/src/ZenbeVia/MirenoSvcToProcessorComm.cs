/*
 * Handles one accepted TCP client over either the raw socket or a server-side TLS stream. It reads
 * request bytes asynchronously into one reused buffer and passes them to the parent's
 * raiseMsgToParent delegate as a MsgDataEvent. It then writes back the ResponseValue the handler
 * leaves on that event. Each constructor stores framing and encoding through InitParam and arms
 * the first read, choosing the callback by whether both request indicators are set. Each callback
 * re-arms the next read before processing. An optional timer sends a one-byte heartbeat that
 * shares m_objWriteLock with TLS replies, and closed reads and socket errors become
 * ClientDisconnect events.
 */
using System;
using System.Text;
using System.Net.Sockets;
using System.Security.Cryptography;
using WelbeRioTool;
using System.Security.Cryptography.X509Certificates;

using System.Net.Security;
using System.Security.Authentication;


namespace ZenbeVia
{
    class MirenoSvcToProcessorComm
    {
        /// <summary>
        /// Size of the single receive buffer; each read hands at most this many bytes to one
        /// callback.
        /// </summary>
        private const int READ_SIZE = 2048;
        /// <summary>
        /// Every read on this connection uses this one array. Each callback decodes it into a
        /// string before clearing it and re-arming the next read into the same array.
        /// </summary>
        private byte[] m_bytRecData = new byte[READ_SIZE];
        /// <summary>
        /// Tags this connection in events and logs. InitParam appends a number to this 12-character
        /// local time stamp.
        /// </summary>
        private string m_strClientToken = DateTime.Now.ToString("HHmmssMMddyy");

        private string m_strReqStartMsgIndicator = string.Empty;
        private string m_strReqEndMsgIndicator = string.Empty;
        private string m_strRespStartMsgIndicator = string.Empty;
        private string m_strRespEndMsgIndicator = string.Empty;
        private string m_strRemoteIP = "";
        /// <summary>
        /// Replaced by InitParam. It is used both to decode incoming bytes and to encode replies.
        /// </summary>
        private Encoding m_ClienEnc = Encoding.ASCII;
        
        private MsgSvr.raiseMsgToParent m_cMsgProcessor;
        /// <summary>
        /// One generator for all instances, seeded once from the low 16 bits of the clock's tick
        /// count.
        /// </summary>
        private static Random objRand = new Random((int)DateTime.Now.Ticks & 0xffff);

        /// <summary>
        /// Read only by ReceiveDataNoIndicator, where it decides whether the connection may be
        /// closed after a reply.
        /// </summary>
        public bool disconnect;
        private System.Threading.Thread _tcpHeartheat;
        private System.Timers.Timer _heartbeatTimer;
        /// <summary>
        /// Serialises writes to the SslStream between reply writes and the heartbeat, whose timer
        /// handler runs on another thread.
        /// </summary>
        private readonly object m_objWriteLock = new object();

        #region "Constructors"
        /// <summary>
        /// Plain TCP path. InitParam must run before the indicator test, because the test reads the
        /// fields it sets. Both request indicators non-empty selects ReceiveData; otherwise
        /// ReceiveDataNoIndicator handles every read.
        /// </summary>
        public MirenoSvcToProcessorComm(TcpClient objClient, MsgSvr.raiseMsgToParent cMsgProcessor, string strStartMsgIndicator
            , string strEndMsgIndicator, string strRespStartMsgIndicator, string strRespEndMsgIndicator, Encoding encClientMsg, bool boolDisconnect, bool enableTCPHeartheat) {
            this.InitParam(objClient, cMsgProcessor, strStartMsgIndicator, strEndMsgIndicator, strRespStartMsgIndicator
            , strRespEndMsgIndicator, encClientMsg);
            if (enableTCPHeartheat) {
                this.StartTcpHeartbeat(objClient);
            }
            this.disconnect = boolDisconnect;
            if (!string.IsNullOrEmpty(m_strReqStartMsgIndicator) && !string.IsNullOrEmpty(m_strReqEndMsgIndicator))
            {
                objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE,
               SocketFlags.None,
               new AsyncCallback(ReceiveData), objClient);

            }
            else
            {
                objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE,
              SocketFlags.None,
              new AsyncCallback(ReceiveDataNoIndicator), objClient);
            }
        }

        /// <summary>
        /// TLS path. AuthenticateAsServer completes the handshake synchronously inside the
        /// constructor, requires no client certificate, skips the revocation check and uses the
        /// protocol named by sslPrototol. After that, the heartbeat, reads and writes all go
        /// through sslStream rather than the socket.
        /// </summary>
        public MirenoSvcToProcessorComm(X509Certificate2 sslCert, string sslPrototol, TcpClient objClient,MsgSvr.raiseMsgToParent cMsgProcessor, string strStartMsgIndicator
            , string strEndMsgIndicator, string strRespStartMsgIndicator, string strRespEndMsgIndicator, Encoding encClientMsg, bool enableTCPHeartheat) {
            m_bytRecData = new byte[READ_SIZE];
            m_strClientToken = DateTime.Now.ToString("HHmmssMMddyy");

            m_strReqStartMsgIndicator = string.Empty;
            m_strReqEndMsgIndicator = string.Empty;
            m_strRespStartMsgIndicator = string.Empty;
            m_strRespEndMsgIndicator = string.Empty;
            m_strRemoteIP = "";
            m_ClienEnc = Encoding.ASCII;

            SslProtocols sslproto = ResolveSSLConfig(sslPrototol);

            // Passing false for leaveInnerStreamOpen means that closing the SslStream also closes
            // the client's network stream.
            SslStream sslStream = new SslStream(
                objClient.GetStream(),
                false,
                new RemoteCertificateValidationCallback(ValidateServerCertificate),
                null
                );

            sslStream.AuthenticateAsServer(sslCert, false, sslproto, false);

            this.InitParam(objClient, cMsgProcessor, strStartMsgIndicator, strEndMsgIndicator, strRespStartMsgIndicator
            , strRespEndMsgIndicator, encClientMsg);

            if (enableTCPHeartheat) {
                this.StartTcpHeartbeat(sslStream);
            }
            
            if (!string.IsNullOrEmpty(m_strReqStartMsgIndicator) && !string.IsNullOrEmpty(m_strReqEndMsgIndicator))
            {
                sslStream.BeginRead(m_bytRecData, 0, READ_SIZE, new AsyncCallback(SecureReceiveData), sslStream);
            }
            else
            {
                sslStream.BeginRead(m_bytRecData, 0, READ_SIZE, new AsyncCallback(SecureReceiveDataNoIndicator), sslStream);
            }
        }

        /// <summary>
        /// Copies the framing strings, encoding and delegate into fields and finishes the client
        /// token. The appended number is a random 0–899 plus the current millisecond, giving
        /// 0–1898. A sum of 449 appends "449", 7 appends "007", and 1500 appends four digits.
        /// </summary>
        private void InitParam(TcpClient objClient, MsgSvr.raiseMsgToParent cMsgProcessor, string strStartMsgIndicator
            , string strEndMsgIndicator, string strRespStartMsgIndicator, string strRespEndMsgIndicator, Encoding encClientMsg)
        {
            m_cMsgProcessor = cMsgProcessor;
            m_strReqStartMsgIndicator = strStartMsgIndicator;
            m_strReqEndMsgIndicator = strEndMsgIndicator;
            m_strRespStartMsgIndicator = strRespStartMsgIndicator;
            m_strRespEndMsgIndicator = strRespEndMsgIndicator;

            m_ClienEnc = encClientMsg;
            m_strClientToken += (objRand.Next(0, 900) + DateTime.Now.Millisecond).ToString("000");
            try
            {
                // Keeps the text before the first colon of the endpoint, so "host:port" yields
                // "host". Any failure, such as an endpoint with no colon, is swallowed and leaves
                // the IP empty.
                m_strRemoteIP = objClient.Client.RemoteEndPoint.ToString().Substring(0, objClient.Client.RemoteEndPoint.ToString().IndexOf(":"));
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "IP: " + m_strRemoteIP + " m_strClientToken: " + m_strClientToken);
            }
            catch
            {
            }
        }


        #endregion

        /// <summary>
        /// Callback for plain TCP reads when the request indicators are set. Unless the read is a
        /// lone ACK, it re-arms the next receive before processing, so the connection keeps
        /// listening while the parent handles this message. The framed reply then goes out with a
        /// blocking Send.
        /// </summary>
        private void ReceiveData(IAsyncResult ar)
        {
            try
            {
                // With no client in the state there is nothing to read, so the callback ends
                // without re-arming or reporting.
                if (ar.AsyncState == null)
                {
                    return;
                }

                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "ReceiveData");

                int intRecCount = 0;
                string strRecData = string.Empty;
                TcpClient objClient = (TcpClient)ar.AsyncState;
                intRecCount = objClient.Client.EndReceive(ar);

                // EndReceive returns 0 when the peer has closed its side; the else branch reports
                // that as ClientDisconnect.
                if (intRecCount > 0)
                {
                    strRecData = m_ClienEnc.GetString(m_bytRecData, 0, intRecCount);
                    // A lone byte 6 (ACK) is dropped. Receive is re-armed without clearing the
                    // buffer or calling the parent.
                    if ((intRecCount == 1))
                    {
                        if (strRecData.Equals(((char)6).ToString()))
                        {
                            WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + ", received ACK");
                            objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(ReceiveData), objClient);
                            return;
                        }
                    }
                    // The text is already decoded into strRecData, so the buffer can be wiped and
                    // handed to the next read before this message is processed.
                    Array.Clear(m_bytRecData, 0, READ_SIZE);
                    objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE,
                SocketFlags.None,
                new AsyncCallback(ReceiveData), objClient);

                    string strResult = ProcessMessage(strRecData);

                    // The first reply stops the heartbeat. StopTcpHeartbeat disposes the timer,
                    // and nothing in this class restarts it.
                    this.StopTcpHeartbeat();
                    objClient.Client.Send(m_ClienEnc.GetBytes(m_strRespStartMsgIndicator + strResult + m_strRespEndMsgIndicator));
                }
                else
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                }
            }
            catch (ObjectDisposedException)
            {
                // A disposed socket or a socket error ends the read loop. No receive is re-armed,
                // and the parent is told that the client with this token disconnected.
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (SocketException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (Exception eX)
            {
                // Any other failure reports both a disconnect and an Error event carrying the
                // exception text. A failure inside those reports is swallowed, so this branch does
                // not rethrow.
                try
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Error, eX.ToString()));
                }
                catch
                {
                }

            }

        }

        /// <summary>
        /// Finds both indicators case-insensitively and sends the text between them to the parent
        /// as a Data event. It returns the ResponseValue the handler set before the delegate call
        /// returned. For "[abc]" with start "[" and end "]", start is 0 and end is 4, so the length
        /// is 4 - 0 - 1 = 3 and the payload is "abc". Text outside the indicators is dropped.
        /// </summary>
        private string ProcessMessage(string Msg)
        {
            int intReqStartPos = 0;
            int intReqEndPos = 0;
            string strResult = null; ;

            intReqStartPos = Msg.ToUpper().IndexOf(m_strReqStartMsgIndicator.ToUpper());
            intReqEndPos = Msg.ToUpper().IndexOf(m_strReqEndMsgIndicator.ToUpper());

            // The end indicator must be found above position 0. Otherwise the fixed error reply is
            // returned without calling the parent, and the caller still wraps it in the response
            // indicators.
            if (intReqStartPos >= 0 && intReqEndPos > 0)
            {
                strResult = Msg.Substring(intReqStartPos + m_strReqStartMsgIndicator.Length,
                                         intReqEndPos - intReqStartPos - m_strReqStartMsgIndicator.Length);
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);

                MsgDataEvent objMsgDataEvent = new MsgDataEvent(MsgDataEvent.MsgType.Data, strResult, this.m_strRemoteIP) { ClientToken = m_strClientToken };
                m_cMsgProcessor(objMsgDataEvent);

                return objMsgDataEvent.ResponseValue;
            }
            else
            {
                return "-1^Invalid data format^^^^^";

            }
        }

        /// <summary>
        /// Callback for plain TCP reads when either request indicator is empty. The whole decoded
        /// text is the request and the reply is sent unframed. Depending on the conversion type and
        /// disconnect, it may skip re-arming and close the connection after replying.
        /// </summary>
        private void ReceiveDataNoIndicator(IAsyncResult ar)
        {
            try
            {
                if (ar.AsyncState == null)
                {
                    return;
                }

                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "ReceiveDataNoIndicator");
                int intRecCount = 0;
                string strRecData = string.Empty;
                TcpClient objClient = (TcpClient)ar.AsyncState;
                intRecCount = objClient.Client.EndReceive(ar);

                if (intRecCount > 0)
                {
                    strRecData = m_ClienEnc.GetString(m_bytRecData, 0, intRecCount);
                    // Lone ACK (6) and NAK (21) bytes are logged and dropped; each one re-arms
                    // this callback and returns before the parent sees anything.
                    if ((intRecCount == 1))
                    {
                        if (strRecData.Equals(((char)6).ToString()))
                        {
                            WelbeRioLogger.WriteDebugMsg("Received ACK (UNSUPPORTED FOR TCP/IP)");
                            objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(ReceiveDataNoIndicator), objClient);
                            return;
                        }
                    }

                    if ((intRecCount == 1))
                    {
                        if (strRecData.Equals(((char)21).ToString()))
                        {
                            WelbeRioLogger.WriteDebugMsg("Received NAK (UNSUPPORTED FOR TCP/IP)");
                            objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE, SocketFlags.None, new AsyncCallback(ReceiveDataNoIndicator), objClient);
                            return;
                        }
                    }

                    // Ingenico will receive TWO commands: Login and Purchase.
                    // If we clear out the start up message to receive the purchase message, the login
                    // confirmation is lost and the purchase will fail - so we never clear out on Ingenico
                    if (!BelriRen.Program.m_strConvType.Equals("ingenico",
                        StringComparison.InvariantCultureIgnoreCase))
                    {

                        // For msp/sp150, everything is one connection so we just clear and re-ready to receive
                        Array.Clear(m_bytRecData, 0, READ_SIZE);
                        objClient.Client.BeginReceive(m_bytRecData, 0, READ_SIZE,
                        SocketFlags.None,
                        new AsyncCallback(ReceiveDataNoIndicator), objClient);
                    }
                    string strResult = ProcessMessageNoIndicator(strRecData);

                    // A null or empty reply sends nothing and also skips the close below.
                    if (!string.IsNullOrEmpty(strResult))
                    {
                        objClient.Client.Send(m_ClienEnc.GetBytes(strResult));
                    }

                    // Force disconnect on ingenico so we can open/close sockets to Ingenico device
                    // This is called on every transaction finish for ingenico
                    if (BelriRen.Program.m_strConvType.Equals("ingenico",
                        StringComparison.InvariantCultureIgnoreCase))
                    {
                        disconnect = true;
                    }

                    // The heartbeat stops whenever disconnect is set, even when the reply keeps
                    // the connection open.
                    if (disconnect)
                    {
                        this.StopTcpHeartbeat();
                        WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "Disconnecting...");

                        // A response starting with 9 means we are being asked to reset EMV.
                        // In these cases, we want to leave the connection open
                        if (!string.IsNullOrEmpty(strResult) && !strResult.StartsWith("9"))
                        {
                            WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, "Closing connection...");
                            // Shutdown stops both directions at once. The stream and client are
                            // closed 1.5 seconds later on a separate thread, so this callback
                            // returns without waiting.
                            objClient.Client.Shutdown(SocketShutdown.Both);

                            new System.Threading.Thread(() =>
                            {
                                System.Threading.Thread.Sleep(1500);

                                try
                                {
                                    if (objClient != null && objClient.Connected)
                                    {
                                        objClient.GetStream().Close();
                                        objClient.Close();
                                    }
                                }
                                catch (Exception)
                                {
                                    // do nothing as there's no pending operation and it's always going to  just raise an exception.
                                }
                            }).Start();

                        }
                    }
                }
                else
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                }
            }
            catch (ObjectDisposedException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (SocketException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (Exception eX)
            {
                try
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Error, eX.ToString()));
                }
                catch
                {
                }

            }

        }

        /// <summary>
        /// Passes the whole decoded text as a Data event and returns the ResponseValue the handler
        /// set on it. Unlike ProcessMessage, it never produces the invalid-format reply.
        /// </summary>
        private string ProcessMessageNoIndicator(string Msg)
        {
            WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
            MsgDataEvent objMsgDataEvent = new MsgDataEvent(MsgDataEvent.MsgType.Data, Msg, this.m_strRemoteIP) { ClientToken = m_strClientToken };
            m_cMsgProcessor(objMsgDataEvent);

            return objMsgDataEvent.ResponseValue;
        }

        /// <summary>
        /// TLS counterpart of ReceiveData. It re-arms the next SslStream read on the same buffer
        /// before processing, then writes the framed reply under m_objWriteLock so it cannot
        /// interleave with a heartbeat byte. It has no ACK handling.
        /// </summary>
        private void SecureReceiveData(IAsyncResult ar)
        {
            try
            {
                if (ar.AsyncState == null)
                {
                    return;
                }

                int intRecCount = 0;
                string strRecData = string.Empty;
                SslStream sslStream = (SslStream)ar.AsyncState;
                // EndRead returns 0 once the peer has closed the TLS stream, which is reported as
                // ClientDisconnect.
                intRecCount = sslStream.EndRead(ar);
                if (intRecCount > 0)
                {
                    strRecData = m_ClienEnc.GetString(m_bytRecData, 0, intRecCount);

                    Array.Clear(m_bytRecData, 0, READ_SIZE);
                    sslStream.BeginRead(m_bytRecData, 0, READ_SIZE, new AsyncCallback(SecureReceiveData), sslStream);


                    string strResult = ProcessMessage(strRecData);

                    lock (m_objWriteLock)
                    {
                        sslStream.Write(m_ClienEnc.GetBytes(m_strRespStartMsgIndicator + strResult + m_strRespEndMsgIndicator));
                        sslStream.Flush();
                    }
                }
                else
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                }
            }
            catch (ObjectDisposedException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (SocketException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (Exception eX)
            {
                try
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Error, eX.ToString()));
                }
                catch
                {
                }

            }

        }

        /// <summary>
        /// TLS counterpart of ReceiveDataNoIndicator, without the ACK/NAK filtering or the
        /// disconnect handling. The raw text goes to the parent, and the reply is written unframed
        /// under the write lock, even when it is empty.
        /// </summary>
        private void SecureReceiveDataNoIndicator(IAsyncResult ar)
        {
            try
            {
                if (ar.AsyncState == null)
                {
                    return;
                }

                int intRecCount = 0;
                string strRecData = string.Empty;
                SslStream sslStream = (SslStream)ar.AsyncState;
                intRecCount = sslStream.EndRead(ar);

                if (intRecCount > 0)
                {
                    strRecData = m_ClienEnc.GetString(m_bytRecData, 0, intRecCount);

                    Array.Clear(m_bytRecData, 0, READ_SIZE);
                    sslStream.BeginRead(m_bytRecData, 0, READ_SIZE, new AsyncCallback(SecureReceiveDataNoIndicator), sslStream);

                    string strResult = ProcessMessageNoIndicator(strRecData);

                    lock (m_objWriteLock)
                    {
                        sslStream.Write(m_ClienEnc.GetBytes(strResult));
                        sslStream.Flush();
                    }
                }
                else
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                }
            }
            catch (ObjectDisposedException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (SocketException)
            {
                WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
            }
            catch (Exception eX)
            {
                try
                {
                    WelbeRioLogger.WriteDebugMsg("Remote IP: " + this.m_strRemoteIP + "   token: " + m_strClientToken);
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.ClientDisconnect, this.m_strRemoteIP) { ClientToken = m_strClientToken });
                    m_cMsgProcessor(new MsgDataEvent(MsgDataEvent.MsgType.Error, eX.ToString()));
                }
                catch
                {
                }

            }

        }
        /// <summary>
        /// Accepts a remote certificate only when the platform reports no policy error of any kind.
        /// </summary>
        private static bool ValidateServerCertificate(
  object sender,
  X509Certificate certificate,
  X509Chain chain,
  SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }
        /// <summary>
        /// Maps a protocol name to an SslProtocols value by comparing it case-insensitively with
        /// each enum name, so "tls12" gives Tls12. An index into GetNames also indexes GetValues
        /// because both list members in the same order. An unrecognised name falls back to
        /// SslProtocols.Tls.
        /// </summary>
        private SslProtocols ResolveSSLConfig(string sval)
        {
            string[] ssl_config = Enum.GetNames(typeof(SslProtocols));
            for (int i = 0; i < ssl_config.Length; i++)
            {
                if (ssl_config[i].ToLower() == sval.ToLower())
                {
                    return (SslProtocols)(Enum.GetValues(typeof(SslProtocols)).GetValue(i));
                }
            }
            return SslProtocols.Tls;
        }

        /// <summary>
        /// Starts a repeating 4.5-second timer whose Elapsed handler runs on a pool thread and
        /// sends one byte over connection. The connection is either the TcpClient or the SslStream.
        /// It keeps firing until StopTcpHeartbeat disposes it or a send fails.
        /// </summary>
        private void StartTcpHeartbeat(object connection) {
            WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.INFO, "Converter Heartbeat started");

            _heartbeatTimer = new System.Timers.Timer(4500); // ping every 4.5 seconds
            _heartbeatTimer.AutoReset = true;
            _heartbeatTimer.Elapsed += ((e, s) => this.SendTcpHeartbeat(connection));
            _heartbeatTimer.Enabled = true;
            _heartbeatTimer.Start();
        }

        /// <summary>
        /// Returns early when no timer exists or it is already disabled, so repeated calls after
        /// the first reply do nothing. Otherwise it stops, disposes and drops the timer; a failure
        /// is logged and the closing log line is still written.
        /// </summary>
        private void StopTcpHeartbeat() {
            if (_heartbeatTimer == null || !_heartbeatTimer.Enabled) {
                return;
            }
            try {
                _heartbeatTimer.Stop();
                _heartbeatTimer.Dispose();
                _heartbeatTimer = null;
            } catch (Exception ex) {
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, String.Format("Exception stopping heartbeat => {0}", ex.ToString()));
            }
            WelbeRioLogger.WriteDebugMsg("Heartbeat stopped");
        }

        /// <summary>
        /// Picks the write path by the connection's exact runtime type. An SslStream gets the byte
        /// through TLS under m_objWriteLock; anything else is treated as a TcpClient and sent on
        /// its socket. A failure stops the timer, so a dropped connection ends the heartbeat
        /// instead of logging an error on every tick.
        /// </summary>
        private void SendTcpHeartbeat(object connection) {
            if (connection == null) {
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, "Converter Heartbeat quitting, connection is null");
                this._heartbeatTimer.Stop();
                return;
            }
            bool isSecureConnection = connection.GetType().Equals(typeof(SslStream));
            byte[] hbData = new byte[]{0x11}; // DC1
            try {
                if (isSecureConnection) {
                    lock (m_objWriteLock) {
                        ((SslStream)connection).WriteByte(hbData[0]);
                        ((SslStream)connection).Flush();
                    }
                }
                else {
                    ((TcpClient)connection).Client.Send(hbData);
                }
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.DEBUG, String.Format("Heartbeat...{0}", (isSecureConnection ? " (SECURE)" : String.Empty)));
            } catch (Exception ex) {
                WelbeRioLogger.WriteLog(WelbeRioLogger.LogType.ERROR, String.Format("Converter Heartbeat quitting due to exception => {0}", ex.ToString()));
                this._heartbeatTimer.Stop();
            }
        }
    }
}
