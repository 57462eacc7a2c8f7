/*
 * Turns an XML payment request into a command for a PAX terminal through the POSLink library, runs
 * it, and returns the outcome as XML. ProcessMessage deserializes the request into m_strctReq,
 * builds the PosLink connection settings from it, then dispatches on the action code to a Process*
 * method. Each Process* method fills one request object on _posLink, logs it as XML, and calls a
 * ProcessAndParse* method that runs ProcessTrans and copies the result into m_strctResp. Every
 * step writes into m_strctResp, and WriteTransResult serializes it at the end, including after
 * caught exceptions. Static settings on Program (signature path, tip prompt, allowed tenders,
 * request counter, log level) also steer the flow.
 */
namespace ca.renvolia.paymentprocessors.PAXUSA
{

    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Text;
    using System.Xml;
    using System.Xml.Serialization;
    using ZenbeVia;
    using PayLTool;
    using POSLink;
    using ManageRequest = POSLink.ManageRequest;
    using ManageResponse = POSLink.ManageResponse;
    using PaymentRequest = POSLink.PaymentRequest;
    using PaymentResponse = POSLink.PaymentResponse;

    /// <summary>
    /// Provides methods for processing a request
    /// </summary>
    internal class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Control characters found in terminal receipt text; ParseReceipt splits on the
        /// two-character sequence RS followed by GS.
        /// </summary>
        internal const char __MSG_FS = '\x1c';
        internal const char __MSG_GS = '\x1d';
        internal const char __MSG_RS = '\x1e';

        /// <summary>
        /// The MS lit of the PinPad IP/Host used for this processor.
        /// </summary>
        private static string __TERMINAL_IP = $"{string.Empty}";

        internal static int SPSI_MAX_PACKET_LEN = 1024;
        /// <summary>
        /// Appended to the SigFileName returned by the terminal to locate the signature image
        /// inside Program._signatureCapturePath.
        /// </summary>
        internal const string __DEFAULT_SIGNATURE_IMAGE_EXTENSION = ".PNG";

        private int intACKTTOMilliSec = 5000;
        private int intKeepAliveInterval = 1000;
        /// <summary>
        /// Overwritten at the start of every ProcessMessage call from the request's TransTO, then
        /// handed to the connection as its timeout, so it must be set before InitializeConnection
        /// runs.
        /// </summary>
        private int intTransTOMilliSec = 120000;
        /// <summary>
        /// Created once per instance and refilled by DeSerializeXMLRequest on each ProcessMessage
        /// call; every Process* method reads its fields.
        /// </summary>
        private ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Created once per instance, and ProcessMessage resets only CardType. Any other value
        /// written by an earlier call on the same instance stays in the serialized response unless
        /// a later step overwrites it.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Both objects are replaced in InitializeConnection, so every Process* method depends on
        /// that method having run first in the same ProcessMessage call.
        /// </summary>
        private PosLink _posLink;
        private CommSetting _commSetting;
        internal int m_intLogProc;

        #region Properties

        public string TokenID { get; set; }

        #endregion

        #region Public Methods & Functions

        /// <summary>
        /// Releases nothing. The PosLink and CommSetting objects are simply dropped with the
        /// instance.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Performs transaction requests using the connected PinPad terminal
        /// </summary>
        /// <param name="Parameters">Payment Specification request in XML Format</param>
        /// <returns>Payment Specification response in XML Format</returns>
        public string ProcessMessage(string Parameters)
        {
            // The whole dispatch sits inside this try, so any exception becomes an error response
            // rather than escaping to the caller. Control still reaches the WriteTransResult call
            // at the end.
            try
            {
                // Must run first, because every later step reads fields of m_strctReq.
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // Cleared up front because the approved path sets CardType only on success, and a
                // value from a previous call would otherwise leak into this response.
                m_strctResp.CardType = string.Empty;

                // TryParse writes 0 on failure, so the fallback reassigns the default. For
                // example, TransTO "60000" gives 60000 ms, while "abc" or an empty value gives
                // 120000 ms.
                if (!int.TryParse(m_strctReq.TransTO, out this.intTransTOMilliSec))
                    this.intTransTOMilliSec = 120000;

                // InitializeConnection only builds objects and opens nothing. It returns false
                // only when that construction throws; an unreachable terminal shows up later as a
                // ProcessTrans failure instead.
                if (!this.InitializeConnection())
                {
                    // "200" is the failure code used throughout this class for terminal and
                    // transaction errors, as distinct from "-1" for unsupported actions and
                    // unexpected exceptions.
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = "The payment terminal is not responding";

                    return this.WriteTransResult();
                }

                // Runs after the connection objects exist. Any failure inside is logged and does
                // not stop the transaction.
                if (Program.intLogProc > 0)
                {
                    this.EnableTerminalDebugging();
                }

                // Called on every request before dispatch. The purchase path later reads
                // Program._signatureCapturePath and Program._promptForTip.
                Program.ConfigureSignatureCapture();

                // Convert.ToInt32 throws a FormatException on a non-numeric counter, and the
                // general catch below turns that into a "-1" response before any terminal call is
                // made.
                if (!string.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalTransCounter))
                {
                    Program.m_intServiceRequestNumber = Convert.ToInt32(m_strctReq.CustomValue.TerminalTransCounter);
                }
                
                // Action "00" maps to purchase, "10" to refund and "30" to void, each with an EBT
                // variant. "05" maps to tip adjust, "04" to force auth, "51" and "53" to batch
                // close, and "29" does nothing. Any other code yields "-1".
                switch (m_strctReq.Action)
                {
                    case "00":
                        // The EBT variants fix tender type 9 and never show the Debit/Credit
                        // dialog. The non-EBT variants may prompt on the terminal first.
                        if (m_strctReq.IsEBT)
                        {
                            this.ProcessEBTPurchase();
                        }
                        else
                        {
                            this.ProcessPurchase();
                        }
                        break;
                    case "10":
                        if (m_strctReq.IsEBT)
                        {
                            this.ProcessEBTRefund();
                        }
                        else
                        {
                            this.ProcessRefund();
                        }
                        break;
                    case "30":
                        if (m_strctReq.IsEBT)
                        {
                            this.ProcessEBTVoid();
                        }
                        else
                        {
                            this.ProcessVoid();
                        }

                        break;
                    case "05":
                        // Tip adjust always uses tender type 1, so it never prompts for Debit or
                        // Credit.
                        this.ProcessTipAdjust();
                        break;
                    case "04":
                        this.ProcessForceAuth();
                        break;
                    case "51":
                    case "53":
                        this.ProcessBatchClose();
                        break;
                    // Leaves m_strctResp untouched, so the returned XML holds only what was
                    // already in it.
                    case "29":
                        break;
                    default:
                        // Any unknown action returns "-1" with the action echoed in Verbiage, and
                        // the terminal is never contacted.
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = $"Unsupported functionality: {m_strctReq.Action}";
                        break;
                }
            }
            catch (System.Net.Sockets.SocketException socketException)
            {
                // 10060 A connection attempt failed. 
                // 10061 No connection could be made because the target machine actively refused it 
                if (socketException.ErrorCode == 10060 || socketException.ErrorCode == 10061)
                {
                    // Connection timeouts and refusals are reported with "200", the same code used
                    // when the terminal is not responding. Other socket errors fall through to
                    // "-1".
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = socketException.Message;
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = socketException.Message;
                }
            }
            catch (Exception exception)
            {
                // Any other exception, including format errors in amounts or counters, is reported
                // as "-1" with the exception message as Verbiage.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = exception.Message;
            }

            // Every path through the try ends here. The only exception is the early return when
            // InitializeConnection fails.
            return this.WriteTransResult();
        }

        #endregion

        #region Private Methods & Functions

        /// <summary>
        /// Builds the log folder from the executing assembly's directory, keeping segments up to
        /// but not including the first one that starts with "Producer", then appends Log\Processor.
        /// For example, C:\App\Producer\bin gives C:\App\Log\Processor. With no such segment, the
        /// whole assembly directory is used.
        /// </summary>
        private void EnableTerminalDebugging()
        {
            string logDirectory = string.Empty;
            string[] dirParts = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).Split(new[] { @"\" }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var part in dirParts)
            {
                if(part.StartsWith("Producer", StringComparison.InvariantCultureIgnoreCase))
                {
                    break;
                }

                // The drive segment gets a trailing backslash because Path.Combine("C:", "App")
                // gives the drive-relative "C:App" rather than "C:\App".
                logDirectory = Path.Combine(logDirectory, (part.Contains(':') ? $"{part}\\" : part));
            }

            logDirectory = Path.Combine(logDirectory, "Log", "Processor");
            // Folder creation and log setup are wrapped so that a failure only writes an error log
            // and the payment still goes ahead.
            try
            {

                if(!Directory.Exists(logDirectory))
                {
                    Directory.CreateDirectory(logDirectory);
                }
                // Hands level 1 and the folder to the POSLink LogManagement object.
                var logM = new LogManagement { LogLevel = 1, LogFilePath = logDirectory };
                logM.saveFile();
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "PAXUSA.EnableTerminalDebugging: exception enabling terminal logging" + ex.ToString());
            }
        }

        /// <summary>
        /// Pads the shared counter to at least two digits: 7 becomes "07", while 123 stays "123".
        /// </summary>
        private string GetNextRequestNumber()
        {
            return Program.m_intServiceRequestNumber.ToString().PadLeft(2, '0');
        }

        /// <summary>
        /// Creates a fresh PosLink and CommSetting on every call. CompType is used as the
        /// destination IP, SerialPort as the port, and TerminalProtocolType as the comm type.
        /// </summary>
        private bool InitializeConnection()
        {
            try
            {
                // This is a static field, so the value is shared by all instances and reflects the
                // most recent call.
                __TERMINAL_IP = m_strctReq.CompType;

                _posLink = new PosLink();
                _commSetting = new CommSetting();

                _commSetting.CommType = m_strctReq.CustomValue.TerminalProtocolType;
                _commSetting.DestIP = m_strctReq.CompType;
                _commSetting.DestPort = m_strctReq.SerialPort;
                // The timeout is passed as milliseconds in string form, for example 120000 becomes
                // "120000".
                _commSetting.TimeOut = intTransTOMilliSec.ToString();

                _posLink.CommSetting = _commSetting;

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// CVM codes 0, 3, 5 and 6 require a signature, and 1, 2, 4 and 7 do not. Any other CVM
        /// value, including empty or null, falls back to SignStatusNum, where only "3" or "6"
        /// require one. For example, CVM "" with SignStatusNum "6" gives true.
        /// </summary>
        private bool IsSignatureRequired(string cvmType, string signStatusNum)
        {
            switch (cvmType)
            {
                case "0":
                case "3":
                case "5":
                case "6":
                    return true;
                case "1":
                case "2":
                case "4":
                case "7":
                    return false;

                default:
                    if (signStatusNum == "3" || signStatusNum == "6")
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
            }
        }

        /// <summary>
        /// Maps the terminal entry code to one letter: "1" and "5" give "S", "4" gives "I", "2"
        /// gives "C", and "0" gives "M". Anything else, including null or empty, gives "O".
        /// </summary>
        private string ParseCardEntryType(string entryType)
        {

            switch (entryType)
            {
                case "5":
                case "1":
                    return "S";
                case "4":
                    return "I";
                case "2":
                    return "C";
                case "0":
                    return "M";
                default:
                    return "O";
            }
        }

        /// <summary>
        /// Matching is exact and case-sensitive, and it mixes brand names with digit codes.
        /// "MASTERCARD" becomes "M/C", and anything unlisted, such as "Visa", becomes "UNKNOWN".
        /// </summary>
        private string ParseCardType(string cardtype)
        {
            switch (cardtype)
            {
                case "AMEX":
                    return "AMEX";
                case "5":
                    return "DINERS";
                case "DISCOVER":
                    return "DISCOVER";
                case "7":
                    return "JCB";
                case "MASTERCARD":
                    return "M/C";
                case "VISA":
                    return "VISA";
                case "8":
                    return "REVOLUTION";
                case "6":
                    return "ENROUTE";
                case "DEBIT":
                    return "DEBIT";
                default:
                    return "UNKNOWN";
            }
        }

        /// <summary>
        /// Wraps the fragment in an EXTDATA root so sibling elements parse as one document, then
        /// stores each child's text under its upper-cased name. For example,
        /// &lt;HostCode&gt;00&lt;/HostCode&gt;&lt;EXTDATA&gt;&lt;TC&gt;AB&lt;/TC&gt;&lt;/EXTDATA&gt;
        /// yields HOSTCODE=00 and TC=AB.
        /// </summary>
        private ExtData ParseExtData(string extData)
        {
            ExtData parsedData = new ExtData();

            XmlDocument tempDocument = new XmlDocument();
            tempDocument.AppendChild(tempDocument.CreateElement("EXTDATA"));
            // Malformed XML throws here, before the try block, so the exception reaches the
            // caller. In the payment path, that caller's outer catch reports "Processing Error".
            tempDocument["EXTDATA"].InnerXml = extData;

            try
            {
                foreach (XmlNode element in tempDocument["EXTDATA"].ChildNodes)
                {
                    // A nested EXTDATA element is parsed recursively and its entries are merged
                    // into this level. An exception inside it is logged, and parsing continues
                    // with the next sibling.
                    if (element.Name.ToUpper().Equals("EXTDATA"))
                    {
                        try
                        {
                            foreach (var element2 in ParseExtData(element.InnerXml))
                            {
                                parsedData.Add(element2.Key, element2.Value);
                            }
                        }
                        catch(Exception ex)
                        {
                            PayLLogger.WriteCommMsg($"Exception thrown while parsing EXTDATA: {ex.ToString()}");
                        }
                        continue;
                    }

                    // On a duplicate name the first value is kept and the later one is only
                    // logged.
                    if (!parsedData.ContainsKey(element.Name.ToUpper()))
                    {
                        parsedData.Add(element.Name.ToUpper(), element.InnerText);
                    }
                    else
                    {
                        PayLLogger.WriteCommMsg($"Duplicate Key {element.Name} found while parsing EXTDATA");
                    }
                }

            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg($"Exception thrown while parsing EXTDATA: {ex.ToString()}");
            }

            return parsedData;
        }

        /// <summary>
        /// Ignores its argument and always returns an empty string.
        /// </summary>
        private string ParseLanguage(string strLanguage)
        {
            return string.Empty;
        }

        /// <summary>
        /// Process and Parse the request
        /// </summary>
        private void ProcessAndParseProcessorBatchResponse()
        {
            // Runs the BatchRequest that ProcessBatchClose placed on _posLink. On a null result
            // only Verbiage is set, so ResponseCode keeps whatever it held before.
            var result = _posLink.ProcessTrans();

            if (result == null)
            {
                m_strctResp.Verbiage = "Processing Error";
                return;
            }

            try
            {
                // OK here means only that the exchange with the terminal completed. The batch
                // itself succeeded only when ResultCode is "000000".
                if (result.Code == ProcessTransResultCode.OK)
                {
                    var response = _posLink.BatchResponse;

                    var completeReceipt = string.Empty;

                    if (response.ResultCode == "000000")
                    {
                        using (StringWriter textWriter = new StringWriter())
                        {
                            var transactionSerializer = new XmlSerializer(typeof(POSLink.BatchResponse));
                            transactionSerializer.Serialize(textWriter, response);
                            PayLLogger.WriteCommMsg(textWriter.ToString());
                        }

                        // Builds one fixed-width receipt row: the label padded to 15 characters,
                        // the count right-aligned in 5, and the amount right-aligned in 10,
                        // followed by CRLF. For example, ("Credit", "3", "1500") gives a
                        // 30-character row. The amount is used exactly as received.
                        Func<string, string, string, string> formatTotal = (label, count, value) =>
                        {
                            return label.PadRight(15) + count.ToString().PadLeft(5) + value.PadLeft(10) + "\x0D\x0A";
                        };

                        // Starts from the current time. If Timestamp is present but does not match
                        // yyyyMMddHHmmss, TryParseExact sets DateTime.MinValue, not the current
                        // time.
                        DateTime timestamp = DateTime.Now;
                        if (!string.IsNullOrWhiteSpace(response.Timestamp))
                        {
                            DateTime.TryParseExact(response.Timestamp, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out timestamp);
                        }

                        // Lines end in CRLF and labels are padded to 12 characters so the values
                        // line up in a monospace printout.
                        completeReceipt += "        ***** BATCH CLOSE *****" + "\x0d\x0a\x0d\x0a";
                        completeReceipt += "Batch No:".PadRight(12) + response.BatchNum + "\x0d\x0a";
                        completeReceipt += "Date:".PadRight(12) + timestamp.ToString("yyyy-MM-dd") + "\x0d\x0a";
                        completeReceipt += "Time:".PadRight(12) + timestamp.ToString("hh:mm:ss tt") + "\x0d\x0a";
                        completeReceipt += "        ***** BATCH CLOSE *****" + "\x0d\x0a\x0d\x0a";
                        completeReceipt += "Batch No:".PadRight(12) + response.BatchNum;
                        completeReceipt += "Time:".PadRight(12) + timestamp.ToString("yyyy-MM-dd hh:mm:ss tt");
                        completeReceipt += "\x0d\x0a\x0d\x0a";
                        completeReceipt += formatTotal("Credit", response.CreditCount, response.CreditAmount);
                        completeReceipt += formatTotal("Debit", response.DebitCount, response.DebitAmount);
                        completeReceipt += formatTotal("Cash", response.CashCount, response.CashAmount);
                        completeReceipt += "\x0D\x0A----------------------------------------\x0D\x0A\x0D\x0A";

                        // Success is reported as the literal "0", not through the BeldeTra lookup
                        // used for payments.
                        m_strctResp.MerchantReceipt = completeReceipt;
                        m_strctResp.ResponseCode = "0";
                        m_strctResp.HostRespCode = response.HostCode;
                        m_strctResp.HostRespText = response.HostResponse;
                    }
                    else
                    {
                        // The terminal answered but the batch failed. Verbiage comes from the
                        // transport message, and the host fields carry the batch result code and
                        // text.
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = result.Msg;
                        m_strctResp.HostRespCode = response.ResultCode;
                        m_strctResp.HostRespText = response.ResultTxt;
                    }

                }
                else
                {
                    // The transport failed. The numeric value of the result code enum is sent as
                    // HostRespCode, and its message is used as both Verbiage and HostRespText.
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = result.Msg;
                    m_strctResp.HostRespCode = ((int)result.Code).ToString();
                    m_strctResp.HostRespText = result.Msg;
                }
            }
            catch (Exception ex)
            {
                // Any exception while reading or formatting the batch response becomes a generic
                // "200" with "Processing Error".
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "Processing Error";
            }
        }

        /// <summary>
        /// Process and Parse the request
        /// </summary>
        private bool ProcessAndParseProcessorShowDialogResponse(out string Button)
        {
            // Runs the ManageRequest that ProcessGetDebitCredit placed on _posLink. Button is set
            // to "" first so the out parameter is defined on every return path.
            var result = _posLink.ProcessTrans();
            Button = "";
            if (result == null)
            {
                m_strctResp.Verbiage = "Processing Error";
                return false;
            }
            try
            {
                // Logging sits in its own try so that a serialization failure cannot change the
                // button result.
                try
                {
                    using (StringWriter textWriter = new StringWriter())
                    {
                        var transactionSerializer = new XmlSerializer(typeof(ProcessTransResult));
                        transactionSerializer.Serialize(textWriter, result);
                        PayLLogger.WriteCommMsg("ProcessTransResult: " + textWriter.ToString());
                    }

                    var response = _posLink.ManageResponse;

                    using (StringWriter textWriter = new StringWriter())
                    {
                        var transactionSerializer = new XmlSerializer(typeof(ManageResponse));
                        transactionSerializer.Serialize(textWriter, response);
                        PayLLogger.WriteCommMsg("ProcessTransResult: " + textWriter.ToString());
                    }
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteCommMsg("Failed to retrieve response: " + ex.Message);
                }

                // Returns true only when the exchange succeeded and the terminal reported a
                // non-empty ButtonNum. A timeout, cancel or transport failure all return false.
                if (result.Code == ProcessTransResultCode.OK)
                {
                    var response = _posLink.ManageResponse;

                    if (!String.IsNullOrEmpty(response.ButtonNum))
                    {
                        Button = response.ButtonNum;

                        return true;
                    }
                    return false;

                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {

            }
            return false;
        }

        /// <summary>
        /// Process and Parse the request
        /// </summary>
        private void ProcessAndParseProcessorPaymentResponse()
        {
            // Runs whichever PaymentRequest the calling Process* method placed on _posLink. A null
            // result sets only Verbiage, so ResponseCode is left as it was.
            var result = _posLink.ProcessTrans();

            if (result == null)
            {
                m_strctResp.Verbiage = "Processing Error";
                return;
            }

            try
            {
                // Both objects are logged as XML inside an isolated try, so a logging failure does
                // not affect how the response is parsed.
                try
                {
                    using (StringWriter textWriter = new StringWriter())
                    {
                        var transactionSerializer = new XmlSerializer(typeof(ProcessTransResult));
                        transactionSerializer.Serialize(textWriter, result);
                        PayLLogger.WriteCommMsg("ProcessTransResult: " + textWriter.ToString());
                    }

                    var response = _posLink.PaymentResponse;

                    using (StringWriter textWriter = new StringWriter())
                    {
                        var transactionSerializer = new XmlSerializer(typeof(PaymentResponse));
                        transactionSerializer.Serialize(textWriter, response);
                        PayLLogger.WriteCommMsg("ProcessTransResult: " + textWriter.ToString());
                    }
                }
                catch (Exception ex)
                {
                    PayLLogger.WriteCommMsg("Failed to retrieve response: " + ex.Message);
                }

                if (result.Code == ProcessTransResultCode.OK)
                {
                    var response = _posLink.PaymentResponse;
                    
                    // Parsed before the result-code check because both branches may need it.
                    // Malformed ExtData throws from here into the outer catch.
                    var parsedData = ParseExtData(response.ExtData);

                    // Result codes 000000, 000001 and 000002 all go down the approved path.
                    // ParseResponseCode then marks 000001 and 000002 as partial approvals.
                    if (response.ResultCode == "000000" || response.ResultCode == "000001" || response.ResultCode == "000002")
                    {
                        ParseResponseCode(response);

                        DateTime timestamp = DateTime.Now;
                        // There is no blank check here, so an empty or unparseable Timestamp
                        // leaves DateTime.MinValue in place of the current time.
                        DateTime.TryParseExact(response.Timestamp, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out timestamp);

                        m_strctResp.AuthCode = response.AuthCode;

                        // An EDCTYPE of "debit", compared without regard to case, forces the card
                        // type to "DEBIT" whatever brand the terminal reports. Otherwise the
                        // terminal's CardType goes through ParseCardType.
                        if (!string.IsNullOrWhiteSpace(parsedData.GetValue("EDCTYPE")))
                        {
                            if (parsedData.GetValue("EDCTYPE").ToLower() == "debit")
                            {
                                m_strctResp.CardType = "DEBIT";
                            }
                            else
                            {
                                m_strctResp.CardType = ParseCardType(response.CardType);
                            }
                        }
                        else
                        {
                            m_strctResp.CardType = ParseCardType(response.CardType);
                        }

                        m_strctResp.CardNumber = response.BogusAccountNum;
                        m_strctResp.HostCardType = response.CardType;
                        // The terminal's RefNum fills both InvoiceNo and
                        // TransactionReferenceNumber.
                        m_strctResp.InvoiceNo = response.RefNum;
                        m_strctResp.ApprovedAmount = response.ApprovedAmount;
                        m_strctResp.TransactionReferenceNumber = response.RefNum;
                        // The date is formatted day/month/year and the time on a 24-hour clock,
                        // both taken from the terminal timestamp parsed above.
                        m_strctResp.TransDate = timestamp.ToString("dd/MM/yyyy");
                        m_strctResp.TransTime = timestamp.ToString("HH:mm:ss");
                        m_strctResp.CardEntryMode = ParseCardEntryType(parsedData.GetValue("PLEntryMode")); //cardentry
                        m_strctResp.CustomerCardDescription = parsedData.GetValue("APPLAB");
                        m_strctResp.CustomerName = parsedData.GetValue("PLNameOnCard");
                        m_strctResp.CvmResult = parsedData.GetValue("CVM");
                        m_strctResp.HostRespCode = parsedData.GetValue("HostCode");
                        m_strctResp.HostRespText = parsedData.GetValue("HostResp");
                        m_strctResp.Tip = parsedData.GetValue("TipAmount");

                        // The surcharge reported back is SurchargeAmt plus MerchantFee, where each
                        // counts only if it parses as an integer. For example, "150" and "25" give
                        // "175", while "1.50" and "25" give "25". With both absent the result is
                        // "0".
                        string surcharge = parsedData.GetValue("SurchargeAmt");
                        string mercFee = parsedData.GetValue("MerchantFee");
                        int totalAmountToBeSubtracted = 0;
                        int tempParsedValue;
                        if (!string.IsNullOrWhiteSpace(surcharge) && int.TryParse(surcharge, out tempParsedValue))
                        {
                            totalAmountToBeSubtracted += tempParsedValue;
                        }
                        if (!string.IsNullOrWhiteSpace(mercFee) && int.TryParse(mercFee, out tempParsedValue))
                        {
                            totalAmountToBeSubtracted += tempParsedValue;
                        }
                        m_strctResp.Surcharge = totalAmountToBeSubtracted.ToString();

                        m_strctResp.EmvAid = parsedData.GetValue("AID");
                        m_strctResp.EMVAppLabel = parsedData.GetValue("APPLAB");
                        m_strctResp.EMVATC = parsedData.GetValue("ATC");
                        m_strctResp.EmvTsi = parsedData.GetValue("TSI");
                        m_strctResp.EmvName = parsedData.GetValue("APPPN");
                        m_strctResp.EmvTvr = parsedData.GetValue("TVR");

                        // The EMV cryptogram fields are set only when a TC value is present.
                        // Otherwise they are left as they were.
                        if (!string.IsNullOrWhiteSpace(parsedData.GetValue("TC")))
                        {
                            m_strctResp.EMVAc = parsedData.GetValue("TC");
                            m_strctResp.EMVAcType = "TC";
                        }

                        // Derived from the CVM and sign status, and overwritten with False below
                        // once a captured signature image is attached.
                        m_strctResp.SignatureReq = IsSignatureRequired(parsedData.GetValue("CVM"), parsedData.GetValue("SignStatusNum")).ToString();

                        // Given SigFileName "S1", the image is read from <path>\S1.PNG and the
                        // coordinates from <path>\S1. Only the image file's existence is checked.
                        if (!string.IsNullOrWhiteSpace(response.SigFileName))
                        {
                            string signatureJpgFile = Path.Combine(Program._signatureCapturePath, response.SigFileName + __DEFAULT_SIGNATURE_IMAGE_EXTENSION);
                            string signatureCoordinatesFile = Path.Combine(Program._signatureCapturePath, response.SigFileName);

                            if (File.Exists(signatureJpgFile))
                            {
                                try
                                {
                                    var signatureData = File.ReadAllBytes(signatureJpgFile);
                                    // Read before Signature is assigned. If the coordinates file
                                    // is missing, the exception is caught below and no signature
                                    // is returned, even though the image exists.
                                    char[] signatureCoordinates = File.ReadAllText(signatureCoordinatesFile).ToCharArray();
                                    m_strctResp.Signature = Convert.ToBase64String(signatureData);
                                    m_strctResp.MimeType = "image/png";
                                    // Once the image is attached, the caller is told no further
                                    // signature is needed.
                                    m_strctResp.SignatureReq = (false).ToString();

                                    //Following cleanup actions will delete all signature related data, and hence we either need to be sure that the image has been stored somewhere else (DB) or we don't want to keep it for security purposes
                                    //Scrambling the contents of the signature files prior to deletion for signature files
                                    try
                                    {
                                        // Each file is overwritten with random bytes of the same
                                        // length before deletion. The coordinates file's length is
                                        // taken from its character count.
                                        var random = new Random(Guid.NewGuid().GetHashCode());

                                        var rndFileContent1 = new byte[signatureData.Length];
                                        random.NextBytes(rndFileContent1);
                                        File.WriteAllBytes(signatureJpgFile, rndFileContent1);

                                        var rndFileContent2 = new byte[signatureCoordinates.Length];
                                        random.NextBytes(rndFileContent2);
                                        File.WriteAllBytes(signatureCoordinatesFile, rndFileContent2);
                                    }
                                    catch (Exception ex)
                                    {
                                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"RequestProcessing.ProcessAndParseProcessorPaymentResponse: Exception while scrambling signature files {ex.ToString()}");
                                    }

                                    // Deletion is in its own try, so it is still attempted when
                                    // the overwrite failed.
                                    try
                                    {
                                        File.Delete(signatureJpgFile);
                                        File.Delete(signatureCoordinatesFile);
                                    }
                                    catch (Exception ex)
                                    {
                                        PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"RequestProcessing.ProcessAndParseProcessorPaymentResponse: Exception while deleting signature files {ex.ToString()}");
                                    }
                                }
                                catch (Exception ex)
                                {
                                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"RequestProcessing.ProcessAndParseProcessorPaymentResponse: Exception while reading signature files {ex.ToString()}");
                                }
                            }
                            else
                            {
                                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, $"RequestProcessing.ProcessAndParseProcessorPaymentResponse: Signature File was specified, but not found {signatureJpgFile}");
                            }
                        }

                        if (m_strctReq.Action == "30")
                        {
                            //PAX void message may not return the auth code of original - substitute the original
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                        }
                    }
                    else
                    {
                        // A non-approved result whose text contains "LRC" and whose ApprovedAmount
                        // is not empty is treated as approved, with the current time. It falls
                        // back to "200" when the amount is "0" or not an integer. For example,
                        // "500" gives "0", while "5.00" gives "200".
                        if (response.ResultTxt.Contains("LRC") && response.ApprovedAmount != "")
                        {
                            try
                            {
                                m_strctResp.Verbiage = response.ResultTxt;
                                m_strctResp.AuthCode = response.AuthCode;
                                m_strctResp.ResponseCode = "0";
                                m_strctResp.CardNumber = response.BogusAccountNum;
                                m_strctResp.InvoiceNo = response.RefNum;
                                m_strctResp.ApprovedAmount = response.ApprovedAmount;
                                m_strctResp.TransactionReferenceNumber = response.RefNum;
                                m_strctResp.TransDate = DateTime.Now.ToString("dd/MM/yyyy");
                                m_strctResp.TransTime = DateTime.Now.ToString("HH:mm:ss");
                                int amt;

                                if (m_strctResp.ApprovedAmount == "0" || !int.TryParse(m_strctResp.ApprovedAmount, out amt))
                                    m_strctResp.ResponseCode = "200";
                            }
                            catch (Exception ex)
                            {
                                m_strctResp.Verbiage = response.ResultTxt;
                                m_strctResp.ResponseCode = "200";
                                m_strctResp.HostRespCode = response.HostCode;
                                m_strctResp.HostRespText = response.HostResponse;
                            }
                        }
                        else
                        {
                            // Any other non-approved result returns "200" with the terminal's
                            // result text and the host code and text.
                            m_strctResp.Verbiage = response.ResultTxt;
                            m_strctResp.ResponseCode = "200";
                            m_strctResp.HostRespCode = response.HostCode;
                            m_strctResp.HostRespText = response.HostResponse;
                        }
                    }
                }
                else
                {
                    // The transport failed, so only the message is returned and no host fields are
                    // set.
                    m_strctResp.Verbiage = result.Msg;
                    m_strctResp.ResponseCode = "200";
                }
            }
            catch (Exception ex)
            {
                // Any exception in parsing, such as malformed ExtData, becomes a generic "200"
                // with "Processing Error".
                m_strctResp.ResponseCode = "200";
                m_strctResp.Verbiage = "Processing Error";
            }
        }

        /// <summary>
        /// Get a string of PAX receipt with LFs inserted instead of FS/GS/RSs
        /// </summary>
        /// <param name="originalReceipt"></param>
        /// <returns></returns>
        private string ParseReceipt(string originalReceipt)
        {
            // Splits the receipt on each RS+GS pair, drops the first six characters of every
            // non-blank segment, and joins the segments with Environment.NewLine. A non-blank
            // segment shorter than six characters makes Substring throw.
            byte[] specialCharSequence = new byte[2] { (byte)__MSG_RS, (byte)__MSG_GS };
            string[] receiptLines = originalReceipt.Split(new string[] { Encoding.ASCII.GetString(specialCharSequence) }, StringSplitOptions.None);

            for (int i = 0; i < receiptLines.Length; i++)
            {
                if (!string.IsNullOrWhiteSpace(receiptLines[i]))
                {
                    receiptLines[i] = receiptLines[i].Substring(6);
                }
            }

            return string.Join(System.Environment.NewLine, receiptLines);
        }

        /// <summary>
        /// Maps the terminal ResultCode to a BeldeTra code and writes the same value to both
        /// ResponseCode and RenvoliaResponseCode. Codes "000001" and "000002" also mark the
        /// response as a partial approval.
        /// </summary>
        private void ParseResponseCode(PaymentResponse result)
        {
            switch (result.ResultCode)
            {
                case "000000":
                case "000001":
                case "000002":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.Success);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.Success);
                    m_strctResp.IsPartialApproval = result.ResultCode != "000000";
                    break;

                case "000100":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionDeclined);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionDeclined);
                    m_strctResp.Verbiage = "Declined";
                    break;
                // TTO timer no response from PinPad
                case "100001":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TimeoutWaitingForinput);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TimeoutWaitingForinput);
                    m_strctResp.Verbiage = "Timeout";
                    break;
                // Cancel from customer
                case "100002":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CancelledByCustomerOnPinpad);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.CancelledByCustomerOnPinpad);
                    m_strctResp.Verbiage = "Cancelled on Pinpad";
                    break;

                case "100004":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionNotSupported);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionNotSupported);
                    m_strctResp.Verbiage = "Transaction not supported";
                    break;
                case "100011":
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.DuplicateTransaction);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.DuplicateTransaction);
                    m_strctResp.Verbiage = "Duplicate Transaction";
                    break;
                default:
                    m_strctResp.ResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionNotCompleted);
                    m_strctResp.RenvoliaResponseCode = BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.TransactionNotCompleted);
                    // For unlisted codes, Verbiage uses the terminal Message, or HostResponse when
                    // Message is null.
                    m_strctResp.Verbiage = result.Message ?? result.HostResponse;
                    break;

            }
        }

        /// <summary>
        /// The request must be assigned to _posLink before the parse step, because
        /// ProcessAndParseProcessorBatchResponse runs whatever BatchRequest is set there.
        /// </summary>
        private void ProcessBatchClose()
        {
            var batchRequest = new BatchRequest();
            batchRequest.TransType = 1;
            _posLink.BatchRequest = batchRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(BatchRequest));
                transactionSerializer.Serialize(textWriter, batchRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorBatchResponse();
        }

        /// <summary>
        /// Reports "200" and "Not Supported" without contacting the terminal.
        /// </summary>
        private void ProcessBatchGetTotals()
        {
            m_strctResp.ResponseCode = "200";
            m_strctResp.Verbiage = "Not Supported";
        }

        /// <summary>
        /// Sends Amount exactly as received, with tender type 1 and transaction type 6, so no
        /// Debit/Credit prompt is shown.
        /// </summary>
        private void ProcessForceAuth()
        {
            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.Amount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;

            if (!string.IsNullOrWhiteSpace(m_strctReq.TipAmount) && m_strctReq.TipAmount != "0")
            {
                // The tip is converted from a decimal string to an integer string times 100, so
                // "2.50" becomes "250". Convert.ToInt32 rounds halves to even, so "0.125" becomes
                // "12". A non-numeric tip throws and ends as a "-1" response.
                paymentRequest.TipAmt = (Convert.ToInt32((Convert.ToDecimal(m_strctReq.TipAmount) * 100m))).ToString();
            }

            paymentRequest.TenderType = 1;
            paymentRequest.TransType = 6;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// A tender of -1 means the Debit/Credit dialog failed. The dialog has already set the
        /// "200" response, so the method returns without sending a payment.
        /// </summary>
        private void ProcessPurchase()
        {
            int tenderType = ProcessGetDebitCredit();
            if (tenderType == -1)
                return;

            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.Amount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            if (!string.IsNullOrWhiteSpace(m_strctReq.TipAmount) && m_strctReq.TipAmount != "0")
            {
				paymentRequest.TipAmt = (Convert.ToInt32((Convert.ToDecimal(m_strctReq.TipAmount) * 100m))).ToString();
            }
            paymentRequest.TenderType = tenderType;
            paymentRequest.TransType = 2;
            // Only credit (tender 1) asks the terminal to capture a signature and save it under
            // the path that the response parser later reads from.
            if (paymentRequest.TenderType == 1)
            {
                paymentRequest.SigSavePath = Program._signatureCapturePath;
                paymentRequest.ExtData += "<SignatureCapture>1</SignatureCapture><GetSign>1</GetSign>";
            }
            // The tip prompt request is appended after any signature flags, so both can travel in
            // the same ExtData.
            if (Program._promptForTip)
            {
                paymentRequest.ExtData += "<TipRequest>1</TipRequest>";
            }

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// The tip adjust sends the raw TipAmount as Amount, without the ×100 conversion that the
        /// sale paths apply to TipAmt. The original transaction is referenced through OrigInvNum.
        /// </summary>
        private void ProcessTipAdjust()
        {
            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.TipAmount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            paymentRequest.OrigRefNum = m_strctReq.OrigInvNum;
            paymentRequest.TenderType = 1;
            paymentRequest.TransType = 10;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// The refund follows the same tender selection as purchase but sends no tip and no
        /// signature capture flags.
        /// </summary>
        private void ProcessRefund()
        {
            int tenderType = ProcessGetDebitCredit();
            if (tenderType == -1)
                return;
            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.Amount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            paymentRequest.TenderType = tenderType;
            paymentRequest.TransType = 3;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// The void carries no Amount and references the original through VoidOrigTrxRefNumber. It
        /// may still prompt for Debit or Credit when the request's CardType is neither CR nor DB.
        /// </summary>
        private void ProcessVoid()
        {
            int tenderType = ProcessGetDebitCredit();
            if (tenderType == -1)
                return;

            PaymentRequest paymentRequest = new PaymentRequest();
            paymentRequest.TransType = 4;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            paymentRequest.OrigRefNum = m_strctReq.VoidOrigTrxRefNumber;

            paymentRequest.TenderType = tenderType;
            paymentRequest.TransType = 4;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// Returns 1, 2 or -1. An explicit "CR" or "DB" card type, compared without regard to case,
        /// wins. Next, exactly one of Program._AllowCredit and Program._AllowDebit being enabled
        /// decides it. Otherwise the terminal shows a two-button dialog. A null CardType throws
        /// into ProcessMessage's catch.
        /// </summary>
        private int ProcessGetDebitCredit()
        {
            int isCreditCard = 0;
            if (m_strctReq.CardType.ToUpper() == "CR")
            {
                return 1;
            }
            else if (m_strctReq.CardType.ToUpper() == "DB")
            {
                return 2;
            }
            else
            {
                if (Program._AllowCredit == true && Program._AllowDebit == false)
                {
                    return 1;
                }
                else if (Program._AllowCredit == false && Program._AllowDebit == true)
                {
                    return 2;
                }
                else
                {
                    var manageRequest = new ManageRequest();
                    manageRequest.TransType = 4;
                    // Button 1 is labelled Debit, which is why a ButtonNum of "1" maps to 2 below,
                    // matching the value returned for "DB".
                    manageRequest.Title = "Select an option";
                    manageRequest.Button1 = "Debit";
                    manageRequest.Button2 = "Credit";
                    manageRequest.Timeout = "300";
                    manageRequest.ButtonType = "1";

                    _posLink.ManageRequest = manageRequest;
                    using (StringWriter textWriter = new StringWriter())
                    {
                        var transactionSerializer = new XmlSerializer(typeof(ManageRequest));
                        transactionSerializer.Serialize(textWriter, manageRequest);
                        PayLLogger.WriteCommMsg(textWriter.ToString());
                    }
                    string clickSelection = string.Empty;
                    if (this.ProcessAndParseProcessorShowDialogResponse(out clickSelection))
                    {
                        // Any non-empty button other than "1" is treated as Credit.
                        if (clickSelection == "1")
                        {
                            isCreditCard = 2;
                        }
                        else
                        {
                            isCreditCard = 1;
                        }
                    }
                    else
                    {
                        // Any dialog failure, whether a timeout, a cancel or a transport error, is
                        // reported as "User Cancelled" with "200", and -1 stops the calling
                        // payment.
                        m_strctResp.Verbiage = "User Cancelled";
                        m_strctResp.ResponseCode = "200";
                        isCreditCard = -1;
                    }
                    return isCreditCard;
                }
            }
        }

        /// <summary>
        /// The EBT purchase uses tender type 9 directly, with no Debit/Credit prompt. The tip is
        /// still converted ×100 the same way as in ProcessPurchase.
        /// </summary>
        private void ProcessEBTPurchase()
        {
            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.Amount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            if (!string.IsNullOrWhiteSpace(m_strctReq.TipAmount) && m_strctReq.TipAmount != "0")
            {
                paymentRequest.TipAmt = (Convert.ToInt32((Convert.ToDecimal(m_strctReq.TipAmount) * 100m))).ToString();
            }
            paymentRequest.TenderType = 9;
            paymentRequest.TransType = 2;
            if (paymentRequest.TenderType == 1)
            {
                paymentRequest.SigSavePath = Program._signatureCapturePath;
                paymentRequest.ExtData += "<SignatureCapture>1</SignatureCapture><GetSign>1</GetSign>";
            }

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// The EBT refund uses tender type 9 and sends Amount as received, with no tip and no
        /// prompt.
        /// </summary>
        private void ProcessEBTRefund()
        {
            var paymentRequest = new PaymentRequest();
            paymentRequest.Amount = m_strctReq.Amount;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            paymentRequest.TenderType = 9;
            paymentRequest.TransType = 3;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// The EBT void uses tender type 9 and references the original transaction through
        /// VoidOrigTrxRefNumber, with no Amount and no prompt.
        /// </summary>
        private void ProcessEBTVoid()
        {
            PaymentRequest paymentRequest = new PaymentRequest();
            paymentRequest.TransType = 4;
            paymentRequest.ClerkID = m_strctReq.CashierNumber;
            paymentRequest.ECRRefNum = m_strctReq.InvoiceNumber;
            paymentRequest.OrigRefNum = m_strctReq.VoidOrigTrxRefNumber;
            paymentRequest.TenderType = 9;
            paymentRequest.TransType = 4;

            _posLink.PaymentRequest = paymentRequest;
            using (StringWriter textWriter = new StringWriter())
            {
                var transactionSerializer = new XmlSerializer(typeof(PaymentRequest));
                transactionSerializer.Serialize(textWriter, paymentRequest);
                PayLLogger.WriteCommMsg(textWriter.ToString());
            }
            this.ProcessAndParseProcessorPaymentResponse();
        }

        /// <summary>
        /// This is the single serialization point for both of ProcessMessage's returns, so whatever
        /// m_strctResp holds at that moment is what the caller receives.
        /// </summary>
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }

        #endregion
    }
}
