/*
 * Runs the local TCP side of the UNIO link to payment terminals. A plain listener takes
 * connections on the configured port and a TLS listener takes them on that port plus 10, and each
 * accepted client is handled on its own thread. Every message is framed as a six-digit,
 * zero-padded count of UTF-8 bytes followed by that many bytes of XML. Inbound text is turned into
 * a UNIOServiceRequest or a UNIOMessage by its root element, passed to the subscribed request
 * handler, and the handler's reply is framed the same way and written back. The send methods open
 * a fresh connection per outgoing message, retry failed writes, and on plain TCP can read back one
 * framed reply. Handlers must be attached before traffic arrives, because each Raise method throws
 * when its event has no subscriber.
 */
using ca.renvolia.TablePay;
using ZenbeVia;
using PayLTool;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;



namespace ca.renvolia.UNIO
{
    internal class UNIOProcessorTerminalConnector : UNIOBase
    {
        /// <summary>
        /// Cached terminal connections keyed by IP address string, one per address; an entry whose
        /// socket reports disconnected is removed and replaced by a new connection on the next
        /// lookup.
        /// </summary>
        internal Dictionary<string, TcpClient> _terminalConnectionPool = new Dictionary<string, TcpClient>();
        /// <summary>
        /// When false, the plain-TCP listener and its thread are still created but never started,
        /// which leaves only the TLS listener on port + 10 accepting connections.
        /// </summary>
        private static bool ENABLE_LEGACY_APP_SUPPORT = true;
        /// <summary>
        /// Static, so the port from the last TCP_InitializeListener call is shared by every
        /// connector instance and is the port the read methods write into their logs.
        /// </summary>
        internal static int _listenerIpPort = 0;
        internal static int intPOSTimeout = 120000;

        internal IPAddress _listenerIpAddress;

        internal static IPAddress _unioHostIpAddress = null;
        internal static int _unioHostPort = 0;
        /// <summary>
        /// Fallback terminal port for the connection lookup, used when the caller passes a port of
        /// zero or less.
        /// </summary>
        internal int _unioTerminalPort = 3000;

        /// <summary>
        /// Checked at the top of each listener loop; setting it ends a loop only after that loop's
        /// current blocking AcceptTcpClient returns or throws.
        /// </summary>
        internal bool _shutDown;

        internal Thread _unioAppListenerThread;
        internal Thread _unioListenerThread;

        internal TcpListener _unioAppListener;
        internal TcpListener _unioTCPListener;

        public delegate void ReceivePaymentResponseFromTerminal(UNIOMessageBase message);


        public delegate void ReceiveUnioMessageFromTerminal(UNIOMessageBase message);

        /// <summary>
        /// The only event whose handler returns a value: the UNIOMessage it returns becomes the
        /// reply written back on the same connection.
        /// </summary>
        public delegate UNIOMessage ReceiveUnioRequestFromTerminal(UNIOMessageBase message);

        public enum CommunicationMethods
        {
            HTTP = 0,
            TCP = 1
        }

        public event ReceivePaymentResponseFromTerminal OnReceivePaymentResponseFromTerminal;

        public event ReceiveUnioMessageFromTerminal OnReceiveUnioMessageFromTerminal;

        public event ReceiveUnioRequestFromTerminal OnReceiveUnioRequestFromTerminal;

        /// <summary>
        /// Throws NotImplementedException when nothing is subscribed, so a missing subscription
        /// surfaces as an exception in the caller instead of a silently dropped message.
        /// </summary>
        internal virtual void RaiseReceivePaymentResponseFromTerminal(UNIOMessageBase message)
        {
            if (this.OnReceivePaymentResponseFromTerminal != null)
                this.OnReceivePaymentResponseFromTerminal(message);
            else
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.ReceivePaymentResponseFromTerminal");
        }

        internal virtual void RaiseReceiveUnioMessageFromTerminal(UNIOMessageBase message)
        {
            if (this.OnReceiveUnioMessageFromTerminal != null)
                this.OnReceiveUnioMessageFromTerminal(message);
            else
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.ReceiveUnioMessageFromTerminal");
        }

        /// <summary>
        /// Called for every parsed inbound request; with no subscriber the exception leaves
        /// TCP_ProcessRequest uncaught, while TCPSSL_ProcessRequest absorbs it in its outer catch
        /// and sends nothing.
        /// </summary>
        internal virtual UNIOMessage RaiseReceiveUnioRequestFromTerminal(UNIOMessageBase message)
        {
            if (this.OnReceiveUnioRequestFromTerminal != null)
                return this.OnReceiveUnioRequestFromTerminal(message);
            else
                throw new NotImplementedException("Processor must subscribe to UnioProcessorTerminalConnector.ReceiveUnioRequestFromTerminal");
        }

        /// <summary>
        /// Handles one plain-TCP client: reads one framed request, classifies it, asks the request
        /// handler for a reply and sends that reply back framed. An empty read, or text that
        /// matches neither message type, ends the call without any reply, and the listener thread
        /// then closes the connection.
        /// </summary>
        internal void TCP_ProcessRequest(TcpClient connection)
        {
            UNIOMessageBase message = null;

            MemoryStream bufferStream = TCP_ReadRequest(connection);

            if (bufferStream.Length == 0)
                return;

            // Decoded as UTF-8 because the length prefix counts UTF-8 bytes, not characters.
            string stringifiedRequest = System.Text.Encoding.UTF8.GetString(bufferStream.ToArray());

            RaiseUnioLogging(string.Format("UnioProcessorTerminalConnector.TCP_ProcessRequest: {0}:{1} Message received: {2}", ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString(), ((IPEndPoint)connection.Client.RemoteEndPoint).Port.ToString(), stringifiedRequest));

            // UNIOServiceRequest is tested first. Its test needs the text to start and end with
            // exactly its root tags, so text carrying an XML declaration or surrounding whitespace
            // fails that test.
            if (UNIOServiceRequest.IsMessageType(stringifiedRequest))
            {
                message = new UNIOServiceRequest();
                ((UNIOServiceRequest)message).XML = stringifiedRequest;
            }
            else if (UNIOMessage.IsMessageType(stringifiedRequest))
            {
                message = new UNIOMessage();
                ((UNIOMessage)message).XML = stringifiedRequest;
            }

            if (message == null)
                return;

            bufferStream.Dispose();

            UNIOMessage response = RaiseReceiveUnioRequestFromTerminal(message);
            string stringifiedResponse = response.XML;


            // Frame is the UTF-8 byte count padded to six digits, then the text; for example a
            // 245-byte reply is sent as "000245" followed by the XML. A reply of 1,000,000 bytes
            // or more gets a seven-digit prefix because PadLeft never truncates.
            stringifiedResponse = System.Text.Encoding.UTF8.GetBytes(stringifiedResponse).Length.ToString().PadLeft(6, '0') + stringifiedResponse;



            try
            {
                connection.Client.Send(System.Text.Encoding.UTF8.GetBytes(stringifiedResponse));
            }
            catch (Exception)
            {
                // Client went away before we could send response
            }
        }


        /// <summary>
        /// Same flow as TCP_ProcessRequest, but over a server-side TLS 1.2 stream authenticated
        /// with an embedded certificate and without asking the client for a certificate. Every
        /// exception, including a failed handshake or a missing request handler, is swallowed by
        /// the outer catch, so the client just sees the connection close.
        /// </summary>
        internal void TCPSSL_ProcessRequest(TcpClient connection)
        {
            UNIOMessageBase message = null;
            try
            {
                string stringifiedRequest = string.Empty;
                MemoryStream bufferStream = null;
                // leaveInnerStreamOpen is false, so disposing the SslStream also disposes the
                // connection's network stream before the listener thread calls Close.
                using (SslStream sslStream = new SslStream(connection.GetStream(), false, new RemoteCertificateValidationCallback(VerifyServerCertificate)))
                {
                    // This sets a process-wide default for ServicePointManager-based HTTP clients;
                    // the handshake below chooses its protocol through its own enabledSslProtocols
                    // argument.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                    X509Certificate2 cert = new X509Certificate2(GlobalResources.RenvoliaInternal_Server, Encoding.ASCII.GetString(GlobalResources.__INTERNAL_KEY.Split(',').ToList<string>().Select(x => Convert.ToByte(x)).ToArray()));

                    // clientCertificateRequired false lets the terminal connect without presenting
                    // its own certificate.
                    sslStream.AuthenticateAsServer(cert, clientCertificateRequired: false, enabledSslProtocols: SslProtocols.Tls12, checkCertificateRevocation: false);

                    bufferStream = TCPApp_ReadRequest(sslStream);

                    // Returning inside the using block still disposes the SslStream, so the stream
                    // is closed before the listener thread closes the client.
                    if (bufferStream.Length == 0)
                        return;

                    stringifiedRequest = System.Text.Encoding.UTF8.GetString(bufferStream.ToArray());

                    RaiseUnioLogging(string.Format("UnioProcessorTerminalConnector.TCP_ProcessRequest: {0}:{1} Message received: {2}", ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString(), ((IPEndPoint)connection.Client.RemoteEndPoint).Port.ToString(), stringifiedRequest));

                    if (UNIOServiceRequest.IsMessageType(stringifiedRequest))
                    {
                        message = new UNIOServiceRequest();
                        ((UNIOServiceRequest)message).XML = stringifiedRequest;
                    }
                    else if (UNIOMessage.IsMessageType(stringifiedRequest))
                    {
                        message = new UNIOMessage();
                        ((UNIOMessage)message).XML = stringifiedRequest;
                    }

                    if (message == null)
                        return;

                    bufferStream.Dispose();

                    UNIOMessage response = RaiseReceiveUnioRequestFromTerminal(message);
                    string stringifiedResponse = response.XML;


                    // Framed exactly as in TCP_ProcessRequest: six-digit UTF-8 byte count, then
                    // the XML.
                    stringifiedResponse = System.Text.Encoding.UTF8.GetBytes(stringifiedResponse).Length.ToString().PadLeft(6, '0') + stringifiedResponse;



                    try
                    {
                        sslStream.Write(System.Text.Encoding.UTF8.GetBytes(stringifiedResponse));
                    }
                    catch (Exception)
                    {
                        // Client went away before we could send response
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Only the TCP method starts listeners; HTTP returns false without touching any existing
        /// listener.
        /// </summary>
        internal bool TCP_InitializeListener(CommunicationMethods comMethod, int port)
        {
            if (comMethod == CommunicationMethods.TCP)
                return this.TCP_InitializeListener(port);
            return false;
        }

        /// <summary>
        /// Stops the listeners from any earlier call first, so calling it again with a new port
        /// rebinds both sockets. The plain listener uses port and the TLS listener port + 10; for
        /// example port 5000 gives 5000 and 5010. Any failure, such as a port already in use, is
        /// logged and returns false, and by then the plain listener may already be running.
        /// </summary>
        internal bool TCP_InitializeListener(int port)
        {
            try
            {
                if (this._unioTCPListener != null)
                {
                    // Stopping makes any thread blocked in AcceptTcpClient on this listener throw;
                    // the listener loops catch and log that and then carry on with whatever value
                    // the field holds.
                    this._unioTCPListener.Stop();
                    this._unioTCPListener = null;
                }

                if (this._unioAppListener != null)
                {
                    this._unioAppListener.Stop();
                    this._unioAppListener = null;
                }

                this._listenerIpAddress = System.Net.IPAddress.Any;
                UNIOProcessorTerminalConnector._listenerIpPort = port;

                // IPAddress.Any binds the listener to all local IPv4 interfaces.
                this._unioTCPListener = new TcpListener(System.Net.IPAddress.Any, UNIOProcessorTerminalConnector._listenerIpPort);
                if (ENABLE_LEGACY_APP_SUPPORT)
                    this._unioTCPListener.Start();

                this._unioListenerThread = new Thread(new ThreadStart(TCP_ListenForRequests));
                if (ENABLE_LEGACY_APP_SUPPORT)
                    this._unioListenerThread.Start();

                // The TLS listener and its thread start whatever ENABLE_LEGACY_APP_SUPPORT holds.
                _unioAppListener = new TcpListener(System.Net.IPAddress.Any, UNIOProcessorTerminalConnector._listenerIpPort + 10);
                _unioAppListener.Start();

                _unioAppListenerThread = new Thread(new ThreadStart(TCPApp_ListenForRequests));
                _unioAppListenerThread.Start();

            }
            catch (Exception ex)
            {
                this.RaiseUnioLogging("UnioProcessorTerminalConnector.InitializeTcpListener: " + ex.ToString(), LOG_IS_ERROR: true);
                return false;
            }
            return true;
        }

        [Obsolete("Deprecated", true)]
        internal TcpClient TCP_GetTerminalConnection(string ipAddress, int port)
        {
            if (_terminalConnectionPool.ContainsKey(ipAddress) && !_terminalConnectionPool[ipAddress].Client.Connected)
            {
                _terminalConnectionPool.Remove(ipAddress);
            }

            if (!_terminalConnectionPool.ContainsKey(ipAddress))
            {
                TcpClient connection = new TcpClient(ipAddress, (port > 0 ? port : _unioTerminalPort));
                connection.SendTimeout = 1000;

                _terminalConnectionPool.Add(ipAddress, connection);
            }
            return _terminalConnectionPool[ipAddress];
        }

        /// <summary>
        /// Accept loop for plain clients. Each accepted connection gets its own thread that handles
        /// a single request and then closes it, so one connection carries one request and at most
        /// one reply. Accept errors are logged and the loop continues.
        /// </summary>
        internal void TCP_ListenForRequests()
        {
            while (!this._shutDown)
            {
                try
                {
                    TcpClient connection = this._unioTCPListener.AcceptTcpClient();

                    // The lambda captures this iteration's connection local, so each thread
                    // processes and closes only its own client.
                    Thread clientThread = new Thread(() =>
                    {
                        this.TCP_ProcessRequest(connection);
                        connection.Close();
                    });

                    clientThread.Start();
                }
                catch (Exception e)
                {
                    this.RaiseUnioLogging("UnioProcessorTerminalConnector.ListenForTcpRequests: " + e.ToString(), LOG_IS_ERROR: true);
                }
            }
        }

        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        /// <summary>
        /// TLS counterpart of TCP_ListenForRequests: it accepts from the listener on port + 10 and
        /// hands each client to TCPSSL_ProcessRequest on its own thread.
        /// </summary>
        internal void TCPApp_ListenForRequests()
        {
            while (!this._shutDown)
            {
                try
                {
                    TcpClient connection = this._unioAppListener.AcceptTcpClient();

                    Thread clientThread = new Thread(() =>
                    {
                        this.TCPSSL_ProcessRequest(connection);
                        connection.Close();
                    });

                    clientThread.Start();
                }
                catch (Exception e)
                {
                    this.RaiseUnioLogging("UnioProcessorTerminalConnector.ListenForTcpRequests: " + e.ToString(), LOG_IS_ERROR: true);
                }
            }
        }

        /// <summary>
        /// Reads one frame from a plain socket: the first six bytes are decoded as a decimal
        /// length, then bytes are received until that many have arrived or the peer closes. Any
        /// error, including a non-numeric prefix, is logged and whatever was buffered is returned,
        /// so callers treat a zero-length stream as nothing received.
        /// </summary>
        internal MemoryStream TCP_ReadRequest(TcpClient connection)
        {
            MemoryStream bufferStream = new MemoryStream();

            try
            {
                if (connection != null && connection.Client.Connected)
                {
                    // A receive that waits longer than this throws, and the catch below logs it.
                    connection.ReceiveTimeout = 120000; // 2mins

                    byte[] messageLength = new byte[6];
                    connection.Client.Receive(messageLength, 6, SocketFlags.None);

                    // For example the prefix bytes "000245" give inMessageLength 245.
                    int inMessageLength = Convert.ToInt32(System.Text.Encoding.UTF8.GetString(messageLength));
                    int messageByteSize = 0;

                    do
                    {
                        byte[] buffer = new byte[inMessageLength];

                        int cbBytes = connection.Client.Receive(buffer);
                        // Zero bytes means the peer closed the connection; the partial payload
                        // already buffered is kept and returned.
                        if (cbBytes <= 0)
                            break;

                        bufferStream.Write(buffer, 0, cbBytes);

                        messageByteSize += cbBytes;
                    } while (messageByteSize < inMessageLength);

                    // Logs the listener's own address and port, not the remote peer's.
                    RaiseUnioLogging(String.Concat(new Object[] { "UnioProcessorTerminalConnector.ReadTcpRequest: IP Address: ", _listenerIpAddress, ":", _listenerIpPort, String.Format(" Message received: ({0}) {1}", inMessageLength, System.Text.Encoding.UTF8.GetString(bufferStream.ToArray())) }), RAISE_LOGS: true);
                }
                else
                {

                    this.RaiseUnioLogging(String.Concat("UnioProcessorTerminalConnector.ReadTcpRequest: Connection Not Valid"), LOG_IS_ERROR: true);
                }

            }
            catch (Exception ex)
            {
                this.RaiseUnioLogging(String.Format("UnioProcessorTerminalConnector.ReadTcpRequest: Exception Thrown {0}", ex.ToString()), LOG_IS_ERROR: true);
            }
            return bufferStream;
        }

        /// <summary>
        /// Reads one frame from a TLS stream into a single buffer sized from the six-digit prefix.
        /// It loops over Read with an advancing offset until the full count has arrived or Read
        /// returns 0. Errors are logged and the bytes gathered so far are returned.
        /// </summary>
        internal MemoryStream TCPApp_ReadRequest(SslStream stream)
        {
            MemoryStream bufferStream = new MemoryStream();

            try
            {
                if (stream != null)
                {
                    DateTime readTimeout = DateTime.Now.AddSeconds(120);

                    byte[] messageLength = new byte[6];
                    stream.Read(messageLength, 0, 6);

                    int inMessageLength = Convert.ToInt32(System.Text.Encoding.UTF8.GetString(messageLength));
                    int messageByteSize = 0;

                    byte[] buffer = new byte[inMessageLength];
                    // If this first read returns 0 the loop is skipped and the result is an empty
                    // stream.
                    messageByteSize = stream.Read(buffer, 0, inMessageLength);
                    while (messageByteSize > 0 && messageByteSize < inMessageLength)
                    {
                        int cbBytes = stream.Read(buffer, messageByteSize, inMessageLength - messageByteSize);
                        if (cbBytes <= 0)
                            break;
                        messageByteSize += cbBytes;
                    }

                    bufferStream.Write(buffer, 0, messageByteSize); // Write after read, complete the request

                    // The payload is wiped from the temporary buffer once it has been copied into
                    // bufferStream.
                    Array.Clear(buffer, 0, buffer.Length);



                    RaiseUnioLogging(String.Concat(new Object[] { "UnioProcessorTerminalConnector.ReadTcpRequest: IP Address: ", _listenerIpAddress, ":", _listenerIpPort, String.Format(" Message received: ({0}) {1}", inMessageLength, System.Text.Encoding.UTF8.GetString(bufferStream.ToArray())) }), RAISE_LOGS: true);
                }
                else
                {

                    this.RaiseUnioLogging(String.Concat("UnioProcessorTerminalConnector.ReadTcpRequest: Connection Not Valid"), LOG_IS_ERROR: true);
                }

            }
            catch (Exception ex)
            {
                this.RaiseUnioLogging(String.Format("UnioProcessorTerminalConnector.ReadTcpRequest: Exception Thrown {0}", ex.ToString()), LOG_IS_ERROR: true);
            }
            return bufferStream;
        }

        /// <summary>
        /// Opens a new connection to the request's TerminalIPAddress and TerminalIPPort, sends the
        /// framed XML, and optionally reads one framed reply on the same connection. A failed
        /// connect, or any exception escaping the inner handlers, returns
        /// UNIOMessage.RESPONSE_COMMUNICATIONERROR. Without waitForResponse the result is null even
        /// on success.
        /// </summary>
        internal UNIOMessage TCP_SendMessageToTerminal(UNIOMessage request, Boolean waitForResponse = false, Boolean raiseMessageReceived = true)
        {
            UNIOMessage response = null;
            try
            {
                using (TcpClient connection = new TcpClient(request.TerminalIPAddress, request.TerminalIPPort))
                {
                    // 15000 ms send and 120000 ms receive; TCP_ReadRequest below sets the receive
                    // timeout to 120000 again.
                    connection.SendTimeout = 15000;
                    connection.ReceiveTimeout = 120000;

                    int failCount = 0;
                    Boolean sendSuccessful = false;

                    // Each attempt rebuilds the frame from request.XML and, after an earlier
                    // failure, waits 250 ms before writing again on the same connection.
                    Action sendAction = () =>
                    {
                        try
                        {
                            if (failCount > 0)
                                Thread.Sleep(250);

                            String messageToSend = request.XML;
                            var length = System.Text.Encoding.UTF8.GetBytes(messageToSend).Length;
                            messageToSend = length.ToString().PadLeft(6, '0') + messageToSend;

                            connection.Client.Send(System.Text.Encoding.UTF8.GetBytes(messageToSend));
                            // A successful send is followed by a fixed 250 ms pause before any
                            // reply is read.
                            System.Threading.Thread.Sleep(250);

                            sendSuccessful = true;
                        }
                        catch (Exception e)
                        {
                            this.RaiseUnioLogging("UnioProcessorTerminalConnector.SendMessageToTerminal: " + e.ToString(), LOG_IS_ERROR: true);
                            failCount++;
                            Thread.Sleep(250);
                        }

                    };

                    // Up to 10 attempts; for example three failures followed by a success leave
                    // failCount at 3 and sendSuccessful true.
                    do
                    {
                        sendAction();
                    } while (!sendSuccessful && failCount < 10);

                    if (!sendSuccessful && failCount >= 3)
                    {
                        this.RaiseUnioLogging("UnioProcessorTerminalConnector.SendMessageToTerminal: Failed to connect to terminal after 3 attempts", LOG_IS_ERROR: true);
                    }


                    if (waitForResponse)
                    {
                        // Created before the read, so an empty read still returns a default
                        // UNIOMessage rather than null.
                        response = new UNIOMessage();


                        MemoryStream bufferStream = TCP_ReadRequest(connection);

                        if (bufferStream.Length > 0)
                        {
                            try
                            {
                                string stringifiedResponse = System.Text.Encoding.UTF8.GetString(bufferStream.ToArray());

                                response.XML = stringifiedResponse;
                            }
                            catch
                            {
                                // If loading the reply throws, the reply becomes response code 300
                                // with an error text in TransactionRequest.PaymentResponse.
                                response.TransactionRequest.PaymentResponse = new ProcessorResponseParam { ResponseCode = "300", Verbiage = "An error occured processing response from UNIO" };
                            }
                        }

                        // The message event throws when nothing is subscribed; that exception
                        // reaches the outer catch, so the method then returns the
                        // communication-error response instead.
                        if (raiseMessageReceived)
                            RaiseReceiveUnioMessageFromTerminal(response);
                    }
                    // Shuts down both directions before the using block disposes the client.
                    connection.Client.Shutdown(SocketShutdown.Both);
                }
            }
            catch (Exception)
            {
                response = UNIOMessage.RESPONSE_COMMUNICATIONERROR;
            }

            return response;
        }


        /// <summary>
        /// Sends one framed request over a client-side TLS 1.2 connection that presents the
        /// embedded client certificate, and reads nothing back. Returns true only when a write
        /// completed; connect, certificate and handshake errors all return false.
        /// </summary>
        internal Boolean TCPApp_SendMessageToTerminal(UNIOMessage request)
        {

            Boolean sendSuccessful = false;
            try
            {
                using (TcpClient connection = new TcpClient(request.TerminalIPAddress, request.TerminalIPPort))
                {
                    // leaveInnerStreamOpen is true, so disposing the SslStream leaves the network
                    // stream alone and the TcpClient's using block ends the connection.
                    using (SslStream sslStream = new SslStream(connection.GetStream(), true, new RemoteCertificateValidationCallback(VerifyServerCertificate)))
                    {
                        X509Certificate2 cert = new X509Certificate2(GlobalResources.RenvoliaInternal_Client, Encoding.ASCII.GetString(GlobalResources.__INTERNAL_KEY.Split(',').ToList<string>().Select(x => Convert.ToByte(x)).ToArray()));
                        SslProtocols sslProtocol = SslProtocols.Tls12;

                        // Reads and writes on the TLS stream time out after 20000 ms (20 s).
                        sslStream.ReadTimeout = 20000;
                        sslStream.WriteTimeout = 20000;

                        // "terminal" is the target host name handed to the handshake; certificate
                        // revocation is not checked.
                        sslStream.AuthenticateAsClient("terminal", new X509Certificate2Collection(cert), sslProtocol, false);

                        String messageToSend = request.XML;
                        int byteLength = System.Text.Encoding.UTF8.GetBytes(messageToSend).Length;
                        messageToSend = byteLength.ToString().PadLeft(6, '0') + messageToSend;

                        // Set after the handshake, so this 5000 ms socket send timeout applies
                        // only to the message writes.
                        connection.SendTimeout = 5000;

                        int failCount = 0;

                        Action sendAction = () =>
                        {
                            try
                            {
                                if (failCount > 0)
                                    Thread.Sleep(250);

                                sslStream.Write(System.Text.Encoding.UTF8.GetBytes(messageToSend));
                                sendSuccessful = true;
                            }
                            catch (Exception e)
                            {
                                this.RaiseUnioLogging("UnioProcessorTerminalConnector.SendMessageToTerminal: " + e.ToString(), LOG_IS_ERROR: true);
                                failCount++;
                                Thread.Sleep(250);
                            }

                        };

                        // At most three attempts here, against ten in the plain-TCP sender.
                        do
                        {
                            sendAction();
                        } while (!sendSuccessful && failCount < 3);

                        if (!sendSuccessful && failCount >= 3)
                        {
                            this.RaiseUnioLogging("UnioProcessorTerminalConnector.SendMessageToTerminal: Failed to connect to terminal after 3 attempts", LOG_IS_ERROR: true);
                            sendSuccessful = false;
                        }

                        connection.Client.Shutdown(SocketShutdown.Both);
                    }
                }

            }
            catch (Exception)
            {
                sendSuccessful = false;
            }

            return sendSuccessful;
        }
    }
}
