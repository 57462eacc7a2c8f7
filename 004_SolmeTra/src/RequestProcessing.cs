using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security;
using System.Text.RegularExpressions;
using System.Xml;
using PayLTool;
using ZenbeVia;

namespace SolmeTra
{
    /// <summary>
    /// Manage the request transaction processses. Responsible to call the target processor an generate the return message.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Log process value passed unchanged to every PayLLogger.WriteCommMsg call in this class.
        /// </summary>
        internal int m_intLogProc = 0;
        /// <summary>
        /// Within this class it is assigned only when the request is rejected for the SERIAL
        /// communication type, and then it is set to "-1".
        /// </summary>
        public string TokenID { get; set; }
        /// <summary>
        /// Request parsed from the caller's XML. CompType is used as the terminal host, SerialPort
        /// as its port, and the handlers read amounts, identifiers and CustomValue prompts from it.
        /// </summary>
        ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Single response object that the handlers and parsers fill and WriteTransResult
        /// serializes. It persists between ProcessMessage calls on the same instance.
        /// </summary>
        ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Time the previous ProcessMessage finished, or the time the instance was created. Both
        /// the 403 retry window and the retry delay are measured from it.
        /// </summary>
        DateTime dtLastReqTime = DateTime.Now;
        /// <summary>
        /// Process the transaction request
        /// </summary>
        /// <returns></returns>
        /// 
        int intInitCommPort;
        /// <summary>
        /// Per-request HTTP timeout used by CommSendReceive and MenuSendReceive. It is taken from
        /// TransTO and falls back to 24 hours when that value does not parse.
        /// </summary>
        int intTransTOMiliSec;
        /// <summary>
        /// Set by a send method when the terminal answered HTTP 403 less than 30 seconds after the
        /// previous request ended. ProcessMessage then allows one delayed retry.
        /// </summary>
        bool bRetryReq = false;
        /// <summary>
        /// Set by CommSendReceive on any WebException. SendPingTrans clears it before its call and
        /// reads it afterwards to decide whether the terminal answered.
        /// </summary>
        bool bCommError = false;

        /// <summary>
        /// Runs one request end to end and returns the serialized response object. Any exception
        /// that escapes the dispatch is turned into ResponseCode "104" carrying the exception
        /// message.
        /// </summary>
        public string ProcessMessage(string Parameters)
        {
            // Counts retries; the loop below allows at most one extra pass.
            int retryCount = 0;
            
            try
            {
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // CompType doubles as the terminal host name in the URL, so the SERIAL value
                // cannot be used. This early return also leaves dtLastReqTime unchanged.
                if (m_strctReq.CompType == "SERIAL")
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Invalid terminal communcation type";
                    TokenID = "-1";
                    return WriteTransResult();
                }

                // int.Parse throws on a missing or non-numeric SerialPort, which lands in the
                // catch below with ResponseCode "104".
                intInitCommPort = (int.Parse(m_strctReq.SerialPort));

                if (!int.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                {
                    intTransTOMiliSec = 86400000; //86400000 = 24 hours
                }

                // Only CardType is cleared before dispatch. Other response fields keep earlier
                // values unless the chosen handler or parser overwrites them.
                m_strctResp.CardType = string.Empty;

                // Cleared per request so that a 403 seen during an earlier call cannot trigger a
                // retry now.
                bRetryReq = false;

                while(true)
                {
                    // Each handler catches its own exceptions and reports them as ResponseCode
                    // "-1", so control reaches the retry check after the switch.
                    switch (m_strctReq.Action)
                    {
                        case "00": //Purchase
                            
                                ProcessPurchase();
                            
                            break;
                        case "10": //Refund
 
                                ProcessRefund();
                            
                            break;
                        case "30": //Void
                            ProcessVoid();
                            break;
                            case "29": //PING
                            // When the ping fails, SendPingTrans has already set "-1" and a
                            // message. On success the code and verbiage are overwritten,
                            // discarding whatever ParseBankResponse made of the index page.
                            if (!SendPingTrans())
                                break;

                            m_strctResp.ResponseCode = "0";
                            m_strctResp.Verbiage = string.Empty;
                            break;
                        case "51": //Batch Close
                            ProcessBatchClose();
                            break;
                        case "41": //Menu
                            ProcessMenu();
                            break;
                        case "42": //User Input
                            ProcessInput();
                            break;
                        case "43": //Recipt
                            ProcessReceipt();
                            break;
                        // Unknown actions send nothing to the terminal.
                        default:
                            m_strctResp.ResponseCode = "-1";
                            m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
                            break;
                    }

                    // A retry happens only on the first pass, only when the handler ended with
                    // "-1", and only when a send method flagged a recent 403. The wait is the time
                    // elapsed since the previous ProcessMessage finished, capped at 30 seconds: if
                    // that was 12 s ago, the thread sleeps 12000 ms and then runs the same handler
                    // again.
                    if (retryCount == 0 && m_strctResp.ResponseCode == "-1" && bRetryReq)
                    {
                        retryCount++;
                        System.Threading.Thread.Sleep(Math.Min( 30000, (int)DateTime.Now.Subtract(dtLastReqTime).TotalMilliseconds));
                    }
                    else
                    {
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached for failures outside the handlers, such as deserialization or parsing
                // SerialPort.
                m_strctResp.ResponseCode = "104";
                m_strctResp.Verbiage = ex.Message;
            }

            // Stamped on every path past the SERIAL check, so the next call's 403 window and retry
            // delay start from here.
            dtLastReqTime = DateTime.Now;

            return WriteTransResult();
        }

        private string WriteTransResult()
        {
            //Serialize Response Object
            return m_strctResp.SerializeResponse();
        }

        /// <summary>
        /// Prints the request's receipt text first, prefixed with "Check: " and wrapped in t, c and
        /// b printer tags, and then sends the Sale. A failed print does not stop the sale. The
        /// sale's own result then sets ResponseCode on every path, replacing the print result.
        /// </summary>
        private void ProcessPurchase()
        {
            try
            {
                // The invoice and reference number come from the identifier left-padded with zeros
                // to 20 characters, keeping characters 14 to 19. For example, "12345" becomes
                // "00000000000000012345" and then "012345". An identifier longer than 20
                // characters is not padded, so the six characters at positions 14 to 19 are taken
                // rather than the last six.
                string strInv = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                // The request field itself is overwritten, so ProcessReceipt prints the wrapped
                // text.
                m_strctReq.CustomValue.Receipt = "<t><c><b>Check: " + m_strctReq.CustomValue.Receipt + "</b></c></t>";
                ProcessReceipt();

                var collVars = new Dictionary<string, string>();
                // Amount arrives in minor units and is sent as a positive decimal with two places:
                // "1250" gives "12.50" and "-500" gives "5.00". AuthKey and RegisterId are trimmed
                // and inserted unescaped, and the XML is not URL-encoded before CommSendReceive
                // adds it to the query string.
                collVars.Add("TerminalTransaction", "<request><PaymentType>Card</PaymentType><TransType>Sale</TransType><Amount>" + Math.Abs(decimal.Parse(m_strctReq.Amount)/100).ToString("0.00") + "</Amount><InvNum>" + strInv + "</InvNum><RefId>" + strInv + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", collVars);
                
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// Builds the same request as the sale but with TransType Return and without receipt
        /// printing. The invoice number derivation and amount conversion match ProcessPurchase.
        /// </summary>
        private void ProcessRefund()
        {
            try
            {
                string strInv = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                var collVars = new Dictionary<string, string>();

                collVars.Add("TerminalTransaction", "<request><PaymentType>Card</PaymentType><TransType>Return</TransType><Amount>" + Math.Abs(decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><InvNum>" + strInv + "</InvNum><RefId>" + strInv + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", collVars);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// A void identifies the original sale only by RefId, taken from VoidOrigInvoiceNo, and
        /// carries no InvNum. ParseBankResponse falls back to VoidOrigAthCode when the terminal
        /// returns no AuthCode for Action "30".
        /// </summary>
        private void ProcessVoid()
        {
            try
            {
                var collVars = new Dictionary<string, string>();
                collVars.Add("TerminalTransaction", "<request><PaymentType>Card</PaymentType><TransType>Void</TransType><Amount>" + Math.Abs(decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><RefId>" + m_strctReq.VoidOrigInvoiceNo.Trim() + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", collVars);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        private void ProcessBatchClose()
        {
            try
            {
                var collVars = new Dictionary<string, string>();
                // RefId is the last ten characters of the identifier padded to 20, so "987"
                // becomes "0000000987". The true flag routes the reply to ParseSettlementResponse.
                collVars.Add("TerminalTransaction", "<request><TransType>Settle</TransType><Param>Close</Param><RefId>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                CommSendReceive("GET", "cgi.html", collVars, true);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// Shows a choice list on the terminal and leaves the selected text in
        /// m_strctResp.MenuChoice. Up to seven items go out in one request. Larger lists are split
        /// into pages of at most seven entries, with Next and Previous entries added for
        /// navigation, and navigation replies are handled here without returning to the caller.
        /// </summary>
        private void ProcessMenu()
        {
            try
            {
                var collVars = new Dictionary<string, string>();

                // An ItemCount that does not parse counts as zero, which selects the
                // single-request path.
                if (!int.TryParse(m_strctReq.CustomValue.Menu.ItemCount, out int nChoiceCount))
                    nChoiceCount = 0;

                // On the paged path this text must parse as XML content once wrapped in a
                // UserChoice element, and only its Choice elements are shown.
                string strChoices = m_strctReq.CustomValue.Menu.Items;

                if (nChoiceCount <= 7)
                {
                    // The double quotes around attribute values are written as %22 because the XML
                    // is placed into the query string without further encoding. A literal quote
                    // would not survive in the URL. Title and choices are URL-encoded (the title
                    // also XML-escaped) so that the terminal reads them back as written.
                    collVars.Add("TerminalTransaction", "<request><UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title)) + "%22 count=%22" + m_strctReq.CustomValue.Menu.ItemCount + "%22>" + Uri.EscapeDataString(strChoices) + "</UserChoice><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                    // The count attribute repeats ItemCount as given; it is not a count of the
                    // items actually sent.
                    MenuSendReceive("GET", "cgi.html", collVars);
                }
                else
                {
                    // LoadXml throws on malformed Items, which ends in the catch below with "-1".
                    XmlDocument frmOptions = new XmlDocument();
                    frmOptions.LoadXml("<UserChoice>" + strChoices + "</UserChoice>");

                    // Zero-based page index; setting it to -1 ends the loop.
                    int nPageCount = 0;
                    int nOptionStart;
                    int nChoiceCur;
                    int nNavigators;
                    string strChild = string.Empty;
                    string strNavigators = string.Empty;
                    XmlNodeList xmlChildren = frmOptions.GetElementsByTagName("Choice");

                    do
                    {
                        // Build the page
                        collVars = new Dictionary<string, string>();
                        strChild = string.Empty;
                        // First page: choices 0 to 5 plus a Next entry, seven entries in all.
                        if (nPageCount == 0)
                        {
                            nOptionStart = 0;
                            nChoiceCur = 6;
                            strNavigators = "<Choice>Next</Choice>";
                            nNavigators = 1;
                        }
                        else if (xmlChildren.Count <= (6 + (nPageCount - 1) * 5 + 6))
                        {
                            // Last page: the choices remaining after the first page's six and five
                            // per middle page fit in six slots, so they are shown with Previous
                            // only. With 14 choices on page 2, 14 <= 6 + 5 + 6, so 14 - 6 - 5 = 3
                            // choices starting at index 11 are sent.
                            nChoiceCur = xmlChildren.Count - 6 - ((nPageCount - 1) * 5);
                            nOptionStart = 6 + (nPageCount - 1) * 5;
                            strNavigators = "<Choice>Previous</Choice>";
                            nNavigators = 1;
                        }
                        else
                        {
                            // Middle page: five choices starting after those already shown, plus
                            // Next and Previous. With 14 choices on page 1, 14 > 6 + 0 + 6, so
                            // choices 6 to 10 are sent.
                            nChoiceCur = 5;
                            nOptionStart = 6 + (nPageCount - 1) * 5;
                            strNavigators = "<Choice>Next</Choice><Choice>Previous</Choice>";
                            nNavigators = 2;
                        }
                        // InnerText is unescaped text, so each choice is XML-escaped again before
                        // it goes back into markup.
                        for (int i = 0; i < nChoiceCur; i++)
                        {
                            strChild = strChild + "<Choice>" + SecurityElement.Escape(xmlChildren[nOptionStart + i].InnerText) + "</Choice>";
                        }
                        strChild = strChild + strNavigators;
                        // Here the count attribute is the real number of entries on the page,
                        // choices plus navigation entries.
                        collVars.Add("TerminalTransaction", "<request><UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title)) + "%22 count=%22" + (nChoiceCur + nNavigators).ToString() + "%22>" + Uri.EscapeDataString(strChild) + "</UserChoice><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                        MenuSendReceive("GET", "cgi.html", collVars);
                        // A failed or non-Success reply leaves MenuChoice empty, which ends paging
                        // with the error already set by MenuSendReceive or ParseMenuResponse.
                        if (string.IsNullOrEmpty(m_strctResp.MenuChoice))
                        {
                            nPageCount = -1; // exit do loop, invalid response
                        }
                        else if (m_strctResp.MenuChoice.ToUpper() == "NEXT")
                        {
                            // Navigation words are compared ignoring case and then cleared, so
                            // they are never returned as the user's choice.
                            nPageCount++;
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else if (m_strctResp.MenuChoice.ToUpper() == "PREVIOUS")
                        {
                            // Previous on page 1 returns to page 0. A Previous reply on page 0
                            // would make the index -1 and end the loop.
                            nPageCount--;
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else if (m_strctResp.MenuChoice.ToUpper() == "CANCEL")
                        {
                            // Cancel ends with an empty MenuChoice, and ResponseCode stays as
                            // ParseMenuResponse set it.
                            nPageCount = -1; // exit do loop, cancel button clicked
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else
                        { // valid option
                            // Any other text is the selected choice and stays in MenuChoice for
                            // the caller.
                            nPageCount = -1; // exit
                        }
                    } while (nPageCount >= 0);
                }
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// Asks the terminal for free input. The prompt is XML-escaped and URL-encoded, while
        /// InputType, Length and Default are inserted as given. The maxlen and default attributes
        /// are added only when their values are non-empty, and the entered text comes back through
        /// ParseMenuResponse in MenuChoice.
        /// </summary>
        private void ProcessInput()
        {
            try
            {
                var collVars = new Dictionary<string, string>();

                string msgAmtInput = "title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Input.Prompt)) + "%22 ";
                msgAmtInput = msgAmtInput + "type=%22" + m_strctReq.CustomValue.Input.InputType + "%22 ";
                // Length and Default are strings; a null value throws here and is reported as "-1"
                // by the catch.
                if (m_strctReq.CustomValue.Input.Length.Length > 0)
                {
                    msgAmtInput = msgAmtInput + "maxlen=%22" + m_strctReq.CustomValue.Input.Length + "%22 ";
                }
                if (m_strctReq.CustomValue.Input.Default.Length > 0)
                {
                    msgAmtInput = msgAmtInput + "default=%22" + m_strctReq.CustomValue.Input.Default + "%22 ";
                }
                collVars.Add("TerminalTransaction", "<request><UserInput " + msgAmtInput + "></UserInput><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                MenuSendReceive("GET", "cgi.html", collVars);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// Sends CustomValue.Receipt to the terminal printer as a 24-wide printer element, under
        /// the Printer key rather than TerminalTransaction. The reply goes through
        /// ParseMenuResponse, so ResponseCode reflects the print result until a later call
        /// overwrites it.
        /// </summary>
        private void ProcessReceipt()
        {
            try
            {
                var collVars = new Dictionary<string, string>();
                string XmlReceipt = "<request>";
                // Unlike the other requests, AuthKey is left out entirely when it is empty after
                // trimming.
                if (m_strctReq.CustomValue.TerminalAuthKey.Trim().Length > 0)
                {
                    XmlReceipt = XmlReceipt + "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>";
                }
                XmlReceipt = XmlReceipt + "<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>";
                // The receipt is printer markup: it is URL-encoded only, so that the terminal reads it as written.
                XmlReceipt = XmlReceipt + "<printer width=%2224%22>" + Uri.EscapeDataString(m_strctReq.CustomValue.Receipt) + "</printer></request>";
                collVars.Add("Printer", XmlReceipt);

                MenuSendReceive("GET", "cgi.html", collVars);
            }
            catch (Exception Ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = Ex.Message;
            }
        }

        /// <summary>
        /// Used only when logging outgoing URLs. The lazy match replaces the content of each
        /// AuthKey element separately, so the register id and the rest of the request stay readable
        /// in the log.
        /// </summary>
        private static string MaskAuthKey(string strText)
        {
            return Regex.Replace(strText, "<AuthKey>.*?</AuthKey>", "<AuthKey>****</AuthKey>");
        }

        /// <summary>
        /// Sends one GET to the terminal given by CompType and the parsed port and waits up to
        /// intTransTOMiliSec. A non-empty body goes to ParseBankResponse, or to
        /// ParseSettlementResponse when Settlement is true. A WebException is turned into
        /// ResponseCode "-1" here and sets bCommError; every other exception propagates to the
        /// calling handler.
        /// </summary>
        private void CommSendReceive(string type, string path, Dictionary<string, string> conditions = null, bool Settlement = false)
        {
            string strRespData = "";
            try
            {
                string encodedConditions = string.Empty;

                // Builds the query string: each pair becomes "&key=value" in enumeration order,
                // and the leading '&' is swapped for '?'. One TerminalTransaction entry gives
                // "?TerminalTransaction=<request>...". Values are not encoded here; callers encode
                // the parts that need it.
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> condition in conditions)
                    {
                        encodedConditions += "&" +  condition.Key + "=" + condition.Value;
                    }

                    if (!string.IsNullOrEmpty(encodedConditions))
                    {
                        encodedConditions = encodedConditions.Remove(0, 1).Insert(0, "?");
                    }
                }

                // Port 80 requests go under the spin/ path prefix; other ports use the path
                // directly.
                if (m_strctReq.SerialPort == "80")
                {
                    path = "spin/" + path;
                }

                // build url
                string strURL = "http://" + m_strctReq.CompType + ":" + intInitCommPort.ToString() + "/" + path + encodedConditions;
                // Only the outgoing URL is masked; the log line also shows CompType and the
                // unparsed SerialPort text.
                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(strURL), m_intLogProc, 1);

                //send GET Request     
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strURL);

                req.Timeout = intTransTOMiliSec;
                req.Method = type;
                req.ContentLength = 0;

                req.PreAuthenticate = true;

                using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                {
                    // HttpWebRequest throws WebException for error statuses, so this check catches
                    // the remaining non-200 replies. Its ApplicationException is not a
                    // WebException and goes up to the handler.
                    if (resp.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}", resp.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(resp.GetResponseStream()))
                    {
                        strRespData = sr.ReadToEnd();
                    }
                } 

                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + strRespData, m_intLogProc, 1);

                //Parse the result
                if (strRespData != null && strRespData.Length > 0)
                {
                    if (!Settlement)
                    {
                        ParseBankResponse(strRespData);
                    }
                    else
                    {
                        ParseSettlementResponse(strRespData);
                    }

                }
                else
                {
                    // An empty body is reported as "-1" without calling a parser.
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;
                bCommError = true;

                // A 403 counts toward a retry only within 30 seconds of the previous
                // ProcessMessage ending. ProcessMessage reads bRetryReq after the handler returns.
                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                    {
                        bRetryReq = true;
                    }
                }
                if (ex.Response != null)
                {
                    // The error response is closed here because nothing else reads it.
                    ex.Response.Close();
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Uses the same URL building, timeout and 403 handling as CommSendReceive, but replies go
        /// to ParseMenuResponse and bCommError is not touched. Used for menus, input prompts and
        /// receipts.
        /// </summary>
        private void MenuSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            //try to communicate with the given IP, if there is timeout or an exception it will be raised
            string strRespData = "";
            HttpWebRequest request = null;
            HttpWebResponse response = null;
            try
            {
                string encodedConditions = string.Empty;

                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> condition in conditions)
                    {
                        encodedConditions += "&" +  condition.Key + "=" + condition.Value;
                    }

                    if (!string.IsNullOrEmpty(encodedConditions))
                    {
                        encodedConditions = encodedConditions.Remove(0, 1).Insert(0, "?");
                    }
                }

                if (m_strctReq.SerialPort == "80")
                {
                    path = "spin/" + path;
                }

                // build url
                string strURL = "http://" + m_strctReq.CompType + ":" + intInitCommPort.ToString() + "/" + path + encodedConditions;
                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(strURL), m_intLogProc, 1);

                //send GET Request     
                request = (HttpWebRequest)WebRequest.Create(strURL);

                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;

                request.PreAuthenticate = true;

                using (response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}", response.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                    {
                        strRespData = sr.ReadToEnd();
                    }
                }

                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Received data: " + strRespData, m_intLogProc, 1);

                //Parse the result
                if (strRespData != null && strRespData.Length > 0)
                {
                    ParseMenuResponse(strRespData);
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

                if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                    {
                        bRetryReq = true;
                    }
                }
                // When GetResponse itself threw, response is still null and the pending request is
                // aborted. A response that was already assigned is closed only when its status is
                // RequestTimeout.
                if (response != null)
                {
                    if (response.StatusCode == HttpStatusCode.RequestTimeout)
                    {
                        response.Close();
                        response.Dispose();
                    }
                }
                else if (request != null)
                {
                    request.Abort();
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Sends a setting request to an explicit host:port with a fixed 10 second timeout, then
        /// reads and discards the body. Only a WebException changes m_strctResp, so a successful
        /// call leaves the response object as it was.
        /// </summary>
        private void SetupSendReceive(string type, string path, string strTermIP, Dictionary<string, string> conditions = null)
        {
            //try to communicate with the given IP, if there is timeout or an exception it will be raised
            try
            {
                string encodedConditions = string.Empty;

                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> condition in conditions)
                    {
                        encodedConditions += "&" + condition.Key + "=" + condition.Value;
                    }

                    if (!string.IsNullOrEmpty(encodedConditions))
                    {
                        encodedConditions = encodedConditions.Remove(0, 1).Insert(0, "?");
                    }
                }

                // The spin/ prefix applies when the text after the first ':' is exactly "80".
                if (strTermIP.Contains(":") && strTermIP.Substring(strTermIP.IndexOf(":") + 1) == "80")
                {
                    path = "spin/" + path;
                }

                // build url
                string strURL = "http://" + strTermIP + "/" + path + encodedConditions;
                PayLLogger.WriteCommMsg("DejTab.SetupSendReceive: IP Address: " + "" + " Message to send: " + MaskAuthKey(strURL), m_intLogProc, 1);

                //send GET Request     
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strURL);

                req.Timeout = 10000;
                req.Method = type;
                req.ContentLength = 0;
                req.ContentType = "text/xml";

                req.PreAuthenticate = true;

                using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                {
                    if (resp.StatusCode != HttpStatusCode.OK)
                    {
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}", resp.StatusCode));
                    }
                    using (StreamReader sr = new StreamReader(resp.GetResponseStream()))
                    {
                        sr.ReadToEnd();
                    }
                }
            }
            catch (WebException ex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = ex.Message;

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
        /// Checks that the terminal answers by requesting index.html with no query string. Success
        /// means only that no WebException occurred. Any other exception, such as a non-200 status
        /// or a parser error on the page, is swallowed here and also counts as no answer.
        /// </summary>
        private bool SendPingTrans()
        {
            bool bTranResult = false;
            try
            {
                // Cleared first because CommSendReceive only ever sets it.
                bCommError = false;
                CommSendReceive("GET", "index.html");
                bTranResult = !bCommError;
            }
            catch
            {
            }

            if (!bTranResult)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding.";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads a payment reply: ResultCode "0" means approved, and ExtData and EMVData are
        /// comma-separated key=value lists whose known keys fill the response. Fields are filled
        /// before the result is checked, so a declined reply still carries its auth code, invoice,
        /// amounts and EMV values.
        /// </summary>
        private void ParseBankResponse(string strRespData)
        {
            string strVirificationStatus;
            string strTransCardType = string.Empty;
            string strReason = string.Empty;

            try
            {
                //Check is there a valid response data
                if (string.IsNullOrEmpty(strRespData))
                {
                    throw new Exception("No valid response received");
                }

                strVirificationStatus = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");
                // The reason is URL-decoded for the decline message, while HostRespText below
                // stores the same RespMSG URL-encoded.
                strReason = System.Uri.UnescapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                m_strctResp.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                m_strctResp.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                // Date and time are the local clock at parse time, not values from the terminal.
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();


                m_strctResp.CardEntryMode = string.Empty;
                m_strctResp.HostRespText = System.Uri.EscapeDataString(MsgTool.GetXMLTagValue(strRespData, "RespMSG", "").Trim());
                var resultData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");

                if (!string.IsNullOrEmpty(resultData))
                {
                    // Empty pieces are dropped, and a piece is used only if its key before '=' is
                    // non-empty. Everything after the first '=' is the value, so "Name=A=B" yields
                    // "A=B". Keys not listed below are ignored.
                    string[] extData = resultData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < extData.Length; i++)
                    {
                        int pos = extData[i].IndexOf('=');
                        if (pos > 0)
                        {
                            switch (extData[i].Substring(0, pos).Trim())
                            {
                                case "AcntLast4": //Display card ending in part 1
                                    {
                                        m_strctResp.CardNumber = extData[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "CardType": //Display card ending in part 2
                                    {
                                        strTransCardType = extData[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "Tip":
                                    {
                                        m_strctResp.Tip = extData[i].Substring(pos + 1).Trim();
                                        // Money values arrive as decimals and are stored as whole
                                        // minor units. The cast truncates, so "12.50" gives "1250"
                                        // and "1.005" gives "100".
                                        if (!string.IsNullOrEmpty(m_strctResp.Tip))
                                            m_strctResp.Tip = ((int)(decimal.Parse(m_strctResp.Tip) * 100)).ToString();

                                        break;
                                    }

                                case "TotalAmt":
                                    {
                                        m_strctResp.ApprovedAmount = extData[i].Substring(pos + 1).Trim();
                                        if (!string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                            m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();

                                        break;
                                    }

                                case "Fee":
                                    {
                                        m_strctResp.Surcharge = extData[i].Substring(pos + 1).Trim();
                                        if (!string.IsNullOrEmpty(m_strctResp.Surcharge))
                                            m_strctResp.Surcharge = ((int)(decimal.Parse(m_strctResp.Surcharge) * 100)).ToString();

                                        break;
                                    }

                                case "EntryType":
                                    {
                                        // Entry type text is mapped to a one-letter code by
                                        // ResolveCardEntryMode. Without an EntryType key the mode
                                        // stays empty.
                                        m_strctResp.CardEntryMode = ResolveCardEntryMode(extData[i].Substring(pos + 1).Trim());
                                        break;
                                    }

                                case "Name":
                                    {
                                        m_strctResp.CustomerName = System.Uri.UnescapeDataString(extData[i].Substring(pos + 1).Trim());
                                        break;
                                    }
                            }
                        }
                    }
                }


                var resultEmv = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");

                if (!string.IsNullOrEmpty(resultEmv))
                {
                    // Parsed the same way as ExtData; only AID, AppName, TVR and TSI are kept.
                    string[] extDataEmv = resultEmv.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < extDataEmv.Length; i++)
                    {
                        int pos = extDataEmv[i].IndexOf('=');
                        if (pos > 0)
                        {
                            switch (extDataEmv[i].Substring(0, pos).Trim())
                            {
                                case "AID":
                                    {
                                        m_strctResp.EmvAid = extDataEmv[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "AppName":
                                    {
                                        m_strctResp.EmvName = extDataEmv[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "TVR":
                                    {
                                        m_strctResp.EmvTvr = extDataEmv[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "TSI":
                                    {
                                        m_strctResp.EmvTsi = extDataEmv[i].Substring(pos + 1).Trim();
                                        break;
                                    }
                            }
                        }
                    }
                }


                // A non-zero result with a host message is reported as decline code "18", and
                // without one as "-1". TransStatus is not set on this path.
                if (strVirificationStatus != "0")
                {
                    if (!string.IsNullOrEmpty(strReason))
                    {
                        m_strctResp.ResponseCode = "18";
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + strReason;
                    }
                    else
                    {
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00";
                    m_strctResp.ResponseCode = "0";

                    // The card type comes from the ExtData CardType key; without that key the
                    // result is "UNKNOWN".
                    m_strctResp.CardType = ParseCardType(strTransCardType);

                    // For a void without an AuthCode in the reply, the original authorization code
                    // from the request is returned instead.
                    if (string.IsNullOrEmpty(m_strctResp.AuthCode) || string.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                    {
                        if (m_strctReq.Action == "30")
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Reads a batch close reply the way ParseBankResponse reads a payment, with three
        /// differences. A ResultCode inside ExtData replaces the top-level one, the result code
        /// itself becomes ResponseCode on failure, and the entry mode is fixed to "O".
        /// </summary>
        private void ParseSettlementResponse(string strRespData)
        {
            string strVirificationStatus;
            string strTransCardType = string.Empty;
            string strReason = string.Empty;

            try
            {
                //Check is there a valid response data
                if (string.IsNullOrEmpty(strRespData))
                {
                    throw new Exception("No valid response received");
                }

                strVirificationStatus = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");

                m_strctResp.AuthCode = MsgTool.GetXMLTagValue(strRespData, "AuthCode", "").Trim();
                m_strctResp.InvoiceNo = MsgTool.GetXMLTagValue(strRespData, "InvNum", "").Trim();
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();


                m_strctResp.CardEntryMode = "O";


                var resultData = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");

                if (!string.IsNullOrEmpty(resultData))
                {
                    string[] extData = resultData.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < extData.Length; i++)
                    {
                        int pos = extData[i].IndexOf('=');
                        if (pos > 0)
                        {
                            switch (extData[i].Substring(0, pos).Trim())
                            {
                                case "ResultCode": //The outcome of the sales transaction
                                    {
                                        // Later values win, so a ResultCode in ExtData overrides
                                        // the value read from the ResultCode tag.
                                        strVirificationStatus = extData[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "BatchNum":
                                    {
                                        m_strctResp.BatchNo = extData[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "Rsp":
                                    {
                                        // Rsp is both the stored host text and the reason that
                                        // selects the decline message below.
                                        m_strctResp.HostRespText = extData[i].Substring(pos + 1).Trim();
                                        strReason = extData[i].Substring(pos + 1).Trim();
                                        break;
                                    }

                                case "TipAmt":
                                    {
                                        m_strctResp.Tip = extData[i].Substring(pos + 1).Trim();
                                        if (!string.IsNullOrEmpty(m_strctResp.Tip))
                                            m_strctResp.Tip = ((int)(decimal.Parse(m_strctResp.Tip) * 100)).ToString();

                                        break;
                                    }

                                case "TotalAmt":
                                    {
                                        m_strctResp.ApprovedAmount = extData[i].Substring(pos + 1).Trim();
                                        if (!string.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                            m_strctResp.ApprovedAmount = ((int)(decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();

                                        break;
                                    }
                            }
                        }
                    }
                }

                var resultEmv = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");

                // Failure sets TransStatus "10" when there is a host message and "14" when there
                // is none, and passes the result code through as ResponseCode; for example,
                // ResultCode=5 gives ResponseCode "5".
                if (strVirificationStatus != "0")
                {
                    if (!string.IsNullOrEmpty(strReason))
                    {
                        m_strctResp.TransStatus = "10";
                        m_strctResp.ResponseCode = strVirificationStatus;
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + strReason;
                    }
                    else
                    {
                        m_strctResp.TransStatus = "14";
                        m_strctResp.ResponseCode = strVirificationStatus;
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00";
                    m_strctResp.ResponseCode = "0";

                    // strTransCardType is never assigned in this method, so a successful
                    // settlement reports CardType "UNKNOWN".
                    m_strctResp.CardType = ParseCardType(strTransCardType);

                    if (string.IsNullOrEmpty(m_strctResp.AuthCode) || string.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                    {
                        if (m_strctReq.Action == "30")
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Reads replies to menu, input and receipt requests.
        /// </summary>
        private void ParseMenuResponse(string strRespData)
        {
            try
            {
                //Check is there a valid response data
                if (string.IsNullOrEmpty(strRespData))
                {
                    throw new Exception("No valid response received");
                }

                // Only a "Success" message updates the response. Any other reply sets
                // ResponseCode to -1 and clears MenuChoice.
                if (MsgTool.GetXMLTagValue(strRespData, "Message", "") == "Success")
                {
                    m_strctResp.ResponseCode = "0";

                    m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserChoice", "");
                    if (m_strctResp.MenuChoice == "") // there is no user choice tag, so it means the user used the input form to  enter respond
                    {
                        m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserInput", "");
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Terminal request failed. Received: " + MsgTool.GetXMLTagValue(strRespData, "Message", "");
                    m_strctResp.MenuChoice = string.Empty;
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Maps the terminal's card type name to the code stored in CardType. Matching is exact and
        /// case-sensitive: the trim is used only for the empty check, so " VISA" or "Visa" gives
        /// "UNKNOWN". MASTERCARD and DINERSCLUB are shortened to "M/C" and "DINERS".
        /// </summary>
        private string ParseCardType(string strTransCardType)
        {
            //Parse and get the card type from the card identifier
            if (strTransCardType.Trim().Length == 0)
            {
                return "UNKNOWN";
            }

            switch (strTransCardType)
            {
                case "DEBIT":                                                          // Calmevik reference DEBIT
                    return "DEBIT";

                case "VISA":                                                           // Calmevik reference VISA
                    return "VISA";

                case "MASTERCARD":                                                     // Calmevik reference MASTERCARD
                    return "M/C";

                case "AMEX":                                                           // Calmevik reference AMEX
                    return "AMEX";

                case "DISCOVER":                                                       // Calmevik reference DISCOVER
                    return "DISCOVER";

                case "DINERSCLUB":                                                     // Calmevik reference DINERSCLUB
                    return "DINERS";

                case "JCB":                                                            // Calmevik reference JCB
                    return "JCB";

                default:
                    return "UNKNOWN";
            }
        }

        /// <summary>
        /// Maps entry type text, ignoring case, to a one-letter code: swipe S, contactless or chip
        /// contactless C, chip I, manual M, anything else O.
        /// </summary>
        private string ResolveCardEntryMode(string strMsgData)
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
        /// Sends three SetParam requests to each listed terminal, setting Prompt_Ticket,
        /// Prompt_Table and Prompt_Clerk to Off in DVCoreWsParm.xml. Each ';'-separated entry is
        /// read as four ':'-separated fields: host, port, auth key and register id.
        /// </summary>
        public void SetTerminal(string StrReqBy, string strIPs)
        {
            //Read the string to parse the Terminal ip,port and authtoken
            //Ip1:port1:authtoken1;Ip2:port2:authtoken2;

            string[] arrIP;
            string[] arrPair;
            var collVars = new Dictionary<string, string>();

            arrIP = strIPs.Split(Convert.ToChar(";"));
            // The loop stops before the last piece of the split, which is the empty text after the
            // trailing ';' in the expected format. A list without a trailing ';' therefore has its
            // last entry skipped.
            for (int i = 0; i < arrIP.Length - 1; i++)
            {
                // An entry with fewer than four fields throws IndexOutOfRangeException, which is
                // not caught here; the terminals listed before it have already been sent their
                // settings by then.
                arrPair = arrIP[i].Split(Convert.ToChar(":"));
                collVars = new Dictionary<string, string>();
                collVars.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Ticket value=%22Off%22/></SetParam><AuthKey>" + arrPair[2] + "</AuthKey><RegisterId>" + arrPair[3] + "</RegisterId></request>");
                // SetupSendReceive records a WebException in m_strctResp without stopping the
                // remaining requests. Only other exceptions propagate out of this loop.
                SetupSendReceive("GET", "cgi.html", arrPair[0] + ":" + arrPair[1], collVars);

                collVars = new Dictionary<string, string>();
                collVars.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Table value=%22Off%22/></SetParam><AuthKey>" + arrPair[2] + "</AuthKey><RegisterId>" + arrPair[3] + "</RegisterId></request>");
                SetupSendReceive("GET", "cgi.html", arrPair[0] + ":" + arrPair[1], collVars);

                collVars = new Dictionary<string, string>();
                collVars.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Clerk value=%22Off%22/></SetParam><AuthKey>" + arrPair[2] + "</AuthKey><RegisterId>" + arrPair[3] + "</RegisterId></request>");
                SetupSendReceive("GET", "cgi.html", arrPair[0] + ":" + arrPair[1], collVars);
            }
        }

        #region IDisposable Support
        public void Dispose()
        {
        }
        #endregion
    }
}
