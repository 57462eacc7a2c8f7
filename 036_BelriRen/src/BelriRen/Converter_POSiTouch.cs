/*
 * Translates a terminal's space-separated text requests into XML transaction requests, and turns
 * the XML replies back into numbered text response lines and receipt print streams.
 * FromInputMessage sorts each request by its leading code. Some codes are answered locally, some
 * by throwing an exception whose message is the reply text, sale, refund and void codes become a
 * TRANS XML string, and receipt codes replay stored text. ToOutputMessage reads tags from the
 * reply, stores receipt text per source IP in m_Receipts and builds an approval or decline line; a
 * later receipt request from that IP drains that stored text. The transaction number and sequence
 * counter are static and shared by all instances, and construction throws unless a configuration
 * file with a Location element is found.
 */
namespace BelriRen
{
    using PayLTool;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Security;
    using System.Text;
    using System.Xml;

    internal class Converter_POSiTouch : AbstractConverter
    {
        private string m_strDefaultLocCode = string.Empty;
        private string m_strDefaultRegCode = string.Empty;
        private string m_strOrigAmt;
        /// <summary>
        /// Static: holds the trimmed token 9 of the most recent sale/refund/void request for every
        /// instance; error replies and ToOutputMessage fall back to it when no transaction id is
        /// available.
        /// </summary>
        private static string m_strTransNo = string.Empty;
        /// <summary>
        /// Static sequence number, shared by all instances and starting at 1; the approval path
        /// uses it and then increments it, while the tip path increments it before use.
        /// </summary>
        private static int m_intSeqNo = 1;
        /// <summary>
        /// Token 11 of the last sale/refund/void request; its first four characters become the
        /// REGISTER value, and the full token is echoed in the approval line.
        /// </summary>
        private string m_strTermOpID = string.Empty;
        private string m_strSvrPort;
        private ZenbeVia.RenvoliaRegisterIP[] m_PTreeIP = new ZenbeVia.RenvoliaRegisterIP[0];
        /// <summary>
        /// Receipt text keyed by source IP; ToOutputMessage fills or overwrites an entry, and the
        /// receipt transforms read it and reset it to empty.
        /// </summary>
        private List<receipt> m_Receipts = new List<receipt>();
        /// <summary>
        /// Static, so every instance uses the value read by the most recent construction.
        /// </summary>
        private static string Location;

        public Converter_POSiTouch(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
            // Exceptions from ReadSetting are not caught here, so a missing file or a missing
            // Location element aborts construction.
            ReadSetting();
        }

        public override Encoding ClientEncoding
        {
            get
            {
                // ISO-8859-1 maps each byte 0 to 255 to the character with the same code, so the
                // header byte arrays in the receipt transforms survive GetString as one character
                // per byte.
                return Encoding.GetEncoding("iso-8859-1");
            }
        }

        private void ReadSetting()
        {
            XmlNodeList elementsByTagName;
            string strConfigPath = string.Empty;

            try
            {
                // The shared application-data path is preferred only if the folder resolves and
                // the file exists there; otherwise Renvolia.ini is taken from the current working
                // directory.
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strConfigPath = string.Format("{0}\\Renvolia\\Renvolia\\Renvolia.ini", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
                    if (!File.Exists(strConfigPath))
                    {
                        strConfigPath = string.Format("{0}\\Renvolia.ini", Environment.CurrentDirectory);
                    }
                }
                else
                {
                    strConfigPath = string.Format("{0}\\Renvolia.ini", Environment.CurrentDirectory);
                }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
                strConfigPath = string.Format("{0}\\Renvolia.ini", Environment.CurrentDirectory);
            }

            if (File.Exists(strConfigPath))
            {
                string strConfigurationFile = File.ReadAllText(strConfigPath);
                XmlDocument xmlConfigFile = new XmlDocument();
                // A null resolver keeps XmlDocument from fetching DTDs or external entities while
                // loading.
                xmlConfigFile.XmlResolver = null;
                // The .ini file is parsed as XML, so malformed content throws an XmlException out
                // of the constructor.
                xmlConfigFile.Load(strConfigPath);
                elementsByTagName = xmlConfigFile.GetElementsByTagName("BelriRenPort");
                if (elementsByTagName.Count >= 1)
                {
                    // Only the first BelriRenPort element is used, and its inner markup is taken
                    // as the port text.
                    m_strSvrPort = elementsByTagName[0].InnerXml;
                }
                else
                {
                    // When no element is found, a tag lookup on the raw file text is tried.
                    m_strSvrPort = ZenbeVia.MsgTool.GetXMLTagValue(strConfigurationFile, "BelriRenPort");
                }
                elementsByTagName = xmlConfigFile.GetElementsByTagName("Location");
                if (elementsByTagName.Count >= 1)
                {
                    Location = elementsByTagName[0].InnerXml;
                }
                else
                {
                    throw new Exception("Missing location");
                }
                return;
            }
            throw new Exception("Configuration file is missing");
        }

        public override string InputMsgEndIndicator
        {
            // All four framing indicators are empty with no-op setters, so no start or end markers
            // wrap messages in either direction.
            get { return ""; }
            set { }
        }

        public override string InputMsgStartIndicator
        {
            get { return ""; }
            set { }
        }

        public override string OutputMsgEndIndicator
        {
            get { return ""; }
            set { }
        }

        public override string OutputMsgStartIndicator
        {
            get { return ""; }
            set { }
        }

        public override string TimeOutError
        {
            get
            {
                // The timeout reply is an XML fragment with ErrorCode -1; the empty output
                // indicators add nothing around it.
                return "<?xml version=\"1.0\" standalone=\"yes\"?>" + this.OutputMsgStartIndicator + "<ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText>" + this.OutputMsgEndIndicator;
            }
            set { }
        }

        /// <summary>
        /// Returns either the TRANS XML to forward, or a ready reply line (error, canned answer,
        /// tip response or receipt stream); acknowledgement codes leave by exception instead. Sale,
        /// refund and void requests also update the static transaction number and m_strTermOpID for
        /// use by ToOutputMessage.
        /// </summary>
        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo,ref string OrigAmt)
        {            
            string strLocCode = "1";
            string strAction = "";
            string strTotalAmt;
            string strTax1 = "";
            string strOrigTransNo;
            string strCardNo = "";
            string sMsg;  //POSiTouch central format
            string[] mReq; //POSiTouch central format
            bool isVoid = false;

            // The first three characters of the raw request are dropped before any prefix test; a
            // request shorter than three characters throws here.
            sMsg = MsgReq.Substring(3);
            try
            {
                // Tokens are taken after the two-character command prefix, so for sMsg "UM4 a b"
                // mReq is ["4","a","b"] and token 0 is the type code. The catch covers only an
                // sMsg shorter than two characters.
                mReq = sMsg.Substring(2).Split(Convert.ToChar(" "));
            }
            catch
            {
                mReq = sMsg.Split(Convert.ToChar(" "));
            }

            if (sMsg.StartsWith("UE0"))
            {
                // UE0 gets a fixed canned line without building any request.
                sMsg = "250 1234567890123456=1234567890123 *" + Environment.NewLine;
                return PrepResult(sMsg);
            }
            else if (sMsg.StartsWith("UF1"))
            {                
                // Acknowledgement commands are answered by throwing: the exception message is the
                // first nine characters of the raw request followed by an OK line. A raw request
                // shorter than nine characters makes Substring throw ArgumentOutOfRangeException
                // instead.
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("C1"))
            {                
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UT0"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UT1"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UP98"))
            {                
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UP96"))
            {                
                // UP96 is acknowledged the same way, with fixed status lines placed before the OK
                // line.
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "NOV CHK --- --- Ver.: 3.40" + Environment.NewLine + Environment.NewLine + "ON OFF OFF OFF" + Environment.NewLine + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UF1"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (sMsg.StartsWith("UM"))
            {
                // The two characters after "UM" must exist; without them the reply echoes the
                // transaction number left by the previous request, or an empty one.
                if (sMsg.Length <= 4)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "sMsg.Length > 4");
                    sMsg = "216 " + m_strTransNo + " Incomplete data " + Environment.NewLine;
                    return PrepResult(sMsg);
                }
                //CHECK THE TRANSACTION TYPE
                if ((sMsg.Substring(2, 2).Trim() == "4") || (sMsg.Substring(2, 2).Trim() == "94"))
                {
                    strAction = "00";                    
                }
                else if (sMsg.Substring(2, 2).Trim() == "8")
                {
                    strAction = "10";
                }
                else if (sMsg.Substring(2, 2).Trim() == "9")
                {
                    strAction = "30";
                }
                else if (sMsg.Substring(2, 2).Trim() == "19")
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "Auto-respond to Tip request");
                    // Tip requests are answered entirely from their own tokens; no XML request is
                    // built.
                    sMsg = GetTipResponse(sMsg);
                    return PrepResult(sMsg);
                }
                else if (sMsg.Substring(2, 2).Trim() == "80")
                {
                    strAction = "33";
                    // Types 80 and 81 set isVoid, which makes REQUEST_TYPE 10 and adds CARD_NO to
                    // the request.
                    isVoid = true;
                }
                else if (sMsg.Substring(2, 2).Trim() == "81")
                {
                    strAction = "94";
                    isVoid = true;
                }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, string.Format("Unknown action type ({0})", sMsg.Substring(2, 2).Trim()));
                    sMsg = "216 " + m_strTransNo + " Unknown Action Type " + Environment.NewLine;
                    return PrepResult(sMsg);
                }
                // Twenty tokens are needed because the tax amount is read from index 19.
                if (mReq.Length < 20)
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "strReq.Length < 20");
                    // A transaction number is echoed only when token 9 exists; otherwise a 206
                    // reply without one is sent.
                    sMsg = mReq.Length > 9 ? "216 " + mReq[9].Trim() + " Incomplete data " + Environment.NewLine : "206 Incomplete data " + Environment.NewLine;
                    return PrepResult(sMsg);
                }
            }
            
            else if (sMsg.StartsWith("UP97"))
            {
                // UP97 asks for the stored receipt: token 1 equal to "1" selects the first layout
                // and any other value the second, and token 2 is the print width. For "UP97 1 40"
                // the first layout is used with width 40; a width that does not parse falls back
                // to 24.
                if (mReq.Length > 2)
                {
                    if (!int.TryParse(mReq[2], out int intRecprintWidth))
                    {
                        intRecprintWidth = 24;
                    }
                    if (mReq[1] == "1")
                    {
                        return TransformReceipt600(intRecprintWidth, ClInfo.SourceIP);
                    }
                    else
                    {
                        return TransformReceipt700(intRecprintWidth, ClInfo.SourceIP);
                    }
                }
                else
                {
                    
                    // With no layout or width tokens, the first layout at width 24 is used.
                    int intRecprintWidth = 24;
                    return TransformReceipt600(intRecprintWidth, ClInfo.SourceIP);
                }
            }
            else
            {                
                // Any other prefix is rejected as incomplete data, echoing token 9 when there are
                // more than nine tokens.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, "else");
                if (mReq.Length > 9)
                {
                    sMsg = "216 " + mReq[9].Trim() + " Incomplete data " + Environment.NewLine;
                }
                else
                {
                    sMsg = "206 Incomplete data " + Environment.NewLine;
                }
                return PrepResult(sMsg);
            }
            //GET THE Total Amount
            strTotalAmt = mReq[7];
            //GET THE Original Transaction No
            strOrigTransNo = mReq[9];
            string strTransNo = mReq[9].Trim();
            //GET THE Cashier
            m_strTermOpID = (mReq[11]);
            //GET THE TRANS NO
            m_strTransNo = strTransNo;
            //GET THE Card Number
            strCardNo = (mReq[5]);
            //GET THE Tax Amount
            strTax1 = (mReq[19]);
            //CHECK IF CARD TRACK 2
            if (strCardNo.Contains("="))
            {
                try
                {
                    strCardNo = ParseFiservGiftCardTrack(strCardNo);
                }
                catch (Exception)
                {
                    sMsg = "216 " + mReq[9].Trim() + " Invalid Card Number " + Environment.NewLine;
                    return PrepResult(sMsg);
                }
            }
            //CHECK IF TOTAL AMOUNT IS A DECIMAL
            if (decimal.TryParse(strTotalAmt, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out decimal decAmt))
            {
                // Amounts become whole cents by invariant-culture parsing, multiplying by 100 and
                // truncating toward zero: "12.50" gives 1250 and "12.345" gives 1234. Text that
                // does not parse becomes "0".
                strTotalAmt = ((int)(decAmt * 100)).ToString();
            }
            else
            {
                strTotalAmt = "0";
            }
            //SET ORIGINAL TOTAL AMOUNT
            m_strOrigAmt = strTotalAmt;
            //CHECK IF TAX AMOUNT IS A DECIMAL
            if (decimal.TryParse(strTax1, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out decimal decimalAmt))
            {
                strTax1 = ((int)(decimalAmt * 100)).ToString();
            }
            else
            {
                strTax1 = "0";
            }
            // A zero total on a non-void request, including a total that did not parse, turns it
            // into action 20 with REQUEST_TYPE 10 and the card number included.
            if (!isVoid && strTotalAmt.Equals("0"))
            {
                isVoid = true;
                strAction = "20";
            }
            //CHECK TRANSACTION TYPE
            if (strAction == "30")
            {
                // Action 30 gets a reduced request that names the transaction to void and carries
                // no card, location, register, IP or tax fields.
                sMsg = "<TRANS>" +
                        "<REQUEST_TYPE>00</REQUEST_TYPE>" +
                        "<ACTION_TYPE>30</ACTION_TYPE>" +
                        string.Format("<REQ_TRANS_ID>{0}</REQ_TRANS_ID>", SecurityElement.Escape(m_strTransNo)) +
                        string.Format("<TRANS_ID_TO_VOID>{0}</TRANS_ID_TO_VOID>", SecurityElement.Escape(strOrigTransNo)) +
                        string.Format("<AMOUNT>{0}</AMOUNT>", strTotalAmt) +
                        string.Format("<CASHIER>{0}</CASHIER>", strLocCode) +
                       @"</TRANS>";
            }
            else
            {
                // The XML-sensitive values (transaction id, card number, register and IP) are
                // escaped with SecurityElement.Escape; the amounts are digit strings produced
                // above.
                sMsg = "<TRANS>" +
                        "<REQUEST_TYPE>" + (isVoid ? "10" : "00") + "</REQUEST_TYPE>" +
                        "<ACTION_TYPE>" + strAction + "</ACTION_TYPE>" +
                        string.Format("<REQ_TRANS_ID>{0}</REQ_TRANS_ID>", SecurityElement.Escape(m_strTransNo)) +
                        (isVoid ? string.Format("<CARD_NO>{0}</CARD_NO>", SecurityElement.Escape(strCardNo)) : string.Empty) +
                        string.Format("<AMOUNT>{0}</AMOUNT>", strTotalAmt) +
                        string.Format("<LOCATION>{0}</LOCATION>", Location) +
                        string.Format("<REGISTER>{0}</REGISTER>", SecurityElement.Escape(m_strTermOpID.Substring(0, 4).Trim())) +
                        string.Format("<CASHIER>{0}</CASHIER>", strLocCode) +
                        string.Format("<IP_ADDRESS>{0}</IP_ADDRESS>", SecurityElement.Escape(ClInfo.SourceIP)) +
                        string.Format("<TAXAMOUNT>{0}</TAXAMOUNT>", strTax1) +
                       @"</TRANS>";
            }
            return sMsg;
        }

        /// <summary>
        /// Rebuilds a 16-character card number from track text of the form account=track2. With
        /// account "ABCDEFGHIJKLMNO" and track2 "abcdefghijklmnopqrst" the result is "mop" + "G" +
        /// "HIJKLMNO" + "qrst" = "mopGHIJKLMNOqrst". The account part needs at least 15 characters
        /// and the track part at least 20, or Substring throws and the caller replies Invalid Card
        /// Number.
        /// </summary>
        private string ParseFiservGiftCardTrack(string cardNumber) 
        {
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, "Parsing Fiserv gift card track data");
            // The leading ';' and trailing '?' sentinels are trimmed before slicing; the slices
            // are taken from the first '='.
            string accountNumber = cardNumber.Substring(0, cardNumber.IndexOf("=")).Trim(';');
            string track2 = cardNumber.Substring(cardNumber.IndexOf("=") + 1).Trim('?');
            string last8AcctNumber = accountNumber.Substring(7, 8);
            string date = string.Format("{0}{1}{2}", track2.Substring(12, 1), track2.Substring(14, 2), accountNumber.Substring(6, 1));
            string currencyCode = track2.Substring(0, 4);
            string serviceCode = track2.Substring(4, 3);
            string pin = track2.Substring(16, 4);

            return string.Format("{0}{1}{2}", date, last8AcctNumber, pin);
        }

        /// <summary>
        /// Builds the terminal reply from the XML result of a request. The receipt is stored for
        /// ClInfo.SourceIP before the response code is examined, so declines and untranslated
        /// replies also replace that IP's stored receipt.
        /// </summary>
        public override string ToOutputMessage(string Paymt3Msg,RoutingInfo ClInfo,  string OrigAmt)
        {
            // Spaces are stripped from every field except TransRespMsg and CardTypeUsed, which
            // keep internal spaces for display and for the card-type name switches.
            string strPtxnID = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "PAYLinqTransId").Replace(" ", "");
            string strTransRespCode = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode").Replace(" ", "");
            string strTransRespMsg = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespMsg");
            string strAuthCode = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID").Replace(" ", "");
            string strCardNo = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo").Replace(" ", "");
            string strCardCode = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CardCode").Replace(" ", "");
            string strCardType = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
            string strExpDate = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CardExpDt").Replace(" ", "");
            string strTotalAmt = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount").Replace(" ", "");
            string strTipAmt = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt").Replace(" ", "");
            string strCustRcpt = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CustomerReceipt").Replace(" ", "");
            string strMercRcpt = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "MerchantReceipt").Replace(" ", "");
            string strEntryMode = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode").ToUpper().Replace(" ", "");
            string batchNo = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "BatchNo").Replace(" ", "");
            string transNo = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "reqtransid").Replace(" ", "");
            string strTermCardLabel = "*";
            string strGiftBalance = ZenbeVia.MsgTool.GetXMLTagValue(Paymt3Msg, "CardBalance").Replace(" ", "");
            string strEntryMod;
            string sMsg = string.Empty;
            // Gift handling depends on CardCode being exactly "GIFT", not on the card type name.
            bool isGiftTender = strCardCode == "GIFT";
            PayLLogger.WriteLog(PayLLogger.LogType.INFO, string.Format("Is Gift Card tender = ({0})", isGiftTender));

            // A non-zero tip switches the label field from "*" to "3"; a missing tip is normalised
            // to "0" so later arithmetic can parse it.
            if (string.IsNullOrEmpty(strTipAmt) || strTipAmt == "0")
            {
                strTipAmt = "0";
            }
            else
            {
                strTermCardLabel = "3";
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, string.Format("Tip returned ({0})", strTipAmt));
            }

            if (isGiftTender && !string.IsNullOrEmpty(strGiftBalance))
            {
                // The balance arrives in cents and is shown with two decimals: "1250" becomes
                // "12.50".
                strGiftBalance = string.Format("{0:0.00}", Convert.ToDouble(strGiftBalance) / 100);
                PayLLogger.WriteLog(PayLLogger.LogType.INFO, string.Format("Gift Card Balance returned ({0})", strGiftBalance));
            }
            else
            {
                strGiftBalance = "*";
            }

            if (string.IsNullOrEmpty(batchNo))
            {
                batchNo = "1";
            }
            // When the reply carries no reqtransid, the number from the last request handled by
            // any instance is used.
            if (string.IsNullOrEmpty(transNo))
            {
                transNo = m_strTransNo;
            }

            strCardNo = CreateDummyCardNum(strCardNo, strCardType);
            if (m_Receipts.Count == 0)
            {
                if (strEntryMode == "I" || strEntryMode == "C")
                {
                    receipt tmpReceip = new receipt(ClInfo.SourceIP, Environment.NewLine + strCustRcpt);
                    m_Receipts.Add(tmpReceip);
                }
                else
                {
                    receipt tmpReceip = new receipt(ClInfo.SourceIP, Environment.NewLine + strMercRcpt + Environment.NewLine + Environment.NewLine + Environment.NewLine + strCustRcpt);
                    m_Receipts.Add(tmpReceip);
                }
            }
            else
            {
                // An entry is created for a new IP first, so the Find calls below always hit; an
                // existing entry is overwritten rather than appended to.
                if (m_Receipts.Find(x => x.IP == ClInfo.SourceIP) == null)
                {
                    receipt tmpReceip = new receipt(ClInfo.SourceIP, "");
                    m_Receipts.Add(tmpReceip);
                }
                if (strEntryMode == "I" || strEntryMode == "C")
                {
                    m_Receipts.Find(x => x.IP == ClInfo.SourceIP).CustRecp = Environment.NewLine + strCustRcpt;
                }
                else
                {
                    m_Receipts.Find(x => x.IP == ClInfo.SourceIP).CustRecp = Environment.NewLine + strMercRcpt + Environment.NewLine + Environment.NewLine + Environment.NewLine + strCustRcpt;
                }
            }
            if (strExpDate == "")
            {
                strExpDate = "*";
            }

            if (strEntryMode == "M")
            {
                strEntryMod = "0";
            }
            else if (strEntryMode == "C")
            {
                strEntryMod = "2";
            }
            else
            {
                strEntryMod = "1";
            }
            if (string.IsNullOrEmpty(strAuthCode))
            {
                strAuthCode = "12345";
            }            
            
            // An empty response code returns the XML reply unchanged, without passing it through
            // PrepResult.
            if (strTransRespCode == "")
            {
                return Paymt3Msg;
            }
            else if (strTransRespCode == "0")
            {
                sMsg = "250 " + m_intSeqNo.ToString() + " A " + batchNo + " " + strCardNo +
                " " + strExpDate + " " + strEntryMod + " " + strAuthCode + " " +
                transNo + " " +
                string.Format("{0:0.00}", Convert.ToDouble(strTotalAmt)/100) + " " + m_strTermOpID + " " + 
                strGiftBalance + " * " + 
                strTermCardLabel + " " + 
                string.Format("{0:0.00}", (Convert.ToDouble(strTipAmt) / 100) + (Convert.ToDouble(strTotalAmt) / 100)) + 
                " " + (isGiftTender ? "10" : ParseCardType(strCardType)) + " " + 
                (strGiftBalance == "*" ? ParseCardType(strCardType) : strGiftBalance) + " " + 
                DateTime.Today.ToString("MMddyy") + " " + 
                DateTime.Now.ToString("HHmmss") +
                " * * * " + Environment.NewLine;
                // The sequence number advances only after it has been written into an approval.
                m_intSeqNo++;
            }
            else if (strTransRespCode == "300")
            {
                // Code 300 and every other non-zero code produce the same decline line, with the
                // message cut to its first 45 characters.
                if (strTransRespMsg.Length > 45)
                {
                    PayLLogger.WriteDebugMsg("********** " + strTransRespCode + " **********");
                    strTransRespMsg = strTransRespMsg.Substring(0, 45);
                }
                sMsg = "216 " + transNo + " DECLINED " +
                    strTransRespMsg + Environment.NewLine;
            }
            else
            {
                if (strTransRespMsg.Length > 45)
                {
                    PayLLogger.WriteDebugMsg("********** " + strTransRespCode + " **********");
                    strTransRespMsg = strTransRespMsg.Substring(0, 45);
                }
                sMsg = "216 " + transNo + " DECLINED " +
                    strTransRespMsg + Environment.NewLine;
            }
            return PrepResult(sMsg);
        }

        /// <summary>
        /// Produces a masked card number of at least 16 characters. For "1234" with a listed card
        /// type, it becomes "xxxxxxxxxxxx1234", then the type's six-character prefix replaces the
        /// first six characters, and any '*' become 'x'.
        /// </summary>
        private string CreateDummyCardNum(string strCardNo, string strCardType)
        {
            string strIIN = "";

            if (strCardNo.Length < 16)
            {
                strCardNo = strCardNo.PadLeft(16, 'x');
            }

            // Names not listed leave the prefix empty, so the padded number is kept as is apart
            // from the '*' replacement.
            switch (strCardType)
            {
                case "DEBIT ACCOUNT":
                    strIIN = "100000";
                    break;
                case "VISA":
                    strIIN = "401200";
                    break;
                case "MASTERCARD":
                    strIIN = "510000";
                    break;
                case "AMERICAN EXPRESS":
                    strIIN = "340000";
                    break;
                case "DINERS CLUB":
                    strIIN = "380000";
                    break;
                case "DISCOVER":
                    strIIN = "601100";
                    break;
                case "JCB":
                    strIIN = "352800";
                    break;
                case "GIFT CARD":
                    strIIN = "777737";
                    break;
            }

            // Padding to 16 first makes sure the six-character Substring cannot run past the end
            // of the string.
            strCardNo = strIIN + strCardNo.Substring(strIIN.Length);
            strCardNo = strCardNo.Replace("*", "x");

            return strCardNo;
        }

        /// <summary>
        /// Emits the stored receipt for strIP as one record per line: header bytes, record counter,
        /// length, text and a line break, ending with a header plus trailer record. Reading clears
        /// the stored text, so a second request before the next reply prints only the blank line
        /// and the trailer.
        /// </summary>
        private string TransformReceipt600(int intWidth, string strIP)
        {
            Encoding ascii = this.ClientEncoding;            
            string retVal = string.Empty;
            string strCustRcpt = string.Empty;            
            int i;
            int intCounter = 0;
            byte[] byteMsgStart = new byte[] { 0x84, 0x00, 0x0C, 0x00, 0x0D, 0x0A };
            byte[] byteMsgEnd = new byte[] { 0x45, 0x4F, 0x42, 0x0D, 0x0A };

            // With no entry for the IP, the empty text splits into one empty element, which
            // produces a single blank record.
            strCustRcpt = m_Receipts.Find(x => x.IP == strIP)?.CustRecp ?? string.Empty;
            m_Receipts.Find(x => x.IP == strIP)?.SetRecp(string.Empty);
            string[] strArr = strCustRcpt.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
            strCustRcpt = string.Empty;

            for (i = 0; i <= strArr.Length - 1; i++)
            {
                if (strArr[i].Length > 0)
                {
                    // A line longer than the width is split once: the first intWidth characters,
                    // then the whole remainder as one more record, which is not wrapped again. For
                    // width 24 a 30-character line gives "0 24 ..." then "1 6 ...".
                    if (strArr[i].Length > intWidth)
                    {
                        strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + intWidth + " " + strArr[i].Substring(0, intWidth) + Environment.NewLine;
                        retVal = retVal + PrepResult(strCustRcpt);
                        intCounter = intCounter + 1;
                        // A remainder that is only whitespace is dropped and does not consume a
                        // counter value.
                        if (strArr[i].Substring(intWidth).Trim().Length > 0)
                        {
                            strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + strArr[i].Substring(intWidth).Length + " " + strArr[i].Substring(intWidth) + Environment.NewLine;
                            retVal = retVal + PrepResult(strCustRcpt);
                            intCounter = intCounter + 1;
                        }
                    }
                    else
                    {
                        strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + strArr[i].Length + " " + strArr[i] + Environment.NewLine;
                        retVal = retVal + PrepResult(strCustRcpt);
                        intCounter = intCounter + 1;
                    }
                }
                else
                {
                    // Empty lines are sent as a length-1 record holding a space.
                    strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " 1  " + Environment.NewLine;
                    retVal = retVal + PrepResult(strCustRcpt);
                    intCounter = intCounter + 1;
                }
            }
            // The closing record is the header bytes followed directly by the trailer bytes, with
            // no counter or length.
            strCustRcpt = ascii.GetString(byteMsgStart) + ascii.GetString(byteMsgEnd);
            retVal = retVal + PrepResult(strCustRcpt);
            return retVal;
        }

        /// <summary>
        /// Same record layout as the first receipt format, with a different first header byte and a
        /// second header byte that tracks the record counter.
        /// </summary>
        private string TransformReceipt700(int intWidth, string strIP)
        {
            Encoding ascii = this.ClientEncoding;            
            string retVal = string.Empty;
            string strCustRcpt = string.Empty;
            int i;
            int intCounter = 0;
            byte[] byteMsgStart = new byte[] { 0x01, 0x00, 0x0C, 0x00, 0x0D, 0x0A };
            byte[] byteMsgEnd = new byte[] { 0x45, 0x4F, 0x42, 0x0D, 0x0A };

            strCustRcpt = m_Receipts.Find(x => x.IP == strIP)?.CustRecp ?? string.Empty;
            m_Receipts.Find(x => x.IP == strIP)?.SetRecp(string.Empty);
            string[] strArr = strCustRcpt.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
            strCustRcpt = string.Empty;
            
            for (i = 0; i <= strArr.Length - 1; i++)
            {
                // The second header byte is set from the first byte BitConverter gives for the
                // counter, which is its low-order byte on little-endian systems, so counter 256
                // sets it back to 0x00. It is set once per source line, so a split remainder and
                // the closing record reuse the value set for the last line.
                byteMsgStart[1] = BitConverter.GetBytes(intCounter)[0];
                if (strArr[i].Length > 0)
                {
                    if (strArr[i].Length > intWidth)
                    {
                        strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + intWidth + " " + strArr[i].Substring(0, intWidth) + Environment.NewLine;
                        retVal = retVal + PrepResult(strCustRcpt);
                        intCounter = intCounter + 1;
                        if (strArr[i].Substring(intWidth).Trim().Length > 0)
                        {
                            strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + strArr[i].Substring(intWidth).Length + " " + strArr[i].Substring(intWidth) + Environment.NewLine;
                            retVal = retVal + PrepResult(strCustRcpt);
                            intCounter = intCounter + 1;
                        }
                      
                    }
                    else
                    {
                        strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " " + strArr[i].Length + " " + strArr[i] + Environment.NewLine;
                        retVal = retVal + PrepResult(strCustRcpt);
                        intCounter = intCounter + 1;
                    }
                }
                else
                {
                    strCustRcpt = ascii.GetString(byteMsgStart) + intCounter + " 1  " + Environment.NewLine;
                    retVal = retVal + PrepResult(strCustRcpt);
                    intCounter = intCounter + 1;
                }
            }
            strCustRcpt = ascii.GetString(byteMsgStart) + ascii.GetString(byteMsgEnd);
            retVal = retVal + PrepResult(strCustRcpt);

            return retVal;
        }
       
        private byte CalculateCheckSum(byte[] byteArray)
        {
            byte byteCS = new byte();
            
            foreach (byte byteData in byteArray)
            {
                byteCS += byteData;
            }
            
            return byteCS;
        }

        /// <summary>
        /// Returns its argument unchanged; every text reply built here passes through it.
        /// </summary>
        private string PrepResult(string strRetVal)
        {
            return strRetVal;
        }

        private bool SetLocationRegister(RoutingInfo cInfo)
        {
            if (cInfo.SourceIP.Trim() != "")
            {
                for (int i = 0; i < m_PTreeIP.Length; i++)
                {
                    if (m_PTreeIP[i].IP == cInfo.SourceIP.Trim())
                    {
                        cInfo.Loc = m_PTreeIP[i].loc_code;
                        cInfo.Register = m_PTreeIP[i].RegCode;
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Maps a card type name to the numeric code used in approval lines; any unlisted or empty
        /// name gives "99".
        /// </summary>
        private string ParseCardType(string strCardType)
        {
            switch (strCardType)
            {
                case "DEBIT ACCOUNT":
                    strCardType = "9";
                    break;
                case "VISA":
                    strCardType = "3";
                    break;
                case "MASTERCARD":
                    strCardType = "4";
                    break;
                case "AMERICAN EXPRESS":
                    strCardType = "2";
                    break;
                case "DINERS CLUB":
                    strCardType = "7";
                    break;
                case "DISCOVER":
                    strCardType = "5";
                    break;
                case "JCB":
                    strCardType = "8";
                    break;
                case "GIFT CARD":
                    strCardType = "10"; 
                    break;
                default:
                    strCardType = "99";
                    break;
            }
            return strCardType;
        }

        /// <summary>
        /// Builds a tip reply from the request's own single-space tokens, so msg needs at least 16
        /// tokens or indexing throws. Tokens 7 and 15 are read as the new total and the tip; values
        /// that do not parse become 0 and print as "0.00".
        /// </summary>
        private string GetTipResponse(string msg)
        {
            string[] tokens = msg.Split(new string[] { " " }, StringSplitOptions.None);
            string tableNum = tokens[1];
            string checkId = tokens[5];
            string posNum = tokens[8];
            string empNum = tokens[11];
            string totalAmt = tokens[12];
            string trailingField = tokens[13];
            string currDateTime = DateTime.Now.ToString("MMddxxssyyyyy");
            double newTotalAmt = 0;
            double.TryParse(tokens[7],out newTotalAmt);
            double tipAmt = 0;
            double.TryParse(tokens[15],out tipAmt);
            // The sequence number is incremented before it is written, and the amounts use "F"
            // formatting in the current culture, unlike the invariant parsing used for request
            // amounts.
            return "250 " +
                string.Format("{0} ", m_intSeqNo += 1) +
                "A * " +
                string.Format("{0} ", checkId) +
                "xxxx 1 " +
                string.Format("{0} ", posNum) +
                string.Format("{0} ", currDateTime) +
                string.Format("{0} ", (newTotalAmt).ToString("F")) +
                string.Format("{0} ", empNum) +
                "* * * " +
                string.Format("{0} ", (tipAmt).ToString("F")) +
                string.Format("{0} ", tableNum) +
                "* " +
                string.Format("{0} ", totalAmt) +
                string.Format("{0} ", trailingField) +
                "* *"
                ;
        }
    }
}
