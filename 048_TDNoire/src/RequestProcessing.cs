using System;
using System.Text;
using System.Net.Sockets;
using ZenbeVia;
using PayLTool;
using System.Net;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.IO;

namespace TD_Noire
{
    /// <summary>
    /// Holds per-call state in m_strctReq, m_strctResp and the timeout field, so an instance should
    /// serve one ProcessMessage call at a time. Dispose releases nothing; the HTTP objects are
    /// disposed inside CommSendReceive.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        public string TokenID { get; set; }

        //Private variables
        ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Every step writes into this object, and ProcessMessage clears only CardType on entry.
        /// Any other field set by an earlier call on the same instance stays unless a later step
        /// overwrites it.
        /// </summary>
        ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// HTTP timeout in milliseconds, applied in CommSendReceive. The 120000 start value is
        /// always replaced in ProcessMessage, either by the request's TransTO or by the 130000
        /// fallback.
        /// </summary>
        private int intTransTOMiliSec = 120000;

        //Internal variables
        internal int m_intLogProc;
        /// <summary>
        /// Set by the owner before use; InitializeTerminal refuses to run while this is 0 or
        /// m_TMSHortIP is empty.
        /// </summary>
        internal int m_TMSHortPort;
        internal string m_TMSHortIP = "";

        //Constants
        const string TERMINAL_MSG_VERSION = "Version=\"1.0\"";

        /// <summary>
        /// Only chooses the verb string in CommSendReceive. POST also writes the body, while GET
        /// sends none.
        /// </summary>
        private enum WebReqMethod
        {
            POST,      // 0
            GET      // 1
        }

        public RequestProcessing()
        {
            
        }

        /// <summary>
        /// Order matters: deserialize, then set the timeout, then check the link type, then
        /// dispatch. The result is always serialized from m_strctResp, even when a handler failed.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            ///Input: XML strong containing valid SELVEMEX processor request
            ///Outpu: XML strong containing valid SELVEMEX processor response

            try
            {
                // Parse the message to get relevant fields for this processor
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // CardType is only filled on approval in ParseBankResponse, so clearing it keeps a
                // declined reply from showing a card type.
                m_strctResp.CardType = String.Empty;

                // TryParse writes 0 on failure, so the fallback must overwrite it. For example,
                // TransTO "abc" or "" gives 130000 ms, and "90000" gives 90000 ms.
                if(!Int32.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 130000;
                }

                // InitComComponent throws a plain Exception, not a SocketException. It passes this
                // catch and reaches the outer catch-all as code "-1" with its message.
                try
                {
                    InitComComponent();
                }
                catch (SocketException ex)
                {
                    // Only a socket error paired with TimedOut returns early with code "200". Any
                    // other SocketException here is caught and dispatch goes on.
                    if (ex.ErrorCode == 10060 && ex.SocketErrorCode == SocketError.TimedOut)
                    {
                        m_strctResp.ResponseCode = "200";
                        m_strctResp.Verbiage = "The payment terminal is not responding";
                        // CompType holds the terminal host and SerialPort its port;
                        // CommSendReceive builds the URL from the same pair.
                        PayLLogger.WriteCommMsg("TD_NOIRE.ProcessMessage: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort +
                                                "The payment terminal is not responding", m_intLogProc, 1);
                        return WriteTransResult();
                    }
                }

                // Action codes: "00" purchase, "10" refund, "30" void, "29" ping, "24" terminal
                // initialize. Matching is exact string comparison.
                switch (m_strctReq.Action)
                {
                    case "00":
                        ProcessPurchase();
                        break;
                    case "10":
                        ProcessRefund();
                        break;
                    case "30":
                        ProcessVoid();
                        break;
                    case "29":
                        if (SendPingTrans()) // Returns success only if no exception found
                        {
                            m_strctResp.ResponseCode = "0";
                            m_strctResp.Verbiage = String.Empty;
                        }
                        break;
                    case "24":
                        InitializeTerminal();
                        break;

                    // An unmatched code makes no terminal call; for example "99" yields "-1" and
                    // "Unsupported functionality: 99".
                    default:
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                        break;
                }

            }
            catch (SocketException ex)
            {
                // A SocketException with any other error code leaves m_strctResp as the handler
                // left it.
                if (ex.ErrorCode == 10060)
                {
                    m_strctResp.ResponseCode = "200";
                    m_strctResp.Verbiage = ex.Message;
                }
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
            
            return WriteTransResult();
        }

        /// <summary>
        /// The only link check: "SERIAL" is rejected, and every other CompType value is used as the
        /// HTTP host name.
        /// </summary>
        private void InitComComponent()
        {
            
            if (m_strctReq.CompType == "SERIAL")
            {
                 
                 throw new Exception("Communication type is not support");
            }
        }


        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }
        
        /// <summary>
        /// Builds the TranId attribute. When there is no invoice, or Program._UseSuppliedTrans is
        /// off, the message identifier is left-padded to 7 and its last 7 characters are kept. For
        /// example, "42" gives "0000042" and "123456789" gives "3456789". Otherwise the invoice is
        /// cut to its first 10 characters.
        /// </summary>
        private string ParseTransID(string MessageIdentifier)
        {
            string strTransID;

            if((m_strctReq.InvoiceNumber.Length == 0) |
                !Program._UseSuppliedTrans)
            {
                strTransID = m_strctReq.MessageIdentifier.ToString().PadLeft(7, '0');
                strTransID = strTransID.Substring(strTransID.Length - 7);
            }
            else if (m_strctReq.InvoiceNumber.Length > 10)
            {
                strTransID = m_strctReq.InvoiceNumber.Substring(0,10);
            }
            else
            {
                strTransID = m_strctReq.InvoiceNumber;
            }

            return strTransID;
        }

        /// <summary>
        /// Converts the request message invoice number to the supplied string or an empty string to hort
        /// </summary>
        /// <returns>String to be hort'ed</returns>
        private string GetInvoiceNumber()
        { 
            // Uses the same 10-character cut as ParseTransID. For example, a 12-character invoice
            // sends only its first 10 characters, and an empty invoice adds no element at all.
            string strInvoice;

            if (m_strctReq.InvoiceNumber.Length == 0)
            {
                strInvoice = "";
            }
            else if (m_strctReq.InvoiceNumber.Length > 10)
            {
                strInvoice = "<Invoice>" + m_strctReq.InvoiceNumber.Substring(0,10) + "</Invoice>";
            }
            else
            {
                strInvoice = "<Invoice>" + m_strctReq.InvoiceNumber + "</Invoice>";
            }

            return strInvoice;
        }

        /// <summary>
        /// Determines what the printing variable to hort is
        /// </summary>
        /// <returns>String to be hort'ed</returns>
        private string PrintReceipt()
        {
            // The flag is read on each call, so changing Program._DisableReceiptPrinting affects
            // the next request.
            string strReceipt;
            if (Program._DisableReceiptPrinting)
            {
                strReceipt = "<Receipt>0</Receipt>";
            }
            else
            {
                strReceipt = "<Receipt>1</Receipt>";
            }

            return strReceipt;
        }

        /// <summary>
        /// The amount is sent as the absolute integer value, so "-1500" goes out as 1500. A
        /// non-integer amount throws in Int32.Parse and is caught here as "-1" before anything is
        /// sent.
        /// </summary>
        private void ProcessPurchase()
        {
            string strData = string.Empty;

            try
            {
                strData = @"<Request Type=""Purchase"" TranId=""" + ParseTransID(m_strctReq.MessageIdentifier) + @""" " + TERMINAL_MSG_VERSION +
                            "><Amount>" + Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString() + "</Amount>" + GetInvoiceNumber() + PrintReceipt() +
                          "</Request>";

                CommSendReceive(strData, "cgi-bin/cardpayment", WebReqMethod.POST, "text/xml");
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Same request shape as ProcessPurchase with Type="Refund"; the sign of the amount is
        /// dropped the same way.
        /// </summary>
        private void ProcessRefund()
        {
            string strData = string.Empty;

            try
            {
                strData = @"<Request Type=""Refund"" TranId=""" + ParseTransID(m_strctReq.MessageIdentifier) + @""" " + TERMINAL_MSG_VERSION +
                          "><Amount>" + Math.Abs(Int32.Parse(m_strctReq.Amount)).ToString() + "</Amount>" + GetInvoiceNumber() + PrintReceipt() +
                          "</Request>";

                CommSendReceive(strData, "cgi-bin/cardpayment", WebReqMethod.POST, "text/xml");
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// A void sends no amount. The original trace number fills Trace, and VoidOrigSeqNumber
        /// fills Last4DigitsOfPan, which is the same four-digit tail that ParseBankResponse stores
        /// in SequenceNumber.
        /// </summary>
        private void ProcessVoid()
        {
            string strData = string.Empty;

            try
            {
                strData = @"<Request Type=""Void"" TranId=""" + ParseTransID(m_strctReq.MessageIdentifier) + @""" " + TERMINAL_MSG_VERSION +
                          @"><Trace>" + m_strctReq.VoidOrigTraceNumber + @"</Trace><Last4DigitsOfPan>" + m_strctReq.VoidOrigSeqNumber + 
                          "</Last4DigitsOfPan>" + GetInvoiceNumber() + PrintReceipt() + "</Request>";

                CommSendReceive(strData, "cgi-bin/cardpayment", WebReqMethod.POST, "text/xml");
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Sends a GET to the terminal root with parsing off, so only reachability and a non-empty
        /// body are checked. An empty body does not throw: CommSendReceive writes "-1", this method
        /// still returns true, and ProcessMessage then sets code "0".
        /// </summary>
        private bool SendPingTrans()
        {
            bool pingResult = false;
            try
            {
                CommSendReceive(String.Empty, String.Empty, WebReqMethod.GET, "text/html",false);
                pingResult = true;
            }
            catch 
            { }

            if (!pingResult)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Asks the terminal to load settings from the configured TMS host and port. Date is the
        /// local time as yyyyMMddHHmmss and clearmem is always "no". Failures are recorded in
        /// m_strctResp and are not thrown.
        /// </summary>
        private bool InitializeTerminal()
        {
            try
            {
                if (String.IsNullOrEmpty(m_TMSHortIP) || m_TMSHortPort == 0)
                {
                    throw new Exception("TMS initialize parameter is not setup");
                }

                string strData = "terminalid=" + m_strctReq.CustomValue.TerminalUsageAuthKey + 
                                 "&ip=" + m_TMSHortIP + "&port=" + m_TMSHortPort + 
                                 "&date=" + DateTime.Now.ToString("yyyyMMddHHmmss") + "&clearmem=no";

                // ParseResp keeps its default of true, so the terminal's XML reply fills
                // m_strctResp like a payment reply.
                CommSendReceive(string.Empty, @"cgi-bin/admin/initialize?" + strData, WebReqMethod.GET, "text/xml");

            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }

            return true;
        }

        private void CommSendReceive(string strTaskMsg, string UrlResrcPath, WebReqMethod ReqMethod, string ContentType = "text/xml", bool ParseResp = true)
        {
            string strRetMsg = "";

            try
            {
                string strFullUrl;
                strFullUrl = @"http://" + m_strctReq.CompType + ":" + m_strctReq.SerialPort + @"/" + UrlResrcPath;

                PayLLogger.WriteCommMsg("TD_Noire.CommSendReceive: IP Address: " + m_strctReq.CompType +
                    " Message to send: " + strFullUrl + "  Message: " + strTaskMsg, m_intLogProc, 1);

                HttpWebRequest httpReq = (HttpWebRequest)WebRequest.Create(strFullUrl);
                // One value covers both opening the request stream and waiting for the response.
                httpReq.Timeout = intTransTOMiliSec;
                httpReq.Method = (ReqMethod == WebReqMethod.POST) ? "POST" : "GET";
                httpReq.ContentType = ContentType;

                // TerminalAuthKey must be "user:password" with exactly one colon, or an
                // ArgumentException is thrown. The user part is lowercased before encoding, so
                // "Admin:pw" is sent as Base64 of "admin:pw".
                if (!string.IsNullOrWhiteSpace(m_strctReq.CustomValue.TerminalAuthKey))
                {
                    string[] credentials = m_strctReq.CustomValue.TerminalAuthKey.Split(':');
                    if (credentials.Length != 2)
                    {
                        throw new System.ArgumentException("Invalid authentication setting value");
                    }
                    string encodedAuth = System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(credentials[0].ToLower() + ":" + credentials[1]));

                    httpReq.Headers.Add("Authorization: Basic " + encodedAuth);
                    // The header is added by hand, so it goes out on the first request without
                    // waiting for a challenge.
                    httpReq.PreAuthenticate = true;
                }

                // For GET the message text is not sent at all; only the URL carries data.
                if (ReqMethod == WebReqMethod.POST)
                {
                    using (Stream postStream = httpReq.GetRequestStream())
                    {
                        // ASCII encoding turns any non-ASCII character, for example in an invoice,
                        // into '?'.
                        byte[] byteArray = Encoding.ASCII.GetBytes(strTaskMsg);
                        postStream.Write(byteArray, 0, byteArray.Length);
                    }

                    PayLLogger.WriteCommMsg("TD_Noire.CommSendReceive: Request response : " + m_strctReq.CompType + ":" + m_strctReq.SerialPort +
                        " Post action complete. Retrieving response", m_intLogProc, 1);
                }

                // Retrieve response....
                using (HttpWebResponse httpResp = (HttpWebResponse)httpReq.GetResponse())
                {
                    // GetResponse throws a WebException for error statuses by itself. This check
                    // also rejects other non-200 replies, such as 204, using the status
                    // description as the message.
                    if (httpResp.StatusCode == HttpStatusCode.OK)
                    {
                        using (StreamReader stResp = new StreamReader(httpResp.GetResponseStream()))
                        {
                            strRetMsg = stResp.ReadToEnd();
                        }
                    }
                    else
                    {
                        throw new Exception(httpResp.StatusDescription);
                    }
                }

                PayLLogger.WriteCommMsg("TD_Noire.CommSendReceive: Request response : " + m_strctReq.CompType + ":" + m_strctReq.SerialPort +
                    " Message received: " + strRetMsg, m_intLogProc, 1);


                //// Convert string to class
                if (strRetMsg != null && strRetMsg.Length > 0)
                {
                    // With ParseResp false, any non-empty body counts as success and m_strctResp
                    // is left untouched.
                    if (ParseResp)
                    {
                        ParseBankResponse(strRetMsg);
                    }
                }
                else
                {
                    // An empty body does not throw; it is reported only through the response
                    // fields.
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch
            {
                // A bare throw keeps the original stack trace for the caller's catch.
                throw;
            }
        }

        /// <summary>
        /// Maps the terminal's three-digit status to text. An unlisted code uses the host message
        /// when given; for example, "777" with null gives "Unknown error code 777".
        /// </summary>
        private string ParseError(string strErrorCode, string strHostMsg)
        {
            switch (strErrorCode)
            {
                case "050": return "Invalid Request – Format Error";
                case "051": return "Invalid Request – Missing Mandatory Data";
                case "052": return "Invalid Request – Unsupported Type";
                case "053": return "Invalid Request – Unsupported version";
                case "054": return "Invalid Request – Invalid Data";
                case "055": return "Terminal Busy";
                case "099": return "Invalid Request - Other";
                case "100": return "Transaction not accepted due to terminal conditions";
                case "101": return "Transaction Not Completed due to communication failures";
                case "102": return "Transaction Not Completed due to other reasons";
                case "103": return "Transaction/Function cancelled or timed out";
                case "109": return "Transaction not completed due to open Pre-Auth";
                case "201": return "Transaction Online Declined";
                case "202": return "Transaction Offline Declined";
                case "204": return "Transaction Reversed Due To Premature Card Removal";
                case "205": return "Transaction Reversed due to MAC failure";
                case "210": return "Transaction Not Completed due to exceeding allowed limit (Pre-Auth related)";
                case "250": return "Request Rejected – No Matching Record";
                case "251": return "Required additional input was not provided EPOS (Transaction was terminated)";
                case "252": return "Required additional EPOS input was provided but invalid (Transaction was terminated)";
                case "999": return "Additional Input Request";
                default: return (String.IsNullOrEmpty(strHostMsg) ? "Unknown error code " + strErrorCode : strHostMsg);
            }
        }

        /// <summary>
        /// Only the exact string "000" counts as approved; null, "0" or "000 " with a trailing
        /// space do not.
        /// </summary>
        private bool TransStatusIsApproved(string strStatus)
        {
            return (strStatus == "000"); // TD specs only 000 is ok.
        }

        private bool TransStatusIsNotComplete(string strStatus)
        {
            return (strStatus != "000"); // Pos Spec only says 000 is ok.
        }

        /// <summary>
        /// Accepts either an XML Response document or a plain "response=NNN" line. Only the XML
        /// form fills the card, EMV and date fields.
        /// </summary>
        private void ParseBankResponse(string strRespData)
        {
            try
            {
                // Create an instance of the XmlSerializer class;
                // specify the type of object to be deserialized.
                Response xmlResponse = new Response();
                XmlSerializer serializer = new XmlSerializer(typeof(Response));

                using (TextReader reader = new StringReader(strRespData))
                {
                    try
                    {
                        // Use the Deserialize method to restore the object's state.
                        xmlResponse = (Response)serializer.Deserialize(reader);
                    }
                    catch
                    {
                        // The prefix test ignores case and Substring(9) skips the nine characters
                        // of "response="; for example, "Response=055" gives "Terminal Busy". Any
                        // other unreadable body goes on with an empty Response whose null Date
                        // makes the date step throw, and the caller turns that into "-1".
                        if (strRespData.ToLower().StartsWith(@"response="))
                        {
                            string strRespCode = strRespData.Substring(9).TrimEnd();
                            if (TransStatusIsApproved(strRespCode))
                            {
                                m_strctResp.ResponseCode = "0";  // Ok
                            }
                            else
                            {
                                m_strctResp.ResponseCode = "-1";
                                m_strctResp.Verbiage = ParseError(strRespData.Substring(9).TrimEnd(),null);
                            }
                            return;
                        }
                    }
                }

                try
                {
                    // An eight-digit yyyyMMdd value is re-rendered as dd/MM/yyyy. If parsing
                    // fails, the raw text just gets slashes inserted after its second and fourth
                    // characters.
                    m_strctResp.TransDate = (DateTime.ParseExact(xmlResponse.Date.Trim().Insert(4, @"/").Insert(7, @"/"), "yyyy/MM/dd", null)).ToString("dd/MM/yyyy");
                }
                catch
                {
                    m_strctResp.TransDate = xmlResponse.Date.Trim().Insert(2, @"/").Insert(5, @"/");
                }
                try
                {
                    // Expects HHmmss; for example, "143005" becomes "14:30:05". Invalid input
                    // keeps the raw digits with colons inserted at the same places.
                    m_strctResp.TransTime = (DateTime.ParseExact(xmlResponse.Time.Trim().Insert(2, @":").Insert(5, @":"), "HH:mm:ss", null)).ToString("HH:mm:ss");
                }
                catch
                {
                    m_strctResp.TransTime = xmlResponse.Time.Trim().Insert(2, @":").Insert(5, @":");
                }

                m_strctResp.Tip = xmlResponse.TipAmount;
                m_strctResp.ApprovedAmount = xmlResponse.TotalAmount;
                m_strctResp.CardNumber = xmlResponse.AccountNumber;
                m_strctResp.CardExpirationDate = xmlResponse.CardExpDate;
                m_strctResp.CustomerName = xmlResponse.CardholderName;
                // Only "2" selects French; a null, missing or any other code gives "ENG".
                if(xmlResponse.CardLanguageCode == @"2")
                {
                    m_strctResp.Language = @"FRA";
                }
                else
                {
                    m_strctResp.Language = @"ENG";
                }
                m_strctResp.InvoiceNo = xmlResponse.Invoice;
                m_strctResp.CardEntryMode = ResolveCardEntryMode(xmlResponse.CardEntryMethod); // M-Manual,I-Chip,S-Swipe,C-Contactless,O-Other
                m_strctResp.EmvAid = xmlResponse.EmvAID;
                m_strctResp.EmvTvr = xmlResponse.EmvTVR;
                m_strctResp.EmvName = xmlResponse.EmvAppName;
                m_strctResp.EmvTsi = xmlResponse.EmvTSI;
                m_strctResp.AuthCode = xmlResponse.AuthCode;
                m_strctResp.HostRespCode = xmlResponse.RRN;
                m_strctResp.Trace = xmlResponse.Trace;
                // Stored as the text "True" or "False", not a bool; only an exact "Y" counts as
                // required.
                m_strctResp.SignatureReq = (xmlResponse.SignatureRequired == @"Y" ? "True" : "False");
                m_strctResp.TerminalID = xmlResponse.TerminalID;
                m_strctResp.MerchantID = xmlResponse.MerchantNumber;
                m_strctResp.EMVAc = xmlResponse.EmvAC;
                m_strctResp.EMVAcType = xmlResponse.EmvAcType;
                m_strctResp.EMVAIP = xmlResponse.EmvAIP;
                m_strctResp.EMVAppLabel = xmlResponse.EmvAppLabel;
                m_strctResp.EMVATC = xmlResponse.EmvATC;
                m_strctResp.EMVCMVR = xmlResponse.EmvCVMR;
                m_strctResp.EMVIACDF = xmlResponse.EmvIACDF;
                m_strctResp.EMVIACDN = xmlResponse.EmvIACDN;
                m_strctResp.EMVIACOL = xmlResponse.EmvIACOL;
                m_strctResp.EMVIAD = xmlResponse.EmvIAD;
                m_strctResp.EMVPS = xmlResponse.EmvPS;
                m_strctResp.EMVRFIDTTQ = xmlResponse.EmvRFIDTTQ;
                m_strctResp.EmvRFIDCTQ = xmlResponse.EmvRFIDCTQ;
                m_strctResp.EMVUPD = xmlResponse.EmvUPD;
                m_strctResp.Account = ResolveAccountType(xmlResponse.AccountType);
                m_strctResp.HostCardEntryCode = xmlResponse.CardEntryMethod;
                m_strctResp.HostStatusMerch = xmlResponse.TranStatusMerch;
                m_strctResp.HostCardType = xmlResponse.CardBrand;
                m_strctResp.HostStatusCust = xmlResponse.TranStatusCust;
                // CvmResult is only ever set to "1" here. Without a "Y" it keeps whatever it held
                // before.
                if (xmlResponse.PinVerified == @"Y")
                    m_strctResp.CvmResult = @"1";

                // Keeps the last four characters of the account number; for example, "****1234"
                // gives "1234". Shorter values leave SequenceNumber unchanged.
                if (!String.IsNullOrEmpty(xmlResponse.AccountNumber))
                {
                    if(xmlResponse.AccountNumber.Length >= 4)
                        m_strctResp.SequenceNumber = xmlResponse.AccountNumber.Substring(xmlResponse.AccountNumber.Length - 4);
                }

                // Approval also derives CardType, using the CardNumber copied above as the
                // fallback for number-based detection.
                if (TransStatusIsApproved(xmlResponse.ResponseCode))
                {
                    m_strctResp.ResponseCode = "0";  // Ok
                    m_strctResp.CardType = ParseCardType(xmlResponse.CardBrand,m_strctResp.CardNumber);
                }
                else
                {
                    // Status "999" with reason "VoiceReferral" is passed through as "999", with
                    // the phone number to call placed in Verbiage.
                    if (xmlResponse.ResponseCode == "999" && xmlResponse.PosInput.Reason == "VoiceReferral")
                    {
                        // Offline voice referral
                        m_strctResp.ResponseCode = "999";
                        m_strctResp.Verbiage = xmlResponse.PosInput.PhoneNumber;
                    }
                    else
                    {
                        m_strctResp.ResponseCode = "-1";
                        // HostResponseCode is passed as the fallback text, so unlisted statuses
                        // show the host's own value.
                        m_strctResp.Verbiage = ParseError(xmlResponse.ResponseCode, xmlResponse.HostResponseCode);
                    }
                }
            
            }
            catch
            {
                throw;
            }
        }

        private string ParseCardType(string strCardName, string strCardNo)
        {
            // A null, empty or blank brand gives UNKNOWN, and unrecognized
            // codes fall back to number-based detection.
            if (String.IsNullOrWhiteSpace(strCardName))
                return "UNKNOWN";

            // Matching is exact and case-sensitive, so "vi" or " VI" is not matched here and goes
            // to the number-based lookup.
            switch (strCardName)
            {
                case "VI" : return "VISA";
                case "MC" : return "M/C";
                case "AM" : return "AMEX";
                case "DS" : return "DISCOVER";
                case "UP" : return "UNIONPAY";
                case "DP" : return "DEBIT";
                default : return new clsUtility().ParseCardTypeByNum(strCardNo);
            }
        }

        /// <summary>
        /// Input is trimmed before matching; for example, " CO " maps to "I". Null, empty and
        /// unknown codes all give "O".
        /// </summary>
        private string ResolveCardEntryMode(string strMsgData)
        {
            // returns expected data type for the hort message
            if (!string.IsNullOrEmpty(strMsgData))
            {
                switch (strMsgData.Trim())
                {
                    case "S":
                    case "SO":
                        return "S"; //Swiped
                    case "C":
                    case "CO":
                        return "I"; //Inserted
                    case "RF":
                        return "C"; //Contactless
                    case "M":
                        return "M"; //Manual
                    default:
                        return "O"; //Other
                }
            }
            return "O";
        }

        /// <summary>
        /// "S" gives "1" and "C" gives "2", after trimming. Null, empty or whitespace-only input
        /// gives null, and any other text gives "0".
        /// </summary>
        private string ResolveAccountType(string strMsgData)
        {
            // returns expected data type for the host message
            if (!string.IsNullOrEmpty(strMsgData))
            {
                switch (strMsgData.Trim())
                {
                    case "S":
                        return "1";
                    case "C":
                        return "2";
                    default:
                        if (strMsgData.Trim().Length == 0)
                            return null;
                        else
                            return "0";
                }
            }
            return null;
        }

        /// <summary>
        /// Nothing to release: the request and response objects hold no handles, and the web
        /// objects are closed by using blocks.
        /// </summary>
        public void Dispose()
        {
            
        }
    }
}
