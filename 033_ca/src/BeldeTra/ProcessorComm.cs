/*
 * Sends one request message to a payment processor over TCP and keeps the reply for TransResponse.
 * SendRequest uses a long-lived TcpClient, frames the message with STX and ETX characters and
 * reads until an ETX arrives. SendRequestSecure opens a new connection for each call,
 * authenticates with TLS 1.2 using an embedded client certificate, prefixes a six-digit byte
 * length and reads a reply framed the same way. HostIP and HostPort must be set before either
 * send. A successful reply has its framing characters removed. The secure path stores a fixed
 * reply with ResponseCode 11 after a failed connect, a passed deadline or an error during the
 * exchange.
 */
using System;
using System.Text;
using System.IO;
using System.Net.Sockets;
using System.Linq;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Authentication;
using PayLTool;
using ZenbeVia;

namespace BeldeTra
{
    class ProcessorComm
    {
        // Here are the constants indicating beginning and end of the string of the
        const char MSG_START_INDICATOR  ='\x02';                
        const char MSG_END_INDICATOR    ='\x03'; 

        /* The internal structure that stores the ip and port
         */
        private struct ProcessorHostInfo
        {
            internal string IP;
            internal int Port;
        }

        private ProcessorHostInfo m_PCServer;           // The instance of the ip and port
        /// <summary>
        /// Shared by Connect, Disconnect and SendRequest, and replaced with a new instance when it
        /// is found disposed, because a closed TcpClient cannot connect again.
        /// </summary>
        private TcpClient m_objTCPClient = new TcpClient();
        /// <summary>
        /// Holds the last reply, read through TransResponse. After SendRequest it may hold partial
        /// text when no ETX arrived. After a failed secure send it holds the framed timeout reply.
        /// </summary>
        private string m_strResponseData;                        // The XML Response data

        public ProcessorComm()
        {
            m_PCServer = new ProcessorHostInfo();
        }

        ~ProcessorComm()
        {
           m_objTCPClient =null;
        }

        public string HostIP {
            get { return m_PCServer.IP;}
            set { m_PCServer.IP = value; }
        }

        public int HostPort {
            get { return m_PCServer.Port; }
            set { m_PCServer.Port = value; }
        }

        public bool CancelProcComm { get; set; }

        // Connects to the tcp socket
        public void Connect()
        {
            // Connects only when not already connected, and a disposed client is replaced and the
            // connect retried once. A SocketException with IsConnected is ignored as an existing
            // connection. Every other failure is rethrown as a generic "not running" exception,
            // and the original exception is not kept.
            try
            {
                if(!m_objTCPClient.Connected)
                {
                    try
                    {
                        m_objTCPClient.Connect(m_PCServer.IP, m_PCServer.Port);    
                    }
                    catch (ObjectDisposedException)
                    {
                        m_objTCPClient = new TcpClient();
                        m_objTCPClient.Connect(m_PCServer.IP, m_PCServer.Port);
                    }
                }
            }
            catch (SocketException scktEx)
            {
                if (scktEx.SocketErrorCode != SocketError.IsConnected)
                {
                    throw new Exception("the provider processor is not running");
                }
            }
            catch
            {
                throw new Exception("the provider processor is not running");
            }
        }

        // Disconnects from the tcp socket
        public void Disconnect()
        {
            try
            {
                // If GetStream throws, for example on a socket that never connected, the empty
                // catch swallows it before the client itself is closed.
                m_objTCPClient.GetStream().Close();
                m_objTCPClient.Close();
            }
            catch { ;}
        }

        // Sends the request to the processor and keeps its response.
        public bool SendRequest(string strMsg, int intTOInMiliSec)
        {
            const int __BUFFER_SIZE = 2048;
            int intCurrentTime      = Environment.TickCount;
            byte[] chrToSend        = {};
            byte[] bytReceivedBytes = new byte[__BUFFER_SIZE];
            int    intRecvBytes     = 0;

            bool   blnClientExists  = false;

            bool   blnRetCode       = false;
            bool   reConnect        = false;

            try
            {
                try
                {
                    // GetStream throws on an unconnected or closed client; the catch below turns
                    // those exception types into a rebuild and a new connect.
                    blnClientExists = m_objTCPClient.GetStream() != null;
                    // try reconnect
                    if (!blnClientExists)
                        Connect();
                }
                catch (Exception ex)
                {
                    // Only these three types trigger a reconnect; any other exception from the
                    // check is swallowed, and the send is still attempted on the current client.
                    if (ex.GetType() == typeof(NullReferenceException) || ex.GetType() == typeof(ObjectDisposedException) || ex.GetType() == typeof(InvalidOperationException))
                        reConnect = true;
                }

                if (reConnect)
                {
                    // blnClientExists stays false after a reconnect, so the finally block
                    // disconnects again; a connection that already existed is left open for later
                    // calls.
                    blnClientExists = false;
                    m_objTCPClient = new TcpClient();
                    Connect();
                }

                // Both timeouts bound each blocking Send or Receive call, not the whole exchange;
                // a Receive that waits longer throws SocketException, which makes the method
                // return false.
                m_objTCPClient.ReceiveTimeout   = intTOInMiliSec;
                m_objTCPClient.SendTimeout      = intTOInMiliSec;
                Logger.WriteDebugLog("Connected to processor at port " + m_PCServer.Port.ToString());
                // ASCII encoding turns any non-ASCII character into "?"; "abc" goes out as the
                // bytes 02 61 62 63 03.
                chrToSend = Encoding.ASCII.GetBytes(MSG_START_INDICATOR + strMsg + MSG_END_INDICATOR);

                Logger.WriteDebugLog("Send Message to Processor: " + MSG_START_INDICATOR + strMsg + MSG_END_INDICATOR);
                // The log line takes the CompType and SerialPort tag values from the request, with
                // empty text as the default.
                PayLLogger.WriteCommMsg("BeldeTra.clsTCPCom.SendRequest: IP Address: " + MsgTool.GetXMLTagValue(strMsg, "CompType", "") + ":" + MsgTool.GetXMLTagValue(strMsg, "SerialPort", "") + " Request: " + MSG_START_INDICATOR + strMsg + MSG_END_INDICATOR, GlobalParams.PAYLSetup.LogPtree, 1);
                m_objTCPClient.Client.Send(chrToSend);
                m_strResponseData     = string.Empty;
                // Reads until an ETX has arrived or the peer closes, at which point Receive
                // returns 0; bytes after the ETX in the same read stay in the reply.
                do
                {
                    intRecvBytes       = m_objTCPClient.Client.Receive(bytReceivedBytes);
                    m_strResponseData += Encoding.ASCII.GetString(bytReceivedBytes, 0, intRecvBytes);
                } while (intRecvBytes > 0 && m_strResponseData.IndexOf(MSG_END_INDICATOR) < 0);

                // No ETX means the peer closed before the reply finished; false is returned with
                // the partial text kept, and the finally block still runs.
                if (m_strResponseData.IndexOf(MSG_END_INDICATOR) < 0)
                    return false;

                PayLLogger.WriteCommMsg("BeldeTra.clsTCPCom.SendRequest: IP Address: " + MsgTool.GetXMLTagValue(strMsg, "CompType", "") + ":" + MsgTool.GetXMLTagValue(strMsg, "SerialPort", "") + " Response: " + m_strResponseData, GlobalParams.PAYLSetup.LogPtree, 1);

                // Every STX and ETX is replaced with a space, not only the outer pair, and the
                // result is trimmed, so STX + "<R/>" + ETX becomes "<R/>".
                m_strResponseData     = m_strResponseData.Replace(MSG_START_INDICATOR, ' ').Replace(MSG_END_INDICATOR, ' ').Trim();

                return true;
            }
            catch (SocketException)
            {
                // Only SocketException becomes false here; any other exception, such as the
                // generic one Connect throws, reaches the caller after the finally block.
                blnRetCode = false;
            }
            finally
            {
                if (!blnClientExists)
                    Disconnect();
            }
            return blnRetCode;
        }

        /// <summary>
        /// Same as SendRequestSecure.
        /// </summary>
        public bool SendRequest2(string strMsg, int intTOInMiliSec)
        {
            return SendRequestSecure(strMsg, intTOInMiliSec);
        }

        /// <summary>
        /// Each call uses its own TcpClient and TLS session, both disposed at the end, and never
        /// touches m_objTCPClient. dtStart is the deadline for the whole exchange, counted from the
        /// call, so the connect wait also uses up part of intTOInMiliSec.
        /// </summary>
        public bool SendRequestSecure(string strMsg, int intTOInMiliSec)
        {
            bool blnRetCode = true;
            DateTime dtStart = DateTime.Now.AddMilliseconds(intTOInMiliSec);

            using (TcpClient objTCPClient = new TcpClient())
            {
                IAsyncResult iResult = objTCPClient.BeginConnect(m_PCServer.IP, m_PCServer.Port, null, null);
                // The connect is given up after five seconds whatever intTOInMiliSec is. Connected
                // is also checked because the wait handle signals on a failed attempt as well.
                bool success = iResult.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(5)) && objTCPClient.Connected;

                if (success)
                {
                    // start hand shaking connection
                    using (SslStream sslStream = new SslStream(objTCPClient.GetStream(), true, new RemoteCertificateValidationCallback(VerifyServerCertificate)))
                    {
                        try
                        {
                            // The client certificate is loaded from an embedded resource. Its
                            // password is built by splitting a comma-separated list of byte values
                            // and reading those bytes as ASCII.
                            var certificate = new X509Certificate2(GlobalResources.RenvoliaInternal_Client,
                                System.Text.Encoding.ASCII.GetString(
                                        GlobalResources.__INTERNAL_KEY.Split(',').ToList().Select(x => Convert.ToByte(x)).ToArray()
                                    )
                                );

                            var protocol = SslProtocols.Tls12;

                            // The server certificate is checked against the fixed target name
                            // given here, with TLS 1.2 as the only protocol offered and revocation
                            // checking turned off by the last argument.
                            sslStream.AuthenticateAsClient("RenvoliaService",
                                new X509Certificate2Collection(certificate),
                                protocol, false);

                            Logger.WriteDebugLog(string.Format("Connected to processor (secure) at port {0}", m_PCServer.Port.ToString()));

                            // Each read is bounded by these timeouts; a timed-out read is retried
                            // by the loop below until the overall deadline passes.
                            sslStream.ReadTimeout = intTOInMiliSec;
                            sslStream.WriteTimeout = intTOInMiliSec;

                            var msg = "\x02" + strMsg + "\x03";

                            // append the message length in UTF-8 bytes at the beginning of the messages up to 6 digits
                            var data = Encoding.UTF8.GetBytes(Encoding.UTF8.GetByteCount(msg).ToString().PadLeft(6, '0') + msg);

                            // A 10-character ASCII message becomes 12 bytes once framed and is
                            // sent as "000012" followed by those bytes; a length above 999999 is
                            // written with more than six digits.
                            sslStream.Write(data);
                            sslStream.Flush();

                            var recvBytes = 0;
                            // Holds the six-character length header of the reply, which uses the
                            // same format as the request's prefix.
                            var receivedBytes = new byte[6];
                            var buffer = new byte[1024];

                            // Zero means the header is still expected; once it is set, the loop
                            // switches from header reads to body reads.
                            var messagelen = 0;

                            MemoryStream responseData = new MemoryStream();

                            do
                            {
                                try
                                {
                                    if (messagelen == 0)
                                    {
                                        // first read for server message format header (the message length)
                                        recvBytes = sslStream.Read(receivedBytes, 0, receivedBytes.Length);

                                        // A header read must return all six bytes at once to be
                                        // used, otherwise messagelen stays 0. A header that is not
                                        // numeric makes Convert.ToInt32 throw, which leads to the
                                        // timeout reply.
                                        if (recvBytes == 6)
                                        {
                                            messagelen = Convert.ToInt32(Encoding.UTF8.GetString(receivedBytes));
                                        }
                                    }
                                    else
                                    {
                                        // second read for msg contents
                                        recvBytes = sslStream.Read(buffer, 0, buffer.Length);

                                        if (recvBytes > 0)
                                        {
                                            // Only the bytes actually read are appended to the
                                            // body.
                                            responseData.Write(buffer, 0, recvBytes);

                                            Array.Clear(buffer, 0, buffer.Length);
                                        }
                                    }

                                }
                                catch (IOException ioex)
                                {
                                    // this is a gating time out for none responses
                                    if (ioex.InnerException != null)
                                    {
                                        if (ioex.InnerException is System.Net.Sockets.SocketException)
                                        {
                                            // 10060 is the Windows socket timeout code
                                            // (WSAETIMEDOUT); only that error is retried, and
                                            // every other IO failure is rethrown to the outer
                                            // catch.
                                            if (((System.Net.Sockets.SocketException)ioex.InnerException).ErrorCode == 10060)
                                            {
                                                // read timed out, keep waiting until the overall timeout
                                            }
                                            else
                                                throw;
                                        }
                                        else
                                            throw;
                                    }
                                    else
                                        throw;
                                }
                                catch (Exception)
                                {
                                    throw;
                                }

                            } while (dtStart > DateTime.Now && (messagelen == 0 || (messagelen > 0 && responseData.ToArray().Length < messagelen)));

                            // The loop ends at the deadline, or once the header has been read and
                            // at least messagelen body bytes are in. Passing the deadline discards
                            // any partial body and stores the timeout reply, still framed by STX
                            // and ETX.
                            if (dtStart < DateTime.Now)
                            {
                                m_strResponseData = MSG_START_INDICATOR + "<RespInfo><MessageIdentifier></MessageIdentifier><ProcessAmt></ProcessAmt><CardBalance></CardBalance><ProviderTransID></ProviderTransID><TransDate></TransDate><TransTime></TransTime><ResponseCode>11</ResponseCode><CardExpDt></CardExpDt><Verbiage>Communication timeout with terminal</Verbiage><CardCode></CardCode><CardNo></CardNo><InvoiceNo></InvoiceNo><CardEntryMode></CardEntryMode><TipAmt></TipAmt><TerminalReceipt></TerminalReceipt><MenuChoice></MenuChoice><Signature></Signature><MimeType></MimeType><EmvName></EmvName><EmvAid></EmvAid><EmvTvr></EmvTvr><EmvTsi></EmvTsi><Trace></Trace><MEndorse></MEndorse><CEndorse></CEndorse><Header></Header><Footer></Footer><Account></Account><CustLang></CustLang><token></token><tokenexp></tokenexp></RespInfo>" + MSG_END_INDICATOR;
                                blnRetCode  = false;
                            }
                            else
                            {
                                // The body is decoded as UTF-8, the same encoding the length
                                // header counts in.
                                m_strResponseData = Encoding.UTF8.GetString(responseData.ToArray());
                                string logMsg = string.Empty;
                                // A Signature element is masked only in the logged copy. 12 is the
                                // length of "</Signature>", and the test needs at least two
                                // characters between the 11-character opening tag and the closing
                                // tag.
                                if (m_strResponseData.Contains("<Signature>") && m_strResponseData.IndexOf("<Signature>") + 12 < m_strResponseData.IndexOf("</Signature>"))
                                {
                                    logMsg = m_strResponseData.Substring(0, m_strResponseData.IndexOf("<Signature>")) + "<Signature>{signature excluded}</Signature>" + m_strResponseData.Substring(m_strResponseData.IndexOf("</Signature>") + 12);
                                }
                                else
                                {
                                    logMsg = m_strResponseData;
                                }

                                PayLTool.PayLLogger.WriteCommMsg("BeldeTra.clsTCPCom.SendRequestSecure: IP Address: " + MsgTool.GetXMLTagValue(strMsg, "CompType", "") + ":" + MsgTool.GetXMLTagValue(strMsg, "SerialPort", "") + " Response: " + logMsg, GlobalParams.PAYLSetup.LogPtree, 1);
                                m_strResponseData = m_strResponseData.Replace(MSG_START_INDICATOR, ' ').Replace(MSG_END_INDICATOR, ' ').Trim();
                            }
                        }
                        catch (Exception)
                        {
                            // Any failure in the exchange is logged with whatever
                            // m_strResponseData held at that moment, which may be an earlier
                            // call's reply, and is then replaced by the timeout reply. This covers
                            // loading the certificate, the handshake and parsing the header.
                            PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "BeldeTra.clsTCPCom.SendRequestSecure: IP Address: " + MsgTool.GetXMLTagValue(strMsg, "CompType", "") + ":" + MsgTool.GetXMLTagValue(strMsg, "SerialPort", "") + " Response: " + m_strResponseData);
                            m_strResponseData = MSG_START_INDICATOR + "<RespInfo><MessageIdentifier></MessageIdentifier><ProcessAmt></ProcessAmt><CardBalance></CardBalance><ProviderTransID></ProviderTransID><TransDate></TransDate><TransTime></TransTime><ResponseCode>11</ResponseCode><CardExpDt></CardExpDt><Verbiage>Communication timeout with terminal</Verbiage><CardCode></CardCode><CardNo></CardNo><InvoiceNo></InvoiceNo><CardEntryMode></CardEntryMode><TipAmt></TipAmt><TerminalReceipt></TerminalReceipt><MenuChoice></MenuChoice><Signature></Signature><MimeType></MimeType><EmvName></EmvName><EmvAid></EmvAid><EmvTvr></EmvTvr><EmvTsi></EmvTsi><Trace></Trace><MEndorse></MEndorse><CEndorse></CEndorse><Header></Header><Footer></Footer><Account></Account><CustLang></CustLang><token></token><tokenexp></tokenexp></RespInfo>" + MSG_END_INDICATOR;
                            blnRetCode        = false;
                        }
                    }
                }
                else
                {
                    // A connect that did not finish within five seconds gives the same timeout
                    // reply.
                    blnRetCode = false;
                    m_strResponseData = MSG_START_INDICATOR + "<RespInfo><MessageIdentifier></MessageIdentifier><ProcessAmt></ProcessAmt><CardBalance></CardBalance><ProviderTransID></ProviderTransID><TransDate></TransDate><TransTime></TransTime><ResponseCode>11</ResponseCode><CardExpDt></CardExpDt><Verbiage>Communication timeout with terminal</Verbiage><CardCode></CardCode><CardNo></CardNo><InvoiceNo></InvoiceNo><CardEntryMode></CardEntryMode><TipAmt></TipAmt><TerminalReceipt></TerminalReceipt><MenuChoice></MenuChoice><Signature></Signature><MimeType></MimeType><EmvName></EmvName><EmvAid></EmvAid><EmvTvr></EmvTvr><EmvTsi></EmvTsi><Trace></Trace><MEndorse></MEndorse><CEndorse></CEndorse><Header></Header><Footer></Footer><Account></Account><CustLang></CustLang><token></token><tokenexp></tokenexp></RespInfo>" + MSG_END_INDICATOR;
                }
            }
            return blnRetCode;
        }

        // The processors present the self-signed internal server certificate, so that one
        // certificate is accepted; any other needs a clean chain and name.
        private static readonly Lazy<string> InternalServerCertHash = new Lazy<string>(() =>
            new X509Certificate2(GlobalResources.RenvoliaInternal_Server,
                System.Text.Encoding.ASCII.GetString(
                    GlobalResources.__INTERNAL_KEY.Split(',').ToList().Select(x => Convert.ToByte(x)).ToArray())).GetCertHashString());

        /// <summary>
        /// Accepts a certificate that passes standard validation; otherwise its hash must equal the
        /// embedded server certificate's hash, compared ignoring case. The embedded certificate is
        /// loaded only the first time a certificate fails standard validation.
        /// </summary>
        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == SslPolicyErrors.None) return true;
            return certificate != null && string.Equals(certificate.GetCertHashString(), InternalServerCertHash.Value, StringComparison.OrdinalIgnoreCase);
        }

        // returns the Xml Response.
        public string TransResponse
        {
            get { return m_strResponseData; }
        }
    }
}
