/*
 * Turns one XML transaction request into HTTP GET calls to a payment terminal on the network and
 * returns the serialized result. ProcessMessage deserializes the request into _request and picks a
 * handler by the action code. Each handler builds a "<request>" XML string that CommSendReceive or
 * MenuSendReceive places in the query string of a URL on the terminal's host and port. Replies are
 * parsed into the shared _response object, which WriteTransResult serializes. A 403 reply within
 * 30 seconds of the previous message finishing causes one delayed retry, and a timed-out
 * transaction call is followed by a Status query to learn its outcome.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using System.Security;
using ZenbeVia;
using PayLTool;
using System.Threading;

namespace Calmevik
{
    /// <summary>
    /// Every method reads and writes the same instance fields, so two ProcessMessage calls running
    /// at once on one instance would share _request, _response and the retry and recovery flags.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Set by CommSendReceive when a transaction call that is not a Status query times out;
        /// ProcessMessage checks it after its retry loop and then sends a Status query.
        /// </summary>
        private bool _attemptRecovery;
        /// <summary>
        /// Written only in the non-timeout WebException branch of CommSendReceive, and read by
        /// SendPingTrans.
        /// </summary>
        private bool _noReply; // the last failed terminal call got no HTTP reply at all
        /// <summary>
        /// Created once per instance and reused by every ProcessMessage call; DeSerializeXMLRequest
        /// fills it from the incoming XML.
        /// </summary>
        private ProcessorRequestParamCrDB _request = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Shared result that handlers and parsers write into and WriteTransResult serializes.
        /// Fields a call does not write keep their earlier values, and only CardType is cleared at
        /// the start of ProcessMessage.
        /// </summary>
        private ProcessorResponseParam _response = new ProcessorResponseParam();
        /// <summary>
        /// GetCardType compares this, upper-cased, with "CAN"; a match skips the payment type
        /// choice entirely.
        /// </summary>
        internal string _countryCode;
        /// <summary>
        /// GetCardType uses these bits only when the request's CardType is neither CR nor DB:
        /// exactly one bit set picks that type, and both bits or neither bit set shows the
        /// Credit/Debit menu.
        /// </summary>
        internal int _futureFlags = 0x03;  // DEBIT flag (0x02) and CREDIT flag (0x01) - PayLiteMirenoLib
        /// <summary>
        /// Six-digit invoice taken from MessageIdentifier in ProcessMessage; ProcessPurchase sends
        /// it as both InvNum and RefId.
        /// </summary>
        private string _invoiceNumber = string.Empty;
        /// <summary>
        /// Passed with level 1 to each PayLLogger.WriteCommMsg call that logs the URL sent or the
        /// data received.
        /// </summary>
        internal int _logProcessing;
        /// <summary>
        /// Port parsed from _request.SerialPort and placed in every terminal URL.
        /// </summary>
        private int _port;
        /// <summary>
        /// Value sent in the PaymentType element. It starts as "Card" and is overwritten by
        /// GetCardType or the EBT handlers; when neither changes it, the previous value is sent,
        /// including in the Status query of recovery.
        /// </summary>
        private string _paymentType = "Card";
        /// <summary>
        /// Milliseconds taken from TransTO, or 24 hours when it does not parse. Transaction calls
        /// wait 10 seconds less than this; menu, input and receipt calls wait the full value.
        /// </summary>
        private int _transactionTimeoutMS;
        /// <summary>
        /// Set when a terminal call gets HTTP 403 less than 30 seconds after the previous message
        /// finished.
        /// </summary>
        private bool _retryRequest;
        private DateTime _requestStartTime;
        /// <summary>
        /// It starts at construction time, so the first call measures from when the object was
        /// created; ProcessMessage updates it just before returning.
        /// </summary>
        private DateTime _lastRequestDateTime = DateTime.Now;  // Used to calc 30 second timeout for cloud devcices 

        #region Public class methods
        /// <summary>
        /// contructor to initialize
        /// </summary>
        public RequestProcessing() { }

        
        #endregion

        #region PayLite member objects
        /// <summary>
        /// Set to "-1" when a SERIAL request is rejected; no other method here writes it.
        /// </summary>
        public string TokenID { get; set; }
        #endregion
        /// <summary>
        /// Holds no resources of its own; each HTTP response is disposed inside the method that
        /// opened it.
        /// </summary>
        public void Dispose() { }
        /// <summary>
        /// Exceptions raised inside the try become response code "104" with the exception message
        /// rather than being thrown, so the caller receives response XML.
        /// </summary>
        public string ProcessMessage(string transRequestXml)
        {
            _requestStartTime = DateTime.Now;
            // Counts passes through the loop so that a request is resent at most once.
            int retryCount = 0;
            try
            {
                // Any exception from here, or from parsing SerialPort below, lands in the outer
                // catch as code "104".
                _request.DeSerializeXMLRequest(transRequestXml);
                // CompType is used as the host part of every terminal URL, so a value of "SERIAL"
                // is refused with "-1" before any call is made.
                if (_request.CompType == "SERIAL")
                {
                    _response.ResponseCode = "-1";
                    _response.Verbiage = "Invalid terminal communcation type";
                    TokenID = "-1";
                    return WriteTransResult();
                }
                // Int32.Parse throws on a missing or non-numeric SerialPort, which ends the
                // request with code "104".
                _port = Int32.Parse(_request.SerialPort);
                // Example: TransTO "60000" gives 60000 ms, so transaction calls time out after
                // 50000 ms; an empty or non-numeric value falls back to 24 hours.
                if (!Int32.TryParse(_request.TransTO, out _transactionTimeoutMS))
                {
                    _transactionTimeoutMS = 86400000; //24 HOURS
                }
                // Cleared because the parsers set CardType only on approval, so a card type from
                // an earlier message on this instance would otherwise be reported again.
                _response.CardType = string.Empty;
                // Reset before the loop so that only a 403 received during this message can
                // trigger the retry.
                _retryRequest = false;
                //we need 6 digit invoice number using leading 0
                //strip off the leading 00000008 should give Invoice #
                _invoiceNumber = _request.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                // Runs the handler once, plus at most one more time: a second pass happens only
                // when the first left response code "-1" with _retryRequest set.
                do
                {
                    // Action codes that are not listed fall to default and return "-1" with the
                    // code in the message.
                    switch (_request.Action)
                    {
                        case "00"://Purchase 
                            // IsEBT routes purchase, refund and void to handlers that set
                            // PaymentType from EBTType instead of asking for credit or debit.
                            if (_request.IsEBT)
                            {
                                ProcessEBTPurchase();
                            }
                            else
                            {
                                ProcessPurchase();
                            }
                            break;
                        case "10"://Refund 
                            if (_request.IsEBT)
                            {
                                ProcessEBTRefund();
                            }
                            else
                            {
                                ProcessRefund();
                            }
                            break;
                        case "30"://Void 
                            if (_request.IsEBT)
                            {
                                ProcessEBTVoid();
                            }
                            else
                            {
                                ProcessVoid();
                            }
                            break;
                        case "29": // ping   
                            // On failure SendPingTrans has already written "-1" and its own
                            // message, so only success needs handling here.
                            if (SendPingTrans())
                            {
                                // Any reply counts as success, so code "0" and empty text
                                // overwrite whatever ParseResponse wrote from the index.html
                                // reply.
                                _response.ResponseCode = "0";
                                _response.Verbiage = string.Empty;
                            }
                            break;
                        case "51"://Batch close 
                            // Settlement replies go through ParseSettlementResponse, which keeps
                            // the terminal's own ResultCode on failure.
                            ProcessBatchClose();
                            break;
                        // Menu, input and receipt go through MenuSendReceive, which has no timeout
                        // recovery.
                        case "41":// Menu
                            ProcessMenu();
                            break;
                        case "42":// Input
                            ProcessInput();
                            break;
                        case "43":// Receipt
                            ProcessReceipt();
                            break;
                        case "05":// Tip Adjustment
                            // Tip adjust refers to an earlier sale by OrigInvNum, OrigLast4 and
                            // VoidOrigAthCode rather than by the current invoice.
                            ProcessTipAdjust();
                            break;
                        default:
                            _response.ResponseCode = "-1";
                            _response.Verbiage = "Unsupported functionality: " + _request.Action;
                            break;
                    }
                    // Retries only when all three hold: this is the first pass, the result is
                    // "-1", and a 403 set _retryRequest. Other failures, approvals and declines
                    // leave the loop at once.
                    if ((retryCount == 0) &&
                        (_response.ResponseCode == "-1") && _retryRequest)
                    {
                        retryCount++;
                        // Waits as long as has passed since the previous message finished, capped
                        // at 30 s. Example: the previous message ended 12 s ago, so the sleep
                        // lasts about 12 s and the resend goes out roughly 24 s after that
                        // message. The cast drops fractional milliseconds.
                        Thread.Sleep(Math.Min(30000, (int)DateTime.Now.Subtract(_lastRequestDateTime).TotalMilliseconds));
                    }
                    else
                    {
                        break; // Exit loop - to allow batch recovery
                    }
                }
                while (true);
                // Runs after the loop, so a timeout on either pass leads to one Status query whose
                // parsed reply replaces the result. Exceptions from recovery are not caught inside
                // it and become code "104".
                if (_attemptRecovery)
                {
                    ProcessTransactionRecovery();
                }
            }
            catch (Exception ex)
            {
                // Code "104" covers exceptions that escape the handlers: deserialization, port
                // parsing, invoice extraction on a null MessageIdentifier, and recovery.
                _response.ResponseCode = "104";
                _response.Verbiage = ex.Message;
            }
            // Updated on every exit except the SERIAL rejection, which returns earlier.
            _lastRequestDateTime = DateTime.Now; // Saved so pause in retried requests can be calc'd
            return WriteTransResult();
        }
        #region Private class methods
        /// <summary>
        /// Replaces every occurrence of the trimmed terminal auth key with "****" so URLs can be
        /// logged. The text is returned unchanged when it is empty or when the key is blank.
        /// </summary>
        private string MaskAuthKey(string text)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(_request.CustomValue.TerminalAuthKey))
            {
                return text;
            }
            string authKey = _request.CustomValue.TerminalAuthKey.Trim();
            // Requests send the trimmed key, so masking the untrimmed value would miss it when it
            // carries spaces. A key of only spaces trims to empty, and string.Replace throws on an
            // empty old value, so the length check guards that case.
            return authKey.Length > 0 ? text.Replace(authKey, "****") : text;
        }
        /// <summary>
        /// Sends one HTTP request to the terminal and passes a non-empty reply to ParseResponse, or
        /// to ParseSettlementResponse when isSettlement is set. isRecall marks the Status query of
        /// recovery: it gets a 7 s timeout, and a timeout on it is reported as an error instead of
        /// starting another recovery. Results go into _response and the flags _attemptRecovery,
        /// _noReply and _retryRequest rather than into a return value.
        /// </summary>
        private void CommSendReceive(string type, string path, Dictionary<string, string> parameters = null, bool isSettlement = false, bool isRecall = false)
        {
            string strDataReceived = "";
            try
            {
                string queryString = string.Empty;
                string url;
                // Builds "?k1=v1&k2=v2" from the pairs. Keys and values are appended without URL
                // encoding, so callers encode characters themselves, for example %22 for a double
                // quote and Uri.EscapeDataString for request text.
                if (parameters != null)
                {
                    foreach (KeyValuePair<string, string> item in parameters)
                    {
                        queryString += "&" + item.Key + "=" + item.Value;
                    }
                    if (!string.IsNullOrEmpty(queryString))
                    {
                        // Example: pairs A=1 and B=2 build "&A=1&B=2", which becomes "?A=1&B=2";
                        // no pairs leave the query empty.
                        queryString = queryString.Remove(0, 1).Insert(0, "?");
                    }
                }

                // 12/12/23 Version 5.21.6.6 Added GMX v1 with WIFI support to existing Calmevik C106-77 v2
                if (_request.SerialPort == "80")
                {
                    // When the request's port text is exactly "80", the path gets a "spin/"
                    // prefix, so cgi.html becomes spin/cgi.html.
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, _logProcessing, 1);
                }
                url = string.Format("http://{0}:{1}/{2}{3}", _request.CompType, _port.ToString(), path, queryString);

                // The query string carries the auth key, so the URL is masked before logging; the
                // reply logged below is written unmasked.
                PayLLogger.WriteCommMsg("Calmevik.CommSendReceive: IP Address: " + _request.CompType+ ":" + _request.SerialPort + " Message to send: " + MaskAuthKey(url), _logProcessing, 1);
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);

                if (isRecall)
                {
                    // Status queries use a fixed 7 s, independent of TransTO, so recovery returns
                    // quickly.
                    req.Timeout = 7000;
                }
                else
                {
                    // Transaction calls stop 10 s before TransTO runs out. Example: TransTO 60000
                    // gives 50000 ms, and the 24-hour default gives 86390000 ms.
                    req.Timeout = _transactionTimeoutMS - 10000; //timeout 10 seconds before POS
                }
                req.Method = type;
                // No body is sent; all request data travels in the query string.
                req.ContentLength = 0;
                req.PreAuthenticate = true;

                using (HttpWebResponse response = (HttpWebResponse)req.GetResponse())
                {
                    // GetResponse raises WebException for error statuses. This check rejects any
                    // other non-200 status, and the general catch below logs the
                    // ApplicationException and rethrows it.
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(
                            string.Format("Terminal request failed. Received HTTP status code {0}", response.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        strDataReceived = sr.ReadToEnd();
                    }
                }
                PayLLogger.WriteCommMsg("Calmevik.CommSendReceive: IP Address: " + _request.CompType + ":" + _request.SerialPort + " Message received: " + strDataReceived, _logProcessing, 1);

                // An empty body counts as a failed call with "-1" and is not parsed.
                if (strDataReceived != null && strDataReceived.Length > 0)
                {
                    if (!isSettlement)
                    {
                        ParseResponse(strDataReceived);
                    }
                    else
                    {
                        ParseSettlementResponse(strDataReceived);
                    }
                }
                else
                {
                    _response.ResponseCode = "-1";
                    _response.Verbiage = "No valid response received";
                }
            }
            catch (WebException wex)
            {
                PayLLogger.WriteCommMsg(string.Format(
                    "Calmevik.CommSendReceive: WebException processing request => {0}", wex.ToString()));
                // A timeout on a transaction call leaves _response untouched and only flags
                // recovery, so the outcome comes from the later Status query. Every other web
                // failure, and a timeout on a Status query, becomes "-1" with the exception
                // message.
                if (!isRecall && wex.Status == WebExceptionStatus.Timeout)
                {
                    PayLLogger.WriteCommMsg("Calmevik.CommSendReceive: Transaction timeout, attempting recovery");
                    _attemptRecovery = true;
                }
                else
                {
                    _response.ResponseCode = "-1";
                    _response.Verbiage = wex.Message;
                    // A null Response means no HTTP reply arrived at all, such as when the
                    // connection was refused.
                    _noReply = (wex.Response == null);
                    if (!isRecall && (wex.Response != null))
                    {
                        // A 403 within 30 s of the previous message's end marks the request for
                        // one retry in ProcessMessage. Example: the previous message ended 10 s
                        // ago, so a 403 now sets _retryRequest; after 45 s it would not.
                        if (((HttpWebResponse)wex.Response).StatusCode == HttpStatusCode.Forbidden)
                        {
                            if (DateTime.Now.Subtract(_lastRequestDateTime).TotalSeconds < 30.0)
                            {
                                _retryRequest = true;
                            }
                        }
                    }
                }
                if (wex.Response != null)
                {
                    // Closing the error response releases its connection.
                    wex.Response.Close();
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteCommMsg(string.Format(
                    "Calmevik.CommSendReceive: Exception processing request => {0}", ex.ToString()));
                // Non-web exceptions go back to the calling handler. The Process methods turn them
                // into "-1", while recovery lets them reach the "104" catch in ProcessMessage.
                throw ex;
            }
        }
        /// <summary>
        /// Method to get the card type
        /// </summary>
        /// <returns>Returns card type CR or DB</returns>
        private bool GetCardType()
        {
            // A country of "CAN", in any case, returns at once without setting _paymentType, so
            // the earlier value (initially "Card") is sent.
            if (_countryCode.ToUpper() == "CAN")
            {
                return true;
            }
            // The request's CardType is checked next: "CR" or "DB", in any case, picks the type
            // without asking the customer.
            if (_request.CardType.ToUpper() == "CR")
            {
                _paymentType = "Credit";
                return true;
            }
            if (_request.CardType.ToUpper() == "DB")
            {
                _paymentType = "Debit";
                return true;
            }
            // The flags decide only when exactly one of the two bits is set: 0x01 gives Credit and
            // 0x02 gives Debit. With 0x03 or 0x00 the code drops through to the terminal menu.
            if ((_futureFlags & 0x03) != 0x03)
            {
                if ((_futureFlags & 0x01) == 0x01)
                {
                    _paymentType = "Credit";
                    return true;
                }
                if ((_futureFlags & 0x02) == 0x02)
                {
                    _paymentType = "Debit";
                    return true;
                }
            }

            // Writes the menu into the request so that ProcessMenu can send it; these values
            // replace any menu text the request carried.
            _request.CustomValue.Menu.Title = "Select Payment Type";
            _request.CustomValue.Menu.Items = "<Choice>Credit</Choice><Choice>Debit</Choice>";
            _request.CustomValue.Menu.ItemCount = "2";
            ProcessMenu();
            // Any value other than the exact strings "Credit" and "Debit" becomes "User Cancel"
            // with "-1", and the caller returns without sending the transaction.
            if (_response.MenuChoice == "Credit")
            {
                _paymentType = "Credit";
            }
            else if (_response.MenuChoice == "Debit")
            {
                _paymentType = "Debit";
            }
            else
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = "User Cancel";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Builds its URL the same way as CommSendReceive but serves prompts: it waits the full
        /// _transactionTimeoutMS, parses a non-empty reply with ParseMenuResponse, and has no
        /// recovery. A 403 within 30 s of the previous message still sets _retryRequest.
        /// </summary>
        private void MenuSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            string strDataReceived = "";
            try
            {
                string strParms = string.Empty;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                    {
                        strParms += "&" + item.Key + "=" + item.Value;
                    }
                    if (!(string.IsNullOrEmpty(strParms)))
                    {
                        strParms = strParms.Remove(0, 1).Insert(0, "?");
                    }
                }

                // 12/12/23 Version 5.21.6.6 Added GMX v1 with WIFI support to existing Calmevik C106-77 v2
                if (_request.SerialPort == "80")
                {
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, _logProcessing, 1);
                }
                string strUrl = @"http://" + _request.CompType + ":" + _port.ToString() + "/" + path + strParms;
                PayLLogger.WriteCommMsg("Calmevik.MenuSendReceive: IP Address: " + _request.CompType + ":" + _request.SerialPort + " Message to send: " + MaskAuthKey(strUrl), _logProcessing, 1);
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strUrl);
                // Unlike transaction calls, prompts get the full TransTO value.
                req.Timeout = _transactionTimeoutMS;
                req.Method = type;
                req.ContentLength = 0;
                req.PreAuthenticate = true;

                using (HttpWebResponse response = (HttpWebResponse)req.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(
                            string.Format("Terminal request failed. Received HTTP {0}", response.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        strDataReceived = sr.ReadToEnd();
                    }
                }
                PayLLogger.WriteCommMsg("Calmevik.MenuSendReceive: IP Address: " + _request.CompType + ":" + _request.SerialPort + " Received data: " + strDataReceived, _logProcessing, 1);

                if (strDataReceived != null && strDataReceived.Length > 0)
                {
                    ParseMenuResponse(strDataReceived);
                }
                else
                {
                    _response.ResponseCode = "-1";
                    _response.Verbiage = "No valid response received";
                }
            }
            catch (WebException wex)
            {
                // Timeouts also land here and give "-1"; prompts never set _attemptRecovery or
                // _noReply.
                _response.ResponseCode = "-1";
                _response.Verbiage = wex.Message;
                if (wex.Response != null)
                {
                    if (((HttpWebResponse)wex.Response).StatusCode == HttpStatusCode.Forbidden)
                    {
                        if (DateTime.Now.Subtract(_lastRequestDateTime).TotalSeconds < 30.0)
                        {
                            _retryRequest = true;
                        }
                    }
                    wex.Response.Close();
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Method to parse the Calmevik response
        /// </summary>
        /// <param name="strRespData">Calmevik response</param>
        private void ParseResponse(string strRespData)
        {
            string strTemp;
            string strMsgData;
            string strTransCardType = string.Empty;
            string prevRespMsg = string.Empty;
            try
            {
                // Callers pass only non-empty text, so this guards direct calls; the catch at the
                // end rethrows the exception unchanged.
                if ((strRespData == null) || (strRespData.Length <= 0))
                {
                    throw new Exception("No valid response received");
                }

                // ResultCode decides the outcome below. The other tags are copied first, so a
                // decline still reports its auth code, invoice and signature.
                strTemp = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                // RespMSG is URL-decoded and kept twice: in HostRespText for the caller and in
                // prevRespMsg to choose between decline and incomplete.
                prevRespMsg = Uri.UnescapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                _response.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                _response.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                // Date and time come from this machine's local clock at parse time, not from the
                // terminal.
                _response.TransDate = DateTime.Now.ToShortDateString();
                _response.TransTime = DateTime.Now.ToShortTimeString();
                // "O" remains the entry mode when ExtData carries no EntryType; ParseCardEntryMode
                // also maps unknown types to it.
                _response.CardEntryMode = "O";
                _response.HostRespText = Uri.UnescapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                _response.Signature = MsgTool.GetXMLTagValue(strRespData, "Sign", "");
                // The Sign value is passed through as it arrives, and its MIME type is fixed.
                _response.MimeType = "image/bmp";

                // ExtData is a comma-separated list of key=value pairs. Example:
                // "AcntLast4=1234,CardType=VISA,TotalAmt=12.50,Tip=1.00" sets CardNumber "1234",
                // card description "VISA", ApprovedAmount "1250" and Tip "100". Entries without
                // '=' or with an empty key are skipped, and a value keeps any further '='
                // characters.
                strMsgData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!string.IsNullOrEmpty(strMsgData))
                {
                    string[] msgParts = strMsgData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < msgParts.Length; i++)
                    {
                        int idx = msgParts[i].IndexOf('=');
                        if (idx > 0)
                        {
                            // Keys are trimmed and matched case-sensitively; unknown keys are
                            // ignored.
                            switch (msgParts[i].Substring(0, idx).Trim())
                            {
                                case "AcntLast4":
                                    _response.CardNumber = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "CardType":
                                    strTransCardType = msgParts[i].Substring(idx + 1).Trim();
                                    _response.CustomerCardDescription = strTransCardType; // Note: NULL is not allowed here
                                    break;
                                case "Tip":
                                    _response.Tip = msgParts[i].Substring(idx + 1).Trim();
                                    if (!string.IsNullOrEmpty(_response.Tip))
                                    {
                                        // Converts dollars to cents, truncated toward zero:
                                        // "1.005" becomes 100. A non-numeric value throws
                                        // FormatException, which reaches the calling handler.
                                        _response.Tip = ((int)(decimal.Parse(_response.Tip) * 100)).ToString();
                                    }
                                    break;
                                case "TotalAmt":
                                    _response.ApprovedAmount = msgParts[i].Substring(idx + 1).Trim();
                                    if (!string.IsNullOrEmpty(_response.ApprovedAmount))
                                    {
                                        // Same dollars-to-cents conversion; TotalAmt becomes the
                                        // approved amount.
                                        _response.ApprovedAmount = ((int)(decimal.Parse(_response.ApprovedAmount) * 100)).ToString();
                                    }
                                    break;
                                case "EntryType":
                                    _response.CardEntryMode = ParseCardEntryMode(msgParts[i].Substring(idx + 1).Trim());
                                    break;
                                case "Name":
                                    // The name is URL-decoded, so %20 becomes a space.
                                    _response.CustomerName = Uri.UnescapeDataString(msgParts[i].Substring(idx + 1).Trim());
                                    break;
                                case "Fee":
                                    _response.Surcharge = msgParts[i].Substring(idx + 1).Trim();
                                    if (!string.IsNullOrEmpty(_response.Surcharge))
                                    {
                                        // The Fee value is reported as Surcharge in cents.
                                        _response.Surcharge = ((int)(decimal.Parse(_response.Surcharge) * 100)).ToString();
                                    }
                                    break;                                
                                default:
                                    break;
                            }
                        }
                    }
                }

                // EMVData uses the same comma-separated key=value form; AID, AppName, TVR and TSI
                // are copied as text.
                strMsgData = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                if (!string.IsNullOrEmpty(strMsgData))
                {
                    string[] msgParts = strMsgData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < msgParts.Length; i++)
                    {
                        int idx = msgParts[i].IndexOf('=');
                        if (idx > 0)
                        {
                            switch (msgParts[i].Substring(0, idx).Trim())
                            {
                                case "AID":
                                    _response.EmvAid = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "AppName":
                                    _response.EmvName = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "TVR":
                                    _response.EmvTvr = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "TSI":
                                    _response.EmvTsi = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }

                // Any ResultCode other than "0" is a failure. A host message makes it a decline
                // (TransStatus "10", code "18"); without one it is incomplete (TransStatus "14",
                // code "-1"). Example: ResultCode "1" with RespMSG "DECLINED" gives code "18" and
                // a verbiage ending in "DECLINED".
                if (strTemp != "0")
                {
                    if (!string.IsNullOrEmpty(prevRespMsg))
                    {
                        _response.TransStatus = "10";
                        _response.ResponseCode = "18";
                        _response.Verbiage = "Transaction decline. Host return message: " + prevRespMsg;
                    }
                    else
                    {
                        _response.TransStatus = "14";
                        _response.ResponseCode = "-1";
                        _response.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    // Approval sets TransStatus "00" and code "0", and only this branch maps
                    // CardType from the ExtData card type.
                    _response.TransStatus = "00";
                    _response.ResponseCode = "0";
                    _response.CardType = ParseCardType(strTransCardType);
                    // A void approved without an auth code reports the original auth code from the
                    // request instead.
                    if (string.IsNullOrEmpty(_response.AuthCode) || (string.IsNullOrWhiteSpace(_response.AuthCode)))
                    {
                        if (_request.Action == "30") //void
                        {
                            _response.AuthCode = _request.VoidOrigAthCode;
                        }
                    }
                }
            }
            catch 
            {
                throw;
            }
        }
        /// <summary>
        /// Maps the terminal's EntryType text, upper-cased, to one letter: SWIPE gives "S",
        /// CONTACTLESS or CHIP CONTACTLESS gives "C", CHIP gives "I", MANUAL gives "M", and
        /// anything else gives "O". Example: "Chip" becomes "I".
        /// </summary>
        private string ParseCardEntryMode(string strMsgData)
        {
            switch (strMsgData.ToUpper())
            {
                case "SWIPE":
                    return "S";
                case "CHIP CONTACTLESS":
                case "CONTACTLESS":
                    return "C";
                case "CHIP":
                    return "I";
                case "MANUAL":
                    return "M";
                default:
                    return "O";
            }
        }
        /// <summary>
        /// Maps the terminal's card name to the name reported to the caller. Matching is exact and
        /// case-sensitive, unlike the entry mode, so "Visa" gives "UNKNOWN". MASTERCARD and
        /// DINERSCLUB are shortened to "M/C" and "DINERS", and blank text gives "UNKNOWN".
        /// </summary>
        private string ParseCardType(string strTransCardType)
        {
            if (strTransCardType.Trim().Length == 0)
            {
                return "UNKNOWN";
            }
            switch (strTransCardType)
            {
                case "DEBIT":
                    return "DEBIT";
                case "VISA":
                    return "VISA";
                case "MASTERCARD":
                    return "M/C";
                case "AMEX":
                    return "AMEX";
                case "DINERSCLUB":
                    return "DINERS";
                case "DISCOVER":
                    return "DISCOVER";
                case "JCB":
                    return "JCB";
                case "EBT":
                    return "EBT";
                default:
                    return "UNKNOWN";
            }
        }
        /// <summary>
        /// Parses the reply to a batch close. It reads ResultCode from the XML tag, and a
        /// ResultCode entry inside ExtData can then override it; BatchNum, Rsp, TipAmt and TotalAmt
        /// fill the batch fields. On failure it returns the terminal's own result code rather than
        /// the fixed codes ParseResponse uses.
        /// </summary>
        private void ParseSettlementResponse(string strRespData)
        {
            string strTemp;
            string strMsgData;
            string strTransCardType = string.Empty;
            string strHostRespText = string.Empty;
            try
            {
                if ((strRespData == null) || (strRespData.Length <= 0))
                {
                    throw new Exception("No valid response received");
                }

                strTemp = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                _response.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                _response.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                _response.TransDate = DateTime.Now.ToShortDateString();
                _response.TransTime = DateTime.Now.ToShortTimeString();
                _response.CardEntryMode = "O";

                strMsgData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!string.IsNullOrEmpty(strMsgData))
                {
                    string[] msgParts = strMsgData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < msgParts.Length; i++)
                    {
                        int idx = msgParts[i].IndexOf('=');
                        if (idx > 0)
                        {
                            switch (msgParts[i].Substring(0, idx).Trim())
                            {
                                case "ResultCode":
                                    // A ResultCode in ExtData replaces the tag value read above.
                                    // Example: tag "0" with ExtData ResultCode=1 gives a failure.
                                    strTemp = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "BatchNum":
                                    _response.BatchNo = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "Rsp":
                                    // Rsp is stored as it arrives, without the URL decoding that
                                    // ParseResponse applies to RespMSG.
                                    _response.HostRespText = msgParts[i].Substring(idx + 1).Trim();
                                    strHostRespText = msgParts[i].Substring(idx + 1).Trim();
                                    break;
                                case "TipAmt":
                                    _response.Tip = msgParts[i].Substring(idx + 1).Trim();
                                    if (!string.IsNullOrEmpty(_response.Tip))
                                    {
                                        _response.Tip = ((int)(decimal.Parse(_response.Tip) * 100)).ToString();
                                    }
                                    break;
                                case "TotalAmt":
                                    _response.ApprovedAmount = msgParts[i].Substring(idx + 1).Trim();
                                    if (!string.IsNullOrEmpty(_response.ApprovedAmount))
                                    {
                                        _response.ApprovedAmount = ((int)(decimal.Parse(_response.ApprovedAmount) * 100)).ToString();
                                    }
                                    break;
                            }
                        }
                    }
                }

                strMsgData = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");


                // Failures keep the terminal's ResultCode as ResponseCode, with TransStatus "10"
                // when host text is present and "14" when it is not. Example: ResultCode "7" with
                // an empty Rsp gives TransStatus "14", code "7" and "Transaction incomplete".
                if (strTemp != "0")
                {
                    if (!string.IsNullOrEmpty(strHostRespText))
                    {
                        _response.TransStatus = "10";
                        _response.ResponseCode = strTemp;
                        _response.Verbiage = "Transaction decline. Host return message: " + strHostRespText;
                    }
                    else
                    {
                        _response.TransStatus = "14";
                        _response.ResponseCode = strTemp;
                        _response.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    _response.TransStatus = "00";
                    _response.ResponseCode = "0";
                    // strTransCardType is never filled in this method, so an approved settlement
                    // reports CardType "UNKNOWN".
                    _response.CardType = ParseCardType(strTransCardType);
                    if (string.IsNullOrEmpty(_response.AuthCode) || (string.IsNullOrWhiteSpace(_response.AuthCode)))
                    {
                        if (_request.Action == "30") //void
                        {
                            _response.AuthCode = _request.VoidOrigAthCode;
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Parses replies to menu, input and receipt prompts.
        /// </summary>
        private void ParseMenuResponse(string strRespData)
        {
            try
            {
                if ((strRespData == null) || (strRespData.Length <= 0))
                {
                    throw new Exception("No valid response received");
                }
                // Only "Success" sets code "0" and the choice. Any other reply sets code "-1" and
                // clears the choice.
                if (MsgTool.GetXMLTagValue(strRespData, "Message", "") == "Success")
                {
                    _response.ResponseCode = "0";
                    // An empty UserChoice falls back to UserInput, so the same parser also serves
                    // text entry.
                    _response.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserChoice", "");
                    if (_response.MenuChoice == "")
                    {
                        _response.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserInput", "");
                    }
                }
                else
                {
                    _response.ResponseCode = "-1";
                    // The terminal's Message text becomes the error verbiage.
                    _response.Verbiage = MsgTool.GetXMLTagValue(strRespData, "Message", "");
                    _response.MenuChoice = string.Empty;
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Sends a Sale for the request amount. GetCardType runs first and may show a menu; when it
        /// returns false, the response already holds "User Cancel" and nothing is sent.
        /// </summary>
        private void ProcessPurchase()
        {
            Dictionary<string, string> conditions = new Dictionary<string, string>();
            try
            {
                if (!GetCardType())
                {
                    return;
                }
                // The whole <request> XML becomes one query value and is not URL-encoded. Amount
                // converts the request's cents to dollars and drops the sign, so "1250" and
                // "-1250" both give "12.50". Recovery later sends this same invoice as RefId.
                conditions.Add("TerminalTransaction",
                    "<request>" +
                    String.Format("<PaymentType>{0}</PaymentType>", _paymentType) +
                    "<TransType>Sale</TransType>" +
                    String.Format("<Amount>{0}</Amount>", (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00"))) +
                    String.Format("<InvNum>{0}</InvNum>", _invoiceNumber) +
                    String.Format("<RefId>{0}</RefId>", _invoiceNumber) +
                    String.Format("<AuthKey>{0}</AuthKey>", _request.CustomValue.TerminalAuthKey.Trim()) +
                    String.Format("<RegisterId>{0}</RegisterId>", _request.CustomValue.GprsID.Trim()) +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                // Logged here before being reported as "-1". This covers Amount parse failures and
                // non-web errors rethrown by CommSendReceive.
                PayLLogger.WriteCommMsg(string.Format("Exception processing Purchase request: {0}", ex.ToString()));
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends a Return with the same shape as a sale, including the card type choice.
        /// </summary>
        private void ProcessRefund()
        {
            try
            {
                if (!GetCardType())
                {
                    return;
                }
                //we need 6 digit invoice number using leading 0
                //strip off the leading 00000008 should give Invoice #
                string invoice = _request.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<PaymentType>" + _paymentType + "</PaymentType>" +
                      "<TransType>Return</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<InvNum>" + invoice + "</InvNum>" +
                      "<RefId>" + invoice + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessVoid()
        {
            try
            {
                if (!GetCardType())
                {
                    return;
                }
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // A void identifies the original sale by a RefId taken from VoidOrigInvoiceNo and
                // sends no InvNum; the amount is still sent in dollars.
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<PaymentType>" + _paymentType + "</PaymentType>" +
                      "<TransType>Void</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<RefId>" + _request.VoidOrigInvoiceNo.Trim() + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Adjusts the tip of an earlier transaction without calling GetCardType, so no PaymentType
        /// is sent and no menu can appear.
        /// </summary>
        private void ProcessTipAdjust()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Both Amount and Tip are converted from cents to dollars: Amount "2000" and
                // TipAmount "300" give 20.00 and 3.00. The register comes from RegisterID here,
                // while the other requests use GprsID.
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<TransType>TipAdjust</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<InvNum>" + _request.OrigInvNum + "</InvNum>" +
                      "<RefId>" + _request.OrigInvNum + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<AcntLast4>" + _request.OrigLast4 + "</AcntLast4>" +
                      "<Tip>" + (Math.Abs((decimal.Parse(_request.TipAmount) / 100)).ToString("0.00")) + "</Tip>" +
                      "<AuthCode>" + _request.VoidOrigAthCode + "</AuthCode>" +
                      "<RegisterId>" + _request.CustomValue.RegisterID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessEBTPurchase()
        {
            try
            {
                // EBTType "1", "2" and "3" map to EBT, EBT_Food and EBT_Cash. Any other value
                // leaves _paymentType unchanged, so the previous value is sent.
                switch (_request.EBTType)
                {
                    case "1":
                        _paymentType = "EBT"; //EBT_Cash EBT_Food
                        break;
                    case "3":
                        _paymentType = "EBT_Cash"; //EBT_Cash EBT_Food
                        break;
                    case "2":
                        _paymentType = "EBT_Food"; //EBT_Cash EBT_Food
                        break;
                }
                //we need 6 digit invoice number using leading 0
                string invoice = _request.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<PaymentType>" + _paymentType + "</PaymentType>" +
                      "<TransType>Sale</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<InvNum>" + invoice + "</InvNum>" +
                      "<RefId>" + invoice + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessEBTRefund()
        {
            try
            {
                // Same EBTType mapping as the EBT purchase.
                switch (_request.EBTType)
                {
                    case "1":
                        _paymentType = "EBT"; //EBT_Cash EBT_Food
                        break;
                    case "3":
                        _paymentType = "EBT_Cash"; //EBT_Cash EBT_Food
                        break;
                    case "2":
                        _paymentType = "EBT_Food"; //EBT_Cash EBT_Food
                        break;
                }
                //we need 6 digit invoice number using leading 0
                string invoice = _request.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<PaymentType>" + _paymentType + "</PaymentType>" +
                      "<TransType>Return</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<InvNum>" + invoice + "</InvNum>" +
                      "<RefId>" + invoice + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessEBTVoid()
        {
            try
            {
                // Same EBTType mapping as the EBT purchase; the void then refers to the original
                // sale through VoidOrigInvoiceNo.
                switch (_request.EBTType)
                {
                    case "1":
                        _paymentType = "EBT"; //EBT_Cash EBT_Food
                        break;
                    case "3":
                        _paymentType = "EBT_Cash"; //EBT_Cash EBT_Food
                        break;
                    case "2":
                        _paymentType = "EBT_Food"; //EBT_Cash EBT_Food
                        break;
                }

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction",
                    "<request>" +
                      "<PaymentType>" + _paymentType + "</PaymentType>" +
                      "<TransType>Void</TransType>" +
                      "<Amount>" + (Math.Abs((decimal.Parse(_request.Amount) / 100)).ToString("0.00")) + "</Amount>" +
                      "<RefId>" + _request.VoidOrigInvoiceNo.Trim() + "</RefId>" +
                      "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                      "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessBatchClose()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // RefId here is the last ten characters of the zero-padded identifier, so "123"
                // gives "0000000123". The true argument routes the reply to
                // ParseSettlementResponse.
                conditions.Add("TerminalTransaction",
                    "<request>" +
                    "<TransType>Settle</TransType>" +
                    "<Param>Close</Param>" +
                    "<RefId>" + _request.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId>" +
                    "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                    "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                    "</request>");
                CommSendReceive("GET", "cgi.html", conditions, true);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Process menus for DVO-C108-52 begins
        /// </summary>
        private void ProcessMenu()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Title and choices are URL-encoded (the title also XML-escaped) so that the
                // terminal reads them back as written; the rest carries its own %22 quotes.
                string options = Uri.EscapeDataString(_request.CustomValue.Menu.Items);
                conditions.Add("TerminalTransaction",
                      "<request>" +
                        "<UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(_request.CustomValue.Menu.Title)) + "%22 count=%22" + _request.CustomValue.Menu.ItemCount + "%22>" + options + "</UserChoice>" +
                        "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                        "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                      "</request>");
                // MenuSendReceive leaves the selection in _response.MenuChoice, where GetCardType
                // reads it.
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Asks the terminal for typed input. The attributes are built as one string: title is
        /// XML-escaped and then URL-encoded, type is always sent, and maxlen and default are sent
        /// only when non-empty. Example: Prompt "Zip", InputType "N" and Length "5" give
        /// title=%22Zip%22 type=%22N%22 maxlen=%225%22, each attribute followed by a space.
        /// </summary>
        private void ProcessInput()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string options = "title=%22" + Uri.EscapeDataString(SecurityElement.Escape(_request.CustomValue.Input.Prompt)) + "%22 ";
                options += "type=%22" + _request.CustomValue.Input.InputType + "%22 ";
                if (_request.CustomValue.Input.Length.Length > 0)
                {
                    options += "maxlen=%22" + _request.CustomValue.Input.Length + "%22 ";
                }
                if (_request.CustomValue.Input.Default.Length > 0)
                {
                    options += "default=%22" + _request.CustomValue.Input.Default + "%22 ";
                }
                conditions.Add("TerminalTransaction",
                       "<request>" +
                         "<UserInput " + options + "></UserInput>" +
                         "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                         "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>" +
                       "</request>");
                // ParseMenuResponse copies the reply's UserInput into MenuChoice.
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        private void ProcessReceipt()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string request = "<request>";
                // AuthKey is added only when the trimmed key is non-empty; the other requests send
                // it unconditionally.
                if (_request.CustomValue.TerminalAuthKey.Trim().Length > 0)
                {
                    request += "<AuthKey>" + _request.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>";
                }
                request += "<RegisterId>" + _request.CustomValue.GprsID.Trim() + "</RegisterId>";
                // The key here is "Printer", not "TerminalTransaction". Receipt text (printer
                // markup) is URL-encoded only, so the terminal reads it inside a 24-column printer
                // element without change.
                request += "<printer width=%2224%22>" + Uri.EscapeDataString(_request.CustomValue.Receipt) + "</printer></request>";
                conditions.Add("Printer", request);
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Asks the terminal for the status of the transaction whose RefId is this message's
        /// invoice, after a transaction call timed out. isRecall gives a 7 s timeout and keeps a
        /// timeout here from setting recovery again. The reply goes through ParseResponse, so it
        /// replaces the response with the recovered outcome. There is no catch here, so non-web
        /// exceptions become code "104" in ProcessMessage.
        /// </summary>
        private void ProcessTransactionRecovery()
        {
            PayLLogger.WriteCommMsg("Calmevik.ProcessTransactionRecovery()");
            //we need 6 digit invoice number using leading 0
            //strip off the leading 00000008 should give Invoice #
            string invoice = _request.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

            Dictionary<string, string> conditions = new Dictionary<string, string>();
            conditions.Add("TerminalTransaction",
                "<request>" +
                  string.Format("<RegisterId>{0}</RegisterId>", _request.CustomValue.GprsID.Trim()) +
                  string.Format("<PaymentType>{0}</PaymentType>", _paymentType) +
                  string.Format("<AuthKey>{0}</AuthKey>", _request.CustomValue.TerminalAuthKey.Trim()) +
                  "<TransType>Status</TransType>" +
                  string.Format("<RefId>{0}</RefId>", invoice) +
                "</request>");
            CommSendReceive("GET", "cgi.html", conditions, false, true);
        }
        /// <summary>
        /// Follows the same request path as MenuSendReceive: a URL from host, port and the optional
        /// spin/ prefix, the full TransTO timeout, and a masked URL in the log. It also writes the
        /// raw reply to the debug log before parsing it with ParseMenuResponse.
        /// </summary>
        private void ReceiptSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            string strDataReceived = "";
            try
            {
                string strParms = string.Empty;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                    {
                        strParms += "&" + item.Key + "=" + item.Value;
                    }
                    if (!(string.IsNullOrEmpty(strParms)))
                    {
                        strParms = strParms.Remove(0, 1).Insert(0, "?");
                    }
                }

                // 12/12/23 Version 5.21.6.6 Added GMX v1 with WIFI support to existing Calmevik C106-77 v2
                if (_request.SerialPort == "80")
                {
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, _logProcessing, 1);
                }
                string strUrl = @"http://" + _request.CompType + ":" + _port.ToString() + "/" + path + strParms;
                PayLLogger.WriteCommMsg("Calmevik.ReceiptSendReceive: IP Address: " + _request.CompType + ":" + _request.SerialPort + " Message to send: " + MaskAuthKey(strUrl), _logProcessing, 1);
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strUrl);
                req.Timeout = _transactionTimeoutMS;
                req.Method = type;
                req.ContentLength = 0;
                req.PreAuthenticate = true;

                using (HttpWebResponse response = (HttpWebResponse)req.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(
                            string.Format("Terminal request failed. Received HTTP {0}", response.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        strDataReceived = sr.ReadToEnd();
                    }
                }
                PayLLogger.WriteCommMsg("Calmevik.ReceiptSendReceive: IP Address: " + _request.CompType + ":" + _request.SerialPort + " Message received: " + strDataReceived, _logProcessing, 1);

                if (strDataReceived != null && strDataReceived.Length > 0)
                {
                    PayLLogger.WriteDebugMsg("Received data: " + strDataReceived);
                    ParseMenuResponse(strDataReceived);
                }
                else
                {
                    _response.ResponseCode = "-1";
                    _response.Verbiage = "No valid response received";
                }
            }
            catch (WebException wex)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = wex.Message;
                if (wex.Response != null)
                {
                    if (((HttpWebResponse)wex.Response).StatusCode == HttpStatusCode.Forbidden)
                    {
                        // A 403 within 30 s of the previous message sets _retryRequest, as in the
                        // other send methods.
                        if (DateTime.Now.Subtract(_lastRequestDateTime).TotalSeconds < 30.0)
                        {
                            _retryRequest = true;
                        }
                    }
                    wex.Response.Close();
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Private class method to send a ping to the terminal, this is to test and see if it is active
        /// </summary>
        /// <returns>Returns TRUE or FALSE</returns>
        private bool SendPingTrans()
        {
            bool returnstatus = false;
            try
            {
                // Any reply, even one that is not approved, counts as the terminal responding.
                // An exception, or a call that got no HTTP reply (a refused connection), counts as
                // not responding. A timeout is left to the recovery flag it sets, so ProcessMessage
                // also sends a status query after a ping that timed out.
                CommSendReceive("GET", "index.html");
                returnstatus = !_noReply;
            }
            catch
            { }
            // The failure text overwrites whatever CommSendReceive wrote, so the caller sees one
            // fixed message.
            if (!returnstatus)
            {
                _response.ResponseCode = "-1";
                _response.Verbiage = "The payment terminal is not responding.";
                return false;
            }
            return true;
        }
        /// <summary>
        /// private method to write the response
        /// </summary>
        /// <returns>Transaction response string</returns>
        private string WriteTransResult()
        {
            // Every exit of ProcessMessage goes through here, so the caller receives _response
            // exactly as the handlers left it.
            return _response.SerializeResponse();
        }

        #endregion
    }
}
