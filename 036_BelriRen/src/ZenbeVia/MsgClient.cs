using System;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Net.Security;
using System.Security.Authentication;

namespace ZenbeVia
{
    public class MsgClient
    {
        struct ServerInfo
        {
            internal string IP;
            internal int Port;
        }

        public MsgClient(string ServerIP, int ServerPort)
        {
            try
            {
                m_PCServer = new ServerInfo();
                // The comparison with the machine name is exact and case-sensitive, so only an
                // identical name is replaced by the loopback address.
                if (ServerIP == System.Environment.MachineName)
                {
                    m_PCServer.IP = "127.0.0.1";
                }
                else
                {
                    //may be a host name or IP address, use it as is
                    m_PCServer.IP = ServerIP;
                }
                m_PCServer.Port = ServerPort;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Runs the connect attempt on a background thread and waits at most 3 seconds. On a
        /// timeout or failure it throws with the text left in m_strResponseData. On success,
        /// TestCanConnect has already stored the connected client in m_objTCPClient for the send
        /// methods to reuse.
        /// </summary>
        public void ConnectToHost()
        {
            // Cleared first so that an empty string after the wait means success.
            m_strResponseData = "";
            Thread tConnector = new Thread(TestCanConnect);
            tConnector.IsBackground = true;
            tConnector.Start();
            if (!tConnector.Join(3000))// 3sec timeout
            {
                m_strResponseData = "Failed connecting to host service host";
            }
            tConnector.Abort();
            if (m_strResponseData.Length > 0)
            {
                throw (new Exception(m_strResponseData));
            }
        }
        /// <summary>
        /// Sets m_strResponseData to empty on success or to the failure text, which ConnectToHost
        /// reads after Join.
        /// </summary>
        void TestCanConnect()
        {
            TcpClient tc = new TcpClient();
            try
            {
                tc.Connect(m_PCServer.IP, m_PCServer.Port);
                if (tc.Connected)
                {
                    m_objTCPClient = tc;
                    m_strResponseData = "";
                }
            }
            catch
            {
                m_strResponseData = "Failed connecting to host service host";
            }
        }
        /// <summary>
        /// Closes the client only if it is connected, then clears the field so later sends open
        /// their own connections.
        /// </summary>
        public void DisConnectFromHost()
        {
            if (m_objTCPClient != null)
            {
                if (m_objTCPClient.Connected)
                {
                    m_objTCPClient.Close();
                }
            }

            m_objTCPClient = null;
        }
        /// <summary>
        /// Setter only. If either character is (char)0, the first SendRequest overload sends
        /// without framing.
        /// </summary>
        public char MsgStartChar
        {
            set { m_strMsgStartChar = value; }
        }
        public char MsgEndChar
        {
            set { m_strMsgEndChar = value; }
        }

        /// <summary>
        /// Sends ASCII bytes and decodes the reply as UTF-8. The first Receive blocks up to the
        /// timeout. After a 100 ms pause, the loop keeps reading while bytes are available and
        /// waits an extra second after each full 4096-byte chunk so more data can arrive. With
        /// DontWait4Resp the method returns right after sending and TransResponse stays empty.
        /// Failures surface as exceptions, and the method only ever returns true.
        /// </summary>
        public bool SendRequest(string strMsg, Int32 intTOInMiliSec, bool DontWait4Resp = false)
        {
            TcpClient tc = null;
            Byte[] Msg;
            Byte[] rMsg = new byte[4096];
            int nBytes = 0;
            try
            {
                m_strResponseData = string.Empty;

                if (m_objTCPClient != null && m_objTCPClient.Connected)
                {
                    tc = m_objTCPClient;
                    tc.ReceiveTimeout = intTOInMiliSec;
                    tc.SendTimeout = intTOInMiliSec;
                }
                else
                {
                    tc = new TcpClient();
                    try
                    {
                        tc.Connect(m_PCServer.IP, m_PCServer.Port);
                        tc.ReceiveTimeout = intTOInMiliSec;
                        tc.SendTimeout = intTOInMiliSec;
                    }
                    catch
                    {
                        throw;
                    }
                }

                // Framing is added only when both characters are non-zero.
                if (m_strMsgStartChar != (char)0 && m_strMsgEndChar != (char)0)
                {
                    Msg = Encoding.ASCII.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());
                }
                else
                {
                    Msg = Encoding.ASCII.GetBytes(strMsg);
                }

                tc.Client.Send(Msg);
                if (DontWait4Resp)
                {
                    return true;
                }

                nBytes = tc.Client.Receive(rMsg);

                m_strResponseData = Encoding.UTF8.GetString(rMsg, 0, nBytes);

                Thread.Sleep(100);

                if (tc.Client.Available > 0)
                {
                    do
                    {
                        nBytes = tc.Client.Receive(rMsg);
                        if (nBytes > 0)
                        {
                            m_strResponseData += Encoding.UTF8.GetString(rMsg, 0, nBytes);

                            if (nBytes == 4096) Thread.Sleep(1000);
                        }
                    }
                    while (nBytes > 0 && tc.Client.Available > 0);
                }

                if (m_strMsgStartChar != (char)0 && m_strMsgEndChar != (char)0)
                {
                    m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();
                }

                return true;
            }
            finally
            {
                // A one-off connection is closed here; a persistent client that is still connected
                // stays open for reuse.
                if (m_objTCPClient == null || !(m_objTCPClient.Connected))
                {
                    if (tc != null)
                    {
                        tc.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Works like the first overload with three differences: it always adds framing, even when
        /// a character is zero, it converts the UTF-8 bytes to dstEncoding before writing, and it
        /// decodes a single Receive of up to 4096 bytes with dstEncoding without waiting for more
        /// chunks.
        /// </summary>
        public bool SendRequest(string strMsg, Encoding dstEncoding, Int32 intTOInMiliSec)
        {
            TcpClient tc = null;
            Byte[] tMsg;
            Byte[] rMsg = new byte[4096];
            int nBytes = 0;
            try
            {
                m_strResponseData = string.Empty;
                if (m_objTCPClient != null && m_objTCPClient.Connected)
                {
                    tc = m_objTCPClient;
                    tc.ReceiveTimeout = intTOInMiliSec;
                    tc.SendTimeout = intTOInMiliSec;
                }
                else
                {
                    tc = new TcpClient();
                    try
                    {
                        tc.Connect(m_PCServer.IP, m_PCServer.Port);
                        tc.ReceiveTimeout = intTOInMiliSec;
                        tc.SendTimeout = intTOInMiliSec;
                    }
                    catch
                    {
                        throw;
                    }
                }

                //Always send start and end characters
                Byte[] sArray = Encoding.UTF8.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());

                // Re-encodes into the server's encoding; with iso-8859-1, for example, 'é' shrinks
                // from two UTF-8 bytes to one.
                Byte[] tempArray = Encoding.Convert(Encoding.UTF8, dstEncoding, sArray);

                NetworkStream nwStream = tc.GetStream();
                nwStream.Write(tempArray, 0, tempArray.Length);
                nwStream.Flush();

                nBytes = tc.Client.Receive(rMsg);                
                m_strResponseData = dstEncoding.GetString(rMsg, 0, nBytes);

                m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();

                return true;
            }
            finally
            {
                if (m_objTCPClient == null || !(m_objTCPClient.Connected))
                {
                    if (tc != null)
                    {
                        tc.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Wraps the connection in an SslStream, authenticates as a client allowing only TLS 1.2,
        /// writes framed text converted to dstEncoding, and decodes one read of at most 1024 bytes.
        /// When boolPublicSSL is false it throws before any data is sent.
        /// </summary>
        public bool SendSecureRequest(string strMsg, Encoding dstEncoding, Int32 intTOInMiliSec, bool boolPublicSSL)
        {
            TcpClient tc = new TcpClient();
            RemoteCertificateValidationCallback validationCallback = null;
            Byte[] Msg;
            Byte[] rMsg = new byte[4096];
            int nBytes = 0;

            try
            {
                m_strResponseData = string.Empty;
                if (m_objTCPClient != null && m_objTCPClient.Connected)
                {
                    tc = m_objTCPClient;
                    tc.ReceiveTimeout = intTOInMiliSec;
                    tc.SendTimeout = intTOInMiliSec;
                }
                else
                {
                    tc = new TcpClient();
                    try
                    {
                        tc.Connect(m_PCServer.IP, m_PCServer.Port);
                        tc.ReceiveTimeout = intTOInMiliSec;
                        tc.SendTimeout = intTOInMiliSec;
                    }
                    catch
                    {
                        throw;
                    }
                }
                if (boolPublicSSL)
                {
                    //Go with "valid" certificate
                    validationCallback = new RemoteCertificateValidationCallback(ValidateServerCertificatePublicSSL);
                }
                else
                {
                    //Go with customized certificate
                    throw new Exception("Unsupported ssl type");
                }

                using (SslStream sslStream = new SslStream(tc.GetStream(), false, validationCallback, null))
                {
                    // The IP or host name passed here is the expected server name, and the
                    // certificate must match it, because ValidateServerCertificatePublicSSL
                    // accepts only certificates with no policy errors.
                    sslStream.AuthenticateAsClient(m_PCServer.IP, null, SslProtocols.Tls12, false);

                    Msg = Encoding.UTF8.GetBytes(m_strMsgStartChar.ToString() + strMsg + m_strMsgEndChar.ToString());

                    //Convert message to server's encoding
                    Byte[] tempArray = Encoding.Convert(Encoding.UTF8, dstEncoding, Msg);

                    sslStream.Write(tempArray, 0, tempArray.Length);
                    sslStream.Flush();

                    nBytes = sslStream.Read(rMsg, 0, 1024);
                    m_strResponseData = dstEncoding.GetString(rMsg, 0, nBytes);

                    m_strResponseData = m_strResponseData.Replace(m_strMsgStartChar, ' ').Replace(m_strMsgEndChar, ' ').Trim();
                }

                return true;
            }
            finally
            {
                if (m_objTCPClient == null || !(m_objTCPClient.Connected))
                {
                    tc.Close();
                }
            }
        }

        // The following method is invoked by the RemoteCertificateValidationDelegate.
        public static bool ValidateServerCertificatePublicSSL(
             object sender,
             System.Security.Cryptography.X509Certificates.X509Certificate certificate,
             System.Security.Cryptography.X509Certificates.X509Chain chain,
             System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            // Accepts the certificate only when the chain, name and availability checks all
            // passed.
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        /// <summary>
        /// Holds the last reply or, after ConnectToHost, the failure text; each send clears it
        /// first.
        /// </summary>
        public String TransResponse
        {
            get { return m_strResponseData; }
        }

        private ServerInfo m_PCServer;
        /// <summary>
        /// Default framing characters, which can be changed through MsgStartChar and MsgEndChar.
        /// </summary>
        private char m_strMsgStartChar = '\u0002';
        private char m_strMsgEndChar = '\u0003';
        /// <summary>
        /// Starts as an unconnected client, so every send opens its own connection until
        /// ConnectToHost succeeds.
        /// </summary>
        private TcpClient m_objTCPClient = new TcpClient();
        private string m_strResponseData;
    }
}
