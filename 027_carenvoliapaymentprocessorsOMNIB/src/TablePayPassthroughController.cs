/*
 * Listens on a TCP port for TLS connections from TablePay. From each connection it reads one
 * length-prefixed request, acknowledges it, and relays the body to the payment service at
 * Program.__IP_ADDRESS and Program.__IP_PORT. The service's XML reply is collected up to its
 * closing root tag, given the same six-digit length prefix, and written back on the TLS stream.
 * Accepting is asynchronous, but each connection is handled to completion on its callback thread,
 * and errors are only logged.
 */
using ca.renvolia.paymentprocessors.OMNIBridge.Properties;
using PayLTool;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace ca.renvolia.paymentprocessors.OMNIBridge
{
    public class TablePayPassthroughController
    {
        private TcpListener _listener;
        private int _port = 33000;

        /// <summary>
        /// Construction starts listening at once on every local interface at the given port.
        /// </summary>
        public TablePayPassthroughController(int port)
        {
            _port = port;
            Initialize();
        }

        private void AcceptClient(IAsyncResult ar)
        {
            TcpListener l = (TcpListener)ar.AsyncState;
            TcpClient client = l.EndAcceptTcpClient(ar);


            // Begin accepting another client while we process this one
            _listener.BeginAcceptTcpClient(new AsyncCallback(AcceptClient), l);

            // The request is handled on this callback thread, so a slow relay holds the thread
            // until the terminal exchange ends.
            ReceiveRequest(client);
        }

        private void Initialize()
        {
            _listener = new TcpListener(IPAddress.Any, _port);
            _listener.Start();
            _listener.BeginAcceptTcpClient(new AsyncCallback(AcceptClient), _listener);
        }

        private void ReceiveRequest(TcpClient client)
        {

            try
            {
                using (SslStream ssl = new SslStream(client.GetStream(), false, new RemoteCertificateValidationCallback(VerifyServerCertificateBypass)))
                {
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                    X509Certificate2 certificate = new X509Certificate2(GlobalResources.RenvoliaInternal_Server, Encoding.ASCII.GetString(GlobalResources.__INTERNAL_KEY.Split(',').ToList().Select(x => System.Convert.ToByte(x)).ToArray()));
                    // Only TLS 1.2 is accepted and no client certificate is requested. The
                    // certificate's password is an ASCII string built from the comma-separated
                    // byte values in __INTERNAL_KEY.
                    ssl.AuthenticateAsServer(certificate, false, SslProtocols.Tls12, false);

                    MemoryStream completeRequest = new MemoryStream();

                    try
                    {
                        if (ssl != null)
                        {
                            // The header is the body length as zero-padded digits, e.g. "000300"
                            // for a 300-byte body. A non-numeric header makes Convert.ToInt32
                            // throw, which is logged, and no ACK is sent.
                            byte[] requestLength = new byte[6];
                            ssl.Read(requestLength, 0, 6);

                            int length = Convert.ToInt32(Encoding.UTF8.GetString(requestLength));
                            if (length < 0)
                            {
                                throw new InvalidDataException($"Invalid request length ({length})");
                            }
                            int count = 0;
                            // Reads at most 1024 bytes at a time and never more than is still
                            // owed, so nothing past the declared body is taken. Only the body,
                            // without the header, is relayed.
                            while (count < length)
                            {
                                int len = 0;

                                byte[] tmpBuffer = new byte[1024];

                                len = ssl.Read(tmpBuffer, 0, Math.Min(tmpBuffer.Length, length - count));
                                if (len <= 0)
                                {
                                    throw new IOException("Connection closed before the complete request was received");
                                }

                                completeRequest.Write(tmpBuffer, 0, len);

                                count += len;
                                Array.Clear(tmpBuffer, 0, tmpBuffer.Length);
                            }

                            //Send immediate ack to TablePay
                            ssl.WriteByte(0x06); //Sending ACK
                        }

                        // TablePay has already received the ACK here, before the payment service
                        // is contacted.
                        RelayRequest(ssl, completeRequest.ToArray());
                    }
                    catch (Exception e)
                    {
                        PayLLogger.WriteCommMsg($"TablePayController.ProcessRequest: EXCEPTION => {e.ToString()}");
                    }


                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg($"TablePayController.ProcessRequest: EXCEPTION => {ex.ToString()}");
            }

        }

        private void RelayRequest(SslStream terminalStream, byte[] request)
        {

            int retryAttempts = 2;
            bool responseReceived = false;
            bool requestSent = false;

            do
            {
                try
                {
                    using (TcpClient client = new TcpClient())
                    {
                        client.Connect(Program.__IP_ADDRESS, Program.__IP_PORT);
                        // A receive that waits past 15 seconds throws; since the request is
                        // already sent, there is no retry.
                        client.ReceiveTimeout = 15 * 1000;

                        // send the request from Tablepay to the payment service
                        PayLLogger.WriteCommMsg($"Relaying request to Service => {Encoding.UTF8.GetString(request)}");
                        client.Client.Send(request);
                        requestSent = true;

                        PayLLogger.WriteCommMsg("Relay complete, waiting for response");
                        MemoryStream response = new MemoryStream();

                        // Loop until the closing tag of the response is received
                        string tag = string.Empty;
                        while (!responseReceived)
                        {
                            int len = 0;

                            byte[] tmpBuffer = new byte[1024];

                            len = client.Client.Receive(tmpBuffer, tmpBuffer.Length, SocketFlags.None);
                            if (len <= 0)
                            {
                                throw new IOException("Connection closed before the complete response was received");
                            }

                            response.Write(tmpBuffer, 0, len);

                            Array.Clear(tmpBuffer, 0, tmpBuffer.Length);

                            // The closing tag is derived once from the first element. For a reply
                            // starting "<RspInfo>", IndexOf gives 8, Substring(1, 8) is
                            // "RspInfo>", and the tag becomes "</RspInfo>".
                            if (string.IsNullOrWhiteSpace(tag))
                            {
                                string responseString = Encoding.UTF8.GetString(response.ToArray());
                                if (responseString.IndexOf(">") > 0)
                                {
                                    tag = $"</{responseString.Substring(1, responseString.IndexOf(">"))}";
                                }
                            }

                            // The reply is complete only when everything received so far ends with
                            // that tag.
                            responseReceived = !string.IsNullOrEmpty(tag) && Encoding.UTF8.GetString(response.ToArray()).EndsWith(tag);
                        }
                        // End data recv loop


                        // Prepend the packet length
                        var outBuffer = new byte[response.ToArray().Length + 6];
                        // The prefix is the reply's byte count written as six ASCII digits.
                        Encoding.ASCII.GetBytes(response.ToArray().Length.ToString().PadLeft(6, '0')).CopyTo(outBuffer, 0);
                        response.ToArray().CopyTo(outBuffer, 6);

                        PayLLogger.WriteCommMsg($"RelayRequest: Relaying Response to Terminal => {Encoding.UTF8.GetString(outBuffer)}");
                        terminalStream.Write(outBuffer);
                        terminalStream.Flush();

                        //Wait for an ACK
                        try
                        {
                            // TablePay gets 2.5 seconds to send one byte; its value is not
                            // checked, and a missing ACK is only logged.
                            terminalStream.ReadTimeout = 2500;
                            byte[] ackBuffer = new byte[1];
                            terminalStream.Read(ackBuffer, 0, 1);

                            //We'll consider the receipt of the ACK to be a token that the response has been sent
                            PayLLogger.WriteCommMsg("RelayRequest: Terminal ACK received");
                        }
                        catch (Exception)
                        {
                            PayLLogger.WriteCommMsg("RelayRequest: Terminal ACK not received");
                        }



                    }
                }
                catch (Exception ex)
                {
                    // If the request was already sent, retries drop to zero so the service never
                    // receives it twice; otherwise one more connection is tried. When every
                    // attempt fails, nothing is written back to the terminal.
                    retryAttempts--;
                    if (requestSent)
                    {
                        retryAttempts = 0;
                    }
                    PayLLogger.WriteCommMsg($"RelayRequest: EXCEPTION => {ex.ToString()}");
                }
            } while (retryAttempts > 0 && !responseReceived);

        }

        private static bool VerifyServerCertificateBypass(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

    }
}
