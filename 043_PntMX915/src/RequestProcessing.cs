/*
 * Runs one request against a networked payment terminal and returns the serialized reply.
 * ProcessMessage deserializes the XML request into m_strctReq, opens a TCP link, dispatches on the
 * Action code and serializes the shared m_strctResp. Each terminal operation runs as a session of
 * three messages: START, the operation itself, then FINISH sent from a finally block. Every
 * message carries a counter that rises by one per message and a MAC computed from that counter and
 * a Base64 key. CommSendReceive frames and sends each message, can read the reply, and hands it to
 * ParseBankResponse or ParseOtherResponse, which write into m_strctResp. The success flag it
 * returns is just whether ResponseCode ended as "0".
 */
using System;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using ZenbeVia;
using PayLComm;
using PayLTool;

namespace PntMX915
{
    /// <summary>
    /// Processing the authorize message.
    /// </summary>
    internal class RequestProcessing : IDisposable
    {

        /// <summary>
        /// Field Separator Constant .
        /// </summary>
        private const char FIELD_SEPARATOR = '\x001c';

        /// <summary>
        /// The message STX .
        /// </summary>
        private char? MSG_STX = null;

        /// <summary>
        /// The messgae ETX .
        /// </summary>
        private char? MSG_ETX = null;

        /// <summary>
        /// The value of layer procId.
        /// </summary>
        internal int m_intLogProc = 0;

        /// <summary>
        /// The terminal communcation object .
        /// </summary>
        private PayLComm.PinPadTerminalComm m_objComm = null;

        /// <summary>
        /// The terminal transcation Id.
        /// </summary> 
        public string TokenID { get; set; }

        /// <summary>
        /// The flag if enabled Manual Entry.
        /// </summary>
        public string ManualEntry { get; set; }


        /// <summary>
        /// Process the Response Messgae from server.
        /// </summary>
        /// <param name="Parameters">Message Object from Server.</param>
        public string ProcessMessage(string Parameters)
        {
            // Everything up to serialization sits in this try, so failures while deserializing,
            // connecting or dispatching become response codes in the handlers below rather than
            // escaping the call.
            try
            {
                //Convert the Serialized XML message into the ProcessorRequestParamCrDB objeect to process.
                m_strctReq.DeSerializeXMLRequest(Parameters);

                //Initial the Object 
                m_strctResp.CardType = string.Empty;

                // TransTO is read as milliseconds and is only used as the receive timeout in
                // CommSendReceive. For example "60000" gives 60000, while a missing or non-numeric
                // value such as "abc" falls back to 130000.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                    intTransTOMiliSec = 130000;

                // This inner handler catches only SocketException from connecting, so the request
                // is answered without running any action. Other exceptions from InitComComponent,
                // such as the SERIAL rejection or a non-numeric SerialPort, pass through to the
                // outer catch(Exception) and come back as "-1".
                try
                {
                    //Initial the TCP object.
                    InitComComponent();
                }
                catch (SocketException s)
                {
                    // Only a connect timeout with Winsock error 10060 that is also reported as
                    // TimedOut is answered at once with code 200. Any other socket error at
                    // connect time is answered at once with code -1 and the socket error message.
                    if (s.ErrorCode == 10060 && s.SocketErrorCode == SocketError.TimedOut)
                    {
                        // TokenID is only assigned on this timeout path; no other shown path
                        // touches it.
                        TokenID = "-1";
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";
                        return WriteTransResult();
                    }
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = s.Message;
                    return WriteTransResult();
                }
               

                //Decide the process work by Action code defined by processor.
                switch (m_strctReq.Action)
                {
                    // Each Process method catches its own exceptions and records them in
                    // m_strctResp, so after any case control falls through to the single
                    // WriteTransResult at the end.
                    case "00":
                        ProcessPurchase();
                        break;
                    case "10":
                        ProcessRefund();
                        break;
                    // Action codes "30" and "32" run the same void session.
                    case "30":
                    case "32":
                        ProcessVoid();
                        break;
                    case "56":
                        ProcessGetLastTrans();
                        break;
                    // In its shown body SendPingTrans returns true without exchanging any message,
                    // so once the TCP connect above succeeds this case answers "0". The connect is
                    // the only real test of the terminal link here.
                    case "29":
                        if (SendPingTrans())
                            m_strctResp.ResponseCode = "0";
                        else
                            m_strctResp.ResponseCode = "11";
                        break;
                    case "51":
                        ProcessBatchClose();
                        break;
                    // An unknown action still opens the connection first, because InitComComponent
                    // runs before the switch. No message is sent to the terminal.
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }

            }
            catch (SocketException s)
            {
                // Socket errors raised during terminal exchanges are caught inside the Process
                // methods and reported as "-1", so this handler only sees socket errors from
                // elsewhere in the try. Code 10060 is answered with "200" and the socket message.
                // For any other code neither field is changed here.
                if (s.ErrorCode == 10060)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = s.Message;
                }
            }
            catch (Exception exp)
            {
                // Any remaining failure, for example malformed request XML, the SERIAL rejection
                // or a bad port number, ends as "-1" with the exception text as Verbiage.
                m_strctResp.ResponseCode = "-1";

                m_strctResp.Verbiage = exp.Message;

            }
            // This is the common exit for the normal and caught paths; only the connect-failure
            // branches above return earlier, through the same serializer.
            return WriteTransResult();
        }

        /// <summary>
        /// The initialize the TCP communication object and set some properties.
        /// </summary> 
        private void InitComComponent()
        {
            // SERIAL is refused. The plain Exception thrown here reaches ProcessMessage's general
            // catch, which sets "-1" again and uses this text as Verbiage. m_objComm stays null,
            // so Dispose has nothing to release.
            if (m_strctReq.CompType == "SERIAL")
            {
                m_strctResp.ResponseCode = "-1";
                throw new Exception("Invalid terminal communcation type");
            }
            // CompType serves as the address and SerialPort as the port, the same pair
            // CommSendReceive logs as "IP Address". int.Parse throws on a non-numeric port, before
            // any connection is made.
            m_objComm = new TCPComClient(m_strctReq.CompType, int.Parse(m_strctReq.SerialPort));

        }

        /// <summary>
        /// Serializes the shared response object. Whatever fields any earlier step set are
        /// included, among them those parsed from a START reply.
        /// </summary>
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        /// <summary>
        /// Runs a purchase session. With a starting counter of 41, START carries 41, CAPTURE 42 and
        /// FINISH 43. If START is refused, FINISH goes out with 42 and CAPTURE is never sent. The
        /// parses before the try are not covered by this method's handlers, so a bad counter or key
        /// reaches ProcessMessage's general catch.
        /// </summary>
        private void ProcessPurchase()
        {
            clsUtility objUtility = new clsUtility();
            string strTransMsg = string.Empty;
            // TerminalTransCounter must be a decimal integer within int range, otherwise int.Parse
            // throws and no message is sent.
            int intCounter = int.Parse(m_strctReq.CustomValue.TerminalTransCounter);
            string strCounter = intCounter.ToString();
            // The MAC key comes from Base64 text; anything that is not valid Base64 throws
            // FormatException here.
            byte[] key = Convert.FromBase64String(m_strctReq.CustomValue.TerminalUsageAuthKey2);
            string strMACString = string.Empty;

            // The outer try turns any failure inside the session into "-1" with its message. That
            // includes socket errors and a failure of the FINISH send itself, and it overrides
            // whatever code an earlier reply set.
            try
            {
                // try/finally makes FINISH go out after START or CAPTURE returns false, since
                // those returns run the finally, and also after they throw.
                try
                {
                    // INVOICE is the last six characters of MessageIdentifier after left-padding
                    // it with zeros to 20. For example "12345" becomes 15 zeros plus "12345", and
                    // characters 14 to 19 give "012345". A null identifier throws and ends the
                    // session as "-1".
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transaction throw the Sessesion START command call the Pin Pad to get ready.
                    strTransMsg = "<TRANSACTION>" +
                                "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                                "<COMMAND>START</COMMAND>" +
                                "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                                "<COUNTER>" + strCounter + "</COUNTER>" +
                                "<MAC>" + strMACString + "</MAC>" +
                                "<INVOICE>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6) + "</INVOICE>" +
                                "</TRANSACTION>";

                    // The START reply is parsed by ParseBankResponse. If its ResponseCode is not
                    // "0" the payment step is skipped, and the code from that reply becomes the
                    // answer.
                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }

                    //counter increment.
                    intCounter += 1;
                    // The counter moves on before the next message is built, so each message in
                    // the session carries a distinct value one above the last.
                    strCounter = intCounter.ToString();
                    // The MAC is tied to the counter text, so it is recomputed whenever the
                    // counter changes; each COUNTER and MAC pair stays consistent.
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transcation start doing the trans
                    strTransMsg = "<TRANSACTION>" +
                              "<FUNCTION_TYPE>PAYMENT</FUNCTION_TYPE>" +
                              "<COMMAND>CAPTURE</COMMAND>" +
                              "<TRANS_AMOUNT>" + Math.Abs(decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</TRANS_AMOUNT>" +
                              "<MANUAL_ENTRY>" + m_strctReq.UseManualCardEntry.ToString().ToUpper() + "</MANUAL_ENTRY>" +
                              "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                              "<COUNTER>" + strCounter + "</COUNTER>" +
                              "<MAC>" + strMACString + "</MAC>" +
                              "</TRANSACTION>";

                    // Amount is treated as hundredths: "1250" becomes 12.5, formatted as "12.50",
                    // and Math.Abs makes "-1250" also send "12.50". The CAPTURE reply is parsed by
                    // ParseBankResponse and sets the final code, auth code, approved amount and
                    // EMV fields.
                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }
                }
                finally
                {   //Terminal Transaction to close the session. prevent other system to use this terminal at same time.
                    // The counter advances from whatever value the try reached: 42 to 43 after
                    // CAPTURE was sent, or 41 to 42 when START was refused.
                    intCounter += 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    strTransMsg = "<TRANSACTION>" +
                          "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                          "<COMMAND>FINISH</COMMAND>" +
                          "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                          "<COUNTER>" + strCounter + "</COUNTER>" +
                          "<MAC>" + strMACString + "</MAC>" +
                          "</TRANSACTION>";

                    // FINISH is sent without reading a reply. CommSendReceive returns true
                    // straight after sending, and m_strctResp keeps the result of the previous
                    // step.
                    CommSendReceive(strTransMsg, false);
                }
            }
            catch (Exception exp)
            {
                // A failure anywhere in the session, including socket errors during send or
                // receive, replaces any earlier code with "-1".
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exp.Message;
            }
        }

        /// <summary>
        /// Refund process throw the Terminal.
        /// </summary> 
        private void ProcessRefund()
        {
            // Follows the same START, command and FINISH session and counter scheme as
            // ProcessPurchase; only the middle message differs.
            clsUtility objUtility = new clsUtility();
            string strTransMsg = string.Empty;
            int intCounter = int.Parse(m_strctReq.CustomValue.TerminalTransCounter);
            string strCounter = intCounter.ToString();
            byte[] key = Convert.FromBase64String(m_strctReq.CustomValue.TerminalUsageAuthKey2);
            string strMACString = string.Empty;

            try
            {
                try
                {
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transaction throw the Sessesion START command call the Pin Pad to get ready.
                    strTransMsg = "<TRANSACTION>" +
                                "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                                "<COMMAND>START</COMMAND>" +
                                "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                                "<COUNTER>" + strCounter + "</COUNTER>" +
                                "<MAC>" + strMACString + "</MAC>" +
                                "<INVOICE>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6) + "</INVOICE>" +
                                "</TRANSACTION>";

                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }

                    //counter increment.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transcation throw the Sessesion Refund command to refund the trans
                    strTransMsg = "<TRANSACTION>" +
                            "<FUNCTION_TYPE>PAYMENT</FUNCTION_TYPE>" +
                            "<COMMAND>CREDIT</COMMAND>" +
                            "<PAYMENT_TYPE>" + (m_strctReq.CustomValue.ChargeType == "D" ? "DEBIT" : "CREDIT") + "</PAYMENT_TYPE>" +
                            "<TRANS_AMOUNT>" + Math.Abs(decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</TRANS_AMOUNT>" +
                            "<MANUAL_ENTRY>" + m_strctReq.UseManualCardEntry.ToString().ToUpper() + "</MANUAL_ENTRY>" +
                            "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                            "<COUNTER>" + strCounter + "</COUNTER>" +
                            "<MAC>" + strMACString + "</MAC>" +
                            "</TRANSACTION>";

                    // The refund message sends DEBIT only when ChargeType is exactly "D"; any
                    // other value, including empty, sends CREDIT. The amount is formatted as in
                    // the purchase, so "-500" is sent as "5.00".
                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }
                }
                finally
                {   //Terminal Transaction to close the session. prevent other system to use this terminal at same time.
                    // The FINISH counter follows from how far the try got, exactly as in the
                    // purchase session.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    strTransMsg = "<TRANSACTION>" +
                          "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                          "<COMMAND>FINISH</COMMAND>" +
                          "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                          "<COUNTER>" + strCounter + "</COUNTER>" +
                          "<MAC>" + strMACString + "</MAC>" +
                          "</TRANSACTION>";

                    CommSendReceive(strTransMsg, false);
                }
            }
            catch (Exception exp)
            {
                // Errors from any refund step, including the unanswered FINISH send, end as "-1"
                // with the exception text.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exp.Message;
            }
        }

        /// <summary>
        /// Void process throw the Terminal.
        /// </summary> 
        private void ProcessVoid()
        {
            // Uses the same three-message session as the purchase. The void message carries no
            // amount and identifies the original transaction only by CTROUTD.
            clsUtility objUtility = new clsUtility();
            string strTransMsg = string.Empty;
            int intCounter = int.Parse(m_strctReq.CustomValue.TerminalTransCounter);
            string strCounter = intCounter.ToString();
            byte[] key = Convert.FromBase64String(m_strctReq.CustomValue.TerminalUsageAuthKey2);
            string strMACString = string.Empty;

            try
            {
                try
                {
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transaction throw the Sessesion START command call the Pin Pad to get ready.
                    strTransMsg = "<TRANSACTION>" +
                                "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                                "<COMMAND>START</COMMAND>" +
                                "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                                "<COUNTER>" + strCounter + "</COUNTER>" +
                                "<MAC>" + strMACString + "</MAC>" +
                                "<INVOICE>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6) + "</INVOICE>" +
                                "</TRANSACTION>";

                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }

                    //counter increment.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transcation throw the Sessesion Void command to void the trans
                    strTransMsg = "<TRANSACTION>" +
                            "<FUNCTION_TYPE>PAYMENT</FUNCTION_TYPE>" +
                            "<COMMAND>VOID</COMMAND>" +
                            "<PAYMENT_TYPE>" + (m_strctReq.CustomValue.ChargeType == "D" ? "DEBIT" : "CREDIT") + "</PAYMENT_TYPE>" +
                            "<CTROUTD>" + m_strctReq.VoidOrigInvoiceNo + "</CTROUTD>" +
                            "<MANUAL_ENTRY>" + m_strctReq.UseManualCardEntry.ToString().ToUpper() + "</MANUAL_ENTRY>" +
                            "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                            "<COUNTER>" + strCounter + "</COUNTER>" +
                            "<MAC>" + strMACString + "</MAC>" +
                            "</TRANSACTION>";

                    // CTROUTD is sent verbatim from VoidOrigInvoiceNo. ParseBankResponse stores
                    // the same tag as InvoiceNo, so the InvoiceNo returned for an earlier purchase
                    // is the value to pass back here. The reply is parsed by ParseBankResponse.
                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }
                }
                finally
                {   //Terminal Transaction to close the session. prevent other system to use this terminal at same time.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    strTransMsg = "<TRANSACTION>" +
                          "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                          "<COMMAND>FINISH</COMMAND>" +
                          "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                          "<COUNTER>" + strCounter + "</COUNTER>" +
                          "<MAC>" + strMACString + "</MAC>" +
                          "</TRANSACTION>";

                    CommSendReceive(strTransMsg, false);
                }
            }
            catch (Exception exp)
            {
                // Any failure in the void session, including socket errors, is reported as "-1".
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exp.Message;
            }
        }

        /// <summary>
        /// GetLastTrans request from Processor.
        /// </summary> 
        private void ProcessGetLastTrans()
        {
            // Uses the same session shape, with a REPORT LAST_TRAN request in the middle.
            clsUtility objUtility = new clsUtility();
            string strTransMsg = string.Empty;
            int intCounter = int.Parse(m_strctReq.CustomValue.TerminalTransCounter);
            string strCounter = intCounter.ToString();
            byte[] key = Convert.FromBase64String(m_strctReq.CustomValue.TerminalUsageAuthKey2);
            string strMACString = string.Empty;

            try
            {
                try
                {
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transaction throw the Sessesion START command call the Pin Pad to get ready.
                    strTransMsg = "<TRANSACTION>" +
                                "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                                "<COMMAND>START</COMMAND>" +
                                "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                                "<COUNTER>" + strCounter + "</COUNTER>" +
                                "<MAC>" + strMACString + "</MAC>" +
                                "<INVOICE>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6) + "</INVOICE>" +
                                "</TRANSACTION>";

                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }

                    //counter increment.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transcation throw the REPORT LAST_TRAN command to get the last trans
                    strTransMsg = "<TRANSACTION>" +
                            "<FUNCTION_TYPE>REPORT</FUNCTION_TYPE>" +
                            "<COMMAND>LAST_TRAN</COMMAND>" +
                            "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                            "<COUNTER>" + strCounter + "</COUNTER>" +
                            "<MAC>" + strMACString + "</MAC>" +
                            "</TRANSACTION>";

                    // The third argument routes this reply to ParseOtherResponse, which for Action
                    // "56" calls ParseLastTranResponse. The START reply before it went through
                    // ParseBankResponse, which stored ACCT_NUM into CustomValue.CardNum for later
                    // use by ParseCardType.
                    if (!CommSendReceive(strTransMsg, true, true))
                    {
                        return;
                    }
                }
                finally
                {   //Terminal Transaction to close the session. prevent other system to use this terminal at same time.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    strTransMsg = "<TRANSACTION>" +
                          "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                          "<COMMAND>FINISH</COMMAND>" +
                          "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                          "<COUNTER>" + strCounter + "</COUNTER>" +
                          "<MAC>" + strMACString + "</MAC>" +
                          "</TRANSACTION>";

                    // FINISH is sent unanswered, so the fields from the LAST_TRAN reply stay as
                    // the answer.
                    CommSendReceive(strTransMsg, false);
                }
            }
            catch (Exception exp)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exp.Message;
            }
        }

        /// <summary>
        /// Settle the batch.
        /// </summary>
        private void ProcessBatchClose()
        {

            // Uses the same session shape with a BATCH SETTLE request; no amount or card data is
            // sent.
            clsUtility objUtility = new clsUtility();
            string strTransMsg = string.Empty;

            //Terminal counter current value.
            int intCounter = int.Parse(m_strctReq.CustomValue.TerminalTransCounter);
            //Convert to string value.
            string strCounter = intCounter.ToString();
            //Convert to a byte array
            byte[] key = Convert.FromBase64String(m_strctReq.CustomValue.TerminalUsageAuthKey2);
            // All three messages use the one key and counter sequence set up above.
            string strMACString = string.Empty;

            try
            {
                try
                {
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transaction throw the Sessesion START command call the Pin Pad to get ready.
                    strTransMsg = "<TRANSACTION>" +
                                 "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                                 "<COMMAND>START</COMMAND>" +
                                 "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                                 "<COUNTER>" + strCounter + "</COUNTER>" +
                                 "<MAC>" + strMACString + "</MAC>" +
                                 "<INVOICE>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6) + "</INVOICE>" +
                                 "</TRANSACTION>";

                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }

                    //counter increment.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    //The Terminal Transcation throw the Sessesion CLOSE BATCH command
                    strTransMsg = "<TRANSACTION>" +
                              "<FUNCTION_TYPE>BATCH</FUNCTION_TYPE>" +
                              "<COMMAND>SETTLE</COMMAND>" +
                              "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                              "<COUNTER>" + strCounter + "</COUNTER>" +
                              "<MAC>" + strMACString + "</MAC>" +
                              "</TRANSACTION>";

                    // The settle reply goes through ParseBankResponse like a payment, so fields it
                    // lacks come out empty. For example, no APPROVED_AMOUNT gives "0", and blank
                    // PAYMENT_TYPE and PAYMENT_MEDIA give CardType "UNKNOWN". Date and time come
                    // from the local clock.
                    if (!CommSendReceive(strTransMsg, true))
                    {
                        return;
                    }
                }
                finally
                {   //Terminal Transaction to close the session. prevent other system to use this terminal at same time.
                    intCounter = intCounter + 1;
                    strCounter = intCounter.ToString();
                    strMACString = objUtility.GetHashAsBase64(key, strCounter);

                    strTransMsg = "<TRANSACTION>" +
                          "<FUNCTION_TYPE>SESSION</FUNCTION_TYPE>" +
                          "<COMMAND>FINISH</COMMAND>" +
                          "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                          "<COUNTER>" + strCounter + "</COUNTER>" +
                          "<MAC>" + strMACString + "</MAC>" +
                          "</TRANSACTION>";

                    // FINISH is sent unanswered, so the settle reply stays as the result.
                    CommSendReceive(strTransMsg, false);
                }
            }
            catch (Exception exp)
            {
                // Any failure during settlement ends as "-1" with the exception message.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exp.Message;
            }
        }

        /// <summary>
        /// Get Signature.
        /// </summary>
        /// <param name="strMACString"></param>
        /// <param name="nextCounter"></param>
        /// <returns></returns>
        private bool GetSignature(string strMACString, string nextCounter)
        {
            // The caller must supply a MAC already computed for nextCounter, since this method
            // only inserts both into the DEVICE SIGNATURE message.
            string strTransMsg = string.Empty;

            //send the message to Terminal start Capture the Signature.
            strTransMsg = "<TRANSACTION>" +
                "<FUNCTION_TYPE>DEVICE</FUNCTION_TYPE>" +
                "<COMMAND>SIGNATURE</COMMAND>" +
                "<DISPLAY_TEXT>I hereby agree to the conditions</DISPLAY_TEXT>" +
                "<MAC_LABEL>" + m_strctReq.CustomValue.TerminalUsageAuthKey + "</MAC_LABEL>" +
                "<COUNTER>" + nextCounter + "</COUNTER>" +
                "<MAC>" + strMACString + "</MAC>" +
                "</TRANSACTION>";

            PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.INF,
                                 "Signature capture: " + strTransMsg);

            // The reply is parsed by ParseOtherResponse, which stores SIGNATUREDATA and MIME_TYPE
            // but sets ResponseCode only on an exception. The result therefore reflects the
            // ResponseCode left by the previous step.
            if (!CommSendReceive(strTransMsg, true, true))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Send the message to the Terminal and check if the message receive from.
        /// </summary>
        /// <param name="strTaskMsg"></param>
        /// <param name="boolGetResponse"></param>
        /// <param name="boolOtherCommand"></param>
        /// <returns></returns>
        private bool CommSendReceive(string strTaskMsg, bool boolGetResponse, bool boolOtherCommand = false)
        {
            // Used by every session step. Failures are rethrown to the calling Process method,
            // whose catch converts them into "-1".
            string strReceived = "";
            try
            {
                PayLComm.PinPadTerminalComm.TXPackageParam objTxPackage;
                //Encoding the Request Message and passed to the Terminal.
                objTxPackage = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, strTaskMsg, false);
                // The log entry holds the framed text from the package, tagged with m_intLogProc,
                // so it shows exactly what was written to the terminal.
                PayLLogger.WriteCommMsg("PntMX915.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message sent: " + objTxPackage.DataToSendString, m_intLogProc, PayLTool.PayLLogger.LogType.INF);
                //Send Data with the Wait ACK time.
                m_objComm.SendData(objTxPackage, intACKTOMiliSec);

                //If no need to get the Response Back, just exist.
                if (!boolGetResponse) return true;
                // The send above waits up to intACKTOMiliSec (10000) for acknowledgement. This
                // receive waits up to intTransTOMiliSec, which ProcessMessage set from TransTO or
                // to 130000. The same nullable STX and ETX are used for framing the send and
                // reading the reply.
                m_objComm.ReceiveFrameData(ref strReceived, MSG_STX, MSG_ETX, false, intTransTOMiliSec);

                PayLLogger.WriteCommMsg("PntMX915.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Mesage received: " + strReceived, m_intLogProc, PayLTool.PayLLogger.LogType.INF);
                //Pasre the Bank Response Message Back.
                if (boolOtherCommand)
                {
                    // ParseOtherResponse is used for LAST_TRAN and signature replies.
                    ParseOtherResponse(strReceived);
                }
                else
                {
                    // START, payment, refund, void and settle replies are all parsed here, so each
                    // one overwrites the shared response fields.
                    ParseBankResponse(strReceived);
                }

                // Success is judged only by the shared ResponseCode after parsing. A parser that
                // leaves the code untouched reports the previous step's outcome.
                if (m_strctResp.ResponseCode != "0")
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch
            {
                // The bare throw keeps the original stack trace.
                throw;
            }
        }

        /// <summary>
        /// Send Ping to the Terminal and check.
        /// </summary> 
        private bool SendPingTrans()
        {
            // Returns true without exchanging any message with the terminal.
            return true;
        }

        /// <summary>
        /// Check if is Success.
        /// </summary>
        /// <param name="strResultCode">Result code from response message.</param> 
        private bool IsResultCodeSuccess(string strResultCode)
        {
            // The comparison is exact and case-sensitive. ParseBankResponse passes a value read
            // from the upper-cased reply, so a lower-case "success" in the reply still matches.
            return strResultCode == "SUCCESS";
        }

        /// <summary>
        /// Parse the response message from Bank and format the result response for return message for processor.
        /// </summary>
        /// <param name="strResponse">Response message from Bank.</param>
        private void ParseBankResponse(string strResponse)
        {
            // These locals hold card and receipt values read from the reply before they are mapped
            // into the response.
            string cardhdCardType = string.Empty;
            string strCardName = string.Empty;
            string receipt = string.Empty;
            string strResult = string.Empty;
            string mimeType = string.Empty;
            //Parse the response message from Bank according with the XML tag
            try
            {
                // Most lookups run on an upper-cased copy of the reply, so the values they return
                // are in upper case as well. TERMINATION_STATUS "SUCCESS" together with a
                // non-empty RESULT_CODE is the path that can produce ResponseCode "0".
                if (IsResultCodeSuccess(ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "TERMINATION_STATUS", "")))
                {
                    strResult = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESULT_CODE", "");
                    if (!string.IsNullOrEmpty(strResult))
                    {
                        // RESULT_CODE "4", "7" and "-1" are all mapped to "0". Any other value is
                        // passed through unchanged; for example "5" becomes ResponseCode "5" and
                        // CommSendReceive reports failure.
                        if (strResult == "4" || strResult == "7" || strResult == "-1")
                        {
                            m_strctResp.ResponseCode = "0";
                            m_strctResp.AuthCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "AUTH_CODE", "");
                            m_strctResp.InvoiceNo = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "CTROUTD", "");
                        }
                        else
                        {
                            m_strctResp.ResponseCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESULT_CODE", "");
                            m_strctResp.AuthCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "AUTH_CODE", "");
                            m_strctResp.InvoiceNo = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "CTROUTD", "");
                        }
                        // When the reply has no AUTH_CODE, the CTROUTD value stands in. This
                        // happens only on this success-status path.
                        if (string.IsNullOrEmpty(m_strctResp.AuthCode))
                            m_strctResp.AuthCode = m_strctResp.InvoiceNo;
                    }
                    else
                    {
                        // A SUCCESS status without any RESULT_CODE is reported as "-1", with
                        // RESPONSE_TEXT as Verbiage.
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESPONSE_TEXT", "");
                    }
                }
                else if (!string.IsNullOrEmpty(ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESULT_CODE", "")))
                {
                    // Without a SUCCESS status, a RESULT_CODE present in the reply is passed
                    // through unchanged, together with its text.
                    m_strctResp.ResponseCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESULT_CODE", "");
                    m_strctResp.Verbiage = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESPONSE_TEXT", "");
                }
                else
                {
                    // With neither a SUCCESS status nor a RESULT_CODE the answer is "-1". The
                    // fields below are filled whichever branch ran.
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RESPONSE_TEXT", "");
                }

                // The card number is copied from the upper-cased reply into the response.
                m_strctResp.CardNumber = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "ACCT_NUM", "");

                m_strctResp.ApprovedAmount = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "APPROVED_AMOUNT", "");
                if (string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                {
                    m_strctResp.ApprovedAmount = "0";
                }
                else
                {
                    // Dollars become hundredths, truncated by the int cast: "12.50" gives "1250"
                    // and "12.345" gives "1234". decimal.Parse uses the current culture and throws
                    // on non-numeric text, which sends control to the catch and gives "11".
                    m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                }

                // Date and time come from the local clock, not from the reply.
                m_strctResp.TransDate = System.DateTime.Now.ToString("dd/MM/yyyy");
                m_strctResp.TransTime = System.DateTime.Now.ToString("HH:mm:ss");


                cardhdCardType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "PAYMENT_TYPE", "");
                strCardName = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "PAYMENT_MEDIA", "");
                // The card number is also written back into the request object. ParseCardType
                // below reads it, and so does ParseLastTranResponse in a later step of the same
                // session.
                m_strctReq.CustomValue.CardNum = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "ACCT_NUM", "");


                // TEXTLINE wrappers in the receipt become lines ending in CRLF. For example
                // "<TEXTLINE>A</TEXTLINE><TEXTLINE>B</TEXTLINE>" becomes "A\r\nB\r\n". The
                // upper-case tag names match because the receipt is read from the upper-cased
                // copy.
                receipt = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "RECEIPT", "");
                if (!string.IsNullOrEmpty(receipt))
                {
                    receipt = receipt.Replace("<TEXTLINE>", "");
                    receipt = receipt.Replace("</TEXTLINE>", "\r\n");
                    m_strctResp.TerminalReceipt = receipt;
                }

                // Signature data and its MIME type are read from the reply in its original case,
                // so their content keeps its letter case. MimeType is set only when both values
                // are present.
                string strSignature = ZenbeVia.MsgTool.GetXMLTagValue(strResponse, "SIGNATUREDATA", "");
                if (!string.IsNullOrEmpty(strSignature))
                {
                    m_strctResp.Signature = strSignature;
                    mimeType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse, "MIME_TYPE", "");
                    if (!string.IsNullOrEmpty(mimeType))
                    {
                        m_strctResp.MimeType = mimeType;
                    }
                }

                // The EMV tag values are copied as they appear in the upper-cased reply and are
                // left empty where the tag is absent.
                m_strctResp.EMVAc = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F26", "");
                m_strctResp.EmvAid = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_4F", "");
                m_strctResp.EMVAIP = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_82", "");
                m_strctResp.EMVAppLabel = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_50", "");
                m_strctResp.EMVATC = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F36", "");
                m_strctResp.EMVCMVR = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F34", "");
                m_strctResp.EMVIACDF = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F0D", "");
                m_strctResp.EMVIACDN = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F0E", "");
                m_strctResp.EMVIACOL = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F0F", "");
                m_strctResp.EMVIAD = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F10", "");
                m_strctResp.EmvName = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F12", "");
                m_strctResp.EMVPS = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_5F34", "");
                m_strctResp.EmvTsi = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9B", "");
                m_strctResp.EmvTvr = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_95", "");
                m_strctResp.EMVUPD = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F37", "");

                //Extract additional details for settlement.
                m_strctResp.Trace = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "TRACE_CODE", "");
                m_strctResp.SequenceNumber = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_TAG_9F41", "");
                m_strctResp.TransactionReferenceNumber = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "REF_NUMBER", "");

                // The mimeType variable is reused to hold EMV_CVM. "SIGNATURE" sets SignatureReq
                // to "False" and "PIN" sets only CvmResult. Any other value, including empty, sets
                // SignatureReq to "True" and CvmResult to "2".
                mimeType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "EMV_CVM", "");
                switch (mimeType)
                {
                    case "SIGNATURE":
                        m_strctResp.SignatureReq = "False";
                        break;
                    case "PIN":
                        m_strctResp.CvmResult = "1";
                        break;
                    default:
                        m_strctResp.SignatureReq = "True";
                        m_strctResp.CvmResult = "2";
                        break;
                }

                // The card type is derived from PAYMENT_TYPE, PAYMENT_MEDIA and the card number
                // stored just above.
                m_strctResp.CardType = ParseCardType(cardhdCardType, strCardName, m_strctReq.CustomValue.CardNum);

                // CARD_ENTRY_MODE is read in its original case because ParseEntryType matches
                // mixed-case labels such as "Chip Read".
                mimeType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse, "CARD_ENTRY_MODE", "");
                m_strctResp.CardEntryMode = ParseEntryType(mimeType);

            }
            catch (Exception exp)
            {
                // Any exception while parsing yields "11", so CommSendReceive returns false for
                // this step.
                m_strctResp.ResponseCode = "11";
                m_strctResp.Verbiage = exp.Message;
            }


        }

        /// <summary>
        /// Parse the response message from Bank and format the result response for return message for processor.
        /// </summary>
        /// <param name="strResponse">Response message from Bank.</param>
        private void ParseOtherResponse(string strResponse)
        {
            // For Action "56" the reply is a transaction report. It is handed to
            // ParseLastTranResponse and no signature is extracted.
            if (m_strctReq.Action == "56")
            {
                ParseLastTranResponse(strResponse);
                return;
            }
            try
            {
                // Only the signature fields are stored here. ResponseCode is set only by the catch
                // below, so it otherwise keeps its earlier value.
                string strSignature = ZenbeVia.MsgTool.GetXMLTagValue(strResponse, "SIGNATUREDATA", "");
                if (!string.IsNullOrEmpty(strSignature))
                {
                    m_strctResp.Signature = strSignature;
                    m_strctResp.MimeType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse, "MIME_TYPE", "");
                }

            }
            catch (Exception exp)
            {
                // A parsing exception is reported as "11".
                m_strctResp.ResponseCode = "11";
                m_strctResp.Verbiage = exp.Message;
            }


        }

        /// <summary>
        /// Parse the last message.
        /// </summary>
        /// <param name="strResponse"></param>
        private void ParseLastTranResponse(string strResponse)
        {
            // Card type and media are read from the upper-cased report, so ParseCardType below
            // matches them against its upper-case labels.
            string cardhdCardType = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "PAYMENT_TYPE", "");
            string strCardName = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "PAYMENT_MEDIA", "");
            double intApprovedAmount = 0;

            // STATUS_CODE is mapped the same way as RESULT_CODE in ParseBankResponse: "4", "7" and
            // "-1" become "0", and any other value, including empty, passes through unchanged.
            string strResultCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "STATUS_CODE","");
            if (strResultCode == "4" || strResultCode == "7" || strResultCode == "-1")
            {
                m_strctResp.ResponseCode = "0";
            }
            else
            {
                m_strctResp.ResponseCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "STATUS_CODE", "");
            }
            m_strctResp.InvoiceNo = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "CTROUTD", "");
            m_strctResp.TermRefNo = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "INVOICE", "");
            // The strResultCode variable is reused for COMMAND, and Verbiage receives the matching
            // Action code from ProcessMessage's switch. For example SALE gives "00"; an unknown
            // command is copied as it stands.
            strResultCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "COMMAND", "");
            switch (strResultCode)
            {
                case "REFUND":
                    m_strctResp.Verbiage = "10";
                    break;
                case "SALE":
                    m_strctResp.Verbiage = "00";
                    break;
                case "VOID":
                    m_strctResp.Verbiage = "30";
                    break;
                default:
                    m_strctResp.Verbiage = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "COMMAND", "");
                    break;
            }
            m_strctResp.CardNumber = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "ACCT_NUM", "");
            m_strctResp.CustomerName = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "CARDHOLDER", "");
            intApprovedAmount = 0;
            // TryParse leaves 0 when TRANS_AMOUNT is missing or non-numeric.
            double.TryParse(ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "TRANS_AMOUNT", ""), out intApprovedAmount);

            // Only positive amounts are scaled to hundredths: "12.50" gives "1250". Zero, negative
            // or unparsable amounts give "0".
            m_strctResp.ApprovedAmount = (intApprovedAmount > 0 ? Math.Abs(intApprovedAmount * 100) : 0).ToString();
            DateTime transTime = DateTime.Now;
            // Date and time are joined with a space and must match "yyyy.MM.dd HH:mm:ss" exactly,
            // using the current culture because the provider is null. TryParseExact overwrites
            // transTime on failure, so the clock time is assigned again.
            if (!DateTime.TryParseExact(ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "TRANS_DATE", "") +
                                " " +
                                ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "TRANS_TIME", ""),
                                "yyyy.MM.dd HH:mm:ss",
                                null,
                                System.Globalization.DateTimeStyles.None,
                                out transTime))
                transTime = DateTime.Now;
            m_strctResp.TransDate = transTime.ToString("dd/MM/yyyy");
            m_strctResp.TransTime = transTime.ToString("HH:mm:ss");
            // CardNum was stored by ParseBankResponse while it parsed the START reply earlier in
            // this session; this report does not set it.
            m_strctResp.CardType = ParseCardType(cardhdCardType, strCardName, m_strctReq.CustomValue.CardNum);
            // The auth code is taken from the report as it stands, with no CTROUTD fallback here.
            m_strctResp.AuthCode = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "AUTH_CODE", "");
            m_strctResp.TransactionReferenceNumber = ZenbeVia.MsgTool.GetXMLTagValue(strResponse.ToUpper(), "REFERENCE", "");

        }

        /// <summary>
        /// Parse the Terminal Card Type to the format for Processor.
        /// </summary>
        /// <param name="strTransCardType">Card Type from bank response.</param>
        /// <param name="strCardName">Card Name.</param>
        /// <param name="strCardNo">Card No.</param>
        /// <returns>Parse the Card Type.</returns>
        private string ParseCardType(string strTransCardType, string strCardName, string strCardNo)
        {
            // When both the payment type and the media are blank, as in a settle reply, the result
            // is "UNKNOWN" and the card number is not consulted.
            if (strTransCardType.Trim().Length == 0 && strCardName.Trim().Length == 0)
                return "UNKNOWN";

            // Only the media name is matched, exactly and case-sensitively. Callers pass
            // upper-cased values, so "MC" and "MASTERCARD" both give "M/C". The payment type only
            // takes part in the blank check above.
            switch (strCardName)
            {
                case "VISA":
                    return "VISA";
                case "MASTERCARD":
                case "MC":
                    return "M/C";
                case "AMERICAN EXPRESS":
                case "AMEX":
                    return "AMEX";
                case "DISC":
                case "DISCOVER":
                    return "DISCOVER";
                case "CARTE BLANCHE":
                    return "BLANCHE";
                case "DINERS CLUB":
                case "DINERS":
                    return "DINERS";
                case "JCB":
                    return "JCB";
                case "DEBIT":
                    return "DEBIT";
                default:
                    // An unmatched media name falls back to a lookup by card number, and to
                    // "CREDIT" when the number is empty.
                    if (!string.IsNullOrEmpty(strCardNo))
                        return new clsUtility().ParseCardTypeByNum(strCardNo);
                    return "CREDIT";
            }

        }

        /// <summary>
        /// Format the Card entry type according with the processor
        /// </summary>
        /// <param name="strCardEntryType"> Entry Type of the tran.</param>
        /// <returns>Parse the Entry type.</returns>
        private string ParseEntryType(string strCardEntryType)
        {
            // The match is exact and case-sensitive. "FSwipe" and "Swiped" both give "S", and any
            // other value, including empty, gives "O".
            switch (strCardEntryType)
            {
                case "Chip Read":
                    return "I";
                case "Contactless":
                    return "C";
                case "FSwipe":
                case "Swiped":
                    return "S";
                case "Keyed":
                    return "M";
                default:
                    return "O";
            }
        }
        #region Release resource

        /// <summary>
        /// Releasing the resource.
        /// </summary>
        public void Dispose()
        {
            // m_objComm is null when InitComComponent was never reached or threw before the client
            // was created, for example for SERIAL or a bad port number.
            if (m_objComm != null)
            {
                // The cancel flag is set before the client is disposed.
                m_objComm.CancelCommuncation = true;

                m_objComm.Dispose();
            }

        }
        #endregion


        /// <summary>
        /// The request message Object.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();

        /// <summary>
        /// The response message Object
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        /// <summary>
        /// Terminal wait ACK Time.
        /// </summary>
        private int intACKTOMiliSec = 10000;

        /// <summary>
        /// Terminal wait Response from Bank Time.
        /// </summary>
        private int intTransTOMiliSec = 130000;


    }
}
