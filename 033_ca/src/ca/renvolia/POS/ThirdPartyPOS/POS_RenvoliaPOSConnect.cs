/*
 * Sends a POSRequest's XML to a POS endpoint over a new TCP connection and returns a POSResponse
 * that holds either the reply XML or an error code and message. ProcessRequest hands the request
 * to SendRequestToPOS, which loops through connect, send and receive, retrying connect timeouts
 * and send failures after short sleeps. A global legacy-support flag picks the framing for both
 * directions: either a six-digit byte-length prefix, or bare XML read until the closing
 * POSResponse tag. Failures go through local handlers that share a sendComplete flag to decide
 * whether to report a send-side or a receive-side error.
 */
using System;
using System.Xml.Serialization;
using PayLTool;
using System.Text;
using System.Net.Sockets;
using System.Net;
using System.Threading;
using ZenbeVia;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    /// <summary>
    /// Keeps only the endpoint from construction; each call opens its own TcpClient, so no
    /// connection is held between requests.
    /// </summary>
    class POS_RenvoliaPOSConnect : AbstractPOS, IPOS
    {

        private IPAddress _ipAddress = null;
        private int _port = 0;
        private POSRequest _request = null;

        /// <summary>
        /// Stores the endpoint and logging setting; no connection is attempted until a request is
        /// sent.
        /// </summary>
        public POS_RenvoliaPOSConnect(IPAddress ipAddress, int port, int TablePayLogging)
        {

            _ipAddress = ipAddress;
            _port = port;
            _TablePayLog = TablePayLogging;
        }

        public POSResponse ProcessRequest(POSRequest request)
        {
            //Wraps the lower level SendRequestToPOS' native 'string' IPOSInterface
            _request = request;
            // The result comes from SendRequestToPOS, whose own catches turn exceptions into
            // ErrorCode and ErrorMessage on the returned object.
            return SendRequestToPOS(request);
        }

        protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
        {
            return null;
        }

        protected override object POSRequestToNativeFormat(POSRequest request)
        {
            return null;
        }

        protected override POSResponse SendRequestToPOS(POSRequest request)
        {
            // This one response object is shared with the handler lambdas below, which fill in
            // ErrorCode and ErrorMessage on failure; on success only XML is set.
            POSResponse response = new POSResponse();

            PayLLogger.WriteCommMsg("POSConnect Request => " + request.XML);

            // Becomes true once the request bytes are sent; the handlers read it to decide whether
            // an exception counts as a send failure or a receive failure.
            bool sendComplete = false;

            // Maps a send-phase exception to a result: IOException and SocketException both become
            // ERROR_COMMUNICATION with different messages, and anything else becomes
            // ERROR_FORMATTING.
            Action<System.Exception> handleSendException = (ex) =>
            {
                if(ex is System.IO.IOException)
                {
                    PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout sending to POS" + ex.ToString());
                    response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                    response.ErrorMessage = "Timeout communicating with POS (SEND)";

                } else if(ex is SocketException)
                {
                    PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout connecting to POS " + ex.ToString());
                    response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                    response.ErrorMessage = "Unable to communicate with the POS (SEND)";
                }
                else
                {
                    PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Error sending request " + ex.ToString());
                    response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                    response.ErrorMessage = "Error sending request";
                }
            };

            // Same mapping for the receive phase; a Socket.Receive that exceeds ReceiveTimeout
            // throws SocketException, so a receive timeout lands in the second branch, not the
            // IOException one.
            Action<System.Exception> handleReceiveException = (ex) =>
             {
                 if (ex is System.IO.IOException)
                 {
                     PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Response from POS not received (TIMEOUT) " + ex.ToString());
                     response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                     response.ErrorMessage = "Response from POS not received (TIMEOUT)";

                 }
                 else if (ex is SocketException)
                 {
                     PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Error while receiving response from POS " + ex.ToString());
                     response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                     response.ErrorMessage = "Error while receiving response from POS";
                 }
                 else
                 {
                     PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Unknown response received from POS " + ex.ToString());
                     response.ErrorCode = ResultCodes.ERROR_FORMATTING;
                     response.ErrorMessage = "Unknown response received from POS";
                 }
             };

            Action<System.Exception> handleCommException = (ex) =>
            {
                // A faulted ConnectAsync task observed through Wait throws AggregateException, so
                // the inner exception is unwrapped first to let the handlers' type checks see the
                // real SocketException.
                if(ex is AggregateException
                    && ex.InnerException != null)
                {
                    if (sendComplete)
                        handleReceiveException(ex.InnerException);
                    else handleSendException(ex.InnerException);
                } else
                {
                    if (sendComplete)
                        handleReceiveException(ex);
                    else handleSendException(ex);
                }              
            };

            try
            {
                int retries = 0;

                // retries counts consecutive failures and is shared by the connect and send steps;
                // with 5 a request gets up to 6 connect attempts, and a payment post gets up to
                // 101.
                int maxRetries = 5;
                if (request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
                {
                    maxRetries = 100;
                }
                do
                {
                    //New Connection
                    using (TcpClient tcpClient = new TcpClient())
                    {
                        try
                        {

                            var connectTask = tcpClient.ConnectAsync(_ipAddress, _port);

                            // Waits only 250 ms for the connect; on timeout the using block
                            // disposes this client and a new one is tried after 500 ms. With
                            // maxRetries 5 the worst case is 6 × 250 + 5 × 500 = 4000 ms before
                            // giving up.
                            if (!connectTask.Wait(250))
                            {
                                if (retries < maxRetries)
                                {
                                    PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout connecting to POSConnect, retrying");
                                    retries++;
                                    Thread.Sleep(500);
                                    continue;
                                }
                                else
                                {
                                    PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout connecting to POSConnect");
                                    response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                                    response.ErrorMessage = "Timeout communicating with POSConnect (connect)";
                                    // Leaves the do-while with the connect error already on
                                    // response, skipping send and receive.
                                    break;
                                }
                            }

                            if(retries > 0)
                            {
                                PayLLogger.WriteCommMsg(string.Format("RenvoliaPOSConnect.SendRequestToPOS: Connected after {0} retries", retries));
                            }

                            // Milliseconds for the blocking Socket.Send and Socket.Receive calls
                            // below: 5 seconds to send and 30 seconds for each receive call.
                            tcpClient.SendTimeout = 5000;
                            tcpClient.ReceiveTimeout = 30000;
                            // send        
                            if (!BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_LegacySupport)
                            {
                                try
                                {
                                    // The prefix is the UTF-8 byte count, not the character count,
                                    // so multi-byte characters are counted the way the peer reads
                                    // them; for example 1234 bytes of XML get the prefix 001234.
                                    var requestString = request.XML;
                                    //Add 6 digit length field to the start of the request xml
                                    requestString = (Encoding.UTF8.GetBytes(requestString).Length).ToString().PadLeft(6, '0') + requestString;
                                    tcpClient.Client.Send(Encoding.UTF8.GetBytes(requestString));
                                    // A successful send clears the counter, so any later retry
                                    // starts again from zero.
                                    retries = 0;
                                }
                                catch (Exception)
                                {
                                    // A failed send retries on a new connection after 250 ms while
                                    // the shared counter allows; once it runs out, the rethrow
                                    // reaches the catches below, which record a send error and
                                    // stop.
                                    if (retries < maxRetries)
                                    {
                                        retries++;
                                        Thread.Sleep(250);
                                        continue;
                                    }
                                    throw;
                                }
                            }
                            else
                            {
                                try
                                {
                                    // Legacy mode sends the bare XML with no length prefix, so the
                                    // reader has to find the end of the reply by its closing tag.
                                    tcpClient.Client.Send(Encoding.UTF8.GetBytes(request.XML));
                                    retries = 0;
                                }
                                catch (Exception)
                                {
                                    if (retries < maxRetries)
                                    {
                                        retries++;
                                        Thread.Sleep(250);
                                        continue;
                                    }
                                    throw;
                                }
                            }
                            // From here on the handlers report any failure as a receive error.
                            sendComplete = true;
                        }
                        catch (System.IO.IOException ioEx)
                        {
                            handleCommException(ioEx);
                            break;

                        } catch (SocketException sockEx)
                        {
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout sending " + sockEx.ToString());
                            handleCommException(sockEx);
                            break;
                            
                        }
                        catch (Exception ex)
                        {
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: EXCEPTION " + ex.ToString());
                            handleCommException(ex);
                            break;
                            
                        }
                        // read
                        StringBuilder builder = new StringBuilder();
                        try
                        {
                            string data = string.Empty;
                            bool readComplete = false;
                            // Sized to the socket's receive buffer; each Receive fills at most
                            // this many bytes.
                            Byte[] readBuffer = new Byte[tcpClient.Client.ReceiveBufferSize];

                            int read = -1;

                            if (!BeldeTra.GlobalParams.TABLEPAYSetup.POSConnect_LegacySupport)
                            {
                                //First six digits represent the length of the response xml.
                                byte[] lenDigits = new byte[6];
                                int totalLen = 0;

                                // Reads the six-digit length header; if those bytes do not parse
                                // as an integer, readComplete stays false and the call ends with
                                // the RECEIVE timeout error.
                                read = tcpClient.Client.Receive(lenDigits, 6, SocketFlags.None);
                                if (int.TryParse(Encoding.UTF8.GetString(lenDigits), out totalLen))
                                {
                                    // The 7.5-second deadline is only checked between Receive
                                    // calls, and each call can block for up to the 30-second
                                    // ReceiveTimeout, so the real limit can be longer.
                                    DateTime timeout = DateTime.Now.AddMilliseconds(7500);
                                    int totalLenRead = 0;
                                    // One Decoder is kept across reads so that a multi-byte UTF-8
                                    // character split between two chunks still decodes correctly.
                                    Decoder decoder = Encoding.UTF8.GetDecoder();
                                    do
                                    {
                                        // If the peer closes the connection, Receive returns 0.
                                        // The loop then ends, because
                                        // no more data will arrive.
                                        read = tcpClient.Client.Receive(readBuffer);
                                        char[] chars = new char[Encoding.UTF8.GetMaxCharCount(read)];
                                        int charCount = decoder.GetChars(readBuffer, 0, read, chars, 0);
                                        builder.Append(chars, 0, charCount);
                                        Array.Clear(readBuffer, 0, readBuffer.Length);
                                        totalLenRead += read;
                                    } while (totalLenRead < totalLen && read > 0 && DateTime.Now < timeout);

                                    // The reply counts as complete only when the byte total equals
                                    // the header exactly; a short read after an early close or the
                                    // deadline, or extra bytes beyond the declared length, both
                                    // leave it incomplete.
                                    if (totalLenRead == totalLen)
                                    {
                                        readComplete = true;
                                    }
                                }
                            }
                            else
                            {
                                Decoder decoder = Encoding.UTF8.GetDecoder();
                                do
                                {

                                    read = tcpClient.Client.Receive(readBuffer);
                                    char[] chars = new char[Encoding.UTF8.GetMaxCharCount(read)];
                                    builder.Append(chars, 0, decoder.GetChars(readBuffer, 0, read, chars, 0));
                                    data = builder.ToString();
                                    // Legacy replies have no length, so reading stops when the
                                    // text ends with the closing POSResponse tag or the peer
                                    // closes; trailing whitespace after the tag keeps it reading
                                    // until close or timeout, and the reply is then reported
                                    // incomplete.
                                    readComplete = data.EndsWith(string.Format("</{0}>", "POSResponse"));

                                    Array.Clear(readBuffer, 0, readBuffer.Length);
                                } while (!readComplete && read > 0);
                            }

                            // An incomplete reply is reported as ERROR_COMMUNICATION and the loop
                            // exits without a retry; partial data is only logged and never placed
                            // on response.XML.
                            if (!readComplete)
                            {
                                PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout receiving POSConnect Response");
                                PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Data Received => " + builder.ToString());
                                response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
                                response.ErrorMessage = "Timeout communicating with POSConnect (RECEIVE)";
                                break;
                            }

                            PayLLogger.WriteCommMsg("POSConnect Response => " + builder.ToString());
                            var responseData = builder.ToString();
                            // The raw reply XML is stored as received and is not parsed here.
                            response.XML = responseData;
                        }
                        catch (SocketException sockEx)
                        {
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout receiving " + sockEx.ToString());
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Data Received => " + builder.ToString());
                            handleCommException(sockEx);
                            break;
                            
                        }
                        catch (Exception ex)
                        {
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: EXCEPTION " + ex.ToString());
                            PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Data Received => " + builder.ToString());
                            handleCommException(ex);
                            break;                
                        }

                        //If we encountered a transient error, retry (handles Connect/Send/Receive transients)
                        if (retries == 0 && (response.ErrorCode == ResultCodes.ERROR_COMMUNICATION
                            || response.ErrorCode == ResultCodes.ERROR_FORMATTING))
                        {
                            // Reached only after a successful send and a complete read, because
                            // every failure above breaks out; retries is 0 here since a successful
                            // send reset it.
                            retries++;
                            Thread.Sleep(250);
                            continue;
                        }

                        // Normal exit after one full exchange.
                        break;

                    } //End new client
                } while (true);
            }
            catch (SocketException sockEx)
            {
                // These outer catches handle exceptions raised outside the inner try blocks, such
                // as creating the TcpClient or reading its buffer size; sendComplete still decides
                // whether each is reported as a send or a receive error.
                PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout connecting to POSConnect");
                handleCommException(sockEx);
            } catch (System.IO.IOException ioEx)
            {
                PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: Timeout " + ioEx.ToString());
                handleCommException(ioEx);
            } catch (Exception ex)
            {
                PayLLogger.WriteCommMsg("RenvoliaPOSConnect.SendRequestToPOS: EXCEPTION " + ex.ToString());
                handleCommException(ex);
            }

            return response;
        }
    }
}
