/*
 * Turns one XML request from the caller into an HTTP GET to a networked payment terminal, then
 * turns the terminal's XML reply into a serialized response. ProcessMessage deserializes the
 * request and dispatches on its Action code to a builder. The builder composes an XML payload and
 * hands it to CommSendReceive or MenuSendReceive, which put it in the URL query, send it, and pass
 * the reply to ParseBankResponse or ParseMenuResponse. Each step writes its outcome into one
 * shared response object, which ProcessMessage serializes last. SetTerminal is a separate entry
 * point that pushes prompt settings to a list of terminals through SetupSendReceive.
 */
using System;
using System.Timers;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.IO;
using System.Net;
using System.Security;
using ZenbeVia;
using PayLTool;

namespace GlobalCalmevikPATTZSeries
{
    /// <summary>
    /// Holds request and response objects that persist across calls, and handlers overwrite
    /// response fields instead of building a new response, so calls on one instance must not
    /// overlap.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Passed as the log argument to every PayLLogger.WriteCommMsg call here; it stays 0 unless
        /// code outside this class sets it.
        /// </summary>
        internal int m_intLogProc = 0;
        /// <summary>
        /// Refilled by DeSerializeXMLRequest at the start of each ProcessMessage. Every builder and
        /// the two transaction send methods read the terminal host, port and keys from it.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// One response object is reused for the life of the instance. ProcessMessage clears only
        /// CardType, so a field that no handler writes on a later call still holds its earlier
        /// value when serialized.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Set only on the SERIAL rejection path, to "-1".
        /// </summary>
        public string TokenID { get; set; }

        /// <summary>
        /// Starts at construction time and is updated only at the end of ProcessMessage; the SERIAL
        /// early return skips that update. Both the 30-second 403 window and the retry wait are
        /// measured from it.
        /// </summary>
        private DateTime dtLastReqTime = DateTime.Now;
        /// <summary>
        /// Numeric form of SerialPort, used as the TCP port in the terminal URL.
        /// </summary>
        private int intInitCommPort;
        /// <summary>
        /// Applied as HttpWebRequest.Timeout for transaction, ping and menu calls. It is set only
        /// by ProcessMessage.
        /// </summary>
        private int intTransTOMiliSec;
        /// <summary>
        /// Set by a send method when the terminal answers HTTP 403 less than 30 seconds after the
        /// previous ProcessMessage finished. ProcessMessage clears it before dispatch and reads it
        /// to allow one retry.
        /// </summary>
        bool bRetryReq = false;
        /// <summary>
        /// Written only in CommSendReceive's WebException handler and read by SendPingTrans.
        /// </summary>
        bool bNoReply = false;  // the last failed terminal call got no HTTP reply at all
        
        /// <summary>
        /// This function need to be coordinated with 3RPartner for request parsing and response formatting. 
        /// </summary>
        
        public string ProcessMessage(String Parameters) 
        {
            // Runs the requested action at most twice and always returns the serialized response.
            // Exceptions raised outside the handlers, such as a malformed request or a non-numeric
            // SerialPort, end the call with code "104" and the exception message.
            int iRetryCount = 0;
            try
            {                 
                // A deserialization failure here goes straight to the outer catch, so no terminal
                // call is made.
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // CompType is used as the terminal host by the send methods, so the text "SERIAL"
                // cannot be sent over HTTP and is rejected with code "-1".
                if (m_strctReq.CompType == "SERIAL")
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Invalid terminal communcation type";
                    this.TokenID = "-1";
                    return WriteTransResult();
                }

                // int.Parse throws on a non-numeric port, which ends the call with code "104"
                // before any terminal traffic.
                intInitCommPort = int.Parse(m_strctReq.SerialPort);
                // A missing or non-numeric TransTO falls back to 86400000 ms, a 24-hour timeout,
                // rather than failing the request.
                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                    intTransTOMiliSec = 86400000;

                // ParseBankResponse sets CardType only on approval. Without this clearing, a
                // decline would report the card type left over from an earlier approved
                // transaction.
                m_strctResp.CardType = string.Empty;

                // Cleared so that a 403 from an earlier ProcessMessage cannot trigger a retry on
                // this one.
                bRetryReq = false;

                // Runs the handler once, and a second time only when the first pass ends with code
                // "-1" and bRetryReq was set by a 403.
                while (true)
                {
                    // Purchase, refund, void, batch close and ping reach the terminal through
                    // CommSendReceive. Menu, input and receipt reach it through MenuSendReceive,
                    // whose reply fills MenuChoice.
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
                            // The ping returns false when CommSendReceive throws or gets no HTTP
                            // reply. An empty reply or an HTTP error leaves "-1" there and still
                            // counts as success, after which the result is overwritten with "0".
                            if (SendPingTrans() == false)
                            {
                                break;
                            }
                            m_strctResp.ResponseCode = "0";
                            m_strctResp.Verbiage = string.Empty;
                            break;
                        case "51":
                            ProcessBatchClose();
                            break;
                        case "41":  //Teriminal display Menu Prompt with keypad
                            ProcessMenu();
                            break;
                        case "42":  //Get Input from POS buttons
                            ProcessInput();
                            break;
                        case "43":
                            ProcessReceipt();
                            break;
                        // An unsupported code leaves bRetryReq false, so the loop ends after one
                        // pass.
                        default:
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                            break;
                    }

                    // The loop exits when a retry has already run, when the handler produced any
                    // code other than "-1" (such as "0" or "18"), or when no 403 was seen.
                    // Example: the first pass gets a 403 five seconds after the last request,
                    // giving code "-1", bRetryReq true and count 0, so the loop goes round again.
                    if ((iRetryCount != 0) || (m_strctResp.ResponseCode != "-1") || !bRetryReq)
                        break;

                    iRetryCount++;
                    // Waits as long as has passed since the previous ProcessMessage finished,
                    // capped at 30000 ms, then repeats the same handler. Example: the last call
                    // ended 8 seconds before this point, so the thread sleeps about 8000 ms.
                    System.Threading.Thread.Sleep(Math.Min(30000, (int)(DateTime.Now.Subtract(dtLastReqTime).TotalMilliseconds)));
                }
            }
            catch (Exception e)
            {
                // Code "104" marks failures outside the handlers, such as deserialization or port
                // parsing. Handlers report their own failures as "-1".
                m_strctResp.ResponseCode = "104";
                m_strctResp.Verbiage = e.Message;
            }

            // Stamped after every pass, success or failure, so the next call's 403 window and
            // retry wait count from here.
            dtLastReqTime = DateTime.Now;
			return  WriteTransResult();
        }

        /// <summary>
        /// Serializes the shared response object; it is the final step of every ProcessMessage
        /// return path.
        /// </summary>
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }
        /// <summary>
        /// Builds a Sale request and sends it through CommSendReceive, which parses the reply into
        /// the response. Errors while building the request become code "-1" instead of escaping.
        /// </summary>
        private void ProcessPurchase()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();
                // Amount arrives in cents and is sent as an unsigned decimal, so "-1250" becomes
                // "12.50". InvNum and RefId are the last ten characters after left-padding
                // MessageIdentifier to 20 zeros, so "12345" becomes "0000012345". An identifier
                // longer than 20 characters is not padded, so characters 10 to 19 are taken
                // instead of the tail.
                string strReqData = "<request>" + 
                                    "<PaymentType>Card</PaymentType>" +
                                    "<TransType>Sale</TransType>" +
                                    "<Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount>" + 
                                    "<InvNum>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</InvNum>" +
                                    "<RefId>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId>" +
                                    "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
                                    "</request>";
                // The key becomes the query parameter name in CommSendReceive. The XML is added as
                // it stands, without URL encoding.
                conditions.Add("TerminalTransaction", strReqData);
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                // Parse errors and null values while building, and any non-web exception rethrown
                // by CommSendReceive, become code "-1" with the exception text. No 403 was
                // recorded in that case, so ProcessMessage does not retry.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
            
        }
        /// <summary>
        /// Same payload shape as ProcessPurchase with TransType Return. The amount and reference
        /// numbers are derived the same way.
        /// </summary>
        private void ProcessRefund()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();
                string strReqData = "<request>" +
                                    "<PaymentType>Card</PaymentType>" +
                                    "<TransType>Return</TransType>" +
                                    "<Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount>" +
                                    "<InvNum>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</InvNum>" +
                                    "<RefId>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId>" +
                                    "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
                                    "</request>";
                conditions.Add("TerminalTransaction", strReqData);
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
            
        }
        /// <summary>
        /// A void points at the original transaction through VoidOrigInvoiceNo, sent as RefId with
        /// no InvNum. The amount still goes in the same cents-to-decimal form.
        /// </summary>
        private void ProcessVoid()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();
                string strReqData = "<request>" +
                                    "<PaymentType>Card</PaymentType>" +
                                    "<TransType>Void</TransType>" +
                                    "<Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount>" +
                                    "<RefId>" + m_strctReq.VoidOrigInvoiceNo.Trim() + "</RefId>" +
                                    "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
                                    "</request>";
                conditions.Add("TerminalTransaction", strReqData);
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch(Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }
        /// <summary>
        /// Settle with Param Close carries no amount. RefId comes from MessageIdentifier, padded
        /// and cut as in ProcessPurchase.
        /// </summary>
        private void ProcessBatchClose()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();
                string strReqData = "<request>" +
                                    "<TransType>Settle</TransType>" +
                                    "<Param>Close</Param>" +
                                    "<RefId>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId>" +
                                    "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
                                    "</request>";
                conditions.Add("TerminalTransaction", strReqData);
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch(Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }

        }
        /// <summary>
        /// Sends a UserChoice element with title, item count and items through MenuSendReceive, so
        /// ParseMenuResponse stores the selection in MenuChoice. ItemCount is inserted as it
        /// stands, without encoding.
        /// </summary>
        private void ProcessMenu()
        {
			try
            {
				Dictionary<String, String> conditions = new Dictionary<String, String>();
                // Title and choices are URL-encoded (the title also XML-escaped) so that the
                // terminal reads them back as written; the rest carries its own %22 quotes.
                string strOption = Uri.EscapeDataString(m_strctReq.CustomValue.Menu.Items);
				string strReqData = "<request>" +
									"<UserChoice title=%22"  +  Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title)) + "%22 " + "count=%22" + m_strctReq.CustomValue.Menu.ItemCount + "%22>" +
										strOption + 
									"</UserChoice>" +
									"<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
									"</request>";
               conditions.Add("TerminalTransaction", strReqData);
               MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch(Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }
        /// <summary>
        /// Builds the UserInput attributes, each ending in a space, such as title=%22Zip%22
        /// type=%22...%22 maxlen=%225%22 before the closing "&gt;". Only the prompt is escaped and
        /// encoded. The type, maxlen and default values go in as they stand.
        /// </summary>
        private void ProcessInput()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();
                string strOption = "title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Input.Prompt)) + "%22 ";
                strOption = strOption + "type=%22" + m_strctReq.CustomValue.Input.InputType + "%22 ";
                // maxlen and default are added only when their text is non-empty, so an empty
                // value omits the attribute instead of sending an empty one.
                if (m_strctReq.CustomValue.Input.Length.Length > 0)
                    strOption = strOption + "maxlen=%22" + m_strctReq.CustomValue.Input.Length + "%22 ";
                if (m_strctReq.CustomValue.Input.Default.Length > 0)
                    strOption = strOption + "default=%22" + m_strctReq.CustomValue.Input.Default + "%22 ";

                string strReqData = "<request>" +
                                    "<UserInput " + strOption + "></UserInput>" +
                                    "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>" +
                                    "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>" +
                                    "</request>";
                conditions.Add("TerminalTransaction", strReqData);
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }
        /// <summary>
        /// The AuthKey element is left out when the key is blank after trimming, while RegisterId
        /// is always sent.
        /// </summary>
        private void ProcessReceipt()
        {
            try
            {
                Dictionary<String, String> conditions = new Dictionary<String, String>();

                string strReqData = "<request>";
                if (m_strctReq.CustomValue.TerminalAuthKey.Trim().Length > 0)
                    strReqData = strReqData + "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>";
                strReqData = strReqData + "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>";
                // The receipt is sent under the "Printer" key instead of "TerminalTransaction",
                // with a printer width of 24. It is printer markup, so it is URL-encoded only and
                // the terminal reads it as written.
                strReqData = strReqData + "<printer width=%2224%22>" + Uri.EscapeDataString(m_strctReq.CustomValue.Receipt) + "</printer>" +
                                    "</request>";

                conditions.Add("Printer", strReqData);
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }
        /// <summary>
        /// Applied only to outgoing log text, where it replaces the content of every AuthKey
        /// element with "****". This works because the XML sits in the URL unencoded, so the
        /// literal tags are present. Null or empty input is returned as it is. Received replies are
        /// logged without this masking.
        /// </summary>
        private static string MaskAuthKey(string strMsg)
        {
            if (string.IsNullOrEmpty(strMsg))
                return strMsg;
            return Regex.Replace(strMsg, "<AuthKey>[^<]*</AuthKey>", "<AuthKey>****</AuthKey>");
        }
        //Sends and receives text from the payment terminal
        private void CommSendReceive(string type, string path, Dictionary<String, String> conditions = null)
        {
            // Sends one GET to the terminal and routes a non-empty reply into ParseBankResponse,
            // so the outcome lands in m_strctResp rather than in a return value. WebExceptions are
            // handled here. Everything else, including the non-200 ApplicationException and parse
            // errors, goes to the caller.
            string strResponse = "";

            try
            {
                string parameters = string.Empty;
                string strHttpReq;
                // Each pair becomes "&key=value", then the first "&" is swapped for "?". One pair
                // gives "?TerminalTransaction=<request>...</request>". A null or empty dictionary
                // adds no query, which the ping relies on.
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> pair in conditions)
                        parameters = parameters + "&" + pair.Key + "=" + pair.Value;

                    if (!(string.IsNullOrEmpty(parameters)))
                        parameters = parameters.Remove(0, 1).Insert(0, "?");
                }
                // This is a string compare on SerialPort. Only the exact text "80" adds the
                // "spin/" prefix, so "080" parses to port 80 but keeps the plain path.
                if (m_strctReq.SerialPort == "80")
                    path = "spin/" + path;
                // CompType is used as the terminal host here, and SerialPort is used as its TCP
                // port. Neither value is URL-encoded. The XML payload relies on callers passing
                // %22 where a quote is needed and URL-encoding the request's text.
                strHttpReq = "http://" + m_strctReq.CompType + ":" + intInitCommPort + "/" + path + parameters;
                // The URL is logged with AuthKey masked. The logged host and port are the raw
                // request strings.
                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + 
                    " Message to send: " + MaskAuthKey(strHttpReq),
                    m_intLogProc, (int)PayLLogger.PayLLogModule.Log_Device);

                var request = (HttpWebRequest)System.Net.WebRequest.Create(strHttpReq);
                // The request carries no body (ContentLength 0), so all data travels in the query
                // string.
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.ContentType = "text/xml";
                request.PreAuthenticate = true;

                // GetResponse throws WebException for error statuses. The explicit check turns any
                // other non-200 status into an ApplicationException, which the bare catch passes
                // on to the caller.
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode));

                    using (var sr = new StreamReader(response.GetResponseStream()))
                    {
                        strResponse = sr.ReadToEnd();
                    }
                }
 
                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + 
                    " Message received: " + strResponse, 
                    m_intLogProc, (int)PayLLogger.PayLLogModule.Log_Device);

                // An empty body is reported as code "-1" without parsing. The ping still treats
                // this case as the terminal being reachable.
                if (!(strResponse == null || strResponse.Length == 0))
                    ParseBankResponse(strResponse);
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
           }
           catch (WebException e)
           {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
                // True when no HTTP response came back at all, as on a timeout or a refused
                // connection. An HTTP error status leaves it false.
                bNoReply = e.Response == null;
                // A 403 that arrives within 30 seconds of the previous ProcessMessage marks the
                // request for one retry. Older 403s, other status codes and failures with no reply
                // are not retried.
                if ((e.Response != null) && ((HttpWebResponse)e.Response).StatusCode == HttpStatusCode.Forbidden)
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                // Closing the error response releases its connection.
                if (e.Response != null)
                    e.Response.Close();
            }
            catch
            {
                // Rethrown unchanged, so the calling builder's catch reports it as code "-1".
                throw;
            }
        }

        //Sends and receives text from the payment terminal
        private void MenuSendReceive(string type, string path, Dictionary<String, String> conditions = null)
        {
            // Follows the same flow as CommSendReceive, except that the reply goes to
            // ParseMenuResponse and bNoReply is not touched.
            string strResponse = "";

            try
            {
                string parameters = string.Empty;
                string strHttpReq;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> pair in conditions)
                        parameters = parameters + "&" + pair.Key + "=" + pair.Value;

                    if (!(string.IsNullOrEmpty(parameters)))
                        parameters = parameters.Remove(0, 1).Insert(0, "?");
                }
                if (m_strctReq.SerialPort == "80")
                    path = "spin/" + path;
                strHttpReq = "http://" + m_strctReq.CompType + ":" + intInitCommPort + "/" + path + parameters;
                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + 
                    " Message to send: " + MaskAuthKey(strHttpReq),
                    m_intLogProc, (int)PayLLogger.PayLLogModule.Log_Device);

                var request = (HttpWebRequest)System.Net.WebRequest.Create(strHttpReq);
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.ContentType = "text/xml";
                request.PreAuthenticate = true;

                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode));

                    using (var sr = new StreamReader(response.GetResponseStream()))
                    {
                        strResponse = sr.ReadToEnd();
                    }
                }

                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + 
                    " Received data: " + strResponse, 
                    m_intLogProc, (int)PayLLogger.PayLLogModule.Log_Device);

                if (!(strResponse == null || strResponse.Length == 0))
                    ParseMenuResponse(strResponse);
				else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
                if ((e.Response != null) && ((HttpWebResponse)e.Response).StatusCode == HttpStatusCode.Forbidden)
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                if (e.Response != null)
                    e.Response.Close();
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Sends one setup request to an explicit "host:port" and reads and discards the reply.
        /// Failures are written into m_strctResp and may set bRetryReq, but SetTerminal reads
        /// neither.
        /// </summary>
        private void SetupSendReceive(string type, string path, string strTermIP, Dictionary<String, String> conditions = null)
        {
            try
            {
                string parameters = string.Empty;
                string strHttpReq;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> pair in conditions)
                        parameters = parameters + "&" + pair.Key + "=" + pair.Value;

                    if (!(string.IsNullOrEmpty(parameters)))
                        parameters = parameters.Remove(0, 1).Insert(0, "?");
                }
                // The port is the text after the first colon. Only "80" adds the "spin/" prefix,
                // as in the other send methods.
                if (strTermIP.Contains(":") && strTermIP.Substring(strTermIP.IndexOf(":") + 1) == "80")
                    path = "spin/" + path;
                strHttpReq = "http://" + strTermIP + "/" + path + parameters;
                PayLLogger.WriteCommMsg("DejTab.SetupSendReceive: IP Address: " + 
                    " Message to send: " + MaskAuthKey(strHttpReq),
                    m_intLogProc, (int)PayLLogger.PayLLogModule.Log_Device);

                var request = (HttpWebRequest)System.Net.WebRequest.Create(strHttpReq);
                // Fixed at 10000 ms. intTransTOMiliSec is not used here because only
                // ProcessMessage sets it, and SetTerminal runs without it.
                request.Timeout = 10000;
                request.Method = type;
                request.ContentLength = 0;
                request.ContentType = "text/xml";
                request.PreAuthenticate = true;

                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode));

                    using (var sr = new StreamReader(response.GetResponseStream()))
                    {
                        string strResponse = sr.ReadToEnd();
                    }
                }
            }
            catch (WebException e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
                if ((e.Response != null) && ((HttpWebResponse)e.Response).StatusCode == HttpStatusCode.Forbidden)
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                if (e.Response != null)
                    e.Response.Close();
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Checks that the terminal responds by fetching index.html with no payload. A non-empty
        /// reply still passes through ParseBankResponse. Any exception counts as not responding,
        /// and the fixed message replaces the exception text.
        /// </summary>
        private bool SendPingTrans()
        {
            bool bValid = false;
            try
            {
                CommSendReceive("GET", "index.html");
                // bNoReply separates a network failure from an HTTP error, which CommSendReceive
                // also reports as code "-1" without throwing.
                bValid = !bNoReply;
            }
            catch
            { }

            if (!bValid)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding.";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Maps a transaction reply into response fields. ExtData and EMVData hold comma-separated
        /// key=value lists.
        /// </summary>
        private void ParseBankResponse(String strRespData)
        {
            try
            {
                string strResultCode, strExtData, strEMVData, strTransCardType = string.Empty;
                string strVerbiage = string.Empty;

                if (string.IsNullOrEmpty(strRespData))
                {
                    throw new Exception("No valid response received");
                }

                // Populate the structure
                strResultCode = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                strVerbiage = MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim();
                m_strctResp.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                m_strctResp.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "RefID", "").Trim();

                // Date and time come from the local clock in the current culture's short formats,
                // not from the terminal reply.
                m_strctResp.TransDate = System.DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = System.DateTime.Now.ToShortTimeString();

                // Only CardEntryMode is cleared. CardNumber, Tip, ApprovedAmount and the EMV
                // fields keep their earlier values when this reply lacks them.
                m_strctResp.CardEntryMode = string.Empty;
                strExtData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!string.IsNullOrEmpty(strExtData))
                {
                    // Entries with no "=" or an empty key (iPos 0) are skipped, and unknown keys
                    // are ignored. A value that contains a comma is cut at that comma.
                    string[] strAttrs = strExtData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < strAttrs.Length; i++)
                    {
                        int iPos = strAttrs[i].IndexOf('=');
                        if (iPos > 0)
                        {
                            switch (strAttrs[i].Substring(0, iPos).Trim())
                            {
                                case "AcntLast4":
                                    m_strctResp.CardNumber = strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                                case "CardType":
                                    strTransCardType =  strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                                case "Tip":
                                    m_strctResp.Tip = strAttrs[i].Substring(iPos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.Tip))
                                        m_strctResp.Tip = ((int)(decimal.Parse(m_strctResp.Tip) * 100)).ToString();
                                    break;
                                case "TotalAmt":
                                    m_strctResp.ApprovedAmount = strAttrs[i].Substring(iPos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                        m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                                    break;
                            }
                        }
                    }
                }

                // EMV entries are parsed with the same skipping rules as ExtData.
                strEMVData = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                if (!string.IsNullOrEmpty(strEMVData))
                {
                    string[] strAttrs = strEMVData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < strAttrs.Length; i++)
                    {
                        int iPos = strAttrs[i].IndexOf('=');
                        if (iPos > 0)
                        {
                            switch (strAttrs[i].Substring(0, iPos).Trim())
                            {
                                case "AID":
                                    m_strctResp.EmvAid = strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                                case "AppName":
                                    m_strctResp.EmvName = strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                                case "TVR":
                                    m_strctResp.EmvTvr = strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                                case "TSI":
                                    m_strctResp.EmvTsi = strAttrs[i].Substring(iPos + 1).Trim();
                                    break;
                            }
                        }
                    }
                }

                // ResultCode "0" gives code "0" plus the card type. Any other value with a RespMSG
                // gives "18" and the host text; without one it gives "-1". That "-1" is not
                // retried, because bRetryReq is set only on a 403.
                if (strResultCode != "0")
                {
                    if (!string.IsNullOrEmpty(strVerbiage))
                    {
                        m_strctResp.ResponseCode = "18";
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + strVerbiage;
                    }
                    else
                    {
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "0";
                    // CardType is written only on approval, which is why ProcessMessage clears it
                    // beforehand.
                    m_strctResp.CardType = ParseCardType(strTransCardType);
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Reads the reply to a menu, input or receipt request. An empty reply throws to the
        /// builder's catch, though MenuSendReceive already filters those out.
        /// </summary>
        private void ParseMenuResponse(string strRespData)
        {
            try
            {
                if (string.IsNullOrEmpty(strRespData))
                {
                    throw new Exception("No valid response received");
                }

                // Only a Message of "Success" sets code "0" and the choice. Any other reply sets
                // code "-1" and clears the choice.
                if (MsgTool.GetXMLTagValue(strRespData, "Message", "") == "Success")
                {
                    m_strctResp.ResponseCode = "0";
                    m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserChoice", "");
                    if (m_strctResp.MenuChoice == "")
                        m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserInput", "");
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = MsgTool.GetXMLTagValue(strRespData, "Message", "");
                    m_strctResp.MenuChoice = string.Empty;
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Translates the terminal's card-brand token into the response's naming: MASTERCARD
        /// becomes "M/C", DINERSCLUB becomes "DINERS", and the other listed tokens pass through.
        /// Matching is exact and case-sensitive. Trim is used only for the emptiness test, so "
        /// VISA" yields "UNKNOWN".
        /// </summary>
        private string ParseCardType(string strTransCardType)
        {
            if (strTransCardType.Trim().Length == 0)
                return "UNKNOWN";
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
                case "DISCOVER":
                    return "DISCOVER";
                case "DINERSCLUB":
                    return "DINERS";
                case "JCB":       
                    return "JCB";
            }
            return "UNKNOWN";
        }

        /// <summary>
        /// Pushes three prompt settings (Prompt_Ticket, Prompt_Table, Prompt_Clerk) to each
        /// terminal in strIPs, with values chosen by StrReqBy. Entries are separated by ";" and
        /// each has the form "host:port:authkey:registerid".
        /// </summary>
        public void SetTerminal(string StrReqBy, string strIPs)
        {
            string[] strIPList;
            string[] strIPItem;
            Dictionary<String, String> conditions = new Dictionary<String, String>();

            strIPList = strIPs.Split(Convert.ToChar(";"));
            // The loop stops before the last segment, so the list must end with ";". Example:
            // "h1:80:k1:r1;h2:8080:k2:r2;" splits into three parts, the last one empty, and both
            // terminals are set. Without the trailing ";", h2 would be skipped.
            for (int i = 0; i < strIPList.Length - 1; ++i)
            {
                // An entry with fewer than four parts throws IndexOutOfRangeException out of
                // SetTerminal and stops the remaining terminals. The key and register id are used
                // untrimmed.
                strIPItem = strIPList[i].Split(Convert.ToChar(":"));
                switch (StrReqBy)
                {
                    // Cashier mode sets Ticket Off, Table Off and Clerk Required. Each
                    // SetupSendReceive handles its own WebException, so one failed setting does
                    // not stop the next.
                    case "PT_REQ_CASHIER":
                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Ticket value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Table value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                             "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Clerk value=%22Required%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);
                        break;
                    // Check mode sets Ticket Required, Table Off and Clerk Off.
                    case "PT_REQ_CHECK":
                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Ticket value=%22Required%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                             "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Table value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                             "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Clerk value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);
                        break;
                    // Table mode sets Ticket Off, Table Required and Clerk Required.
                    case "PT_REQ_TABLE":
                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Ticket value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Table value=%22Required%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                             "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Clerk value=%22Required%22/>" +
                                            "</SetParam>" +
                                             "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);
                        break;
                    // Any other StrReqBy sends the same three values as PT_REQ_TABLE.
                    default:                        
                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Ticket value=%22Off%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive( "GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Table value=%22Required%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);

                        conditions = new Dictionary<String, String>();
                        conditions.Add("TerminalTransaction", "<request>" +
                                            "<SetParam File=%22DVCoreWsParm.xml%22>" +
                                            "<Prompt_Clerk value=%22Required%22/>" +
                                            "</SetParam>" +
                                            "<AuthKey>" + strIPItem[2] + "</AuthKey>" +
                                            "<RegisterId>" + strIPItem[3] + "</RegisterId>" +
                                            "</request>");
                        SetupSendReceive("GET", "cgi.html", strIPItem[0] + ":" + strIPItem[1], conditions);
                        break;
                }
            }
        }
        /// <summary>
        /// Nothing to release: each send method disposes its response and reader within the call.
        /// </summary>
        public void Dispose() 
        { }
    }
 
}
