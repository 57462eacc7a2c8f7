/*
 * Takes an XML request, turns it into a field-coded message sent over TCP to a payment terminal,
 * and returns the terminal's reply as a serialized response. ProcessMessage fills m_strctReq,
 * opens the connection and routes the action code to one of the Process* builders, each of which
 * adds numbered data elements to a ProcessorMessage. ProcessTransactionRequest then sends that
 * message, answers any prompt statuses and returns the merged reply. ParseProcessorResponse copies
 * the reply's fields into m_strctResp, and WriteTransResult serializes it. The request must be
 * deserialized before InitComComponent runs, because the host and port come from the request.
 */
namespace ca.renvolia.paymentprocessors.Quanedor
{
    using ZenbeVia;
    using PayLTool;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.IO.Ports;
    using System.Linq;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading;

    /// <summary>
    /// Each instance keeps one request object, one response object and at most one open TcpClient.
    /// Calls on an instance therefore share and overwrite the same state.
    /// </summary>
    internal class RequestProcessing : IDisposable
    {
        /// <summary>
        /// These are the ASCII file, group and record separator control characters. ParseReceipt
        /// splits receipts on a record separator followed by a group separator.
        /// </summary>
        internal const char __MSG_FS = '\x001c';
        internal const char __MSG_GS = '\x001d';
        internal const char __MSG_RS = '\x001e';
        /// <summary>
        /// This holds the same text as the literal prefix that GetResponseCodeResourceName puts in
        /// front of a padded response code.
        /// </summary>
        private const string RESPONSE_CODE_REFIX = "SPSI_RC_";
        /// <summary>
        /// 0x1388 is 5000 milliseconds.
        /// </summary>
        private int intACKTTOMilliSec = 0x1388;
        private int intKeepAliveInterval = 1000;
        /// <summary>
        /// The default is 0x1d4c0, which is 120000 milliseconds. ProcessMessage replaces it with
        /// the request's TransTO when that value parses. It is used both as the socket receive
        /// timeout and as the length of the ping wait in ParseProcessorResponse.
        /// </summary>
        private int intTransTOMilliSec = 0x1d4c0;
        /// <summary>
        /// This is passed with every logged communication message as the logging process number.
        /// </summary>
        internal int m_intLogProc = 0;
        /// <summary>
        /// The client is created by InitComComponent and closed after each exchange by
        /// ProcessTransactionRequest. It is released by Dispose.
        /// </summary>
        private TcpClient m_tcpClient = null;
        private char? MSG_STX = '\x0002';
        private char? MSG_ETX = '\x0003';
        /// <summary>
        /// ProcessMessage refills this object on each call by deserializing the incoming XML.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// The response object is created once per instance and written by ParseProcessorResponse,
        /// ParseError and ProcessMessage. Only CardType is cleared at the start of a call, so any
        /// field the current call does not set keeps its earlier value.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Each socket read asks for at most this many bytes (0x400, which is 1024). Longer replies
        /// are assembled by repeated reads in ProcessTransactionRequest.
        /// </summary>
        internal static int SPSI_MAX_PACKET_LEN = 0x400;

        /// <summary>
        /// The reference is set to null after closing, so a second Dispose call does nothing.
        /// </summary>
        public void Dispose()
        {
            if (this.m_tcpClient != null)
            {
                this.m_tcpClient.Close();
                this.m_tcpClient = null;
            }
        }

        /// <summary>
        /// Every path, including failures, ends in WriteTransResult, so the caller always gets a
        /// serialized response rather than an exception. Socket timeouts map to code "200", ping
        /// results map to "0" or "11", and unknown actions and other errors map to "-1".
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            try
            {
                this.m_strctReq.DeSerializeXMLRequest(Parameters);
                this.m_strctResp.CardType = string.Empty;
                // A failed TryParse stores 0 in the field, so the field is reset explicitly to the
                // 120000 ms default.
                if (!int.TryParse(this.m_strctReq.TransTO, out this.intTransTOMilliSec))
                {
                    this.intTransTOMilliSec = 0x1d4c0;
                }
                try
                {
                    // Only a connect timeout gets the specific terminal message here. Any other
                    // SocketException is rethrown to the outer handler below.
                    this.InitComComponent();
                }
                catch (SocketException exception)
                {
                    // 10060 is the Winsock timed-out code. It is checked together with
                    // SocketErrorCode so that only a true timeout gets this message.
                    if ((exception.ErrorCode == 10060) && (exception.SocketErrorCode == SocketError.TimedOut))
                    {
                        this.m_strctResp.ResponseCode = "200";
                        this.m_strctResp.Verbiage = "The payment terminal is not responding";
                        return this.WriteTransResult();
                    }
                    throw;
                }
                // This overrides the shared request counter that GetNextServiceRequestNumber
                // formats into field 15. A non-numeric value makes Convert.ToInt32 throw, which
                // the outer catch reports as "-1".
                if (!string.IsNullOrWhiteSpace(this.m_strctReq.CustomValue.TerminalTransCounter))
                {
                    Program.m_intServiceRequestNumber = Convert.ToInt32(this.m_strctReq.CustomValue.TerminalTransCounter);
                }
                switch (this.m_strctReq.Action)
                {
                    case "00":
                        // The telephone/mail order flag is checked first. The tip flag is only
                        // consulted when it is false, and the plain purchase is used when neither
                        // flag is set.
                        if (Program._telephoneMailOrder)
                        {
                            this.ProcessTelephoneMailOrderPurchase(this.m_strctReq.IsOnline);
                        }
                        else if (Program._promptForTip)
                        {
                            this.ProcessPurchaseWithTip(this.m_strctReq.IsOnline);
                        }
                        else
                        {
                            this.ProcessPurchase(this.m_strctReq.IsOnline);
                        }
                        break;

                    case "10":
                        this.ProcessRefund(this.m_strctReq.IsOnline);
                        break;

                    case "30":
                        this.ProcessVoid(this.m_strctReq.IsOnline);
                        break;

                    // ProcessPing's own response parsing sets ResponseCode as well. The assignment
                    // here replaces that value with "0" on success or "11" otherwise.
                    case "29":
                        if (this.ProcessPing())
                        {
                            this.m_strctResp.ResponseCode = "0";
                        }
                        else
                        {
                            this.m_strctResp.ResponseCode = "11";
                        }
                        break;

                    // Both action codes run the same batch close request.
                    case "51":
                    case "53":
                        this.ProcessBatchClose();
                        break;

                    case "55":
                        this.ProcessGetBatchTotals();
                        break;

                    default:
                        this.m_strctResp.ResponseCode = "-1";
                        this.m_strctResp.Verbiage = "Unsupported functionality: " + this.m_strctReq.Action;
                        break;
                }
            }
            catch (SocketException exception2)
            {
                // This catches socket errors raised outside InitComComponent and timeouts that
                // were not matched above. Code 10060 (timed out) and code 10061 are reported as
                // "200" with the exception text, and anything else as "-1".
                if ((exception2.ErrorCode == 10060) || (exception2.ErrorCode == 10061))
                {
                    this.m_strctResp.ResponseCode = "200";
                    this.m_strctResp.Verbiage = exception2.Message;
                }
                else
                {
                    this.m_strctResp.ResponseCode = "-1";
                    this.m_strctResp.Verbiage = exception2.Message;
                }
            }
            catch (Exception exception3)
            {
                // Any other failure, such as a bad number in the request or in a reply, is
                // reported as "-1" with the exception message.
                this.m_strctResp.ResponseCode = "-1";
                this.m_strctResp.Verbiage = exception3.Message;
            }
            return this.WriteTransResult();
        }

        private void InitComComponent()
        {
            // For any CompType other than "SERIAL", CompType is used as the host name and
            // SerialPort is parsed as the TCP port. In the "SERIAL" case no client is created
            // here. The TcpClient constructor connects right away, which is why a connect timeout
            // surfaces as a SocketException from this call.
            if (this.m_strctReq.CompType != "SERIAL")
            {
                this.m_tcpClient = new TcpClient(this.m_strctReq.CompType, int.Parse(this.m_strctReq.SerialPort));
            }
        }

        /// <summary>
        /// This reads the shared counter without changing it and pads it to at least two digits.
        /// For example, 7 becomes "07", while 123 stays "123".
        /// </summary>
        private string GetNextServiceRequestNumber()
        {
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        /// <summary>
        /// The code is left-padded to three characters and is never truncated. For example, "5"
        /// becomes "SPSI_RC_005" and "V123" becomes "SPSI_RC_V123".
        /// </summary>
        private string GetResponseCodeResourceName(string responseCode)
        {
            return string.Format("{0}{1}", "SPSI_RC_", responseCode.PadLeft(3, '0'));
        }

        /// <summary>
        /// This prefixes the ASCII bytes with a two-byte big-endian length, and only the low 16
        /// bits of the count are kept. For example, a 300-byte message (0x012C) gets the prefix
        /// bytes 0x01 and 0x2C.
        /// </summary>
        private byte[] MessageToByteArray(string message)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(message);
            List<byte> list = bytes.ToList<byte>();
            int count = list.Count;
            byte[] buffer2 = BitConverter.GetBytes(count);
            // Inserting at index 0 reverses the order of insertion. On little-endian hosts, byte 0
            // is inserted first and byte 1 second, which puts the high byte in front.
            if (BitConverter.IsLittleEndian)
            {
                list.Insert(0, buffer2[0]);
                list.Insert(0, buffer2[1]);
                return list.ToArray();
            }
            // On big-endian hosts the low 16 bits are in bytes 2 and 3. Inserting 3 and then 2
            // again gives high byte first.
            list.Insert(0, buffer2[3]);
            list.Insert(0, buffer2[2]);
            return list.ToArray();
        }

        /// <summary>
        /// Copies reply fields into the response. A null reply means the exchange threw, and is
        /// reported as "2" / "Processing Error". When waitForTerm is true, the terminal is pinged
        /// every 250 ms until it answers successfully or the transaction timeout has elapsed.
        /// </summary>
        private void ParseProcessorResponse(ProcessorMessage responseMessage, bool waitForTerm = true)
        {
            // A null value reaches this point only through the catch in ProcessTransactionRequest.
            if (responseMessage == null)
            {
                this.m_strctResp.ResponseCode = "2";
                this.m_strctResp.Verbiage = "Processing Error";
            }
            else
            {
                if (waitForTerm)
                {
                    // ProcessPing itself calls this method with waitForTerm false, so the wait
                    // cannot recurse. Each ping opens its own exchange and rewrites m_strctResp,
                    // and the fields set below then overwrite the ping's values.
                    DateTime pingDeadline = DateTime.Now.AddMilliseconds(this.intTransTOMilliSec);
                    while (DateTime.Now < pingDeadline)
                    {
                        try
                        {
                            if (this.ProcessPing())
                            {
                                break;
                            }
                        }
                        catch
                        {
                        }
                        // Any exception from a ping is swallowed, so the loop keeps retrying every
                        // 250 ms until the deadline.
                        Thread.Sleep(250);
                    }
                }
                // The result is discarded. A value in field 82 that isn't a valid date is ignored.
                if (!string.IsNullOrWhiteSpace(responseMessage["82"]))
                {
                    DateTime field82Date;
                    DateTime.TryParse(responseMessage["82"], out field82Date);
                }
                // Field 13 is matched against the two codes that ProcessPurchaseWithTip sends
                // ("03" online, "11" offline) and against "24". For these, the approved amount is
                // field 01 plus field 02. For example, "1000" and "150" give "1150".
                if ((responseMessage["13"] == "03") || ((responseMessage["13"] == "11") || (responseMessage["13"] == "24")))
                {
                    int num = 0;
                    int num2 = 0;
                    // A blank field counts as 0, but a non-numeric value makes Convert.ToInt32
                    // throw out of this method.
                    if (!string.IsNullOrWhiteSpace(responseMessage["01"]))
                    {
                        num = Convert.ToInt32(responseMessage["01"]);
                    }
                    if (!string.IsNullOrWhiteSpace(responseMessage["02"]))
                    {
                        num2 = Convert.ToInt32(responseMessage["02"]);
                    }
                    this.m_strctResp.ApprovedAmount = (num + num2).ToString();
                }
                else
                {
                    // For every other transaction type, field 01 is used as returned, without
                    // adding the tip.
                    this.m_strctResp.ApprovedAmount = responseMessage["01"];
                }
                this.m_strctResp.Tip = responseMessage["02"];
                this.m_strctResp.TransStatus = responseMessage["11"];
                this.m_strctResp.TransDate = responseMessage["41"];
                DateTime result = new DateTime();
                // A value in yyyy/MM/dd form is rewritten as dd/MM/yyyy, and any other value is
                // left unchanged. With a null provider, the current culture supplies the date
                // separator that "/" stands for.
                if (DateTime.TryParseExact(this.m_strctResp.TransDate, "yyyy/MM/dd", null, DateTimeStyles.None, out result))
                {
                    this.m_strctResp.TransDate = result.ToString("dd/MM/yyyy");
                }
                this.m_strctResp.TransTime = responseMessage["42"];
                this.m_strctResp.InvoiceNo = responseMessage["72"];
                this.m_strctResp.TermRefNo = responseMessage["75"];
                this.m_strctResp.CustomerCardDescription = responseMessage["60"];
                this.m_strctResp.CardNumber = responseMessage["06"];
                this.m_strctResp.Language = this.ParseLanguage(responseMessage["61"]);
                this.m_strctResp.CustomerName = responseMessage["29"];
                this.m_strctResp.Account = responseMessage["25"];
                this.m_strctResp.CardEntryMode = responseMessage["66"];
                this.m_strctResp.EmvAid = responseMessage["26"];
                this.m_strctResp.EmvTsi = responseMessage["69"];
                this.m_strctResp.EmvName = responseMessage["27"];
                // Any value of field 46 other than "0" gives "True".
                this.m_strctResp.SignatureReq = (responseMessage["46"] != "0").ToString();
                this.m_strctResp.AuthCode = responseMessage["03"];
                // This raw status is provisional. The block at the end of this method always
                // replaces it with "0" or "2", or with ParseError's lookup.
                this.m_strctResp.ResponseCode = responseMessage["11"];
                this.m_strctResp.HostRespText = responseMessage["31"];
                this.m_strctResp.BatchNo = responseMessage["43"];
                this.m_strctResp.TerminalID = responseMessage["38"];
                this.m_strctResp.SequenceNumber = responseMessage["12"];
                this.m_strctResp.TransactionReferenceNumber = responseMessage["75"];
                // The two batch actions read both receipts from field 65. Action 53 also runs
                // ProcessBatchClose but is not listed here, so it reads fields 39 and 64 in the
                // last branch.
                if ((this.m_strctReq.Action == "51") || (this.m_strctReq.Action == "55"))
                {
                    this.m_strctResp.TerminalReceipt = this.ParseReceipt(responseMessage["65"]);
                    this.m_strctResp.MerchantReceipt = this.ParseReceipt(responseMessage["65"]);
                }
                else if (this.m_strctReq.Action == "29")
                {
                    // For a ping, fields 37 and 81 are formatted into the host text and the
                    // receipts are left as they were.
                    this.m_strctResp.HostRespText = string.Format("(POS # {0} / App Ver: {1})", responseMessage["37"], responseMessage["81"]);
                }
                else
                {
                    this.m_strctResp.TerminalReceipt = this.ParseReceipt(responseMessage["39"]);
                    this.m_strctResp.MerchantReceipt = this.ParseReceipt(responseMessage["64"]);
                }
                string strTransCardType = responseMessage["07"];
                // Only "000" counts as approved and sets the card type. Every other status gives
                // "2" with text from ParseError. For statuses without a known letter prefix,
                // ParseError also replaces ResponseCode.
                if (responseMessage["11"] == "000")
                {
                    this.m_strctResp.ResponseCode = "0";
                    this.m_strctResp.CardType = this.ParseCardType(strTransCardType, this.m_strctResp.CardNumber);
                }
                else if (responseMessage["11"] == "2")
                {
                    this.m_strctResp.ResponseCode = "2";
                    this.m_strctResp.Verbiage = this.ParseError(responseMessage["11"]);
                }
                else
                {
                    this.m_strctResp.ResponseCode = "2";
                    this.m_strctResp.Verbiage = this.ParseError(responseMessage["11"]);
                }
            }
        }

        /// <summary>
        /// The trimmed card type code is mapped to a fixed label. "MP" also maps to "VISA", and the
        /// listed "CP", "CA" and "FP" codes, like any unlisted code, give "UNKNOWN".
        /// </summary>
        private string ParseCardType(string strTransCardType, string strCardNo)
        {
            switch (strTransCardType.Trim())
            {
                case "V":
                    return "VISA";

                case "M":
                    return "M/C";

                case "AX":
                    return "AMEX";

                case "AD":
                    return "ACCORDD";

                case "MP":
                    return "VISA";

                case "P":
                case "PI":
                    return "DEBIT";

                case "JS":
                    return "SEARS";

                case "DI":
                    return "DISCOVER";

                case "CP":
                case "CA":
                case "FP":
                    return "UNKNOWN";
            }
            return "UNKNOWN";
        }

        /// <summary>
        /// A resource string is looked up first as the default message. The first character of the
        /// code then decides whether a fixed text, a prefixed lookup or a data element name is used
        /// instead. If the result is null or empty, the text becomes "Unknown error code" followed
        /// by the code.
        /// </summary>
        private string ParseError(string errorCode)
        {
            // ResourceManager.GetString returns null when the name is absent, which leads to the
            // "Unknown error code" fallback at the end.
            string prefix = Properties.__PROCESSORMESSAGES.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
            // An empty code makes Substring throw here, outside the try, so the exception reaches
            // the caller.
            string str2 = errorCode.Substring(0, 1);
            try
            {
                switch (str2)
                {
                    case "V":
                        prefix = "Field out of range: " + Properties.__PROCESSORMESSAGES.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
                        break;

                    case "G":
                        break;

                    case "A":
                        prefix = "Unsupported Function: FANBOX";
                        break;

                    case "C":
                        prefix = "Unsupported Function: Entourage/NOMAD";
                        break;

                    case "F":
                        prefix = "Invalid Format: " + Properties.__PROCESSORMESSAGES.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
                        break;

                    case "L":
                        prefix = "Terminal Error: " + Properties.__PROCESSORMESSAGES.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
                        break;

                    // The text after "M" is treated as a data element value. For example, "M15"
                    // looks up the name for element "15".
                    case "M":
                    {
                        string name = errorCode.Substring(1);
                        prefix = "Mantory Field missing: " + ProcessorMessage.DataElementTypes.GetDataElementNameByValue(name);
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
                        break;
                    }
                    default:
                        // Unprefixed codes also replace the response code with the value from the
                        // second resource set. A name missing there leaves ResponseCode null.
                        this.m_strctResp.ResponseCode = Properties.__PROCESSORMESSAGES_RENVOLIA.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
                        prefix = Properties.__PROCESSORMESSAGES.ResourceManager.GetString(this.GetResponseCodeResourceName(errorCode));
                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
                        break;
                }
            }
            catch (Exception)
            {
                // The message logged here is whatever text had been built before the failure.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, prefix);
            }
            // A null or empty value in prefix means no message was found.
            if (!string.IsNullOrEmpty(prefix))
            {
                return prefix;
            }
            return ("Unknown error code " + errorCode);
        }

        /// <summary>
        /// Only "0" and "1" are recognized. Any other value, including null, gives an empty string.
        /// </summary>
        private string ParseLanguage(string strLanguage)
        {
            switch (strLanguage)
            {
                case "0":
                    return "FRA";

                case "1":
                    return "ENG";
            }
            return "";
        }

        /// <summary>
        /// The receipt is split on the two-character record-separator/group-separator sequence, and
        /// each piece becomes one line joined with Environment.NewLine. For example, "xxxxxxTOTAL"
        /// followed by the separator and "" gives "TOTAL" and then an empty line.
        /// </summary>
        private string ParseReceipt(string originalReceipt)
        {
            byte[] chArray = new byte[] { 0x1e, 0x1d };
            string[] strArray = originalReceipt.Split(new string[] { Encoding.ASCII.GetString(chArray) }, StringSplitOptions.None);
            int index = 0;
            while (index < strArray.Length)
            {
                if (!string.IsNullOrWhiteSpace(strArray[index]))
                {
                    // The first six characters of each non-blank piece are dropped, so such a
                    // piece needs at least six characters. Blank pieces are kept unchanged as
                    // empty lines.
                    strArray[index] = strArray[index].Substring(6);
                }
                index++;
            }
            return string.Join(Environment.NewLine, strArray);
        }

        /// <summary>
        /// This differs from ProcessGetBatchTotals only in sending "31" instead of "30" in field 13
        /// and in adding field 08.
        /// </summary>
        private void ProcessBatchClose()
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            transactionMessage.AddDataElement("13", "31");
            // Both batch requests wait for the terminal afterwards because they call
            // ParseProcessorResponse with true.
            transactionMessage.AddDataElement("08", "0");
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessGetBatchTotals()
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            transactionMessage.AddDataElement("13", "30");
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessTelephoneMailOrderPurchase()
        {
            this.ProcessTelephoneMailOrderPurchase(true);
        }

        /// <summary>
        /// The flag chooses field 13 ("04" online, "12" offline). When offline, it also adds the
        /// offline authorization number as field 03.
        /// </summary>
        private void ProcessTelephoneMailOrderPurchase(bool isOnline)
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            if (!isOnline)
            {
                transactionMessage.AddDataElement("13", "12");
            }
            else
            {
                transactionMessage.AddDataElement("13", "04");
            }
            transactionMessage.AddDataElement("01", this.m_strctReq.Amount);
            // Field 68 with "1" is added only when the request asks for manual card entry.
            if (this.m_strctReq.UseManualCardEntry)
            {
                transactionMessage.AddDataElement("68", "1");
            }
            if (!isOnline)
            {
                transactionMessage.AddDataElement("03", this.m_strctReq.OfflineAuthorizationNumber);
            }
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessTelephoneMailOrderPurchaseOffline()
        {
            this.ProcessTelephoneMailOrderPurchase(false);
        }

        /// <summary>
        /// This sends a status-only request with field 13 set to "99". The preformatted record is
        /// turned off in its options, so it asks for no receipt data.
        /// </summary>
        private bool ProcessPing()
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            transactionMessage.AddDataElement("13", "99");
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = false;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            // This passes false so that parsing a ping reply does not start another ping wait.
            this.ParseProcessorResponse(responseMessage, false);
            // The result depends only on the reply's Success flag, but the parse above has already
            // rewritten m_strctResp.
            return responseMessage.Success;
        }

        private void ProcessPurchase()
        {
            this.ProcessPurchase(true);
        }

        /// <summary>
        /// The flag chooses field 13 ("01" online, "10" offline). Field 03 is added only offline.
        /// </summary>
        private void ProcessPurchase(bool isOnline)
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            if (!isOnline)
            {
                transactionMessage.AddDataElement("13", "10");
            }
            else
            {
                transactionMessage.AddDataElement("13", "01");
            }
            transactionMessage.AddDataElement("01", this.m_strctReq.Amount);
            if (this.m_strctReq.UseManualCardEntry)
            {
                transactionMessage.AddDataElement("68", "1");
            }
            if (!isOnline)
            {
                transactionMessage.AddDataElement("03", this.m_strctReq.OfflineAuthorizationNumber);
            }
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessPurchaseOffline()
        {
            this.ProcessPurchase(false);
        }

        private void ProcessPurchaseWithTip()
        {
            this.ProcessPurchaseWithTip(true);
        }

        /// <summary>
        /// The flag chooses field 13 ("03" online, "11" offline). The tip amount is sent in field
        /// 02 only offline.
        /// </summary>
        private void ProcessPurchaseWithTip(bool isOnline)
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            if (!isOnline)
            {
                transactionMessage.AddDataElement("13", "11");
            }
            else
            {
                transactionMessage.AddDataElement("13", "03");
            }
            transactionMessage.AddDataElement("01", this.m_strctReq.Amount);
            if (!isOnline)
            {
                // An unparsable tip leaves 0. The value is formatted with two decimals and its
                // separators are stripped. For example, 12.5 gives "12.50" and then "1250", and 0
                // gives "000". Parsing and formatting follow the current culture.
                decimal result = 0M;
                decimal.TryParse(this.m_strctReq.TipAmount, out result);
                transactionMessage.AddDataElement("02", result.ToString("N2").Replace(".", "").Replace(",", ""));
            }
            if (this.m_strctReq.UseManualCardEntry)
            {
                transactionMessage.AddDataElement("68", "1");
            }
            if (!isOnline)
            {
                transactionMessage.AddDataElement("03", this.m_strctReq.OfflineAuthorizationNumber);
            }
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessPurchaseWithTipOffline()
        {
            this.ProcessPurchaseWithTip(false);
        }

        private void ProcessRefund()
        {
            this.ProcessRefund(true);
        }

        /// <summary>
        /// The flag chooses field 13 ("05" online, "13" offline). The original authorization code
        /// is always sent in field 03.
        /// </summary>
        private void ProcessRefund(bool isOnline)
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            if (!isOnline)
            {
                transactionMessage.AddDataElement("13", "13");
            }
            else
            {
                transactionMessage.AddDataElement("13", "05");
            }
            transactionMessage.AddDataElement("01", this.m_strctReq.Amount);
            transactionMessage.AddDataElement("03", this.m_strctReq.VoidOrigAthCode);
            // The original invoice number goes in field 72 only when it is not blank.
            if (!string.IsNullOrWhiteSpace(this.m_strctReq.VoidOrigInvoiceNo))
            {
                transactionMessage.AddDataElement("72", this.m_strctReq.VoidOrigInvoiceNo);
            }
            if (this.m_strctReq.UseManualCardEntry)
            {
                transactionMessage.AddDataElement("68", "1");
            }
            // Offline, field 03 is added a second time, now with the offline authorization number.
            if (!isOnline)
            {
                transactionMessage.AddDataElement("03", this.m_strctReq.OfflineAuthorizationNumber);
            }
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessRefundOffline()
        {
            this.ProcessRefund(false);
        }

        /// <summary>
        /// Sends one request and keeps reading replies until the terminal gives a final answer.
        /// Each reply is parsed on its own and merged into a single accumulated message, so the
        /// caller sees every field returned across all prompts. Any exception is logged and turned
        /// into a null result, which ParseProcessorResponse reports as response code "2".
        /// </summary>
        private ProcessorMessage ProcessTransactionRequest(ProcessorMessage transactionMessage)
        {
            try
            {
                // The request is serialized once and reused only for logging and the first send.
                // Continuation and reply messages are built again later.
                byte[] buffer = transactionMessage.ToByteArray(true);
                string message = "Quanedor.ProcessTransactionRequest: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message sent: " + Encoding.ASCII.GetString(buffer);
                PayLLogger.WriteCommMsg(message, this.m_intLogProc, 1);
                // A client is opened only when none exists or it has no socket.
                if ((this.m_tcpClient == null) || (this.m_tcpClient.Client == null))
                {
                    this.InitComComponent();
                }
                // Each blocking Receive waits at most the transaction timeout. A longer wait
                // throws, and the catch below turns the exception into a null result.
                this.m_tcpClient.Client.ReceiveTimeout = this.intTransTOMilliSec;
                this.m_tcpClient.Client.Send(buffer);
                ProcessorMessage message2 = new ProcessorMessage();
                bool flag = false;
                // The loop runs once per terminal reply. It exits on "000" or any status other
                // than the three prompt statuses P01, P02 and P03.
                while (!flag)
                {
                    MemoryStream stream;
                    byte[] buffer2 = new byte[SPSI_MAX_PACKET_LEN];
                    // The first read may return only part of a reply. The inner loop below tops it
                    // up using the length prefix.
                    int count = this.m_tcpClient.Client.Receive(buffer2);
                    using (stream = new MemoryStream())
                    {
                        stream.Write(buffer2, 0, count);
                        // The reply is read whole: its two-byte big-endian length prefix counts the
                        // bytes after it. Reading stops early only when the peer closes.
                        while (count != 0 && (stream.Length < 2 || stream.Length < 2 + (stream.GetBuffer()[0] << 8 | stream.GetBuffer()[1])))
                        {
                            count = this.m_tcpClient.Client.Receive(buffer2);
                            stream.Write(buffer2, 0, count);
                        }
                        message = "Quanedor.ProcessTransactionRequest: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message received: " + Encoding.ASCII.GetString(stream.ToArray());
                        PayLLogger.WriteCommMsg(message, this.m_intLogProc, 1);
                    }
                    // The whole reply, however many reads it took, is parsed as one message.
                    ProcessorMessage message3 = new ProcessorMessage(Encoding.ASCII.GetString(stream.ToArray()));
                    message2.Append(message3);
                    // "P01" is answered with the continuation form of the original request.
                    if (message3["11"] == "P01")
                    {
                        byte[] buffer3 = transactionMessage.ToContinuationMessageByteArray(true);
                        message = "Quanedor.ProcessTransactionRequest: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message sent: " + Encoding.ASCII.GetString(buffer3);
                        PayLLogger.WriteCommMsg(message, this.m_intLogProc, 1);
                        this.m_tcpClient.Client.Send(buffer3);
                    }
                    else if ((message3["11"] == "P02") || (message3["11"] == "P03"))
                    {
                        byte[] buffer4;
                        // "P02" and "P03" are answered with a new message that repeats fields 15,
                        // 09 and 13 of the request and adds field A0 set to "R01".
                        ProcessorMessage message4 = new ProcessorMessage();
                        message4.AddDataElement("15", transactionMessage["15"]);
                        message4.AddDataElement("09", transactionMessage["09"]);
                        message4.AddDataElement("13", transactionMessage["13"]);
                        message4.AddDataElement("A0", "R01");
                        buffer4 = message4.ToByteArray(true);
                        message = "Quanedor.ProcessTransactionRequest: IP Address: " + this.m_strctReq.CompType + ":" + this.m_strctReq.SerialPort + " Message sent: " + Encoding.ASCII.GetString(buffer4);
                        PayLLogger.WriteCommMsg(message, this.m_intLogProc, 1);
                        this.m_tcpClient.Client.Send(buffer4);
                    }
                    else if (message3["11"] == "000")
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = true;
                    }
                }
                // The connection is closed after every completed exchange, so each request sends
                // over a fresh client opened by InitComComponent.
                this.m_tcpClient.Close();
                return message2;
            }
            catch (Exception exception)
            {
                // The exception is logged rather than rethrown. ParseProcessorResponse reports the
                // null result.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, exception);
                return null;
            }
        }

        private void ProcessVoid()
        {
            this.ProcessVoid(true);
        }

        /// <summary>
        /// The flag chooses field 13 ("06" online, "14" offline). The original transaction
        /// reference number is always sent in field 75.
        /// </summary>
        private void ProcessVoid(bool isOnline)
        {
            ProcessorMessage transactionMessage = new ProcessorMessage();
            transactionMessage.AddDataElement("15", this.GetNextServiceRequestNumber());
            transactionMessage.AddDataElement("09", "02");
            if (!isOnline)
            {
                transactionMessage.AddDataElement("13", "14");
            }
            else
            {
                transactionMessage.AddDataElement("13", "06");
            }
            transactionMessage.AddDataElement("01", this.m_strctReq.Amount);
            transactionMessage.AddDataElement("75", this.m_strctReq.VoidOrigTrxRefNumber);
            if (this.m_strctReq.UseManualCardEntry)
            {
                transactionMessage.AddDataElement("68", "1");
            }
            if (!isOnline)
            {
                transactionMessage.AddDataElement("03", this.m_strctReq.OfflineAuthorizationNumber);
            }
            ProcessorMessage.SPSI_PROCESSING_OPTIONS ec = new ProcessorMessage.SPSI_PROCESSING_OPTIONS();
            ec.PrintAtPaymentTerminal = false;
            ec.ReturnDetail = true;
            ec.ReturnPreformattedTransactionRecord = true;
            transactionMessage.AddDataElement("40", ec.ValueString);
            ProcessorMessage responseMessage = this.ProcessTransactionRequest(transactionMessage);
            this.ParseProcessorResponse(responseMessage, true);
        }

        private void ProcessVoidOffline()
        {
            this.ProcessVoid(false);
        }

        /// <summary>
        /// Single-digit codes map to one letter: "0" and "4" map to "S", "1" to "I", "2" to "C",
        /// "3" and "5" to "M", and "6" to "N". Any other value, including null, gives "O".
        /// </summary>
        private string ResolveCardEntryMode(string strMsgData)
        {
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
            }
            return "O";
        }

        /// <summary>
        /// This builds the padded resource name and looks it up with an explicitly named culture.
        /// ResourceManager falls back to neutral resources when that culture has no entry.
        /// </summary>
        private string ResolveProcessorToRenvoliaResponseCode(string responseCode)
        {
            string name = this.GetResponseCodeResourceName(responseCode);
            CultureInfo culture = new CultureInfo("pm-CA");
            return Properties.__PROCESSORMESSAGES.ResourceManager.GetString(name, culture);
        }

        /// <summary>
        /// This is an exact string comparison, so "0" or " 000" does not count as approved.
        /// </summary>
        private bool TransStatusIsApproved(string strStatus)
        {
            return (strStatus == "000");
        }

        /// <summary>
        /// Only the exact one-character strings "1", "2" and "3" match, so "001" does not.
        /// </summary>
        private bool TransStatusIsNotComplete(string strStatus)
        {
            return (((strStatus == "1") || (strStatus == "2")) || (strStatus == "3"));
        }

        public string TokenID { get; set; }

        /// <summary>
        /// This serializes the shared response object and is the only value ProcessMessage returns.
        /// </summary>
        private string WriteTransResult()
        {
            return this.m_strctResp.SerializeResponse();
        }
    }
}
