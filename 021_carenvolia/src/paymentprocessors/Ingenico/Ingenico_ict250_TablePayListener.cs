/*
 * Serves table-pay traffic from payment terminals that connect over TCP, either in plain form or
 * wrapped in a server-side TLS stream, depending on a flag chosen at construction. Each connection
 * carries one request: a four-digit ASCII length, then a body that is parsed into an
 * IngenicoProcessorRequest. Types 61 and 69 become a query whose table and check details are sent
 * back to the terminal. Type 66 is first acknowledged to the terminal and then posted as a
 * payment. A static list of terminal serial numbers lets only one request per terminal run at a
 * time. Each entry is added when a request is read and removed in the finally block of the
 * connection handler.
 */
using ca.renvolia.POS;
using ca.renvolia.TablePay;
using PayLTool;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>
    /// Converts terminal messages into TablePayRequest objects for the inherited ProcessRequest,
    /// and converts the TablePayResponse back into terminal messages. Only the TCP entry point is
    /// implemented; the HTTP overrides throw.
    /// </summary>
    internal class Ingenico_ict250_TablePayListener : TablePayProcessorListener
    {
       
        /// <summary>
        /// Defaults to true, so an instance built with the parameterless constructor handles every
        /// connection through the TLS path.
        /// </summary>
        private bool _useSSLForTerminals = true;

        public Ingenico_ict250_TablePayListener() { }

        /// <summary>
        /// Chains to the parameterless constructor first, then overwrites the default, so passing
        /// false selects the plain-socket path for every connection this instance handles.
        /// </summary>
        public Ingenico_ict250_TablePayListener(bool useSSLForTerminals) : this()
        {
            this._useSSLForTerminals = useSSLForTerminals;
        }

        /// <summary>
        /// Holds the serial numbers of terminals that currently have a request in progress. Because
        /// the list is static, it is shared by every listener instance. The Read* methods add a
        /// serial number, and the finally block of the matching ProcessTcpRequest_* method removes
        /// it, so the read and the release must always happen in that pair.
        /// </summary>
        internal static List<string> ACTIVE_TERMINAL_REQUESTS = new List<string>();

        /// <summary>
        /// Parsing CardCode reported by EMV processor into card type values
        /// Example CardCode => CardType
        ///      DEBIT       => DEBIT, 
        ///      DSCVR       => DISCOVER,
        ///      MC          => M/C
        /// Unknown codes are treated as CASH
        /// </summary>
        /// <param name="cardCode"></param>
        /// <returns></returns>
        internal string ParseCardType(string cardCode)
        {
            // The match is exact and case-sensitive, so "visa" falls through to the default. In
            // PostPayment the input is the text of CardPaymentDetail.CardType, so those names must
            // match these labels to map to anything other than CASH.
            switch(cardCode)
            {
                case "AMEX": return "AMEX";
                case "DINERS": return "DINERS";
                case "DSCVR": return "DISCOVER";
                case "DISCOVER": return "DISCOVER";
                case "VISA": return "VISA";
                case "MCRD": return "M/C";
                case "MC": return "M/C";
                case "JCB": return "JCB";
                case "BANK": return "DEBIT";
                case "DEBIT": return "DEBIT";
                case "GIFT": return "GIFT";
                case "CUP": return "UNIONPAY";
                case "CASH": return "CASH";
                // An unrecognised value, including an empty string, is reported as "CASH" rather
                // than rejected. For example, "XYZ" returns "CASH".
                default:
                    return "CASH";
            }
        }

        /// <summary>
        /// Chooses the path for each connection from the instance flag. Both paths use the same
        /// request types and the same release of the terminal's serial number.
        /// </summary>
        internal override void ProcessTcpRequest(TcpClient tcpClient)
        {
            if (_useSSLForTerminals)
            {
                this.ProcessTcpRequest_SSL(tcpClient);
                return;
            }

            this.ProcessTcpRequest_NoSSL(tcpClient);
        }

        /// <summary>
        /// Reads, dispatches and answers on the raw socket. Any exception is logged and swallowed,
        /// so a failing connection never reaches the caller.
        /// </summary>
        internal void ProcessTcpRequest_NoSSL(TcpClient tcpClient)
        {
            IngenicoProcessorRequest request = null;

            try
            {
                // This call also registers the terminal's serial number in
                // ACTIVE_TERMINAL_REQUESTS. The finally block below undoes that, even when the
                // method returns early or throws.
                request = ReadProcessorRequest_NoSSL(tcpClient);
                
                if (request == null)
                    return;
                
                //---# Handle Request Types
                switch (request.TTYPE)
                {
                    // Types 61 and 69 share one query path. The terminal's IP address comes from
                    // the socket's remote endpoint, not from the message.
                    case "61":
                    case "69":
                    {
                        // The Ingenico-specific fields are copied into ExtendedProperties so they
                        // reach the inherited request handler unchanged.
                        var tpRequest = new TablePayRequest()
                        {
                            RequestType = RequestTypes.query,
                            Check = request.CHECK,
                            Table = request.TBLNO,
                            Server = request.CLERK,
                            TerminalIPAddress = ((IPEndPoint)tcpClient.Client.RemoteEndPoint).Address.ToString(),
                            TerminalSerialNumber = request.TSN,

                            ExtendedProperties =
                            {
                                MID = request.MID,
                                POS = request.POS,
                                SEQ = request.SEQ,
                                TENAM = request.TENAM,
                                TID = request.TID,
                                UTBID = request.UTBID
                            }
                        };

                        // The inherited handler does the POS lookup. Its response is turned into
                        // table and check lists, or into an error code, by
                        // SendTablePayDetailToTerminal_NoSSL.
                        var tpResponse = ProcessRequest(tpRequest);
                        SendTablePayDetailToTerminal_NoSSL(tcpClient, request, tpRequest, tpResponse);
                        break;
                    }

                    //---# Post Payment
                    case "66":
                        {
                            // The acknowledgement is sent before PostPayment runs, so the terminal
                            // receives 000 SUCCESS whatever the posting step later does with the
                            // payment.
                            this.SendTablePayPaymentAckToTerminal_NoSSL(tcpClient, request);
                                       this. PostPayment(request, ((IPEndPoint)tcpClient.Client.RemoteEndPoint).Address.ToString());
                            break;
                        }
                }

                // Only reached when nothing threw. An unknown TTYPE skips the switch and still
                // ends here, and the terminal gets no reply.
                tcpClient.Client.Shutdown(SocketShutdown.Receive);
                    tcpClient.Close();

                return;
            }
            catch (Exception ex) { PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex); }
            finally
            {
                //Make sure active terminal requests are released even when crash occurs
                if (request != null && !String.IsNullOrWhiteSpace(request.TSN) &&  ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
                    ACTIVE_TERMINAL_REQUESTS.Remove(request.TSN);
            }
        }

        /// <summary>
        /// Does the same work as the plain path, but first completes a TLS handshake as the server,
        /// and then does all reads and writes through the SslStream.
        /// </summary>
        internal void ProcessTcpRequest_SSL(TcpClient connection)
        {
            IngenicoProcessorRequest request = null;

            try
            {
                // The server certificate is loaded from an embedded resource for each connection.
                var certificate = new X509Certificate2(ca.renvolia.paymentprocessors.Ingenico.Properties.Resources.ingenicopat, "CERTIFICATE_PASSWORD_PLACEHOLDER");
                // Passing leaveInnerStreamOpen as true means that disposing sStream does not close
                // the socket. The explicit Shutdown and Close below are what end the connection.
                using (var sStream = new SslStream(connection.GetStream(), true, new RemoteCertificateValidationCallback(VerifyServerCertificate)))
                {
                    // Any protocol in this set is accepted during the handshake. The set combines
                    // TLS 1.1, TLS 1.2 and the framework's default protocols.
                    var tlsMethods = SslProtocols.Tls11 | SslProtocols.Tls12 | SslProtocols.Default;
                    // No client certificate is requested, and revocation is not checked. WaitOne
                    // gives the handshake up to 2 seconds. EndAuthenticateAsServer then blocks
                    // until the handshake is finished and rethrows any handshake error, which goes
                    // to the outer catch.
                    var asyncResult = sStream.BeginAuthenticateAsServer(certificate, false, tlsMethods, false, (d) => { }, null);
                    asyncResult.AsyncWaitHandle.WaitOne(2000);
                    sStream.EndAuthenticateAsServer(asyncResult);

                    // If the handshake does not authenticate, the method logs and returns before
                    // any request is read. No serial number is registered, so the finally block
                    // has nothing to release.
                    if (!sStream.IsAuthenticated)
                    {
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "IngenicoPAT: Could not authenticate SSL stream.  Ensure SSL is enabled on terminal.");
                        return;
                    }

                    // This read also registers the terminal's serial number, and the finally block
                    // of this method releases it.
                    request = ReadProcessorRequest_SSL(sStream);

                    if (request == null)
                        return;
                
                    //---# Handle Request Types
                    switch (request.TTYPE)
                    {
                        // Same query mapping as the plain path, but the reply is written to the
                        // TLS stream.
                        case "61":

                        case "69":
                        {
                            var tpRequest = new TablePayRequest()
                            {
                                RequestType = RequestTypes.query,
                                Check = request.CHECK,
                                Table = request.TBLNO,
                                Server = request.CLERK,
                                TerminalIPAddress = ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString(),
                                TerminalSerialNumber = request.TSN,

                                ExtendedProperties =
                                {
                                    MID = request.MID,
                                    POS = request.POS,
                                    SEQ = request.SEQ,
                                    TENAM = request.TENAM,
                                    TID = request.TID,
                                    UTBID = request.UTBID
                                }
                            };

                            var tpResponse = ProcessRequest(tpRequest);
                            SendTablePayDetailToTerminal_SSL(sStream, request, tpRequest, tpResponse);
                            break;
                        }

                        // Payment post: the terminal is acknowledged over TLS before the payment
                        // is handed to PostPayment.
                        case "66":
                        {
                            this.SendTablePayPaymentAckToTerminal_SSL(sStream, request);
                            this.PostPayment(request, ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString());
                            break;
                        }
                    }

                    // Runs after a handled type and after an unknown TTYPE alike. It closes TLS
                    // first, then shuts down both directions and closes the client.
                    sStream.Close();
                    connection.Client.Shutdown(SocketShutdown.Both);
                    connection.Close();
                }

                return;
            }
            catch (Exception ex) { PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex); }
            finally
            {
                //Make sure active terminal requests are released even when crash occurs
                if (request != null && !String.IsNullOrWhiteSpace(request.TSN) && ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
                    ACTIVE_TERMINAL_REQUESTS.Remove(request.TSN);
            }
        }

        /// <summary>
        /// Rebuilds a completed terminal payment as a postPayment request and hands it to the
        /// inherited ProcessRequest. Its result is not used here.
        /// </summary>
        internal void PostPayment(IngenicoProcessorRequest request, string terminalIpAddress)
        {
            // TransId and InvoiceNo both take the check number. Unlike the query requests, this
            // request sets SourceInterface to INGENICO_PAT.
            var tpRequest = new TablePayRequest()
            {
                RequestType = RequestTypes.postPayment,
                Check = request.CHECK,
                Server = request.CLERK,
                Table = request.TBLNO,
                SourceInterface = TablePayRequest.POS_TERM_INTERFACES.INGENICO_PAT,

                TerminalIPAddress = terminalIpAddress,
                TerminalSerialNumber = request.TSN,

                PaymentResponse =
                {
                    TransId = request.CHECK,
                    InvoiceNo = request.CHECK,

                    AuthCode = request.PaymentResult.ACODE,
                    HostRespText = request.PaymentResult.BARES,
                    BatchNo = request.PaymentResult.BAT,
                    CustomerName = request.PaymentResult.CUSNA,
                    EmvName = request.PaymentResult.HNAME,
                    DebitRRN = request.PaymentResult.RRN,
                    SequenceNumber = request.PaymentResult.SEQ,
                    HostRespCode = request.PaymentResult.TRESP,

                    TransDate = request.DATE,
                    TransTime = request.TIME,
                    TermRefNo = request.PaymentResult.PNUM,

                    MerchantID = request.MID,
                    TerminalID = request.TID,

                    ApprovedAmount = request.PaymentResult.CardPaymentDetail.Amount.ToString(),
                    CardNumber = request.PaymentResult.CardPaymentDetail.CardNumber,
                    HostCardType = request.PaymentResult.CardPaymentDetail.CardType.ToString(),
                    CustomerCardDescription = request.PaymentResult.CardPaymentDetail.CardType.ToString(),
                    CardExpirationDate = request.PaymentResult.CardPaymentDetail.ExpirationDate,
                    Tip = request.PaymentResult.CardPaymentDetail.Tip.ToString(),
                    Surcharge = request.PaymentResult.CardPaymentDetail.Surcharge.ToString(),
                    CashBack = request.PaymentResult.CardPaymentDetail.CashBack.ToString()
                }
            };

            // Replaces the ApprovedAmount set in the initializer with the total of every
            // component. For example, Amount 20, Surcharge 0, Tip 3 and CashBack 0 give 23.
            tpRequest.PaymentResponse.ApprovedAmount = (request.PaymentResult.CardPaymentDetail.Amount + request.PaymentResult.CardPaymentDetail.Surcharge + request.PaymentResult.CardPaymentDetail.Tip + request.PaymentResult.CardPaymentDetail.CashBack).ToString();
            // Converts the card-type text copied into HostCardType into the normalised label
            // through ParseCardType. Unknown names become "CASH".
            tpRequest.PaymentResponse.CardType = this.ParseCardType(tpRequest.PaymentResponse.HostCardType);
            this.ProcessRequest(tpRequest);
        }

        /// <summary>
        /// Reads one length-prefixed message from the raw socket, then waits for any earlier
        /// request from the same terminal and registers this one. Returns null if reading or
        /// parsing fails.
        /// </summary>
        private IngenicoProcessorRequest ReadProcessorRequest_NoSSL(TcpClient tcpClient)
        {
            IngenicoProcessorRequest request = null;

            try
            {
                byte[] clength = new byte[4];
                // The prefix is always four bytes of ASCII digits. For example, "0123" gives a
                // body length of 123.
                tcpClient.Client.Receive(clength, 0, 4, SocketFlags.None);
                // A prefix that is not all digits makes Convert throw. The catch below logs it and
                // request stays null.
                Int32 bodylength = Convert.ToInt32(Encoding.ASCII.GetString(clength));
                byte[] msg = new byte[bodylength];
                tcpClient.Client.Receive(msg, 0, bodylength, SocketFlags.None);
                byte[] request_copy = new byte[msg.Length];
                Array.Copy(msg, request_copy, msg.Length);
                // The serial number and other fields come from parsing the body. A parse failure
                // is logged by the catch, and null is returned.
                request = new IngenicoProcessorRequest(msg);
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"ReadProcessorRequest_NoSSL: Exception receiving Terminal Request => {ex.ToString()}");
            }

            //---# Check to see if there is a pending request from this terminal, and if so, wait no longer than 5 seconds for it to clear
            var maxWaitTime = DateTime.Now.AddSeconds(5);
            // The five-second limit is measured from the end of the read. A null request or a
            // blank TSN skips both waiting and registration.
            bool validSerialNumber = request != null && !String.IsNullOrWhiteSpace(request.TSN); //---# cache this to evaluate once instead of multiple times in called methods for logging, etc.

            // Another connection from this terminal is still being processed, so this one waits
            // for that connection's finally block to remove the serial number.
            if (validSerialNumber && ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
            {
                PayLLogger.WriteCommMsg($"ACTIVE REQUEST FOR TERMINAL SERIAL # {request.TSN} - SLEEPING UP TO 5 SECONDS TO ALLOW IT TO CLEAR QUEUE");

                // Polls every 10 ms, about 500 times at most, until the entry disappears or the
                // deadline passes.
                while (ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN) && maxWaitTime > DateTime.Now)
                    System.Threading.Thread.Sleep(10); //---# Sleep 10ms, then check again
            }

            // On timeout, the earlier entry is left in place and this request goes ahead anyway.
            // Only one copy of the serial number stays in the list, so whichever request finishes
            // first releases it.
            if (validSerialNumber)
            {
                // Registers this request. The caller's finally block removes the entry again.
                if (!ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
                    ACTIVE_TERMINAL_REQUESTS.Add(request.TSN);

                else if (maxWaitTime < DateTime.Now)
                    PayLLogger.WriteCommMsg($"ACTIVE REQUEST FOR TERMINAL SERIAL # {request.TSN} FAILED TO COMPLETE WITHIN 5 SECONDS, RELEASING PENDING REQUEST");
            }
            else
                PayLLogger.WriteCommMsg($"TERMINAL REQUEST DID NOT INCLUDE SERIAL NUMBER");

            // Returns the request even when it has no serial number, so it is still dispatched,
            // just without per-terminal ordering.
            return request;
        }

        /// <summary>
        /// Does the same as the plain read, but reads from the TLS stream. It also decodes a copy
        /// of the body for the communication log.
        /// </summary>
        private IngenicoProcessorRequest ReadProcessorRequest_SSL(SslStream stream)
        {
            IngenicoProcessorRequest request = null;
            string readableTerminalMessage = String.Empty;

            try
            {
                byte[] clength = new byte[4];
                // Reads the four ASCII digits of the length prefix, then reads a body of that many
                // bytes from the stream.
                stream.Read(clength, 0, 4);
                Int32 bodylength = Convert.ToInt32(Encoding.ASCII.GetString(clength));

                byte[] msg = new byte[bodylength];
                stream.Read(msg, 0, bodylength);
                byte[] request_copy = new byte[msg.Length];
                Array.Copy(msg, request_copy, msg.Length);

                request = new IngenicoProcessorRequest(msg);
                // Decodes a separate copy of the body, so the logged text is built without
                // touching the bytes given to the request parser.
                readableTerminalMessage = IngenicoProcessorMessageBase.MessageTools.Decode(request_copy);

                // Card data is masked by MaskPaymentInfo before the message reaches the
                // communication log.
                PayLLogger.WriteCommMsg($"TERMINAL REQUEST => {IngenicoProcessorRequest.MaskPaymentInfo(readableTerminalMessage)}");
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"Exception receiving Terminal Request => {ex.ToString()}");
            }
            
            //---# Check to see if there is a pending request from this terminal, and if so, wait no longer than 5 seconds for it to clear
            var maxWaitTime = DateTime.Now.AddSeconds(5);
            // Same wait-and-register sequence as the plain read. The five seconds start after this
            // TLS read completes.
            bool validSerialNumber = request != null && !String.IsNullOrWhiteSpace(request.TSN); //---# cache this to evaluate once instead of multiple times in called methods for logging, etc.

            if (validSerialNumber && ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
            {
                PayLLogger.WriteCommMsg($"ACTIVE REQUEST FOR TERMINAL SERIAL # {request.TSN} - SLEEPING UP TO 5 SECONDS TO ALLOW IT TO CLEAR QUEUE");

                while (ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN) && maxWaitTime > DateTime.Now)
                    System.Threading.Thread.Sleep(10); //---# Sleep 10ms, then check again
            }

            if (validSerialNumber)
            {
                if (!ACTIVE_TERMINAL_REQUESTS.Contains(request.TSN))
                    ACTIVE_TERMINAL_REQUESTS.Add(request.TSN);

                else if (maxWaitTime < DateTime.Now)
                    PayLLogger.WriteCommMsg($"ACTIVE REQUEST FOR TERMINAL SERIAL # {request.TSN} FAILED TO COMPLETE WITHIN 5 SECONDS, RELEASING PENDING REQUEST");
            }
            else
                PayLLogger.WriteCommMsg($"TERMINAL REQUEST DID NOT INCLUDE SERIAL NUMBER");

            return request;
        }

        /// <summary>
        /// Builds the terminal's reply to a query. It sends the tables and checks when lookup
        /// succeeded, otherwise a response code. The reply is then written to the raw socket.
        /// </summary>
        private void SendTablePayDetailToTerminal_NoSSL(TcpClient tcpClient, IngenicoProcessorRequest request, TablePayRequest tablePayRequest, TablePayResponse tablePayResponse)
        {
            // TSN, CLERK and SEQ are echoed from the request so the terminal can match the reply
            // to what it asked for.
            IngenicoProcessorResponse response = new IngenicoProcessorResponse() { TSN = request.TSN, CLERK = request.CLERK, SEQ = request.SEQ };

            // Success with an empty table list falls through to the error branches, so the
            // terminal gets a code instead of an empty list.
            if (tablePayResponse.success && tablePayResponse.tables.Count > 0)
            {
                foreach (POSTable posTable in tablePayResponse.tables)
                {
                    IngenicoProcessorResponse.IngenicoTable IngenicoTable = new IngenicoProcessorResponse.IngenicoTable();
                    Int32.TryParse(posTable.tableNumber, out IngenicoTable.TableNumber);
                    IngenicoTable.TableName = posTable.tableName;

                    foreach (POSCheck posCheck in posTable.checks)
                    {
                        IngenicoProcessorResponse.IngenicoCheck IngenicoCheck = new IngenicoProcessorResponse.IngenicoCheck();
                        // The check amount is sent without tax. For example, a balance of 11.30
                        // with tax of 1.30 gives Amount 10.00 and TaxAmount 1.30.
                        IngenicoCheck.Amount = posCheck.balance - posCheck.taxAmount;
                        IngenicoCheck.TaxAmount = posCheck.taxAmount;
                        // If the table or check number is not numeric, TryParse sets it to 0 and
                        // no error is raised.
                        Int32.TryParse(posCheck.number, out IngenicoCheck.CheckNumber);
                        IngenicoTable.Add(IngenicoCheck);
                    }

                    response.Tables.Add(IngenicoTable);
                }
            }
            else if (tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.INGENICO_PAT || tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.JALSALIX || tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.POSITOUCH)
            {
                // For these source interfaces, a code supplied by the source is passed through
                // as-is and RTEXT is left unset. Otherwise, 809 is used when a specific check was
                // asked for and 808 when Check is "0".
                if (!String.IsNullOrWhiteSpace(tablePayResponse.SourceResponseCode))
                    response.RESP = tablePayResponse.SourceResponseCode;
                else if (!tablePayRequest.Check.Equals("0"))
                {
                    response.RESP = "809";
                    response.RTEXT = Ingenico_PAT_ResponseCodes.StatusCodeText(response.RESP);
                }
                else
                {
                    response.RESP = "808";
                    response.RTEXT = Ingenico_PAT_ResponseCodes.StatusCodeText(response.RESP);
                }
            }
            else
            {
                // Other sources have their numeric responseCode converted into an Ingenico code
                // and text by the shared translation table.
                var result = TablePayUtilities.ResultCodeTranslation.Translate(tablePayResponse.SourceInterface, TablePayRequest.POS_TERM_INTERFACES.INGENICO_PAT, ((int)tablePayResponse.responseCode).ToString(), out string responseText);
                response.RESP = result;
                response.RTEXT = responseText;
            }

            // The encoded reply goes out in one Send on the socket, which the caller closes
            // afterwards.
            tcpClient.Client.Send(response.GetEncodedTerminalMessageBytes());
        }

        /// <summary>
        /// Builds the same query reply as the plain version. It logs the raw message, then writes
        /// and flushes it over TLS.
        /// </summary>
        private void SendTablePayDetailToTerminal_SSL(SslStream stream, IngenicoProcessorRequest request, TablePayRequest tablePayRequest, TablePayResponse tablePayResponse)
        {
            IngenicoProcessorResponse response = new IngenicoProcessorResponse() { TSN = request.TSN, CLERK = request.CLERK, SEQ = request.SEQ };

            if (tablePayResponse.success && tablePayResponse.tables.Count > 0)
            {
                foreach (POSTable posTable in tablePayResponse.tables)
                {
                    IngenicoProcessorResponse.IngenicoTable IngenicoTable = new IngenicoProcessorResponse.IngenicoTable();
                    Int32.TryParse(posTable.tableNumber, out IngenicoTable.TableNumber);
                    IngenicoTable.TableName = posTable.tableName;

                    foreach (POSCheck posCheck in posTable.checks)
                    {
                        IngenicoProcessorResponse.IngenicoCheck IngenicoCheck = new IngenicoProcessorResponse.IngenicoCheck();
                        IngenicoCheck.Amount = posCheck.balance - posCheck.taxAmount;
                        IngenicoCheck.TaxAmount = posCheck.taxAmount;
                        Int32.TryParse(posCheck.number, out IngenicoCheck.CheckNumber);
                        IngenicoTable.Add(IngenicoCheck);
                    }
                    
                    response.Tables.Add(IngenicoTable);
                }
            }
            else if(tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.INGENICO_PAT || tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.JALSALIX || tablePayResponse.SourceInterface == TablePayRequest.POS_TERM_INTERFACES.POSITOUCH)
            {
                if (!String.IsNullOrWhiteSpace(tablePayResponse.SourceResponseCode))
                    response.RESP = tablePayResponse.SourceResponseCode;
                else if (!tablePayRequest.Check.Equals("0"))
                {
                    response.RESP = "809";
                    response.RTEXT = Ingenico_PAT_ResponseCodes.StatusCodeText(response.RESP);
                }
                else
                {
                    response.RESP = "808";
                    response.RTEXT = Ingenico_PAT_ResponseCodes.StatusCodeText(response.RESP);
                }
            }
            else
            {
                var result = TablePayUtilities.ResultCodeTranslation.Translate(tablePayResponse.SourceInterface, TablePayRequest.POS_TERM_INTERFACES.INGENICO_PAT, ((int)tablePayResponse.responseCode).ToString(), out string responseText);
                response.RESP = result;
                response.RTEXT = responseText;
            }

            // Logs the unencoded reply before writing it, which makes it possible to compare
            // against what the terminal shows.
            PayLLogger.WriteCommMsg("Raw terminal message: " + response.GetRawTerminalMessage());
            stream.Write(response.GetEncodedTerminalMessageBytes());
            stream.Flush();
        }

        /// <summary>
        /// Acknowledges a posted payment with code 000 and text SUCCESS, echoing TSN, CLERK, SEQ
        /// and TTYPE from the request.
        /// </summary>
        private void SendTablePayPaymentAckToTerminal_NoSSL(TcpClient tcpClient, IngenicoProcessorRequest request)
        {
            IngenicoProcessorResponse response = new IngenicoProcessorResponse() { TSN = request.TSN, CLERK = request.CLERK, SEQ = request.SEQ, TTYPE = request.TTYPE };
            response.RESP = "000";
            response.RTEXT = "SUCCESS";
            tcpClient.Client.Send(response.GetEncodedTerminalMessageBytes());
        }

        /// <summary>
        /// TLS version of the payment acknowledgement. It is flushed right away so the terminal
        /// receives it before PostPayment starts.
        /// </summary>
        private void SendTablePayPaymentAckToTerminal_SSL(SslStream stream, IngenicoProcessorRequest request)
        {
            IngenicoProcessorResponse response = new IngenicoProcessorResponse() { TSN = request.TSN, CLERK = request.CLERK, SEQ = request.SEQ, TTYPE = request.TTYPE };
            //---# Proper response for payment ack
            response.RESP = "000";
            response.RTEXT = "SUCCESS";
            stream.Write(response.GetEncodedTerminalMessageBytes());
            stream.Flush();
        }

        private static bool VerifyServerCertificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        // The PAT terminal speaks TCP (plain or TLS) only; results go straight back through the Send* methods above.
        internal override void ProcessHttpRequest(HttpListenerContext connection)
        {
            // Every call throws, so this listener can only serve connections that come through
            // ProcessTcpRequest.
            throw new NotImplementedException();
        }

        /// <summary>
        /// Also throws on every call. The TCP paths build and send terminal replies themselves
        /// instead of going through this method.
        /// </summary>
        internal override object ProcessTablePayResult(TablePayResponse response, object processorMessage)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws on every call, like the other HTTP override.
        /// </summary>
        internal override bool SendTablePayHttpResponseToTerminal(object response, HttpListenerContext connection)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns a certificate file from the resource dll
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        private static byte[] GetCertificateResource(string filename)
        {
            // The filename argument is not used. The same embedded resource that
            // ProcessTcpRequest_SSL loads as its server certificate is always returned.
            return ca.renvolia.paymentprocessors.Ingenico.Properties.Resources.ingenicopat;
        }
    }
}
