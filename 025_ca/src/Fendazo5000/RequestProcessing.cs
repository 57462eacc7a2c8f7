/*
 * Passes a point-of-sale request to a payment terminal over TCP and returns the terminal's answer
 * as a serialized response. ProcessMessage parses the incoming text into _renvoliaRequest, opens a
 * TcpClient through InitComComponent, and sends action codes 00, 10 and 30 to the purchase, refund
 * and void builders. Each builder fills a Fendazo5000CashierRequest and hands it to
 * ProcessRequest, which writes it as a length-prefixed JSON frame and reads framed JSON replies
 * until the exchange ends. ProcessResponse copies the held payment response into
 * _renvoliaResponse, and WriteTransResult serializes that shared object. The instance fields hold
 * one message's state, and ProcessRequest disposes the TcpClient when its exchange ends.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json;
using Fendazo5000.classes;
using Move5000;
using PayLComm;
using ZenbeVia;
using BeldeTra;
using PayLTool;

namespace Fendazo5000
{
    class RequestProcessing : IDisposable
    {
        public string TokenID { get; set; }
        private const char FIELD_SEPARATOR = (char)0x1C;
        /// <summary>
        /// Start and end markers held as nullable chars. InitComComponent clears both to null once
        /// a TCP connection is made, and ProcessRequest_Ping passes them on as they are.
        /// </summary>
        private char? MSG_STX = (char)0x02;
        private char? MSG_ETX = (char)0x03;
        /// <summary>
        /// ProcessMessage parses into this request and every builder reads from it. The response
        /// below is filled step by step by the handlers and serialized at the end, so one instance
        /// carries the state of a single message.
        /// </summary>
        private ProcessorRequestParamCrDB _renvoliaRequest = new ProcessorRequestParamCrDB();
        private ProcessorResponseParam _renvoliaResponse = new ProcessorResponseParam();
        /// <summary>
        /// InitComComponent creates this for each message. ProcessRequest disposes it in a using
        /// block, so it cannot be used again after one exchange.
        /// </summary>
        TcpClient m_objComm = null;
        int intACKTOMiliSec = 10 * 1000;
        /// <summary>
        /// ProcessMessage sets this from the request's TransTO, in milliseconds, with 120000 as the
        /// fallback.
        /// </summary>
        int _transactionTimeoutInMilliseconds = 120 * 1000;
        internal int _loggingLevel;

        /// <summary>
        /// Closes and disposes the underlying socket only while both the client and its socket
        /// exist. If no connection was ever opened, the call does nothing.
        /// </summary>
        public void Dispose()
        {
            if (m_objComm != null && m_objComm.Client != null)
            {
                m_objComm.Client.Close();
                m_objComm.Client.Dispose();
            }
        }

        /// <summary>
        /// Takes the serialized request and returns the serialized response string. Each path,
        /// including connection failures and caught exceptions, returns through WriteTransResult,
        /// so failures come back as response codes.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                // parse request
                _renvoliaRequest.DeSerializeXMLRequest(Parameters);
                // The card type is cleared before any handler runs, so a failure path returns it
                // empty.
                _renvoliaResponse.CardType = string.Empty;

                // TransTO is read as milliseconds. When it is missing or not an integer, TryParse
                // leaves 0 in the field, so the 120000 default is written back.
                if (!int.TryParse(_renvoliaRequest.TransTO, out _transactionTimeoutInMilliseconds))
                {
                    _transactionTimeoutInMilliseconds = 120 * 1000;
                }

                // initialize comm port
                try
                {
                    // The connection is opened before the action is checked. An unsupported action
                    // therefore still needs a reachable terminal to get its -1 reply; otherwise it
                    // gets 200.
                    InitComComponent();
                }
                catch (SocketException se_ex)
                {
                    // Error 10060 together with SocketError.TimedOut marks a connect attempt that
                    // timed out. That case and every other connect failure return code 200, and
                    // only the message text differs.
                    if (se_ex.ErrorCode == 10060 && se_ex.SocketErrorCode == System.Net.Sockets.SocketError.TimedOut)
                    {
                        _renvoliaResponse.ResponseCode = "200";
                        _renvoliaResponse.Verbiage = "The payment terminal is not responding";
                        return WriteTransResult();
                    }

                    _renvoliaResponse.ResponseCode = "200";
                    _renvoliaResponse.Verbiage = "Communication could not be established with the payment terminal";
                    return WriteTransResult();
                }
                catch (Exception)
                {
                    _renvoliaResponse.ResponseCode = "200";
                    _renvoliaResponse.Verbiage = "Communication could not be established with the payment terminal";
                    return WriteTransResult();
                }

                // Action codes are 00 for purchase, 10 for refund and 30 for void. Any other code
                // gets -1 and is named in the message; for example, 20 gives "Unsupported
                // functionality: 20".
                switch (_renvoliaRequest.Action)
                {
                    case "00":
                        {
                            ProcessRequest_Purchase();
                            break;
                        }
                    case "10":
                        {
                            ProcessRequest_Refund();
                            break;
                        }

                    case "30":
                        {
                            ProcessRequest_Void();
                            break;
                        }

                    default:
                        {
                            _renvoliaResponse.ResponseCode = "-1";
                            _renvoliaResponse.Verbiage = "Unsupported functionality: " + _renvoliaRequest.Action;
                            break;
                        }
                }



            }
            catch (SocketException ex)
            {
                // Later socket errors 10060 and 10061 (the Winsock timed-out and
                // connection-refused codes) are reported as 200, the same as connect failures.
                // Other socket errors and any other exception give -1 with the exception message.
                if (ex.ErrorCode == 10060 || ex.ErrorCode == 10061)
                {
                    _renvoliaResponse.ResponseCode = "200";
                    _renvoliaResponse.Verbiage = ex.Message;
                }
                else
                {
                    _renvoliaResponse.ResponseCode = "-1";
                    _renvoliaResponse.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }


            return WriteTransResult();
        }

        /// <summary>
        /// Init the ComComponents values
        /// </summary>
        private void InitComComponent()
        {
            // Only TCP is handled. The value SERIAL is rejected; any other CompType is used as the
            // host name, with SerialPort parsed as the TCP port. The TcpClient constructor
            // connects at once, so an unreachable host shows up here as a SocketException and a
            // non-numeric port as a FormatException. ProcessMessage turns all of these into code
            // 200.
            if (_renvoliaRequest.CompType == "SERIAL")
            {
                throw (new Exception("Serial is not supported"));
            }
            else
            {
                m_objComm = new TcpClient(_renvoliaRequest.CompType, int.Parse(_renvoliaRequest.SerialPort));
            }

            MSG_STX = default(char?);
            MSG_ETX = default(char?);
            return;
        }

        /// <summary>
        /// Checks if the status is a Partial Approval
        /// </summary>
        /// <param name="status">Status string to check IsPartialApproval on</param>
        /// <returns>True if IsPartial Approval</returns>
        private bool IsPartialApproval(string status)
        {
            // Only 210 counts as partial; 207 and 211 are successes but not partial. A null status
            // throws.
            return status.Equals("210");
        }

        /// <summary>
        /// Checks if the transaction status is a Success
        /// </summary>
        /// <param name="status">string Transaction Status</param>
        /// <returns>TRUE if orders completed, FALSE otherwise.</returns>
        private bool IsTransactionSuccessful(string status)
        {
            // These three success codes are the same ones that ParseResponseCode maps to 0.
            switch (status)
            {
                case "207":
                case "210":
                case "211":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Translate error code
        /// </summary>
        /// <param name="strErrorCode">move error code</param>
        /// <param name="strHostMsg">host message</param>
        /// <returns>renvolia error message</returns>
        private string ParseError(string strErrorCode, string strHostMsg)
        {
            // Unlisted codes fall back to the host message when it has text. For example, code 99
            // with host text "X" returns "X", and code 99 with empty host text returns "Unknown
            // error code 99".
            switch (strErrorCode)
            {
                case "10":
                    return "Decline By Card Online";

                case "11":
                    return "Communication Error";

                case "12":
                    return "Cancelled by User";

                case "13":
                    return "Timed out on User Input";

                case "14":
                    return "Transaction not completed";

                case "15":
                    return "Batch Empty";

                case "16":
                    return "Declined by Merchant";

                case "30":
                    return "Invalid ECR/PC Parameter";

                case "95":
                    return "Terminal busy";

                default:
                    {
                        if (!string.IsNullOrEmpty(strHostMsg))
                            return strHostMsg;
                        else
                            return "Unknown error code " + strErrorCode;
                    }
            }
        }

        /// <summary>
        /// Parse the credit card type to match with InterPayment
        /// </summary>
        /// <param name="strTransCardType">transaction card type from move</param>
        /// <param name="strCardNo">card number</param>
        /// <returns>card type</returns>
        private string ParseCardType(string strTransCardType, string strCardNo)
        {
            // ToUpper makes the match case-insensitive, so "visa" and "Visa" both give VISA. A
            // null card type throws here.
            switch (strTransCardType.ToUpper())
            {
                case "INTERAC":
                    return "DEBIT";

                case "VISA":
                    return "VISA";

                case "MCRD":
                case "MASTERCARD":
                    return "M/C";

                case "AMEX":
                    return "AMEX";

                case "DISCOVER":
                    return "DISCOVER";

                case "JCB":
                    return "JCB";

                case "UNIONPAY":
                    return "UNIONPAY";

                case "GIFTCARD":
                case "GIFT":
                    return "GIFT";

                default:
                    // An unlisted type still becomes GIFT if it starts with GIFT or contains GC
                    // after its first character. For example, "XGC" gives GIFT, while "GC" alone
                    // is found at index 0 and gives UNKNOWN.
                    if (strTransCardType.StartsWith("GIFT", StringComparison.InvariantCultureIgnoreCase) || strTransCardType.IndexOf("GC", StringComparison.InvariantCultureIgnoreCase) > 0)
                    {
                        return "GIFT";
                    }

                    return "UNKNOWN";
            }
        }

        /// <summary>
        /// Parse the language value to match with InterPayment
        /// </summary>
        /// <param name="strLanguage">language as defined by move</param>
        /// <returns>language as defined by renvolia</returns>
        private string ParseLanguage(string strLanguage)
        {
            // Only 0 and 1 are mapped. Anything else, including null, gives an empty string.
            switch (strLanguage)
            {
                case "0":
                    return "ENG";

                case "1":
                    return "FRA";

                default:
                    return "";
            }
        }

        /// <summary>
        /// Parse the response code to match with InterPayment
        /// </summary>
        /// <param name="status">status response code</param>
        /// <returns>ResponseCode as defined by renvolia</returns>
        private string ParseResponseCode(string status)
        {
            // Maps the terminal status to the point-of-sale code. The three success statuses
            // become 0, and listed failures get their own codes (450 gives 303; 454 and 462 both
            // give 2). Status 9 passes through unchanged, and anything else becomes -1. Status 9
            // is also what ProcessRequest sets when the connection drops.
            switch (status)
            {
                case "207": return "0";
                case "210": return "0";
                case "211": return "0";
                case "450": return "303";
                case "416": return "316";
                case "421": return "317";
                case "422": return "318";
                case "423": return "319";
                case "451": return "300";
                case "452": return "9";
                case "453": return "200";
                case "454": return "2";
                case "455": return "300";
                case "460": return "300";
                case "461": return "314";
                case "462": return "2";
                case "463": return "-1";
                case "9": return "9";
                default: return "-1";
            }
        }

        /// <summary>
        /// Sends one framed request, then reads framed answers until a completed payment response
        /// arrives, the connection drops, or 120 seconds pass. The outcome is written to
        /// _renvoliaResponse. The using block disposes the TCP client, so each connection serves
        /// a single request.
        /// </summary>
        private void ProcessRequest(Fendazo5000CashierRequest request)
        {
            // responseReceived ends the read loops. paymentResponseReceived holds what
            // SetCompleted returned for the payment response. Both must be true for
            // ProcessResponse to copy the result.
            bool responseReceived = false;
            bool paymentResponseReceived = false;
            bool connectionTimeOut = false;
            // Counts empty frames from the terminal. Once the count passes 10, the request is
            // written again.
            int ACKcounter = 0;
            Fendazo5000CashierResponse paymentCashierResponse = null;

            // The deadline is a fixed 120 seconds from now. It bounds both the outer loop and each
            // socket receive.
            DateTime dtTimeoutTime = DateTime.Now.AddSeconds(120);

            try
            {
                using (this.m_objComm)
                {
                    // The frame is a two-byte big-endian length followed by the ASCII JSON. For a
                    // 300-byte body, (short)300 is 0x012C; GetBytes gives 2C 01 on a little-endian
                    // machine, and reversing puts 01 2C in front. Because the length is cast to
                    // short, the body must stay at or below 32767 bytes for the prefix to be
                    // correct.
                    List<byte> buffer = Encoding.ASCII.GetBytes(request.JSONData).ToList();
                    byte[] lenBytes = BitConverter.GetBytes((short)buffer.Count).Reverse().ToArray();
                    buffer.Insert(0, lenBytes[0]);
                    buffer.Insert(1, lenBytes[1]);
                    PayLLogger.WriteCommMsg($"REQUEST TO TERMINAL => {Encoding.ASCII.GetString(buffer.ToArray())}");
                    NetworkStream stream = m_objComm.GetStream();
                    stream.Write(buffer.ToArray(), 0, buffer.Count);

                    Fendazo5000CashierResponse response = new Fendazo5000CashierResponse();

                    do
                    {
                        // After more than 10 empty frames, the whole framed request is sent again
                        // and the count restarts. The 11th empty frame causes one resend on the
                        // next pass.
                        if (ACKcounter > 10)
                        {
                            ACKcounter = 0;
                            stream.Write(buffer.ToArray(), 0, buffer.Count);
                        }

                        // This state is reset for each message. recievBuffer gathers text while
                        // single reads do not yet parse as JSON, and nextReadLength carries the
                        // body length between inner passes.
                        string recievBuffer = string.Empty;
                        string jsonResponseString = string.Empty;
                        bool jsonLoaded = false;
                        int nextReadLength = 0;
                        do
                        {
                            // A dropped socket produces a response with status 9, which
                            // ParseResponseCode passes through. It also sets connectionTimeOut, so
                            // both loops stop.
                            if (!this.m_objComm.Client.Connected)
                            {
                                response.Completed = false;
                                response.status = "9";
                                response.StatusDesc = "Connection Timeout with Terminal";
                                response.Data.Payment.ApprovedAmount = 0;
                                connectionTimeOut = true;
                                break;
                            }

                            MemoryStream recievMsgStream = new MemoryStream();
                            byte[] lenbuffer = new byte[2];

                            // Each receive waits only for the time left before the deadline, with
                            // a floor of 1 ms because a ReceiveTimeout of 0 means wait forever.
                            // With 4.5 s left, the timeout is 4500. When it expires, a
                            // SocketException is thrown and handled by the outer catch.
                            m_objComm.Client.ReceiveTimeout = Math.Max(1, (int)(dtTimeoutTime - DateTime.Now).TotalMilliseconds);
                            m_objComm.Client.Receive(lenbuffer, lenbuffer.Length, SocketFlags.None);
                            // The two bytes are read as a big-endian length only at the start of a
                            // message. Once some JSON text is held, they are kept as body text
                            // instead, and the previous length is reused for the next read.
                            if (jsonResponseString == string.Empty)
                            {
                                nextReadLength = BitConverter.ToInt16(lenbuffer.Reverse().ToArray(), 0);
                            }
                            else
                            {
                                recievMsgStream.Write(lenbuffer, 0, lenbuffer.Length);
                                jsonResponseString = Encoding.UTF8.GetString(recievMsgStream.ToArray());
                            }

                            byte[] resp = new byte[nextReadLength];
                            // Receive can return fewer bytes than requested, so this keeps filling
                            // the rest of resp until it is full or a receive returns 0. For
                            // example, a 500-byte body that arrives as 300 then 200 bytes needs
                            // two calls.
                            int nObjReady = m_objComm.Client.Receive(resp, resp.Length, SocketFlags.None);
                            while (nObjReady > 0 && nObjReady < resp.Length)
                            {
                                int nMore = m_objComm.Client.Receive(resp, nObjReady, resp.Length - nObjReady, SocketFlags.None);
                                if (nMore <= 0)
                                {
                                    break;
                                }
                                nObjReady += nMore;
                            }


                            // There are three cases: bytes were read; a length was given but
                            // nothing arrived; or the frame was empty (length 0 and no bytes). An
                            // empty frame is counted, ends this message, and ends the whole
                            // exchange if a payment response is already held.
                            if (nObjReady > 0)
                            {
                                PayLLogger.WriteCommMsg($"RESPONSE FROM TERMINAL: LEN => {nextReadLength}, DATA => {Encoding.UTF8.GetString(resp, 0, nObjReady)}");
                            }
                            else if (nextReadLength > 0 && nObjReady == 0)
                            {
                                PayLLogger.WriteCommMsg($"RESPONSE FROM TERMINAL: LEN => {nextReadLength}, NO DATA READ");
                            }
                            else
                            {
                                ACKcounter++;
                                PayLLogger.WriteCommMsg("NO BYTES READ, COMPLETING");
                                jsonLoaded = true;
                                if (paymentResponseReceived)
                                {
                                    responseReceived = true;
                                }
                                else
                                {
                                    // A short pause stops empty frames that arrive before the
                                    // payment response from spinning the loop without delay.
                                    Thread.Sleep(10);
                                }
                                break;
                            }
                            recievMsgStream.Write(resp, 0, nObjReady);
                            jsonResponseString = Encoding.UTF8.GetString(recievMsgStream.ToArray());

                            // A body that parses on its own becomes the response. Otherwise it is
                            // appended to recievBuffer and the joined text is tried, so a message
                            // split over several frames loads once enough of it has arrived.
                            try
                            {
                                response = JsonConvert.DeserializeObject<Fendazo5000CashierResponse>(jsonResponseString);
                                jsonLoaded = true;
                            }
                            catch
                            {
                                // in case its not full message to load JSON
                                try
                                {
                                    recievBuffer += jsonResponseString;
                                    response = JsonConvert.DeserializeObject<Fendazo5000CashierResponse>(recievBuffer);
                                    jsonLoaded = true;
                                }
                                catch
                                {
                                    //ignore
                                }
                            }

                        } while (jsonLoaded == false && connectionTimeOut == false);

                        // The payment response is stored separately. Later non-payment frames
                        // replace response but leave paymentCashierResponse unchanged.
                        if (response.IsPaymentResponse)
                        {
                            PayLLogger.WriteCommMsg("Payment response received");
                            paymentResponseReceived = response.SetCompleted();
                            paymentCashierResponse = response;
                        }

                        // Any response that reports Completed ends the exchange, whether or not it
                        // is a payment response. A completed non-payment response with no
                        // completed payment response leads to the "Payment response not received"
                        // result.
                        if (response.Completed)
                        {
                            responseReceived = true;
                        }

                    } while (m_objComm.Client.Connected && responseReceived == false && connectionTimeOut == false && DateTime.Now < dtTimeoutTime);
                }
            }
            catch (Exception ex)
            {
                // An exception before the exchange ends is logged and sets -1 with its message,
                // but the checks below then replace these with a not-completed or timeout result.
                // An exception after responseReceived is only logged, so a payment response
                // already held is still processed.
                if (!responseReceived)
                {
                    PayLLogger.WriteCommMsg("Exception while processing request => " + ex.ToString());
                    _renvoliaResponse.ResponseCode = "-1";
                    _renvoliaResponse.Verbiage = ex.Message;
                }
                else
                {
                    PayLLogger.WriteCommMsg("Exception after payment receipt => " + ex.ToString());
                }
            }

            //process the result
            if (responseReceived && paymentResponseReceived)
            {
                ProcessResponse(paymentCashierResponse);
                return;
            }

            if (!responseReceived)
            {
                // Without an ending response, the result is a timeout if the deadline has passed,
                // as after a receive that waited out the 120 s. Otherwise it is not completed, as
                // after a dropped connection.
                if (DateTime.Now > dtTimeoutTime)
                {
                    _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.ProcessTimeOut);
                    _renvoliaResponse.Verbiage = "Transaction not completed (TIMEOUT).  Timeout receiving response, verify payment processed on terminal.";
                    return;
                }

                _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotCompleted);
                _renvoliaResponse.Verbiage = "Transaction not completed.  Verify payment processed on terminal.";
                return;
            }

            // Reached when a completed response arrived but no payment response was marked
            // completed.
            _renvoliaResponse.ResponseCode = ResponseCodeUtils.GetValue(ResponseCodes.TransactionNotCompleted);
            _renvoliaResponse.Verbiage = "Payment response not received.  Verify payment processed on terminal.";
        }

        private void ProcessRequest_BatchClose()
        {
            try
            {

            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }
        private bool ProcessRequest_Ping()
        {
            bool response = false;
            try
            {

                // Builds the ping packet from the STX/ETX markers, a fixed payload and a serial
                // flag. InitComComponent rejects SERIAL, so over TCP the flag is false.
                PinPadTerminalComm.TXPackageParam txPackageParam = new PinPadTerminalComm.TXPackageParam(MSG_STX, MSG_ETX, "000010",
                    _renvoliaRequest.CompType == "SERIAL");

                try
                {
                    // A one-second send timeout bounds the send. Any failure is swallowed, so the
                    // result depends only on the response flag below.
                    m_objComm.SendTimeout = 1000;
                    m_objComm.Client.Send(Encoding.ASCII.GetBytes(txPackageParam.DataToSendString));
                }
                catch
                {
                }
            }
            catch
            {
            }

            // When the flag is false, the reply is code 200 with "not responding" and the method
            // returns false.
            if (response == false)
            {
                _renvoliaResponse.ResponseCode = "200";
                _renvoliaResponse.Verbiage = "The payment terminal is not responding";
                return false;
            }

            return true;

        }

        /// <summary>
        /// Builds a purchase request in which the point-of-sale transaction id fills OrderId,
        /// RequestId, IdempotencyKey and TransactionId. If Amount does not parse as an integer,
        /// TotalAmount stays 0.
        /// </summary>
        private void ProcessRequest_Purchase()
        {
            try
            {
                Fendazo5000CashierRequest unityRequest = new Fendazo5000CashierRequest();
                unityRequest.Action = Fendazo5000CashierRequest.REQUESTTYPES.PURCHASE;
                unityRequest.ClerkId = _renvoliaRequest.CashierNumber;
                unityRequest.OrderId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                unityRequest.IdempotencyKey = _renvoliaRequest.RenvoliaTransactionId;
                int.TryParse(_renvoliaRequest.Amount, out unityRequest.TotalAmount);
                // A non-zero tax produces a pre-tax amount; for example, a total of 1150 with tax
                // 150 gives 1000. With zero tax, preTaxAmount is not set here.
                if (_renvoliaRequest.TaxAmount != 0)
                {
                    PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.Verbose, $"TaxAmout does not equal 0. preTaxAmount = TotalAmount({unityRequest.TotalAmount}) - TaxAmount({_renvoliaRequest.TaxAmount})");
                    unityRequest.preTaxAmount = unityRequest.TotalAmount - _renvoliaRequest.TaxAmount;
                    PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.Verbose, $"subTotalAmount: {unityRequest.preTaxAmount}");
                }
                unityRequest.TransactionId = _renvoliaRequest.RenvoliaTransactionId;

                ProcessRequest(unityRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }


        }

        /// <summary>
        /// Sets the same identifiers and amount as a purchase, but without the tax split.
        /// </summary>
        private void ProcessRequest_Refund()
        {
            try
            {
                Fendazo5000CashierRequest unityRequest = new Fendazo5000CashierRequest();
                unityRequest.Action = Fendazo5000CashierRequest.REQUESTTYPES.REFUND;
                unityRequest.ClerkId = _renvoliaRequest.CashierNumber;
                unityRequest.OrderId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                unityRequest.IdempotencyKey = _renvoliaRequest.RenvoliaTransactionId;
                int.TryParse(_renvoliaRequest.Amount, out unityRequest.TotalAmount);
                unityRequest.TransactionId = _renvoliaRequest.RenvoliaTransactionId;

                ProcessRequest(unityRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Sent as CORRECTION and carries the original transaction's reference number from
        /// VoidOrigTrxRefNumber.
        /// </summary>
        private void ProcessRequest_Void()
        {
            try
            {
                Fendazo5000CashierRequest unityRequest = new Fendazo5000CashierRequest();
                unityRequest.Action = Fendazo5000CashierRequest.REQUESTTYPES.CORRECTION;
                unityRequest.ClerkId = _renvoliaRequest.CashierNumber;
                unityRequest.OrderId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.RequestTimestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                unityRequest.IdempotencyKey = _renvoliaRequest.RenvoliaTransactionId;
                int.TryParse(_renvoliaRequest.Amount, out unityRequest.TotalAmount);
                unityRequest.TransactionId = _renvoliaRequest.RenvoliaTransactionId;
                unityRequest.ReferenceNumber = _renvoliaRequest.VoidOrigTrxRefNumber;

                ProcessRequest(unityRequest);
            }
            catch (Exception ex)
            {
                _renvoliaResponse.ResponseCode = "-1";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Copies the terminal's payment response into the point-of-sale response. The raw status
        /// becomes ResponseCode, and the mapped code becomes RenvoliaResponseCode.
        /// </summary>
        private void ProcessResponse(Fendazo5000CashierResponse response)
        {
            try
            {
                if (response != null)
                {
                    // The date and time are written only when the timestamp parses with the
                    // current culture. The date is day/month/year and the time is 24-hour.
                    if (DateTime.TryParse(response.ResponseTimestamp,out DateTime tstamp))
                    {
                        _renvoliaResponse.TransDate = tstamp.ToString("dd/MM/yyyy");
                        _renvoliaResponse.TransTime = tstamp.ToString("HH:mm:ss");
                    }

                    _renvoliaResponse.ResponseCode = response.status;
                    _renvoliaResponse.RenvoliaResponseCode = ParseResponseCode(response.status);
                    _renvoliaResponse.HostRespCode = response.status;
                    _renvoliaResponse.HostRespText = response.StatusDesc;
                    _renvoliaResponse.IsPartialApproval = IsPartialApproval(response.status);
                    _renvoliaResponse.HostRespCode = response.status;
                    _renvoliaResponse.HostRespText = response.StatusDesc;
                    _renvoliaResponse.SequenceNumber = response.TransactionId;

                    // Receipts are copied only when they are not blank, so a blank receipt leaves
                    // any earlier value in place.
                    if (response.Data != null)
                    {
                        if (response.Data.receipt != null)
                        {
                            if (!string.IsNullOrWhiteSpace(response.Data.receipt.merchant))
                            {
                                _renvoliaResponse.MerchantReceipt = response.Data.receipt.merchant;
                            }

                            if (!string.IsNullOrWhiteSpace(response.Data.receipt.cardholder))
                            {
                                _renvoliaResponse.TerminalReceipt = response.Data.receipt.cardholder;
                            }
                        }

                        if (response.Data.Payment != null)
                        {
                            _renvoliaResponse.CashBack = response.Data.Payment.cashback.ToString();
                            _renvoliaResponse.ApprovedAmount = response.Data.Payment.ApprovedAmount.ToString();
                            _renvoliaResponse.Surcharge = response.Data.Payment.surcharge.ToString();
                            _renvoliaResponse.Tip = response.Data.Payment.tipAmount.ToString();

                            if (response.Data.Payment.Card != null)
                            {
                                _renvoliaResponse.AuthCode = response.Data.Payment.Card.AuthNumber;
                                _renvoliaResponse.CardType = ParseCardType(response.Data.Payment.Card.CardType, response.Data.Payment.TenderType);
                                _renvoliaResponse.HostCardType = response.Data.Payment.Card.CardType;
                                // Masks the card number to 16 characters: last digits 1234 become
                                // twelve asterisks followed by 1234. Values already 16 or more
                                // characters long are left unchanged.
                                _renvoliaResponse.CardNumber = response.Data.Payment.Card.LastDigits.PadLeft(16, '*');
                                _renvoliaResponse.TransactionReferenceNumber = response.Data.Payment.Card.referenceNumber;
                                if (_renvoliaResponse.HostCardType.StartsWith("GIFT", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    _renvoliaResponse.HostCardType = "GIFT";
                                }
                            }

                            // This runs after the card block, so a GIFTCARD tender overrides both
                            // card type fields even when card data was present. A null TenderType
                            // throws and ends in the catch with code 11.
                            if (response.Data.Payment.TenderType.Equals("GIFTCARD", StringComparison.InvariantCultureIgnoreCase))
                            {
                                _renvoliaResponse.CardType = "GIFT";
                                _renvoliaResponse.HostCardType = response.Data.Payment.TenderType;
                            }

                            _renvoliaResponse.SignatureReq = response.Data.Payment.SignatureRequired.ToString();
                        }
                    }

                    // Whenever a response is present, the entry mode is set to O, the value
                    // ResolveCardEntryMode uses for unknown modes.
                    _renvoliaResponse.CardEntryMode = "O";
                }
                else
                {
                    // A missing payment response is reported as code 11.
                    PayLLogger.WriteCommMsg("Exception while processing Response");
                    _renvoliaResponse.ResponseCode = "11";
                    _renvoliaResponse.Verbiage = "Error processing Response";
                }
            }
            catch (Exception ex)
            {
                // Any exception while copying, such as a null card type reaching ParseCardType, is
                // logged at both levels and reported as code 11 with its message.
                PayLLogger.WriteLog(PayLLogger.LogType.Verbose, "Error procesing Response (see Error log)");
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Exception processing Response => " + ex.ToString());
                _renvoliaResponse.ResponseCode = "11";
                _renvoliaResponse.Verbiage = ex.Message;
            }
        }

        private string ResolveCardEntryMode(string strMsgData)
        {
            // Several codes share one letter: 0 and 4 both give S, and 3 and 5 both give M. Any
            // unlisted code, including null, gives O.
            switch (strMsgData)
            {
                case "0":
                case "4":
                    return "S";

                case "1":
                    return "I";

                case "2":
                    return "C";

                case "3":
                case "5":
                    return "M";

                case "6":
                    return "N";

                default:
                    //Unknown Card entry mode
                    return "O";
            }
        }

        private bool TransStatusIsApproved(string strStatus)
        {
            // Only 00 and 01 count as approved.
            return (strStatus == "00" ||
                            strStatus == "01");
        }

        private bool TransStatusIsNotComplete(string strStatus)
        {
            // This set matches the codes ParseError names, so each status here has a fixed text
            // there.
            return (strStatus == "10" ||
                            strStatus == "11" ||
                            strStatus == "12" ||
                            strStatus == "13" ||
                            strStatus == "14" ||
                            strStatus == "15" ||
                            strStatus == "16" ||
                            strStatus == "30" ||
                            strStatus == "95");
        }

        private string WriteTransResult()
        {
            // Serializes the shared response as it stands at this point, so whatever the handlers
            // set before this call is what the caller receives.
            return _renvoliaResponse.SerializeResponse();
        }
    }
}
