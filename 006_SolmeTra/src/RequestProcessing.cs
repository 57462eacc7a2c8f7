/*
 * Turns one serialized request into HTTP GET calls to a payment terminal and returns a serialized
 * response. ProcessMessage deserializes the request into m_strctReq and dispatches on its Action
 * code to a handler. Each handler builds an XML command for the query string. The handler passes
 * it to CommSendReceive for payments and settlement, or to MenuSendReceive for menus, input and
 * receipts. The reply is parsed into m_strctResp, which WriteTransResult serializes. Both objects,
 * the payment type and the retry flags live in fields, so the calls within one request depend on
 * each other's results.
 */
using System;
using System.Net;
using System.IO;
using System.Security;
using System.Xml;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;

using ZenbeVia;
using PayLTool;

namespace SolmeTra
{
    /// <summary>
    /// Holds the state of one request in fields, and every handler reads from and writes to them.
    /// SetTerminal is the only other public entry point, and it sends setup commands to a list of
    /// terminals rather than handling a request.
    /// </summary>
    class RequestProcessing : IDisposable
    {
        /// <summary>
        /// Refilled by DeSerializeXMLRequest at the start of each ProcessMessage. getCardType also
        /// writes menu fields into it before calling ProcessMenu.
        /// </summary>
        ZenbeVia.ProcessorRequestParamCrDB m_strctReq = new ProcessorRequestParamCrDB();
        /// <summary>
        /// Created once per instance, so its fields carry over between ProcessMessage calls unless
        /// a later step overwrites them. Only CardType is cleared before dispatch.
        /// </summary>
        ZenbeVia.ProcessorResponseParam m_strctResp = new ProcessorResponseParam();
        /// <summary>
        /// Passed as-is to every PayLLogger.WriteCommMsg call.
        /// </summary>
        internal int m_intLogProc = 0;
        /// <summary>
        /// Read by getCardType as two bits. Bit 1 alone forces Credit and bit 2 alone forces Debit.
        /// Both bits, the default 3, or neither bit lets the customer choose from a terminal menu.
        /// </summary>
        internal int m_intFutureFlags = 3;
        /// <summary>
        /// Port used in the URL for request calls, parsed from m_strctReq.SerialPort.
        /// </summary>
        int intInitCommPort;
        /// <summary>
        /// HTTP timeout for CommSendReceive and MenuSendReceive, taken from TransTO.
        /// </summary>
        int intTransTOMiliSec;
        /// <summary>
        /// Set at the end of each ProcessMessage. The 403 handlers compare against it to decide on
        /// a retry, and the retry sleep is measured from it.
        /// </summary>
        DateTime dtLastReqTime = DateTime.Now;
        /// <summary>
        /// getCardType calls ToUpper on it, so a null value throws and the calling handler reports
        /// that as a failure.
        /// </summary>
        internal string __CountryCode;
        /// <summary>
        /// Cleared at the start of each ProcessMessage. The WebException handlers set it only on an
        /// HTTP 403 that arrives within 30 seconds of dtLastReqTime.
        /// </summary>
        bool bRetryReq;
        bool bNoReply;  // the last failed terminal call got no HTTP reply at all
        /// <summary>
        /// Written by getCardType and the EBT handlers and read when building the payment XML. It
        /// is a field, so a handler that does not set it sends the value left by an earlier call,
        /// or "Card" on a new instance.
        /// </summary>
        string strPaymentType = "Card";

        /// <summary>
        /// Set to "-1" only when a SERIAL request is rejected; nothing else here assigns it.
        /// </summary>
        public string TokenID { get; set; }

        //**********************************************************************
		public string ProcessMessage(string Parameters)
		{
            // With zero, the loop below runs the action at most twice. After the first pass,
            // nRetryCount equals 0, so it loops only if the result is "-1" and bRetryReq is set.
            // After that it is 1, and the next pass always breaks.
            const int NUM_MAX_RETRIES = 0;

            int nRetryCount = 0;

            try
			{
                // Must run first, because every later step reads the request fields it fills. A
                // parse failure falls to the outer catch and yields code "104".
                m_strctReq.DeSerializeXMLRequest(Parameters);

                // CompType is later used as the host name in the terminal URL, so a SERIAL type is
                // rejected here before any HTTP call is tried.
                if (m_strctReq.CompType == "SERIAL")
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Invalid terminal communcation type";
                    TokenID = "-1";
                    return WriteTransResult();
                }

                // Throws on a non-numeric SerialPort, which ends the request with code "104" from
                // the outer catch.
                intInitCommPort = Int32.Parse(m_strctReq.SerialPort);

                // A missing or non-numeric TransTO gives one day in milliseconds: TicksPerDay /
                // TicksPerMillisecond = 86,400,000.
                if (!Int32.TryParse(m_strctReq.TransTO, out intTransTOMiliSec))
                    intTransTOMiliSec = (int)(TimeSpan.TicksPerDay / TimeSpan.TicksPerMillisecond);

                // Cleared so a declined or failed transaction does not return a card type left
                // over from an earlier call on this instance.
                m_strctResp.CardType = string.Empty;
                bRetryReq = false;

                // The loop runs again only under the retry test after the switch. Every case falls
                // through to that test.
                while (true)
				{
	                switch (m_strctReq.Action)
					{
						case "00":  //Doing Credit Sale or Debit Sale
                            // EBT requests use their own handlers, which set the payment type from
                            // EBTType and skip both the Credit/Debit choice and the receipt print.
                            if (m_strctReq.IsEBT)
                                ProcessEBTPurchase();
							else
                                ProcessPurchase();
							break;
						case "10":  //Doing Credit Refund or Debit Refund
                            if (m_strctReq.IsEBT)
                                ProcessEBTRefund();
							else
                                ProcessRefund();
							break;
						case "30":  //Doing Credit Void or Debit Void
                            if (m_strctReq.IsEBT)
                                ProcessEBTVoid();
							else
                                ProcessVoid();
							break;
						case "29":	//Just do a "ping" to check if the terminal is up
                            // On failure, SendPingTrans has already written "-1" and the
                            // not-responding text. On success, code "0" replaces whatever
                            // ParseBankResponse made of the index page reply.
                            if (!SendPingTrans())
                                break;

							m_strctResp.ResponseCode = "0";
							m_strctResp.Verbiage = string.Empty;
							break;
						case "51":  //Doing Settlement
                            ProcessBatchClose();
							break;
						case "41":  //Doing Menu
                            ProcessMenu();
							break;
						case "42":  //Doing User Input
                            ProcessInput();
							break;
						case "43":  //Doing Receipt Print
                            ProcessReceipt();
							break;
						// Unknown action codes never touch the terminal; the code is echoed back
						// in the verbiage.
						default:	//Unsupported functionality
							m_strctResp.ResponseCode = "-1";
							m_strctResp.Verbiage = "Unsupported functionality: " + m_strctReq.Action;
							break;
					}

	                // Breaks on a second pass, on any result other than "-1", or when no handler
	                // asked for a retry. For example, a 403 within 30 seconds of the last request
	                // gives "-1" with bRetryReq set, so the action runs once more.
	                if (nRetryCount != NUM_MAX_RETRIES || m_strctResp.ResponseCode != "-1" || !bRetryReq)
		                break;

		            nRetryCount++;

		            // Sleeps for the time since dtLastReqTime, capped at 30 seconds. If the
		            // previous request ended 12 seconds ago, the wait is about 12 seconds; if it
		            // ended 45 seconds ago, it is 30.
		            Thread.Sleep(Math.Min(30 * 1000, (int)DateTime.Now.Subtract(dtLastReqTime).TotalMilliseconds));
				}
			}
			catch(Exception e)
			{
                // Only exceptions that escape the handlers reach here, such as a bad request or
                // port. The handlers report their own errors as "-1".
                m_strctResp.ResponseCode = "104";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
			}

            // Stamped after every request, including failed ones, so the next call's 403 retry
            // window and sleep are measured from this moment.
            dtLastReqTime = DateTime.Now;

            return WriteTransResult();
		}
        
        //**********************************************************************
        private string WriteTransResult()
        {
            // Serializes whatever m_strctResp holds at this point, including fields left over from
            // earlier steps in the request.
            return m_strctResp.SerializeResponse();
        }//WriteTransResult

        //**********************************************************************
        private bool getCardType()
        {
            // For "CAN" no choice is made, and the payment type stays at whatever the field
            // already holds.
            if (__CountryCode.ToUpper() == "CAN") return true;

            // With bit 1 set, Credit wins even if bit 2 is also set. That case cannot arise here,
            // because both bits set skips this block and goes to the menu.
            if ((m_intFutureFlags & 3) != 3)
            {
                if ((m_intFutureFlags & 1) == 1)
                {
                    strPaymentType = "Credit";
                    return true;
                }
                if ((m_intFutureFlags & 2) == 2)
                {
                    strPaymentType = "Debit";
                    return true;
                }
            }

            // Reuses ProcessMenu by overwriting the request's menu fields. Two items stay on the
            // single-page path, and the terminal's answer arrives in m_strctResp.MenuChoice.
            m_strctReq.CustomValue.Menu.Title = "Select Payment Type";
            m_strctReq.CustomValue.Menu.Items = "<Choice>Credit</Choice><Choice>Debit</Choice>";
            m_strctReq.CustomValue.Menu.ItemCount = "2";
            ProcessMenu();
            // A failed menu call leaves MenuChoice empty, and any text other than the two exact
            // choices also counts as a cancel. Either way, "-1" "User Cancel" is set and the
            // handler returns before sending a payment.
            if (m_strctResp.MenuChoice == "Credit"){
                strPaymentType = "Credit";
            } else if (m_strctResp.MenuChoice == "Debit"){
                strPaymentType = "Debit";
            }else{
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "User Cancel";
                return false;
            }
            return true;
        }
        //**********************************************************************
        private void ProcessPurchase()
		{
            try
			{
                if (!getCardType()) return;

                // Keeps the last six characters of the ID padded to 20. "12345" becomes fifteen
                // zeros plus "12345", and Substring(14, 6) gives "012345". An ID longer than 20 is
                // not padded, so characters 14 to 19 are taken instead.
                string strTransInvoice = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                // Wraps the incoming receipt text in printer markup and stores it back into the
                // request, so ProcessReceipt prints it before the sale is sent.
                m_strctReq.CustomValue.Receipt = "<t><c><b>Check: " + m_strctReq.CustomValue.Receipt + "</b></c></t>";
                // Sets a response code through the menu path, but the sale call below always
                // overwrites it. A failed print therefore does not stop the sale.
                ProcessReceipt();
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // Amount is in cents, and the sign is dropped. "1234" is sent as 12.34, and "-500"
                // as 5.00. The same invoice value goes in both InvNum and RefId.
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Sale</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><InvNum>" + strTransInvoice + "</InvNum><RefId>" + strTransInvoice + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");


                CommSendReceive("GET", "cgi.html", conditions);
            }
			catch(Exception e)
			{
				//Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
			}
        }//ProcessPurchase

        //**********************************************************************
		private void ProcessRefund()
		{
            try
            {
                if (!getCardType()) return;

                // Uses the same six-character invoice rule as a sale. A refund prints no receipt
                // first.
                string strTransInvoice = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Return</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><InvNum>" + strTransInvoice + "</InvNum><RefId>" + strTransInvoice + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");

                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                //Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
            }
		}//ProcessRefund

        //**********************************************************************
        private void ProcessVoid()
		{
            try
            {
                if (!getCardType()) return;

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // A void sends the original invoice number as RefId and no InvNum. The terminal
                // matches the earlier sale with it.
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Void</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><RefId>" + m_strctReq.VoidOrigInvoiceNo.Trim() + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");

                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                //Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
            }
		}//ProcessVoid

        //**********************************************************************
        private void ProcessEBTPurchase()
        {
            try
            {
                // EBTType "1", "2" and "3" map to EBT, EBT_Food and EBT_Cash. Any other value
                // leaves strPaymentType unchanged from before.
                switch (m_strctReq.EBTType)
                {
                    case "1":
                        strPaymentType = "EBT";
                        break;
                    case "3":
                        strPaymentType = "EBT_Cash";
                        break;
                    case "2":
                        strPaymentType = "EBT_Food";
                        break;
                }

                string strTransInvoice = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Sale</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><InvNum>" + strTransInvoice + "</InvNum><RefId>" + strTransInvoice + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");

                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                //Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
            }
        }//ProcessPurchase

        //**********************************************************************
        private void ProcessEBTRefund()
        {
            try
            {
                switch (m_strctReq.EBTType)
                {
                    case "1":
                        strPaymentType = "EBT";
                        break;
                    case "3":
                        strPaymentType = "EBT_Cash";
                        break;
                    case "2":
                        strPaymentType = "EBT_Food";
                        break;
                }

                string strTransInvoice = m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(14, 6);

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Return</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><InvNum>" + strTransInvoice + "</InvNum><RefId>" + strTransInvoice + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");

                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                //Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
            }
        }//ProcessRefund

        //**********************************************************************
        private void ProcessEBTVoid()
        {
            try
            {
                switch (m_strctReq.EBTType)
                {
                    case "1":
                        strPaymentType = "EBT";
                        break;
                    case "3":
                        strPaymentType = "EBT_Cash";
                        break;
                    case "2":
                        strPaymentType = "EBT_Food";
                        break;
                }

                Dictionary<string, string> conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><PaymentType>" + strPaymentType + "</PaymentType><TransType>Void</TransType><Amount>" + Math.Abs(Decimal.Parse(m_strctReq.Amount) / 100).ToString("0.00") + "</Amount><RefId>" + m_strctReq.VoidOrigInvoiceNo.Trim() + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");

                CommSendReceive("GET", "cgi.html", conditions);
            }
            catch (Exception e)
            {
                //Fill in the response packet
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;  //Exception error strng
            }
        }//ProcessVoid

        //**********************************************************************
        private void ProcessBatchClose()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                // RefId is the last ten characters of the ID padded to 20. "12345" gives
                // "0000012345". Settlement carries no amount or payment type.
                conditions.Add("TerminalTransaction", "<request><TransType>Settle</TransType><Param>Close</Param><RefId>" + m_strctReq.MessageIdentifier.PadLeft(20, '0').Substring(10, 10) + "</RefId><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                // The true flag makes CommSendReceive parse the reply with ParseSettlementResponse
                // instead of ParseBankResponse.
                CommSendReceive("GET", "cgi.html", conditions, true);
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }

        //**********************************************************************
        private void ProcessMenu()
        {
            try
            {
                Dictionary<string, string> conditions;
                string strMenu;

                int n;
                // A missing or non-numeric ItemCount counts as 0 and takes the single-page path,
                // which still sends the raw ItemCount text as the count.
                if (!Int32.TryParse(m_strctReq.CustomValue.Menu.ItemCount, out n)) n = 0;
                strMenu = m_strctReq.CustomValue.Menu.Items;

                // Up to seven choices go in one request unchanged. Longer menus are paged below so
                // that each page shows at most seven entries, navigation included.
                if (n <= 7)
                {
                    conditions = new Dictionary<string, string>();
                    // Title and choices are URL-encoded (the title also XML-escaped) so that the
                    // terminal reads them back as written; the rest carries its own %22 quotes.
                    conditions.Add("TerminalTransaction", "<request><UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title)) + "%22 count=%22" + m_strctReq.CustomValue.Menu.ItemCount + "%22>" + Uri.EscapeDataString(strMenu) + "</UserChoice><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                    MenuSendReceive("GET", "cgi.html", conditions);
                }
                else
                {   // Over 7
                    XmlDocument xmlDoc = new XmlDocument();

                    // Items must be a run of Choice elements that form valid XML once wrapped;
                    // otherwise LoadXml throws and the catch reports "-1".
                    xmlDoc.LoadXml("<UserChoice>" + strMenu + "</UserChoice>");

                    int offset = 0;
                    int item_count, n_start, n_option2;
                    string free_menu, m2;

                    free_menu = string.Empty;

                    // Only Choice elements' inner text is used; each is XML-escaped again when a
                    // page is built.
                    XmlNodeList Items = xmlDoc.GetElementsByTagName("Choice");

                    do
                    {
                        conditions = new Dictionary<string, string>();
                        free_menu = string.Empty;

                        // The first page shows six items plus Next, which is seven entries.
                        if (offset == 0)
                        {
                            item_count = 6;
                            n_start = 0;
                            m2 = "<Choice>Next</Choice>";
                            n_option2 = 1;
                        }
                        else
                        {
                            // A page after the first starts at 6 + (offset − 1) × 5. If six or
                            // fewer items remain, this is the last page, with the rest plus
                            // Previous. With 14 items, page 1 shows items 6 to 10 and page 2 shows
                            // items 11 to 13 plus Previous, a count of 4.
                            if (Items.Count <= 6 + ((offset - 1) * 5) + 6)
                            {
                                item_count = Items.Count - 6 - (offset - 1) * 5;
                                n_start = 6 + ((offset - 1) * 5);
                                m2 = "<Choice>Previous</Choice>";
                                n_option2 = 1;
                            }
                            else
                            {
                                // A middle page shows five items plus Next and Previous, which is
                                // seven entries.
                                item_count = 5;
                                n_start = 6 + ((offset - 1) * 5);
                                m2 = "<Choice>Next</Choice><Choice>Previous</Choice>";
                                n_option2 = 2;
                            }
                        }

                        for (int i = 0; i < item_count; i++)
                        {
                            // Each item is escaped afresh here, while the single-page path sends
                            // the caller's markup as given.
                            free_menu = free_menu + "<Choice>" + SecurityElement.Escape(Items[n_start + i].InnerText) + "</Choice>";
                        }

                        free_menu += m2;
                        // The count sent covers the items plus the one or two navigation entries.
                        conditions.Add("TerminalTransaction", "<request><UserChoice title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Menu.Title)) + "%22 count=%22" + (item_count + n_option2) + "%22>" + Uri.EscapeDataString(free_menu) + "</UserChoice><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                        MenuSendReceive("GET", "cgi.html", conditions);

                        // An empty choice, a failed call or Cancel ends the loop. Next and
                        // Previous move a page and clear the choice, so it is not returned as the
                        // selection. Any other text ends the loop with that text kept in
                        // MenuChoice.
                        if (String.IsNullOrEmpty(m_strctResp.MenuChoice))
                        {
                            offset = -1;
                        } 
                        else if (m_strctResp.MenuChoice.ToUpper() == "NEXT")
                        {
                            offset += 1;
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else if (m_strctResp.MenuChoice.ToUpper() == "PREVIOUS")
                        {
                            offset -= 1;
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else if (m_strctResp.MenuChoice.ToUpper() == "CANCEL")
                        {
                            offset = -1;
                            m_strctResp.MenuChoice = string.Empty;
                        }
                        else
                        {
                            // A real selection, which stays in m_strctResp.MenuChoice for the
                            // caller.
                            offset = -1;
                        }
                    } while (offset >= 0);
                }
            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }//ProcessMenu

        //**********************************************************************
        private void ProcessInput()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string strMenu;

                // Only the prompt is XML-escaped and URL-encoded; type, maxlen and default are put
                // into the attribute text as they arrive.
                strMenu = "title=%22" + Uri.EscapeDataString(SecurityElement.Escape(m_strctReq.CustomValue.Input.Prompt)) + "%22 ";
                strMenu += "type=%22" + m_strctReq.CustomValue.Input.InputType + "%22 ";
                // Length and Default are read with .Length, so they must not be null. Empty values
                // leave their attribute out.
                if (m_strctReq.CustomValue.Input.Length.Length > 0)
                {
                    strMenu += "maxlen=%22" + m_strctReq.CustomValue.Input.Length + "%22 ";
                }
                if (m_strctReq.CustomValue.Input.Default.Length > 0)
                {
                    strMenu += "default=%22" + m_strctReq.CustomValue.Input.Default + "%22 ";
                }
                // The typed value comes back through ParseMenuResponse, which falls back to the
                // UserInput tag, so it lands in m_strctResp.MenuChoice.
                conditions.Add("TerminalTransaction", "<request><UserInput " + strMenu + "></UserInput><AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey><RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId></request>");
                MenuSendReceive("GET", "cgi.html", conditions);

            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }//ProcessInput

        //**********************************************************************
        private void ProcessReceipt()
        {
            try
            {
                Dictionary<string, string> conditions = new Dictionary<string, string>();
                string strReceipt = "<request>";

                // The AuthKey element is added only when TerminalUsageAuthKey is not blank after
                // trimming.
                if (m_strctReq.CustomValue.TerminalUsageAuthKey.Trim().Length > 0)
                    strReceipt += "<AuthKey>" + m_strctReq.CustomValue.TerminalAuthKey.Trim() + "</AuthKey>";

                strReceipt +="<RegisterId>" + m_strctReq.CustomValue.GprsID.Trim() + "</RegisterId>";

                // The receipt is printer markup: it is URL-encoded only, so that the terminal reads it as written.
                strReceipt += "<printer width=%2224%22>" + Uri.EscapeDataString(m_strctReq.CustomValue.Receipt) + "</printer></request>";
                // Sent under the query key "Printer" rather than "TerminalTransaction". The reply
                // goes through ParseMenuResponse like a menu.
                conditions.Add("Printer", strReceipt);
                MenuSendReceive("GET", "cgi.html", conditions);

            }
            catch (Exception e)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = e.Message;
            }
        }//ProcessReceipt

        //**********************************************************************
        private static string MaskAuthKey(string strData)
        {
            // Null or empty input is returned unchanged so the Regex call never gets null.
            if (String.IsNullOrEmpty(strData))
                return strData;

            // The lazy match masks each AuthKey element on its own. Because '.' does not match a
            // newline, a key that spans lines is left as it is.
            return Regex.Replace(strData, "<AuthKey>.*?</AuthKey>", "<AuthKey>****</AuthKey>");
        }

        //**********************************************************************
        private void CommSendReceive(string type, string path, Dictionary<string, string> conditions = null, bool Settlement = false)
        {
            string strRespData = "";
            try
            {
                string strUrl = string.Empty;

                // Each pair becomes "&key=value", and the first '&' is then swapped for '?', so
                // one condition gives "?TerminalTransaction=<request>…". Values are appended
                // without encoding, so callers must encode them first.
                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                    {
                        strUrl += "&" + item.Key + "=" + item.Value;
                    }

                    if (!String.IsNullOrEmpty(strUrl))
                    {
                        strUrl = strUrl.Remove(0, 1).Insert(0, "?");
                    }
                }

                // Port "80" selects a "spin/" path prefix. The port compared is the request's raw
                // text, not the parsed number.
                if (m_strctReq.SerialPort == "80")
                    path = "spin/" + path;
                
                string strUri = "http://" + m_strctReq.CompType + ":" + intInitCommPort + "/" + path + strUrl;

                // The URL carries the auth key, so it is logged only after masking.
                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(strUri), m_intLogProc, 1);

                var request = (HttpWebRequest)WebRequest.Create(strUri);
                // Uses the request's TransTO, or one day when that was not numeric.
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.PreAuthenticate = true;  // Big DEAL!
                // GetResponse raises WebException for HTTP error statuses and timeouts. The check
                // below catches other non-OK statuses, and that ApplicationException is rethrown
                // to the calling handler.
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}",
                                                                     response.StatusCode));
                    using (var stream = new StreamReader(response.GetResponseStream()))
                    {
                        strRespData = stream.ReadToEnd();
                    }
                }

                PayLLogger.WriteCommMsg("DejTab.CommSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message received: " + strRespData, m_intLogProc, 1);

                // A reply with a body is parsed as a transaction or a settlement, and an empty
                // body is reported as "-1".
                if (strRespData != null)
                {
                    if (strRespData.Length > 0)
                    {
                        if (!Settlement)
                            ParseBankResponse(strRespData);
                        else
                            ParseSettlementResponse(strRespData);
                    }
                    else
                    {
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "No valid response received";
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
			}
            catch (WebException webex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = webex.Message;
                // True when no HTTP reply arrived at all, for example on a timeout or refused
                // connection. SendPingTrans reads it to judge whether the terminal is up.
                bNoReply = webex.Response == null;

                // Only a 403 within 30 seconds of the previous request asks ProcessMessage for its
                // single retry.
                if (webex.Response != null && ((HttpWebResponse) webex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    // With the new Sprynet protocol, we need to wait a little after timeout before next comm
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                }
                // The error response is closed here, because it is not wrapped in a using block.
                if (webex.Response != null)
                    webex.Response.Close();
            }
			catch
			{
				// Anything other than a WebException, such as a parse error or a non-OK status,
				// goes to the calling handler's catch, which reports it as "-1".
				throw;
			}
        }

        //**********************************************************************
        private void MenuSendReceive(string type, string path, Dictionary<string, string> conditions = null)
        {
            // Same request flow as CommSendReceive, with two differences: every reply is parsed by
            // ParseMenuResponse, and no failure here sets bNoReply.
            string strRespData = "";
            try
            {
                string strUrl = string.Empty;

                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                    {
                        strUrl += "&" + item.Key + "=" + item.Value;
                    }

                    if (!String.IsNullOrEmpty(strUrl))
                    {
                        strUrl = strUrl.Remove(0, 1).Insert(0, "?");
                    }
                }

                if (m_strctReq.SerialPort == "80")
                    path = "spin/" + path;

                string strUri = "http://" + m_strctReq.CompType + ":" + intInitCommPort + "/" + path + strUrl;

                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(strUri), m_intLogProc, 1);

                var request = (HttpWebRequest)WebRequest.Create(strUri);
                request.Timeout = intTransTOMiliSec;
                request.Method = type;
                request.ContentLength = 0;
                request.PreAuthenticate = true;  // Big DEAL!
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}",
                                                                     response.StatusCode));
                    using (var stream = new StreamReader(response.GetResponseStream()))
                    {
                        strRespData = stream.ReadToEnd();
                    }
                }

                PayLLogger.WriteCommMsg("DejTab.MenuSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Received data: " + strRespData, m_intLogProc, 1);

                if (strRespData != null)
                {
                    if (strRespData.Length > 0)
                    {
                        // Sets MenuChoice on success and clears it on failure, which drives
                        // ProcessMenu's paging loop and getCardType's choice.
                        ParseMenuResponse(strRespData);
                    }
                    else
                    {
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "No valid response received";
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "No valid response received";
                }
            }
            catch (WebException webex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = webex.Message;

                if (webex.Response != null && ((HttpWebResponse)webex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    // With the new Sprynet protocol, we need to wait a little after timeout before next comm
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                }
                if (webex.Response != null)
                    webex.Response.Close();
            }
            catch
            {
                throw;
            }
        }

        //**********************************************************************
        private void SetupSendReceive(string type, string path, string strTermIP, Dictionary<string, string> conditions = null)
        {
            // Sends one setup command to an explicit host:port and reads the reply body only to
            // finish the exchange. The body is never parsed.
            try
            {
                string strUrl = string.Empty;

                if (conditions != null)
                {
                    foreach (KeyValuePair<string, string> item in conditions)
                    {
                        strUrl += "&" + item.Key + "=" + item.Value;
                    }

                    if (!String.IsNullOrEmpty(strUrl))
                    {
                        strUrl = strUrl.Remove(0, 1).Insert(0, "?");
                    }
                }

                if (m_strctReq.SerialPort == "80")
                    path = "spin/" + path;

                // Host and port come from strTermIP, not from the request, but the "spin/" prefix
                // still depends on m_strctReq.SerialPort.
                string strUri = "http://" + strTermIP + "/" + path + strUrl;

                PayLLogger.WriteCommMsg("DejTab.SetupSendReceive: IP Address: " + m_strctReq.CompType + ":" + m_strctReq.SerialPort + " Message to send: " + MaskAuthKey(strUri), m_intLogProc, 1);

                var request = (HttpWebRequest)WebRequest.Create(strUri);
                // A fixed 10-second timeout, independent of the request's TransTO.
                request.Timeout = 10000;
                request.Method = type;
                request.ContentLength = 0;
                request.ContentType = "text/xml";
                request.PreAuthenticate = true;  // Big DEAL!
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new ApplicationException(string.Format("Terminal request failed. Received HTTP {0}",
                                                                     response.StatusCode));
                    using (var stream = new StreamReader(response.GetResponseStream()))
                    {
                        stream.ReadToEnd();
                    }
                }
            }
            catch (WebException webex)
            {
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = webex.Message;

                if (webex.Response != null && ((HttpWebResponse)webex.Response).StatusCode == HttpStatusCode.Forbidden)
                {
                    // With the new Sprynet protocol, we need to wait a little after timeout before next comm
                    if (DateTime.Now.Subtract(dtLastReqTime).TotalSeconds < 30)
                        bRetryReq = true;
                }
                if (webex.Response != null)
                    webex.Response.Close();
            }
            catch
            {
                throw;
            }
        }

        //**********************************************************************
        private bool SendPingTrans()
		{
			// The ping is a plain GET of index.html with no query string. CommSendReceive parses
			// any reply body as a transaction reply.
			bool bSuccess = false;
			
			try
			{
                CommSendReceive("GET", "index.html");
                // Success means no exception escaped CommSendReceive and bNoReply is false. A 403
                // or other HTTP error reply still counts as the terminal answering.
                bSuccess = !bNoReply;
			}
			catch
			{
			}
			
			//If we cannot reach the bank system
			if (!bSuccess)
			{
                m_strctResp.ResponseCode = "-1";
                m_strctResp.Verbiage = "The payment terminal is not responding.";
				return false;
			}
			
			return true;
		}//SendPingTrans()

        //**********************************************************************
        private void ParseBankResponse(string strRespData)
        {
            // Fills m_strctResp from a transaction reply. The result code decides status and code,
            // and the other fields are copied whether or not the transaction was approved.
            string respCode;
            string strCardType = string.Empty;
            string msg = string.Empty;
            try
            {
                if (String.IsNullOrEmpty(strRespData))
                    throw new Exception("No valid response received");

                // The ResultCode value decides the outcome below. Only "0" counts as approved.
                respCode = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");

                // The message is URL-decoded for the verbiage, while HostRespText below stores the
                // trimmed message URL-encoded.
                msg = Uri.UnescapeDataString((MsgTool.GetXMLTagValue(strRespData, "RespMSG", "")).Trim());

                m_strctResp.AuthCode = (MsgTool.GetXMLTagValue(strRespData, "AuthCode", "")).Trim();
                m_strctResp.InvoiceNo = (MsgTool.GetXMLTagValue(strRespData, "InvNum", "")).Trim();
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();
                m_strctResp.CardEntryMode = "O";
                m_strctResp.HostRespText = Uri.EscapeDataString((MsgTool.GetXMLTagValue(strRespData, "RespMSG", "")).Trim());
                m_strctResp.Signature = (MsgTool.GetXMLTagValue(strRespData, "Sign", ""));
                // The signature is stored untrimmed, and the MIME type is set to image/bmp whether
                // or not a signature came back.
                m_strctResp.MimeType = "image/bmp";

                String strkeyvaluepair = "";

                // ExtData is a comma-separated list of key=value pairs. Entries without '=' or
                // starting with '=' are skipped, unknown keys are ignored, and a repeated key
                // keeps its last value.
                strkeyvaluepair = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!String.IsNullOrEmpty(strkeyvaluepair))
                {
                    String[] temparrkeyvaluepair = strkeyvaluepair.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < temparrkeyvaluepair.Length; i++)
                        {
                            // Only the first '=' splits, so a value may itself contain '='. A
                            // value containing a comma would be cut at that comma.
                            int equalpos = temparrkeyvaluepair[i].IndexOf('=');
                            if (equalpos > 0)
                            {
                                switch (temparrkeyvaluepair[i].Substring(0, equalpos).Trim())
                                {
                                    case "AcntLast4":
                                        m_strctResp.CardNumber = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                        break;
                                    case "CardType":
                                        strCardType = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                        m_strctResp.CustomerCardDescription = strCardType;
                                        break;
                                    case "Tip":
                                        m_strctResp.Tip = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                        // Money values are turned into cents and truncated by the
                                        // int cast. "1.50" becomes "150" and "1.555" becomes
                                        // "155". A non-numeric value throws.
                                        if (!String.IsNullOrEmpty(m_strctResp.Tip))
                                            m_strctResp.Tip = ((int) (Decimal.Parse(m_strctResp.Tip)*100)).ToString();
                                        break;
                                    case "TotalAmt":
                                        m_strctResp.ApprovedAmount = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                        if (!String.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                            m_strctResp.ApprovedAmount = ((int)(Decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                                        break;
                                    case "EntryType":
                                        // Replaces the default "O" set above only when an
                                        // EntryType pair is present.
                                        m_strctResp.CardEntryMode = ResolveCardEntryMode(temparrkeyvaluepair[i].Substring(equalpos + 1).Trim());
                                        break;
                                    case "Name":
                                        m_strctResp.CustomerName = Uri.UnescapeDataString(temparrkeyvaluepair[i].Substring(equalpos + 1).Trim());
                                        break;
                                    case "Fee":
                                        m_strctResp.Surcharge = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                        if (!String.IsNullOrEmpty(m_strctResp.Surcharge))
                                            m_strctResp.Surcharge = ((int) (Decimal.Parse(m_strctResp.Surcharge)*100)).ToString();
                                        break;
                                }
                            }
                        }
                }

                // Uses the same key=value parsing as ExtData and fills the EMV fields it finds.
                strkeyvaluepair = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                if (!String.IsNullOrEmpty(strkeyvaluepair))
                {
                    String[] temparrkeyvaluepair = strkeyvaluepair.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < temparrkeyvaluepair.Length; i++)
                    {
                        int equalpos = temparrkeyvaluepair[i].IndexOf('=');
                        if (equalpos > 0)
                        {
                            switch (temparrkeyvaluepair[i].Substring(0, equalpos).Trim())
                            {
                                case "AID":
                                    m_strctResp.EmvAid = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                case "AppName":
                                    m_strctResp.EmvName = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                case "TVR":
                                    m_strctResp.EmvTvr = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                case "TSI":
                                    m_strctResp.EmvTsi = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                            }
                        }
                    }
                }

                // A non-zero code with a host message gives TransStatus "10" and code "18".
                // Without a message, it gives "14" and "-1". Approval gives "00" and "0", and only
                // then is CardType set.
                if (respCode != "0")
                {
                    if (!String.IsNullOrEmpty(msg))
                    {
                        m_strctResp.TransStatus = "10";
                        m_strctResp.ResponseCode = "18";
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + msg;  //Response Message from Bank
                    }
                    else
                    {
                        m_strctResp.TransStatus = "14";
                        m_strctResp.ResponseCode = "-1";
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00";
                    m_strctResp.ResponseCode = "0";
                    m_strctResp.CardType = ParseCardType(strCardType);

                    // If an approved void returns no auth code, the original sale's auth code from
                    // the request is returned instead.
                    if (String.IsNullOrEmpty(m_strctResp.AuthCode) || String.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                        if (m_strctReq.Action == "30")
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                }
            }
            catch
            {
                throw;
            }
        }

        //**********************************************************************
        private void ParseSettlementResponse(string strRespData)
        {
            // Settlement parse uses the same ResultCode, ExtData and status-mapping steps as
            // ParseBankResponse. On failure, it passes the terminal's own result code through as
            // ResponseCode instead of "18" or "-1".
            string respCode;
            string strCardType = string.Empty;
            string bankMsg = string.Empty;
            try
            {
                if (String.IsNullOrEmpty(strRespData))
                    throw new Exception("No valid response received");

                respCode = MsgTool.GetXMLTagValue(strRespData, "ResultCode", "");

                m_strctResp.AuthCode = (MsgTool.GetXMLTagValue(strRespData, "AuthCode", "")).Trim();
                m_strctResp.InvoiceNo = (MsgTool.GetXMLTagValue(strRespData, "InvNum", "")).Trim();
                m_strctResp.TransDate = DateTime.Now.ToShortDateString();
                m_strctResp.TransTime = DateTime.Now.ToShortTimeString();
                m_strctResp.CardEntryMode = "O";

                String strkeyvaluepair = "";

                strkeyvaluepair = MsgTool.GetXMLTagValue(strRespData, "ExtData", "");
                if (!String.IsNullOrEmpty(strkeyvaluepair))
                {
                    String[] temparrkeyvaluepair = strkeyvaluepair.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < temparrkeyvaluepair.Length; i++)
                    {
                        int equalpos = temparrkeyvaluepair[i].IndexOf('=');
                        if (equalpos > 0)
                        {
                            switch (temparrkeyvaluepair[i].Substring(0, equalpos).Trim())
                            {
                                // A ResultCode inside ExtData replaces the outer ResultCode value.
                                case "ResultCode":
                                    respCode = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                case "BatchNum":
                                    m_strctResp.BatchNo = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                // The host text is stored as given, with no URL decoding or
                                // encoding, and also becomes the decline message.
                                case "Rsp":
                                    m_strctResp.HostRespText = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    bankMsg = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    break;
                                case "TipAmt":
                                    m_strctResp.Tip = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    if (!String.IsNullOrEmpty(m_strctResp.Tip))
                                        m_strctResp.Tip = ((int)(Decimal.Parse(m_strctResp.Tip) * 100)).ToString();
                                    break;
                                case "TotalAmt":
                                    m_strctResp.ApprovedAmount = temparrkeyvaluepair[i].Substring(equalpos + 1).Trim();
                                    if (!String.IsNullOrEmpty(m_strctResp.ApprovedAmount))
                                        m_strctResp.ApprovedAmount = ((int)(Decimal.Parse(m_strctResp.ApprovedAmount) * 100)).ToString();
                                    break;
                            }
                        }
                    }
                }


                strkeyvaluepair = MsgTool.GetXMLTagValue(strRespData, "EMVData", "");
                // Because the message comes only from an Rsp entry, a failure without one is
                // reported as "Transaction incomplete".
                if (respCode != "0")
                {
                    if (!String.IsNullOrEmpty(bankMsg))
                    {
                        m_strctResp.TransStatus = "10";
                        m_strctResp.ResponseCode = respCode;
                        m_strctResp.Verbiage = "Transaction decline. Host return message: " + bankMsg;  //Response Message from Bank
                    }
                    else
                    {
                        m_strctResp.TransStatus = "14";
                        m_strctResp.ResponseCode = respCode;
                        m_strctResp.Verbiage = "Transaction incomplete";
                    }
                }
                else
                {
                    m_strctResp.TransStatus = "00";
                    m_strctResp.ResponseCode = "0";
                    // strCardType is never filled in this parse, so a successful settlement always
                    // reports "UNKNOWN".
                    m_strctResp.CardType = ParseCardType(strCardType);

                    if (String.IsNullOrEmpty(m_strctResp.AuthCode) || String.IsNullOrWhiteSpace(m_strctResp.AuthCode))
                        if (m_strctReq.Action == "30")
                            m_strctResp.AuthCode = m_strctReq.VoidOrigAthCode;
                }
            }
            catch
            {
                throw;
            }
        }

        //**********************************************************************
        private void ParseMenuResponse(string strRespData)
        {
            try
            {
                if (String.IsNullOrEmpty(strRespData))
                    throw new Exception("No valid response received");

                // Only the exact text "Success" counts; anything else, including an empty value,
                // is a failure.
                String strMessage = MsgTool.GetXMLTagValue(strRespData, "Message", "");

                if (strMessage == "Success")
                {
                    m_strctResp.ResponseCode = "0";
                    // A menu reply carries the choice in UserChoice and an input reply in
                    // UserInput. The second tag is read only when the first comes back as an empty
                    // string.
                    m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserChoice", "");
                    if (m_strctResp.MenuChoice == "")
                    {
                        m_strctResp.MenuChoice = MsgTool.GetXMLTagValue(strRespData, "UserInput", "");
                    }
                }
                else
                {
                    m_strctResp.ResponseCode = "-1";
                    m_strctResp.Verbiage = "Terminal request failed. Received: " + strMessage;
                    // Cleared so that ProcessMenu and getCardType treat a failed call as no
                    // selection.
                    m_strctResp.MenuChoice = string.Empty;
                }
            }
            catch
            {
                throw;
            }
        }

        //**********************************************************************
        private string ParseCardType(string strTransCardType)
        {
            // A blank or whitespace-only card type gives "UNKNOWN". A null value would throw on
            // Trim, but both callers pass a string that starts empty.
            if (strTransCardType.Trim().Length == 0)
            {
                return "UNKNOWN";
            }

            // Matching is exact and case-sensitive. "MASTERCARD" maps to "M/C" and "DINERSCLUB" to
            // "DINERS"; "Visa" in mixed case falls through to "UNKNOWN".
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
            }
            return "UNKNOWN";
        }

        //**********************************************************************
        private string ResolveCardEntryMode(string strMsgData)
        {
            // Matching is case-insensitive. Both contactless forms map to "C", and any unlisted
            // value maps to "O", the same default ParseBankResponse sets before reading ExtData.
            switch (strMsgData.ToUpper())
            {
                case "SWIPE":
                    return "S";
                case "CHIP CONTACTLESS":
                    return "C";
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
        /// Sends three setup commands to each listed terminal, turning off its ticket, table and
        /// clerk prompts.
        /// </summary>
        public void SetTerminal(string StrReqBy, string strIPs)
        {
            string[] strIPlist;
            Dictionary<string, string> conditions = new Dictionary<string, string>();

            // Entries are separated by ';', and the list is expected to end with one, leaving an
            // empty last piece.
            strIPlist = strIPs.Split(Convert.ToChar(";"));
            // Stops before the last piece. For "a:1:k:r;b:2:k:r;", the split gives three pieces,
            // and only the first two are sent.
            for (int i = 0; i <= strIPlist.Length - 2; i++)
            {
                // Each entry must be host:port:authkey:registerid. Fewer than four parts throws
                // IndexOutOfRangeException, which nothing in this method catches.
                string[] strIP = strIPlist[i].Split(Convert.ToChar(":"));
                conditions = new Dictionary<string, string>();
                // Each SetParam command is sent as its own request. A failure is written to
                // m_strctResp and does not stop the remaining commands.
                conditions.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Ticket value=%22Off%22/></SetParam><AuthKey>" + strIP[2] + "</AuthKey><RegisterId>" + strIP[3] + "</RegisterId></request>");
                SetupSendReceive("GET", "cgi.html", strIP[0] + ":" + strIP[1], conditions);

                conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Table value=%22Off%22/></SetParam><AuthKey>" + strIP[2] + "</AuthKey><RegisterId>" + strIP[3] + "</RegisterId></request>");
                SetupSendReceive("GET", "cgi.html", strIP[0] + ":" + strIP[1], conditions);

                conditions = new Dictionary<string, string>();
                conditions.Add("TerminalTransaction", "<request><SetParam File=%22DVCoreWsParm.xml%22><Prompt_Clerk value=%22Off%22/></SetParam><AuthKey>" + strIP[2] + "</AuthKey><RegisterId>" + strIP[3] + "</RegisterId></request>");
                SetupSendReceive("GET", "cgi.html", strIP[0] + ":" + strIP[1], conditions);
            }
        }

        /// <summary>
        /// Does nothing, because no field holds an open resource; each HTTP response and reader is
        /// closed by a using block within its own call.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
