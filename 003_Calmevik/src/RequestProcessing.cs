/*
 * Drives a payment terminal over HTTP, one request at a time. ProcessMessage deserializes an XML
 * request into m_strctReq, dispatches on its two-digit Action code to a Process method, and
 * returns m_strctResp serialized. Each Process method builds an XML request string and passes it
 * as a query parameter to a send method. The send method issues a GET to the terminal host and
 * port, and a bank, settlement or menu parser writes the reply into m_strctResp. Most errors
 * become a ResponseCode and Verbiage rather than being thrown back. The request, response, payment
 * type and last-request time are fields, so state carries from one ProcessMessage call to the next
 * on the same instance.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using System.Security;
using System.Text.RegularExpressions;
using PayLTool;
using ZenbeVia;

namespace Calmevik
{
    /// <summary>
    /// Holds one terminal session's state. All methods share the request and response objects and
    /// the retry and error flags, so an instance handles one message at a time.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Request filled from the XML in ProcessMessage. CompType serves as the terminal host name
        /// and SerialPort as its TCP port in every URL built below.
        /// </summary>
        private ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Log process value passed to each PayLLogger.WriteCommMsg call that takes one. It is
        /// internal and is not assigned in this class.
        /// </summary>
        internal int m_intLogProc;
        /// <summary>
        /// Response object filled by the parsers and Process methods and serialized by
        /// WriteTransResult. It lives as long as the instance, and ProcessMessage resets only
        /// CardType, so any field a call does not write keeps its value from an earlier call.
        /// </summary>
        private ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Time the last ProcessMessage call finished, or construction time before the first call.
        /// A 403 reply within 30 seconds of it allows one retry, and that retry waits as long as
        /// has elapsed since it, capped at 30 seconds.
        /// </summary>
        private DateTime dtLastReqTime = DateTime.Now;
        /// <summary>
        /// TCP port for the terminal URL, parsed from m_strctReq.SerialPort on each call.
        /// </summary>
        private int intInitCommPort;
        /// <summary>
        /// HTTP timeout in milliseconds applied to each request.
        /// </summary>
        private int intTransTOMiliSec;
        /// <summary>
        /// Set by a send method on a 403 within 30 seconds of dtLastReqTime. It is reset at the
        /// start of each ProcessMessage call and read by the retry loop there.
        /// </summary>
        private bool bRetryReq = false;
        /// <summary>
        /// Set by CommSendReceive when it catches a WebException. SendPingTrans clears it before
        /// pinging and reads it afterwards, and the menu and receipt send methods never set it.
        /// </summary>
        private bool bCommError = false;
        /// <summary>
        /// PaymentType sent with sale, refund and void. It starts as Card and becomes Credit or
        /// Debit only through the purchase menu. It keeps that value for later calls on the same
        /// instance, including refunds and voids, which show no menu.
        /// </summary>
        private string strPaymentType = "Card";

        #region Properties
        /// <summary>
        /// Set to "-1" when a SERIAL request is rejected; ProcessMessage assigns it nowhere else.
        /// </summary>
        public string TokenID { get; set; }
        #endregion

        #region Public methods

        /// <summary>
        /// Runs one terminal request and returns the serialized response. Exceptions thrown by
        /// deserializing, by parsing the port, or by anything outside the Process methods' own
        /// catches land in the outer catch with ResponseCode 104.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            // Counts retries. Any pass with a nonzero count breaks, so the action runs at most
            // twice.
            int intRetryCount = 0;

            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);
                // A CompType of SERIAL is refused before the port is parsed, since every send
                // method here builds an HTTP URL with CompType as the host.
                if (m_strctReq.CompType == "SERIAL")
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Invalid terminal communcation type";
                    TokenID = "-1";
                    // Returns at once, without updating dtLastReqTime.
                    return WriteTransResult();
                }
                // Int32.Parse throws on a non-numeric SerialPort, which the outer catch reports as
                // ResponseCode 104 without contacting the terminal.
                intInitCommPort = Int32.Parse(m_strctReq.SerialPort);
                if (!Int32.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    // A missing or non-numeric TransTO falls back to 86400000 ms, which is 24
                    // hours.
                    intTransTOMiliSec = 86400000;
                }
                // Only an approved bank or settlement reply sets CardType, so it is cleared here;
                // other response fields are not reset.
                m_strctResp.CardType = string.Empty;
                // Cleared so that a 403 flagged during an earlier call cannot cause a retry now.
                bRetryReq = false;
                // Runs the action once and at most a second time. A retry happens only when the
                // first pass left ResponseCode -1 and a send method flagged a 403 within 30
                // seconds of the previous call's end.
                while (true)
                {
                    // Action codes map to sale 00, refund 10, void 30, ping 29, batch close 51,
                    // menu 41, input prompt 42, receipt 43 and tip adjust 05.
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
                            // On failure SendPingTrans has already set ResponseCode -1 and its own
                            // Verbiage, and the break keeps them. On success both fields are
                            // overwritten, because the ping reply also went through
                            // ParseBankResponse.
                            if (!SendPingTrans())
                            {
                                break;
                            }
                            m_strctResp.ResponseCode = "0";
                            m_strctResp.Verbiage = string.Empty;
                            break;
                        case "51":
                            ProcessBatchClose();
                            break;
                        case "41":
                            ProcessMenu();
                            break;
                        case "42":
                            ProcessInput();
                            break;
                        case "43":
                            ProcessReceipt();
                            break;
                        case "05":
                            ProcessTipAdjust();
                            break;
                        // An unknown Action gives ResponseCode -1 without bRetryReq being set, so
                        // the loop ends after one pass.
                        default:
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                            break;
                    }
                    // Exit tests, in order: this pass was already the retry; the action did not
                    // end in -1 (success, decline 18, or a settlement result code); or no 403
                    // flagged a retry.
                    if (intRetryCount != 0)
                    {
                        break;
                    }
                    if (m_strctResp.ResponseCode != "-1")
                    {
                        break;
                    }
                    if (!bRetryReq)
                    {
                        break;
                    }
                    intRetryCount++;
                    // Waits as long as has passed since dtLastReqTime, capped at 30 seconds.
                    // Example: if the previous call ended 8 seconds before the 403, the thread
                    // sleeps about 8000 ms before resending.
                    System.Threading.Thread.Sleep(Math.Min(30000, (Int32)DateTime.Now.Subtract(dtLastReqTime).TotalMilliseconds));
                }
            }
            catch (Exception ex)
            {
                // Reached by failures outside the Process methods' own catches, such as
                // deserializing the request or parsing SerialPort.
                m_strctResp.ResponseCode = "104"; // General Failure
                m_strctResp.Verbiage = ex.Message;
            }
            // Set after every call that reaches this line, failed or not, so the next call's
            // 30-second retry window and its retry delay count from here.
            dtLastReqTime = DateTime.Now;
            return WriteTransResult();
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Serializes the shared response. It is used both for the early SERIAL rejection and for
        /// the normal return.
        /// </summary>
        private string WriteTransResult()
        {
            return m_strctResp.SerializeResponse();
        }
        /// <summary>
        /// Sends a Sale. Outside Canada the terminal first shows a Credit/Debit menu, and the
        /// choice sets strPaymentType. For Country CAN no menu is shown and the current
        /// strPaymentType is used.
        /// </summary>
        private void ProcessPurchase()
        {
            try
            {
                if (m_strctReq.CustomValue.Country != "CAN")
                {
                    // Overwrites the request's menu fields so that ProcessMenu can be reused.
                    // After this the request's own menu content is gone for the rest of the call.
                    m_strctReq.CustomValue.Menu.Title = "Select Payment Type";
                    m_strctReq.CustomValue.Menu.Items = "<Choice>Credit</Choice><Choice>Debit</Choice>";
                    m_strctReq.CustomValue.Menu.ItemCount = "2";
                    ProcessMenu();
                    // Any choice other than Credit or Debit, including the empty choice left by a
                    // failed menu, leaves strPaymentType unchanged; the sale is still sent.
                    if (m_strctResp.MenuChoice == "Credit")
                    {
                        strPaymentType = "Credit";
                    }
                    else if (m_strctResp.MenuChoice == "Debit")
                    {
                        strPaymentType = "Debit";
                    }
                }
                // Pads to 20 chars and takes positions 14 to 19. For an identifier of up to 20
                // chars this is its last six, so "12345" becomes "012345". A longer identifier
                // gives its chars 14 to 19.
                string szTempInvNum = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Amount arrives in cents and is sent as unsigned dollars with two decimals, so
                // "1250" and "-1250" both become 12.50. The XML goes into the query string
                // unescaped, and the same six-digit number serves as both InvNum and RefId.
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType
                    + "</PaymentType><TransType>Sale</TransType><Amount>"
                    + Math.Abs(decimal.Parse(m_strctReq.Amount)/100).ToString("0.00")
                    + "</Amount><InvNum>" + szTempInvNum + "</InvNum><RefId>"
                    + szTempInvNum + "</RefId><AuthKey>"
                    + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>"
                    + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                // ParseBankResponse fills the response fields. A WebException is absorbed inside
                // CommSendReceive with ResponseCode -1, while other exceptions reach the catch
                // below.
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                // Covers decimal.Parse failures on Amount and any non-web exception rethrown by
                // CommSendReceive, such as the one raised for a non-200 status.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends a Return using the same invoice-number and amount conversion as a sale. No payment
        /// type menu is shown, so strPaymentType is whatever the instance last held.
        /// </summary>
        private void ProcessRefund()
        {
            try
            {
                string szTempInvNum = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType
                    + "</PaymentType><TransType>Return</TransType><Amount>"
                    + Math.Abs(decimal.Parse(m_strctReq.Amount)/100).ToString("0.00")
                    + "</Amount><InvNum>" + szTempInvNum
                    + "</InvNum><RefId>" + szTempInvNum
                    + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim()
                    + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends a Void that names the original invoice through RefId, taken trimmed from
        /// VoidOrigInvoiceNo. No InvNum is sent, and Amount uses the same cents-to-dollars
        /// conversion.
        /// </summary>
        private void ProcessVoid()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType
                    + "</PaymentType><TransType>Void</TransType><Amount>"
                    + Math.Abs(decimal.Parse(m_strctReq.Amount)/100).ToString("0.00")
                    + "</Amount><RefId>" + m_strctReq.VoidOrigInvoiceNo.Trim()
                    + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim()
                    + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim()
                    + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Sends a TipAdjust for an earlier transaction, identified by OrigInvNum as both InvNum
        /// and RefId, together with the card's last four digits and the original auth code. Unlike
        /// the other transaction requests it carries no PaymentType and takes RegisterId from
        /// RegisterID rather than GprsID.
        /// </summary>
        private void ProcessTipAdjust()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Amount and TipAmount are both cents converted to unsigned dollars; for example,
                // a TipAmount of "300" gives Tip 3.00.
                conditions.Add("TerminalTransaction", "<request><TransType>TipAdjust</TransType><Amount>"
                    + Math.Abs(decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00")
                    + "</Amount><InvNum>" + m_strctReq.OrigInvNum + "</InvNum><RefId>"
                    + m_strctReq.OrigInvNum + "</RefId><AuthKey>"
                    + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><AcntLast4>"
                    + m_strctReq.OrigLast4 + "</AcntLast4><Tip>"
                    + Math.Abs(decimal.Parse(m_strctReq.TipAmount) / 100).ToString("0.00")
                    + "</Tip><AuthCode>" + m_strctReq.VoidOrigAthCode
                    + "</AuthCode><RegisterId>"
                    + m_strctReq.CustomValue.RegisterID.Trim() + "</RegisterId></request>");
                // The reply goes through ParseBankResponse, so an approved adjust updates Tip and
                // ApprovedAmount when the terminal's ExtData carries them.
                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Closes the batch. RefId is the last ten chars of the identifier padded to 20, so "987"
        /// gives "0000000987".
        /// </summary>
        private void ProcessBatchClose()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><TransType>Settle</TransType><Param>Close</Param><RefId>"
                    + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId>"
                    + "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim()
                    + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                // Settlement true routes the reply to ParseSettlementResponse, which reads the
                // batch fields and passes a non-zero result code through as ResponseCode.
                CommSendReceive("GET", "cgi.html", conditions, true);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Shows a menu on the terminal and waits for a selection. ParseMenuResponse stores the
        /// selection in MenuChoice, and ProcessPurchase reads it from there.
        /// </summary>
        private void ProcessMenu()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string szMenuItems = Uri.EscapeDataString(m_strctReq.CustomValue.Menu.Items);
                // %22 is the URL-encoded double quote, so the attributes reach the terminal as
                // title="..." count="...". Items must already be Choice elements; they and the
                // title (XML-escaped first) are URL-encoded so the terminal reads them as written.
                conditions.Add("TerminalTransaction", "<request><UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title))
                    + "%22 count=%22" + m_strctReq.CustomValue.Menu.ItemCount
                    + "%22>" + szMenuItems
                    + "</UserChoice><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim()
                    + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim()
                    + "</RegisterId></request>");
                // Uses MenuSendReceive, so the reply is read as a menu result rather than a bank
                // reply, and a WebException does not set bCommError.
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Prompts for a typed value on the terminal. The entered text comes back in MenuChoice
        /// through the UserInput fallback in ParseMenuResponse.
        /// </summary>
        private void ProcessInput()
        {
            string szElementValue = string.Empty;

            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Only the prompt is XML-escaped and URL-encoded; type, maxlen and default are
                // inserted as given. Example: Prompt "Zip", InputType "N", Length "5" and an empty
                // Default give title=%22Zip%22 type=%22N%22 maxlen=%225%22, with a trailing space.
                szElementValue = "title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Input.Prompt)) + "%22 ";
                szElementValue += "type=%22" + m_strctReq.CustomValue.Input.InputType + "%22 ";
                // Length is a string here. The maxlen and default attributes are left out when
                // their strings are empty.
                if (m_strctReq.CustomValue.Input.Length.Length > 0)
                {
                    szElementValue += "maxlen=%22" + m_strctReq.CustomValue.Input.Length + "%22 ";
                }
                if (m_strctReq.CustomValue.Input.Default.Length > 0)
                {
                    szElementValue += "default=%22" + m_strctReq.CustomValue.Input.Default + "%22 ";
                }
                conditions.Add("TerminalTransaction", "<request><UserInput " + szElementValue + "></UserInput>"
                    + "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim()
                    + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim()
                    + "</RegisterId></request>");
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }
        /// <summary>
        /// Sends receipt text to the terminal's printer. The reply is read as a menu result through
        /// MenuSendReceive.
        /// </summary>
        private void ProcessReceipt()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string szParam = "<request>";
                // AuthKey is included only when it is non-blank after trimming, whereas the other
                // request builders always send it.
                if (m_strctReq.CustomValue.TerminalAuthKey.Trim().Length > 0)
                {
                    szParam += "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>";
                }
                szParam += "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>";
                // The receipt body (printer markup) is URL-encoded only, so the terminal reads it
                // as written inside a printer element of width 24. It is sent under the key
                // "Printer", not "TerminalTransaction".
                szParam += "<printer width=%2224%22>" + Uri.EscapeDataString(m_strctReq.CustomValue.Receipt) + "</printer></request>";
                conditions.Add("Printer", szParam);
                MenuSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
            }
        }

        /// <summary>
        /// Replaces each AuthKey element's content with **** before a URL is logged. The lazy match
        /// keeps each replacement inside a single element.
        /// </summary>
        private static string MaskAuthKey(string strUrl)
        {
            return Regex.Replace(strUrl, "<AuthKey>.*?</AuthKey>", "<AuthKey>****</AuthKey>");
        }

        /// <summary>
        /// Sends one GET to the terminal and parses the reply into m_strctResp. A WebException is
        /// handled here and not rethrown: it sets ResponseCode -1, sets the retry flag on a recent
        /// 403, and sets bCommError. Anything else, including the ApplicationException for a
        /// non-200 status, is logged and rethrown.
        /// </summary>
        private void CommSendReceive(string type, string path, Dictionary<string, string> conditions = null, bool Settlement = false)
        {
            String message = "";
            char[] chrSeparator = new char[1024];

            try
            {
                string arguments = string.Empty;
                // Each entry becomes &key=value, and the first & is then replaced by ?, so one
                // entry gives ?TerminalTransaction= followed by the XML. Values are not
                // URL-encoded here. A null or empty dictionary adds no query.
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                        arguments += ("&" + item.Key + "=" + item.Value);
                    if (!string.IsNullOrEmpty(arguments))
                        arguments = arguments.Remove(0, 1).Insert(0, "?");
                }

                PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: Serial Port: " + m_strctReq.SerialPort, m_intLogProc, 1);
                // Port 80 requests go under the spin/ prefix, so cgi.html becomes spin/cgi.html.
                if (m_strctReq.SerialPort == "80")
                {
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, m_intLogProc, 1);
                }
                // CompType is the host. CompType "term1" with SerialPort "80" gives host term1,
                // port 80 and path spin/cgi.html, followed by the query.
                string web_url = "http://" + m_strctReq.CompType + ":" + intInitCommPort.ToString() + "/" + path + arguments;
                PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(web_url), m_intLogProc, 1);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(web_url);
                // Timeout governs waiting for the response. A timeout surfaces as a WebException
                // and is handled in the catch below.
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.PreAuthenticate = true;

                PayLLogger.WriteCommMsg("before get response");
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    PayLLogger.WriteCommMsg("get response");
                    // A status that GetResponse returns without throwing but that is not 200
                    // becomes an ApplicationException. That exception reaches the bare catch and
                    // is rethrown.
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        string message1 = String.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode);

                        PayLLogger.WriteCommMsg("http not ok");
                        throw new ApplicationException(message1);
                    }
                    PayLLogger.WriteCommMsg("http is ok");
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        PayLLogger.WriteCommMsg("empty string");
                        message = string.Empty;
                        // The body is read in blocks of up to 1024 chars until the stream ends.
                        int intRead;
                        while ((intRead = sr.Read(chrSeparator, 0, chrSeparator.Length)) > 0)
                        {
                            message = message + new string(chrSeparator, 0, intRead);
                        }
                    }
                }

                PayLLogger.WriteCommMsg("before write message");
                PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + message, m_intLogProc, 1);
                // An empty body is not parsed. It gives ResponseCode -1 with no retry flag and,
                // unlike a WebException, leaves bCommError clear.
                if (message != null && message.Length > 0)
                {
                    if (!Settlement)
                    {
                        ParseBankResponse(message);
                    }
                    else
                    {
                        ParseSettlementResponse(message);
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException ex)
            {
                PayLLogger.WriteCommMsg("web exception");
                // A WebException leaves ResponseCode -1. Only a 403 within 30 seconds of
                // dtLastReqTime also sets bRetryReq, which lets ProcessMessage resend once.
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
                // WebException return forbidden response
                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                    {
                        bRetryReq = true;
                    }
                }
                if (ex.Response != null)
                {
                    // Closes the response carried by the exception.
                    ex.Response.Close();
                }
                // Marks the failure for SendPingTrans, which cannot otherwise tell that the
                // request failed, because no exception escapes this catch.
                bCommError = true;
            }
            catch
            {
                // At this point message holds whatever was read before the failure, or the empty
                // string.
                PayLLogger.WriteCommMsg("other exception: " + message);
                throw;
            }
        }

        /// <summary>
        /// Builds the URL and handles a WebException the same way as CommSendReceive. The body is
        /// read with a single ReadToEnd and parsed by ParseMenuResponse, and bCommError is not
        /// touched.
        /// </summary>
        private void MenuSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            String message = "";

            try
            {
                string arguments = string.Empty;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                        arguments += ("&" + item.Key + "=" + item.Value);

                    if (!string.IsNullOrEmpty(arguments))
                        arguments = arguments.Remove(0, 1).Insert(0, "?");
                }
                if (m_strctReq.SerialPort == "80")
                {
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, m_intLogProc, 1);
                }
                string web_url = "http://" + m_strctReq.CompType + ":" + intInitCommPort.ToString() + "/" + path + arguments;
                PayLLogger.WriteCommMsg("CTMirenoZV1.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(web_url), m_intLogProc, 1);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(web_url);
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.PreAuthenticate = true;
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        string message1 = String.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode);
                        throw new ApplicationException(message1);
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        message = sr.ReadToEnd();
                    }
                }
                PayLLogger.WriteCommMsg("CTMirenoZV1.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Received data: " + message, m_intLogProc, 1);
                // An empty body gives ResponseCode -1 without being parsed.
                if (message != null && message.Length > 0)
                {
                    ParseMenuResponse(message);
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
                // WebException return forbidden response
                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                    {
                        bRetryReq = true;
                    }
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Same request flow and error handling as MenuSendReceive, also parsing with
        /// ParseMenuResponse, plus a debug log of each non-empty body received.
        /// </summary>
        private void ReceiptSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            String message = "";

            try
            {
                string arguments = string.Empty;
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                        arguments += ("&" + item.Key + "=" + item.Value);

                    if (!string.IsNullOrEmpty(arguments))
                        arguments = arguments.Remove(0, 1).Insert(0, "?");
                }
                if (m_strctReq.SerialPort == "80")
                {
                    path = "spin/" + path;
                    PayLLogger.WriteCommMsg("CTMirenoZV1.CommSendReceive: new path: " + path, m_intLogProc, 1);
                }
                string web_url = "http://" + m_strctReq.CompType + ":" + intInitCommPort.ToString() + "/" + path + arguments;
                PayLLogger.WriteCommMsg("CTMirenoZV1.ReceiptSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(web_url), m_intLogProc, 1);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(web_url);
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.PreAuthenticate = true;
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        string message1 = String.Format(
                        "Terminal request failed. Received HTTP {0}", response.StatusCode);
                        throw new ApplicationException(message1);
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        message = sr.ReadToEnd();
                    }
                }
                PayLLogger.WriteCommMsg("CTMirenoZV1.ReceiptSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + message, m_intLogProc, 1);
                if (message != null && message.Length > 0)
                {
                    PayLLogger.WriteDebugMsg("Received data: " + message);

                    ParseMenuResponse(message);
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
                // WebException return forbidden response
                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                    {
                        bRetryReq = true;
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Fetches index.html to check the terminal answers. A WebException absorbed by
        /// CommSendReceive, or any other exception, makes this return false.
        /// </summary>
        private bool SendPingTrans()
        {
            bool bPingResult = false;
            try
            {
                // Cleared first so that only a WebException during this request makes the ping
                // fail.
                bCommError = false;
                // No query is sent, so the path is index.html, under spin/ on port 80. A non-empty
                // body still goes through ParseBankResponse like a transaction reply.
                CommSendReceive("GET", "index.html");
                // Success means only that no WebException was caught and nothing else was thrown;
                // an empty body still counts as a responding terminal.
                bPingResult = !bCommError;
            }
            catch
            {
                // do nothing
            }
            if (!bPingResult)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding.";
                return false;
            }
            return true;
        }
        #region Parse Bank Response

        /// <summary>
        /// Reads a transaction reply. ResultCode decides approval, RespMSG supplies the decline
        /// text, and the comma-separated ExtData and EMVData key=value lists fill the card, amount
        /// and EMV fields. A parse error in any amount is rethrown to the calling Process method's
        /// catch.
        /// </summary>
        private void ParseBankResponse(string strRespData)
        {
            string szResultCode;
            string strCardType = string.Empty;
            string strExtData;
            string[] splitList;
            string szEMVData;
            string strTemp = string.Empty;

            try
            {
                if (strRespData == null || strRespData.Length <= 0)
                {
                    throw new Exception("No valid response received");
                }

                // Get attribute: "ResultCode": 
                szResultCode = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                // strTemp is the decoded RespMSG used for the decline Verbiage, while HostRespText
                // below stores the same raw text percent-encoded.
                strTemp = System.Uri.UnescapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                m_strctResp.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                m_strctResp.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                // Date and time come from this machine's clock when the reply is parsed, in the
                // current culture's short formats.
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();
                // The default entry mode O holds unless ExtData carries an EntryType.
                m_strctResp.CardEntryMode = "O";
                m_strctResp.HostRespText = System.Uri.EscapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                m_strctResp.Signature = MsgTool.GetXMLTagValue(strRespData, "Sign", "");
                m_strctResp.MimeType = "image/bmp";

                // Get attribute: "ExtData": comma separated Key=Value pairs
                strExtData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!string.IsNullOrEmpty(strExtData))
                {
                    // Entries are split on commas and then at the first equals sign. An entry with
                    // no equals sign or an empty key is skipped, unknown keys are ignored, and a
                    // repeated key keeps its last value.
                    splitList = strExtData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < splitList.Length; i++)
                    {
                        int Pos = splitList[i].IndexOf('=');
                        if (Pos > 0)
                        {
                            switch (splitList[i].Substring(0, Pos).Trim())
                            {
                                case "AcntLast4": // Last 4 digits of the card number
                                    m_strctResp.CardNumber = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "CardType":
                                    strCardType = splitList[i].Substring(Pos + 1).Trim();
                                    m_strctResp.CustomerCardDescription = strCardType;
                                    break;
                                case "Tip":
                                    m_strctResp.Tip = splitList[i].Substring(Pos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.Tip))
                                    {
                                        // Dollar strings become whole cents, truncated toward
                                        // zero: "2.50" gives 250, and "2.505" also gives 250.
                                        m_strctResp.Tip = ((int)(decimal.Parse(m_strctResp.Tip) * 100)).ToString();
                                    }
                                    break;
                                case "TotalAmt":
                                    m_strctResp.ApprovedAmount = splitList[i].Substring(Pos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                    {
                                        // TotalAmt is stored as ApprovedAmount in cents, so
                                        // "12.50" gives 1250. A non-numeric value throws.
                                        m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                                    }
                                    break;
                                case "EntryType":
                                    m_strctResp.CardEntryMode = ResolveCardEntryMode(splitList[i].Substring(Pos + 1).Trim());
                                    break;
                                case "Name":
                                    // Name is percent-decoded before it is stored.
                                    m_strctResp.CustomerName = System.Uri.UnescapeDataString(splitList[i].Substring(Pos + 1).Trim());
                                    break;
                                case "Fee":
                                    m_strctResp.Surcharge = splitList[i].Substring(Pos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.Surcharge))
                                    {
                                        // Fee is stored as Surcharge, converted to cents in the
                                        // same way.
                                        m_strctResp.Surcharge = ((int)(decimal.Parse(m_strctResp.Surcharge) * 100)).ToString();
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
                szEMVData = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                // EMVData uses the same key=value list format; only AID, AppName, TVR and TSI are
                // kept.
                if (!string.IsNullOrEmpty(szEMVData))
                {
                    splitList = szEMVData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < splitList.Length; i++)
                    {
                        int Pos = splitList[i].IndexOf('=');
                        if (Pos > 0)
                        {
                            switch (splitList[i].Substring(0, Pos).Trim())
                            {
                                case "AID":
                                    m_strctResp.EmvAid = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "AppName":
                                    m_strctResp.EmvName = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "TVR":
                                    m_strctResp.EmvTvr = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "TSI":
                                    m_strctResp.EmvTsi = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }

                // Any ResultCode other than "0", including a missing one, is a failure. With a
                // RespMSG it is a decline (18); without one it is incomplete (-1). Only the -1
                // case can lead ProcessMessage to retry.
                if (szResultCode != "0")
                {
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        m_strctResp.TransStatus = "10"; // Not Approved
                        m_strctResp.ResponseCode = "18"; // Transaction decline
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + strTemp;
                    }
                    else
                    {
                        m_strctResp.TransStatus = "14"; // Not Complete
                        m_strctResp.ResponseCode = "-1"; // Incomplete Transaction
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00"; // Approved
                    m_strctResp.ResponseCode = "0"; // Success
                    // CardType is set only on approval, by mapping the ExtData CardType through
                    // ParseCardType.
                    m_strctResp.CardType = ParseCardType(strCardType);
                    if (string.IsNullOrEmpty(m_strctResp.AuthCode) || string.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                    {
                        // For a void whose approval carries no auth code (empty or whitespace),
                        // the original auth code from the request is reported instead.
                        if (m_strctReq.Action == "30")
                        {
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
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
        /// Reads a batch close reply. BatchNum, Rsp, TipAmt and TotalAmt from ExtData fill the
        /// batch fields, and Rsp is stored as received with no percent-encoding.
        /// </summary>
        private void ParseSettlementResponse(string strRespData)
        {
            string szResultCode;
            string strCardType = string.Empty;
            string strExtData;
            String strHostRespText = string.Empty;
            string[] splitList;
            string szEMVData;

            try
            {
                if (strRespData == null || strRespData.Length <= 0)
                {
                    throw new Exception("No valid response received");
                }

                // Get attribute: "ResultCode": 
                szResultCode = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                m_strctResp.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                m_strctResp.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();
                m_strctResp.CardEntryMode = "O";

                // Get attribute: "ExtData": comma separated Key=Value pairs
                strExtData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!string.IsNullOrEmpty(strExtData))
                {
                    splitList = strExtData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < splitList.Length; i++)
                    {
                        int Pos = splitList[i].IndexOf('=');
                        if (Pos > 0)
                        {
                            switch (splitList[i].Substring(0, Pos).Trim())
                            {
                                case "ResultCode":
                                    // A ResultCode inside ExtData overrides the ResultCode element
                                    // read above.
                                    szResultCode = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "BatchNum":
                                    m_strctResp.BatchNo = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "Rsp":
                                    m_strctResp.HostRespText = splitList[i].Substring(Pos + 1).Trim();
                                    strHostRespText = splitList[i].Substring(Pos + 1).Trim();
                                    break;
                                case "TipAmt":
                                    m_strctResp.Tip = splitList[i].Substring(Pos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.Tip))
                                    {
                                        m_strctResp.Tip = ((int)(decimal.Parse(m_strctResp.Tip) * 100)).ToString();
                                    }
                                    break;
                                case "TotalAmt":
                                    m_strctResp.ApprovedAmount = splitList[i].Substring(Pos + 1).Trim();
                                    if (!string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                    {
                                        m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
                szEMVData = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                // On failure the terminal's own result code is returned as ResponseCode, so
                // ProcessMessage retries a failed close only when that code is -1.
                if (szResultCode != "0")
                {
                    if (!string.IsNullOrEmpty(strHostRespText))
                    {
                        m_strctResp.TransStatus = "10"; // Not Approved
                        m_strctResp.ResponseCode = szResultCode;
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + strHostRespText;
                    }
                    else
                    {
                        m_strctResp.TransStatus = "14"; // Not Complete
                        m_strctResp.ResponseCode = szResultCode;
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00"; // Approved
                    m_strctResp.ResponseCode = "0"; // Success
                    // strCardType is never filled in this method, so an approved close reports
                    // CardType UNKNOWN.
                    m_strctResp.CardType = ParseCardType(strCardType);
                    if (string.IsNullOrEmpty(m_strctResp.AuthCode) || string.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                    {
                        if (m_strctReq.Action == "30")
                        {
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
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
        /// Only Message "Success" sets ResponseCode "0" and the choice. Any other reply sets
        /// ResponseCode "-1" and clears MenuChoice.
        /// </summary>
        private void ParseMenuResponse(string strRespData)
        {
            string szResultCode;

            try
            {
                if (strRespData == null || strRespData.Length <= 0)
                {
                    throw new Exception("No valid response received");
                }
                // The Message element decides success; on failure its text becomes the Verbiage.
                szResultCode = MsgTool.GetXMLTagValue(strRespData, "Message", "");
                if (szResultCode == "Success")
                {
                    m_strctResp.ResponseCode = "0"; // Success
                    // UserChoice holds a menu selection. When it is empty, UserInput is read
                    // instead, so input prompts share this parser.
                    m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserChoice", "");
                    if (m_strctResp.MenuChoice == "") // Also try UserInput node
                    {
                        m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserInput", "");
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = szResultCode;
                    m_strctResp.MenuChoice = string.Empty;
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Maps the ExtData card type to the response's card codes. Matching is exact and
        /// case-sensitive: MASTERCARD becomes M/C and DINERSCLUB becomes DINERS. Blank or unlisted
        /// names become UNKNOWN.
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
                case "DISCOVER":
                    return "DISCOVER";
                case "DINERSCLUB":
                    return "DINERS";
                case "JCB":
                    return "JCB";
                default:
                    return "UNKNOWN";
            }
        }

        private string ResolveCardEntryMode(String strMsgData)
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
        #endregion
        /// <summary>
        /// Releases nothing here; each HTTP response and reader is closed by its own using block
        /// inside the send methods.
        /// </summary>
        public void Dispose()
        {
        }
        #endregion
    }
}
