/*
 * Turns one XML request into a single exchange with a payment terminal over TCP and returns the
 * serialized response. ProcessMessage deserializes the request, opens a TcpClient to the host and
 * port named in it, and dispatches on the action code to a builder that fills a ProcessorMessage
 * with named data elements. Each builder passes its message to ProcessTransactionRequest. That
 * method sends it, reads a reply framed by a five-digit ASCII length, sends back an ACK byte,
 * closes the connection on success, and returns the parsed reply, or null on any exception.
 * ParseProcessorResponse copies reply fields into the response object, picks the result code and
 * cleans the receipts, and WriteTransResult serializes that object. The request and response
 * objects are fields read and written by all these methods, and the transaction timeout must be
 * set before InitComComponent because it becomes the socket timeout.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using ZenbeVia;
using PayLComm;
using PayLTool;
using System.Net.Sockets;
using System.IO;
using TorvoTor.Properties;
using System.Globalization;

namespace TorvoTor
{
    class RequestProcessing : IDisposable
    {
        #region Variable declare here

        internal const char __MSG_FS = '\x1C';

        internal const char __MSG_GS = '\x1D';

        internal const char __MSG_RS = '\x1E';

        /// <summary>
        /// Same value as the single byte that ProcessTransactionRequest sends after it has read
        /// each reply.
        /// </summary>
        internal const char __MSG_ACK = '\x06';

        /// <summary>
        /// Resource names are this prefix followed by the processor's response code, for example
        /// "05" becomes "SIPA_05", which ParseError then looks up.
        /// </summary>
        private const string RESPONSE_CODE_REFIX = "SIPA_";
        internal int m_intLogProc;

        PinPadTerminalComm m_objComm = null;
        TcpClient m_tcpClient =null;
        /// <summary>
        /// This is the size of each Receive buffer, not a limit on a reply, because
        /// ProcessTransactionRequest keeps reading and appending until the framed length has
        /// arrived.
        /// </summary>
        internal static int SPSI_MAX_PACKET_LEN = 1024;

        internal int intACKTTOMilliSec = 5000;
        internal int intKeepAliveInterval = 1000;
        /// <summary>
        /// Defaults to 120000 ms, which is two minutes. ProcessMessage overwrites it from the
        /// request's TransTO, and InitComComponent uses it as both the send and the receive
        /// timeout.
        /// </summary>
        internal int intTransTOMilliSec = 120000;

        char? MSG_STX = (char?)0x02;
        char? MSG_ETX = (char?)0x03;

        /// <summary>
        /// Filled once per ProcessMessage call by DeSerializeXMLRequest; every builder and
        /// ParseProcessorResponse read their amounts, IDs and action code from it.
        /// </summary>
        ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Written by ParseProcessorResponse and by the catch blocks in ProcessMessage, then turned
        /// into the returned string by WriteTransResult.
        /// </summary>
        ProcessorResponseParam m_strctResp = new ProcessorResponseParam();

        public string TokenID { get; set; }

        /// <summary>
        /// Closes a connection that is still open, for example when ProcessTransactionRequest
        /// failed before reaching its own Close call.
        /// </summary>
        public void Dispose()
        {
            if (m_tcpClient != null)
            {
                m_tcpClient.Close();
                m_tcpClient = null;
            }
        }

        public string ProcessMessage(string Parameters)
        {
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // Clearing CardType means that a response which never reaches the approved branch
                // of ParseProcessorResponse serializes with an empty card type.
                m_strctResp.CardType = string.Empty;

                // TryParse writes 0 to the field when it fails, so the fallback has to restore
                // 120000. For example "abc" or an empty value gives 120000, while "30000" gives a
                // 30-second socket timeout.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMilliSec))
                {
                    // failed to parse trans timeout from XML
                    intTransTOMilliSec = 120000;
                }

                // Test Connection
                try
                {
                    // The TcpClient constructor connects at once, so a connect timeout surfaces
                    // here. Only error 10060 with SocketError.TimedOut returns early with "200".
                    // Any other SocketException is caught without setting a response, and the
                    // action switch still runs.
                    InitComComponent();
                }
                catch (SocketException SockExcept)
                {
                    if (SockExcept.ErrorCode == 10060 && SockExcept.SocketErrorCode == SocketError.TimedOut)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";

                        return WriteTransResult();
                    }
                }

                // When a counter is supplied, it replaces the static
                // Program.m_intServiceRequestNumber, which is shared by all instances. A
                // non-numeric counter throws FormatException, which reaches the general catch
                // below and produces "-1".
                if (!string.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
                {
                    Program.m_intServiceRequestNumber =
                        Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);
                }

                // Each action code builds one processor request. All of them except the default
                // branch end in ParseProcessorResponse, which sets the response fields.
                switch (m_strctReq.Action)
                {
                    case "00":
                        ProcessTransaction_Purchase();
                        break;

                    case "10":
                        ProcessTransaction_Refund();
                        break;

                    case "30":
                        ProcessTransaction_Void();
                        break;

                    case "29":
                        // A ping that got a reply answers "0" whatever ParseProcessorResponse set;
                        // without one it keeps the "96" set there.
                        if (ProcessTransaction_Ping())
                        {
                            m_strctResp.ResponseCode = "0";
                        }
                        break;

                    case "31":
                        ProcessTransaction_GetTerminalLogs();
                        break;

                    // Codes 51 and 53 send the same settlement request, and ParseProcessorResponse
                    // also treats them alike by copying the settlement report into both receipts.
                    case "51":
                    case "53":
                        ProcessTransaction_SettlementReport();
                        break;

                    case "55":
                        ProcessTransaction_SummaryReport();
                        break;

                    default:
                        // Unknown codes never touch the terminal; the connection opened above is
                        // left for Dispose to close.
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException SockExcept)
            {
                // 10060 ETIMEOUT
                // 10061 ECONNREFUSED
                if (SockExcept.ErrorCode == 10060 || SockExcept.ErrorCode == 10061)
                {
                    // Connect timeouts (10060) and refusals (10061) both map to "200", with the
                    // socket's own message as the verbiage.
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = SockExcept.Message;

                } // OTHER SOCKET ERROS

                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = SockExcept.Message;
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }

            // Every path except the early connect-timeout return reaches this point, so whatever
            // fields were set so far are serialized together.
            return WriteTransResult();
        }

        private void CommSendReceive(string message, bool boolGetResponse)
        {
            

           
        }

        private void InitComComponent()
        {
            // When CompType is "SERIAL", no client is created here.
            if (m_strctReq.CompType != "SERIAL")
            {
                // CompType holds the host name or address and SerialPort holds the TCP port. A
                // non-numeric port makes int.Parse throw FormatException, which escapes the
                // SocketException handler in ProcessMessage and ends as "-1".
                m_tcpClient =
                    new System.Net.Sockets.TcpClient(
                        m_strctReq.CompType,
                        int.Parse(m_strctReq.SerialPort));

                // A Receive in ProcessTransactionRequest therefore waits up to the full
                // transaction timeout for the terminal's reply before it throws.
                m_tcpClient.SendTimeout = intTransTOMilliSec;
                m_tcpClient.ReceiveTimeout = intTransTOMilliSec;
            }
        }

        /// <summary>
        /// Reads and returns the next service request sequence number to be sent in the request.
        /// </summary>
        private string GetNextServiceRequestNumber()
        {
            // The number is zero-padded to at least two digits: 7 becomes "07", while 123 stays
            // "123" and is not cut.
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        private string GetResponseCodeResourceName(string responseCode)
        {
            return string.Format("{0}{1}", RESPONSE_CODE_REFIX, responseCode);
        }

        /// <summary>
        /// Prefixes the ASCII bytes with a two-byte big-endian length taken from the low 16 bits of
        /// the count, whatever the machine's byte order. For example, a 300-byte message (0x012C)
        /// gets 0x01 and then 0x2C in front.
        /// </summary>
        private byte[] MessageToByteArray(string message)
        {
            var bytes = Encoding.ASCII.GetBytes(message).ToList();

            int messageLength = bytes.Count();

            byte[] messageLengthBytes = BitConverter.GetBytes(messageLength);

            if (BitConverter.IsLittleEndian)
            {
                bytes.Insert(0, messageLengthBytes[0]);
                bytes.Insert(0, messageLengthBytes[1]);
            }
            else
            {
                bytes.Insert(0, messageLengthBytes[3]);
                bytes.Insert(0, messageLengthBytes[2]);
            }

            return bytes.ToArray();
        }

        private void ParseProcessorResponse(ProcessorMessage responseMessage)
        {
            if (responseMessage == null)
            {
                // A null reply means ProcessTransactionRequest caught an exception, so no reply
                // fields exist and the method stops after setting "96".
                m_strctResp.ResponseCode = "96";
                m_strctResp.Verbiage = "Processing Error";

                return;
            }

            // add invoicenumber to response message
            responseMessage.AddDataElement("invoicenumber", m_strctReq.InvoiceNumber);

            // Example: Amount "1000" with totalamount "1250" gives a tip of 250. A total of 1000
            // or less gives 0, and a missing total gives 0 for both the total and the tip.
            // Convert.ToInt32 throws on non-numeric text, and ProcessMessage turns that into "-1".
            int subTotalAmount = Convert.ToInt32(m_strctReq.Amount);
            int totalAmount = !string.IsNullOrEmpty(responseMessage["totalamount"])
                ? Convert.ToInt32(responseMessage["totalamount"])
                : 0;
            int tipAmount = 0;

            // we use the tip amount only if the total amount is greater than the sub amount.
            if (totalAmount > subTotalAmount)
            {
                tipAmount = totalAmount - Convert.ToInt32(m_strctReq.Amount);
            }

            // Actions 00, 10 and 31 all fall to the final else branch, which copies the full set
            // of transaction fields.
            if (m_strctReq.Action == "53" || m_strctReq.Action == "51")
            {
                m_strctResp.MerchantReceipt = responseMessage["settlementreport"];
                m_strctResp.TerminalReceipt = responseMessage["settlementreport"];
            }
            else if (m_strctReq.Action == "55")
            {
                m_strctResp.MerchantReceipt = responseMessage["summaryreport"];
                m_strctResp.TerminalReceipt = responseMessage["summaryreport"];
            }
            else if (m_strctReq.Action == "30")
            {
                // For a void, the authorization code is echoed from the request rather than taken
                // from the reply.
                m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                m_strctResp.ApprovedAmount = totalAmount.ToString();
                m_strctResp.Tip = tipAmount.ToString();
            }
            else if (m_strctReq.Action == "29")
            {
                // A ping fills only this text; its ResponseCode is still set by the response-code
                // mapping further down.
                m_strctResp.HostRespText = string.Format("(TID: {0}; MID: {1}; SER: {2})",
                    responseMessage["terminalid"],
                    responseMessage["merchantid"],
                    responseMessage["terminalserialnumber"]);
            }
            else
            {
                // The raw strings are stored first, so they remain in place if the reformatting
                // below fails.
                m_strctResp.TransDate = responseMessage["transactiondate"];              
                m_strctResp.TransTime = responseMessage["transactiontime"];
                try
                {
                    if (string.IsNullOrWhiteSpace(responseMessage["transactiondate"]) == false &&
                        string.IsNullOrWhiteSpace(responseMessage["transactiontime"]) == false)
                    {                        
                        // The combined text must match "MMddyy HHmmss" exactly, with six digits on
                        // each side. Anything else throws FormatException, which the empty catch
                        // absorbs.
                        DateTime dtParsed = DateTime.ParseExact(
                            string.Format("{0} {1}", responseMessage["transactiondate"], responseMessage["transactiontime"]),
                            string.Format("{0} {1}", "MMddyy", "HHmmss"),
                            CultureInfo.InvariantCulture);

                        // Reformats to day/month/four-digit year and to a 24-hour time with
                        // colons.
                        m_strctResp.TransDate = dtParsed.ToString("dd/MM/yyyy");
                        m_strctResp.TransTime = dtParsed.ToString("HH:mm:ss");
                    }
                }
                catch
                {
                    // ignore this error as we can always retain the original datetime string
               }
              
                m_strctResp.ApprovedAmount = totalAmount.ToString();
                m_strctResp.Tip = tipAmount.ToString();
                // TransStatus keeps the processor's raw code even after ResponseCode is remapped
                // below.
                m_strctResp.TransStatus = responseMessage["responsecode"];
                m_strctResp.InvoiceNo = responseMessage["invoicenumber"];

                m_strctResp.CardNumber = responseMessage["cardaccount"];
                m_strctResp.AuthCode = responseMessage["approvalcode"];
                // This is a provisional value; the mapping after the branches always overwrites
                // ResponseCode.
                m_strctResp.ResponseCode = responseMessage["responsecode"];
                m_strctResp.TerminalID = responseMessage["terminalid"];
                m_strctResp.TerminalReceipt = responseMessage["customerreceipt"];
                m_strctResp.MerchantReceipt = responseMessage["merchantreceipt"];
                m_strctResp.MerchantID = responseMessage["merchantid"];
            }

            // Runs for every action and reads both receipts; ping, void and log replies carry none.
            m_strctResp.TerminalReceipt = m_strctResp.TerminalReceipt ?? string.Empty;
            m_strctResp.MerchantReceipt = m_strctResp.MerchantReceipt ?? string.Empty;
            // The null-to-empty step above is required here, because SetMidTidFromReceiptText
            // calls IndexOf on TerminalReceipt.
            SetMidTidFromReceiptText();

            // The log report replaces the merchant receipt only after MID and TID have been taken
            // from the terminal receipt. Its CR/LF line breaks survive RemoveControlCharacters,
            // which keeps tabs, LF and CR.
            if (m_strctReq.Action == "31")
            {
                // Format the GetTerminalLogs report
                m_strctResp.MerchantReceipt = string.Format("Terminal ID:     {0}\r\n", responseMessage["terminalid"])
                    + string.Format("Merchant ID:     {0}\r\n", responseMessage["merchantid"])
                    + string.Format("Terminal Serial: {0}\r\n", responseMessage["terminalserialnumber"])
                    + string.Format("\r\nTerminal LOG\r\n====================\r\n{0}",
                        responseMessage["terminallog"].Replace("\n", "\r\n"));
            }

            // Full and partial approvals both map to "0". Only approvals get a card type, read
            // from the customer receipt, along with the partial flag.
            if (responseMessage["responsecode"] == ProcessorMessage.ResponseCodes.RESPONSECODE_APPROVED || responseMessage["responsecode"] == ProcessorMessage.ResponseCodes.RESPONSECODE_PARTIALAUTHORIZATIONAMOUNTAPPROVAL)
            {
                m_strctResp.ResponseCode = "0";

                m_strctResp.CardType = ParseCardTypeByReceiptText(responseMessage["customerreceipt"]);
                m_strctResp.IsPartialApproval = (responseMessage["responsecode"] == ProcessorMessage.ResponseCodes.RESPONSECODE_PARTIALAUTHORIZATIONAMOUNTAPPROVAL);
            }
            else if (responseMessage["responsecode"] == ProcessorMessage.ResponseCodes.RESPONSECODE_CANCELLEDATPINPAD)
            {
                // Cancellation at the PIN pad gets its own code, 555, so the caller can tell it
                // apart from a decline.
                m_strctResp.ResponseCode = "555";
                m_strctResp.Verbiage = "Transaction Cancelled";
            }
            else
            {
                // Any other code passes through unchanged. The verbiage comes from the "SIPA_"
                // resource, and ResourceManager.GetString returns null when no entry of that name
                // exists.
                m_strctResp.ResponseCode = responseMessage["responsecode"];
                m_strctResp.Verbiage = ParseError(responseMessage["responsecode"]);
            }

            // strip all control characters from receipt text
            m_strctResp.TerminalReceipt = RemoveControlCharacters(m_strctResp.TerminalReceipt);
            // Removal runs after every receipt assignment, including the rebuilt log report, so
            // all receipt text in the response has been cleaned.
            m_strctResp.MerchantReceipt = RemoveControlCharacters(m_strctResp.MerchantReceipt);
        }

        private string ParseCardType(string strCardNo)
        {
            clsUtility objUtility = new clsUtility();
            return objUtility.ParseCardTypeByNum(strCardNo);
        }

        /// <summary>
        /// Matching ignores case and is checked in a fixed order, so a receipt that contains
        /// "DEBIT" anywhere returns "DEBIT" even if it also contains a credit label. Mastercard
        /// maps to "M/C", and no match gives "UNKNOWN".
        /// </summary>
        private string ParseCardTypeByReceiptText(string receiptText)
        {
            string DEBIT = "DEBIT";
            string NA = "UNKNOWN";
            string CARD_VISA = "VISA";
            string CARD_MASTERCARD = "M/C";
            string CARD_AMEX = "AMEX";
            string CARD_DISCOVER = "DISCOVER";
            string CARD_DINERS = "DINERS";

            if (receiptText.IndexOf("DEBIT", StringComparison.OrdinalIgnoreCase) > 0)
                return DEBIT;

            if (receiptText.IndexOf("CREDIT/VISA", StringComparison.OrdinalIgnoreCase) > 0)
                return CARD_VISA;

            if (receiptText.IndexOf("CREDIT/MASTERCARD", StringComparison.OrdinalIgnoreCase) > 0)
                return CARD_MASTERCARD;

            if (receiptText.IndexOf("CREDIT/AMEX", StringComparison.OrdinalIgnoreCase) > 0)
                return CARD_AMEX;

            if (receiptText.IndexOf("CREDIT/JCB", StringComparison.OrdinalIgnoreCase) > 0)
                return "JCB";

            if (receiptText.IndexOf("CREDIT/DSCVR", StringComparison.OrdinalIgnoreCase) > 0)
                return CARD_DISCOVER;

            if (receiptText.IndexOf("CREDIT/DINERS", StringComparison.OrdinalIgnoreCase) > 0)
                return CARD_DINERS;

            return NA;
        }

        private string ParseError(string errorCode)
        {
            // Builds the name as in GetResponseCodeResourceName and looks it up under the current
            // UI culture of the generated resource class.
            return __PROCESSORMESSAGES.ResourceManager.GetString(
                GetResponseCodeResourceName(errorCode));
        }

        private string ParseReceipt(string originalReceipt)
        {
            return originalReceipt;
        }

        /// <summary>
        /// Send a ping and get the terminal logs. Then store the parsed result as terminal log string in
        /// Merchant Receipt of the response object.
        /// </summary>
        private bool ProcessTransaction_GetTerminalLogs()
        {
            // This is a ping that also asks for the terminal log. The method returns true whatever
            // happens, because ParseProcessorResponse records any failure.
            var pingMessage = new ProcessorMessage();
            pingMessage.AddDataElement("transactiontype", "ping");
            pingMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);
            pingMessage.AddDataElement("terminallog", "1");

            var responseMessage = ProcessTransactionRequest(pingMessage);

            ParseProcessorResponse(responseMessage);

            return true;
        }

        private bool ProcessTransaction_Ping()
        {
            ProcessorMessage pingMessage = new ProcessorMessage();
            pingMessage.AddDataElement("transactiontype", "ping");
            pingMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);
            
            var responseMessage = ProcessTransactionRequest(pingMessage);
            ParseProcessorResponse(responseMessage);

            // True exactly when a reply was received and parsed; ProcessMessage uses this to force
            // "0" for action 29.
            return responseMessage != null;
        }

        private void ProcessTransaction_Purchase()
        {
            ProcessorMessage purchaseMessage = new ProcessorMessage();
            purchaseMessage.AddDataElement("transactiontype", "sale");
            purchaseMessage.AddDataElement("baseamount", m_strctReq.Amount);

            // The tip is sent only when the request carries one; a blank tip leaves the element
            // out entirely.
            if (!string.IsNullOrWhiteSpace(m_strctReq.TipAmount))
            {
                purchaseMessage.AddDataElement("tipamount", m_strctReq.TipAmount);
            }

            purchaseMessage.AddDataElement("invoicenumber", m_strctReq.InvoiceNumber);
            purchaseMessage.AddDataElement("clerkid", m_strctReq.CashierNumber);
            purchaseMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);

            var responseMessage = ProcessTransactionRequest(purchaseMessage);
            ParseProcessorResponse(responseMessage);
        }

        private void ProcessTransaction_Refund()
        {
            var refundMessage = new ProcessorMessage();
            refundMessage.AddDataElement("transactiontype", "refund");

            // Refund amounts are sent without their sign, so "-1500" becomes "1500". Non-numeric
            // text throws before anything is sent, and ProcessMessage reports that as "-1".
            refundMessage.AddDataElement("baseamount",
                Convert.ToString(Math.Abs(Convert.ToInt64(m_strctReq.Amount))));

            // Unlike a purchase, a refund always includes tipamount, even when the value is empty.
            refundMessage.AddDataElement("tipamount", m_strctReq.TipAmount);

            refundMessage.AddDataElement("invoicenumber", m_strctReq.InvoiceNumber);
            refundMessage.AddDataElement("clerkid", m_strctReq.CashierNumber);
            refundMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);

            var responseMessage = ProcessTransactionRequest(refundMessage);
            ParseProcessorResponse(responseMessage);
        }

        private void ProcessTransaction_SettlementReport()
        {
            ProcessorMessage settlementMessage = new ProcessorMessage();
            // A settlement sends only the clerk and merchant IDs; the reply's settlementreport
            // becomes both receipts.
            settlementMessage.AddDataElement("transactiontype", "settlement");
            settlementMessage.AddDataElement("clerkid", m_strctReq.CashierNumber);
            settlementMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);

            var responseMessage = ProcessTransactionRequest(settlementMessage);
            ParseProcessorResponse(responseMessage);
        }

        private void ProcessTransaction_SummaryReport()
        {
            ProcessorMessage summaryMessage = new ProcessorMessage();
            summaryMessage.AddDataElement("transactiontype", "summary");
            summaryMessage.AddDataElement("clerkid", m_strctReq.CashierNumber);
            summaryMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);

            var responseMessage = ProcessTransactionRequest(summaryMessage);
            ParseProcessorResponse(responseMessage);
        }

        private void ProcessTransaction_Void()
        {
            var voidMessage = new ProcessorMessage();
            voidMessage.AddDataElement("transactiontype", "void");
            // The terminal locates the sale by the original invoice number, not by the current
            // request's invoice.
            voidMessage.AddDataElement("invoicenumber", m_strctReq.VoidOrigInvoiceNo);
            voidMessage.AddDataElement("merchantid", m_strctReq.CustomValue.ProcMerchantID);

            var responseMessage = ProcessTransactionRequest(voidMessage);
            ParseProcessorResponse(responseMessage);
        }

        private ProcessorMessage ProcessTransactionRequest(ProcessorMessage transactionMessage)
        {
            try
            {
                // Serializing happens inside the try, so a failure here is logged and returned as
                // null like any other failure.
                byte[] payloadBytes = transactionMessage.ToByteArray();

                // log the request to file
                PayLLogger.WriteCommMsg(
                    "TorvoTor.ProcessTransactionRequest: " +
                    "IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort +
                    " Message sent: " + Encoding.ASCII.GetString(payloadBytes),
                    m_intLogProc, 1);

                // send the request
                m_tcpClient.Client.Send(payloadBytes);

                var gatewayMessage = new ProcessorMessage();
                MemoryStream msHostMsg = new MemoryStream();

                int intBytesRead = 0;
                // Each Receive blocks until data arrives or ReceiveTimeout (the transaction
                // timeout) elapses. The loop reads until the five-digit length prefix and the
                // body it counts are in, so a reply split across segments is read whole. It
                // stops early when the peer closes the connection, which makes Receive return 0.
                do
                {
                    byte[] bytTmp = new byte[SPSI_MAX_PACKET_LEN];
                    intBytesRead = m_tcpClient.Client.Receive(bytTmp);

                    // Example: if the first read returns "00012abc", that is 8 bytes, below 5 + 12
                    // = 17, so the loop reads again, and it stops once 17 or more bytes are
                    // buffered. A non-digit prefix makes Convert.ToInt32 throw, which leads to the
                    // null return.
                    msHostMsg.Write(bytTmp, 0, intBytesRead);

                } while (intBytesRead != 0 && (msHostMsg.Length < 5 || msHostMsg.Length < 5 + Convert.ToInt32(Encoding.ASCII.GetString(msHostMsg.ToArray(), 0, 5))));

                // IMPORTANT: Must also send an ACK
                m_tcpClient.Client.Send(new byte[] { Convert.ToByte('\x06') });

                // Log the response
                PayLLogger.WriteCommMsg(
                    "TorvoTor.ProcessTransactionRequest: " +
                    "IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort +
                    " Message received: " + Encoding.ASCII.GetString(msHostMsg.ToArray()),
                    m_intLogProc, 1);

                // The whole buffer, including the five-digit length prefix, is decoded as ASCII
                // and handed to the ProcessorMessage parser.
                var processorResponse = new ProcessorMessage(Encoding.ASCII.GetString(msHostMsg.ToArray()));

                gatewayMessage.Append(processorResponse);

                // Closing here means the connection serves one exchange only; ProcessMessage opens
                // a new one on each call through InitComComponent.
                m_tcpClient.Close();

                return gatewayMessage;
            }
            catch (Exception ex)
            {
                // Send errors, receive timeouts, bad framing and parse errors all end here. The
                // connection is not closed on this path, and the null return makes
                // ParseProcessorResponse report "96".
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex);

                return null;
            }
        }

        private string RemoveControlCharacters(string str)
        {
            // Removes characters 0x00 to 0x1F except tab (0x09), LF (0x0A) and CR (0x0D), so
            // receipt lines and columns keep their layout.
            return str
                .Replace(((Char)0x00).ToString(), "")
                .Replace(((Char)0x01).ToString(), "")
                .Replace(((Char)0x02).ToString(), "")
                .Replace(((Char)0x03).ToString(), "")
                .Replace(((Char)0x04).ToString(), "")
                .Replace(((Char)0x05).ToString(), "")
                .Replace(((Char)0x06).ToString(), "")
                .Replace(((Char)0x07).ToString(), "")
                .Replace(((Char)0x08).ToString(), "")
                .Replace(((Char)0x0b).ToString(), "")
                .Replace(((Char)0x0c).ToString(), "")
                .Replace(((Char)0x0e).ToString(), "")
                .Replace(((Char)0x0f).ToString(), "")
                .Replace(((Char)0x10).ToString(), "")
                .Replace(((Char)0x11).ToString(), "")
                .Replace(((Char)0x12).ToString(), "")
                .Replace(((Char)0x13).ToString(), "")
                .Replace(((Char)0x14).ToString(), "")
                .Replace(((Char)0x15).ToString(), "")
                .Replace(((Char)0x16).ToString(), "")
                .Replace(((Char)0x17).ToString(), "")
                .Replace(((Char)0x18).ToString(), "")
                .Replace(((Char)0x19).ToString(), "")
                .Replace(((Char)0x1a).ToString(), "")
                .Replace(((Char)0x1b).ToString(), "")
                .Replace(((Char)0x1c).ToString(), "")
                .Replace(((Char)0x1d).ToString(), "")
                .Replace(((Char)0x1e).ToString(), "")
                .Replace(((Char)0x1f).ToString(), "");
        }

        private string ResolveCardEntryMode(string strMsgData)
        {
            // Maps the single-character codes "0" to "6" onto letters. Any other value, including
            // null or an empty string, falls to "O".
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
                    return "O";
            }
        }

        private string ResolveProcessorToRenvoliaResponseCode(string responseCode)
        {
            var resourceName = GetResponseCodeResourceName(responseCode);

            var culture = new System.Globalization.CultureInfo("pm-CA");

            return "";
        }

        /// <summary>
        /// Look at the terminal receipt for text strings that match MID and TID. If the corresponding merchant/terminal ID fields are
        /// empty then set these values from the receipt.
        /// </summary>
        private void SetMidTidFromReceiptText()
        {
            string midFromReceiptText = string.Empty;
            string tidFromReceiptText = string.Empty;

            // The Substring call requires at least 20 characters after the skipped five. On a
            // shorter receipt it throws ArgumentOutOfRangeException, which reaches the general
            // catch in ProcessMessage.
            if (m_strctResp.TerminalReceipt.IndexOf("MID:") > 0)
            {
                // Adding 5 skips the four-character label and the one character after it. For
                // example, "MID: 1234" starts reading at "1234", and the 20-character slice is
                // then trimmed.
                midFromReceiptText = m_strctResp.TerminalReceipt.Substring(
                    m_strctResp.TerminalReceipt.IndexOf("MID:") + 5, 20).Trim();
            }

            if (m_strctResp.TerminalReceipt.IndexOf("TID:") > 0)
            {
                tidFromReceiptText = m_strctResp.TerminalReceipt.Substring(
                    m_strctResp.TerminalReceipt.IndexOf("TID:") + 5, 20).Trim();
            }

            // Receipt values only fill IDs that are still blank; IDs taken from the reply fields
            // always win.
            if (string.IsNullOrWhiteSpace(m_strctResp.MerchantID) && !string.IsNullOrWhiteSpace(midFromReceiptText))
            {
                m_strctResp.MerchantID = midFromReceiptText;
            }

            if (string.IsNullOrWhiteSpace(m_strctResp.TerminalID) && !string.IsNullOrWhiteSpace(tidFromReceiptText))
            {
                m_strctResp.TerminalID = tidFromReceiptText;
            }
        }

        private bool TransStatusIsApproved(string strStatus)
        {
            
            // Only the exact two-character "00" counts; "0" or " 00" do not.
            return strStatus == "00";
        }

        private string WriteTransResult()
        {
            // Serializes whatever state the response object holds at this point, which is why
            // ProcessMessage calls this last on every path.
            return m_strctResp.SerializeResponse();
        }
        #endregion
    }
}
