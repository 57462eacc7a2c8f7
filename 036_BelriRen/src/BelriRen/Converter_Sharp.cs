/*
 * Bridges a terminal-style line protocol and the payment host's TRANS requests, reading a port
 * setting from a configuration file when the converter is constructed. FromInputMessage drops a
 * 9-character prefix and answers several fixed commands itself, some by returning a framed reply
 * and others by throwing an exception whose message is the reply text. It turns UM commands into
 * TRANS requests and answers UP97 with the receipt stored for the caller's source IP.
 * ToOutputMessage turns the host reply into a coded status line and stores that IP's receipt, so a
 * UP97 from the same IP must come after it to print anything. PrepResult frames the status lines
 * and receipt records with a length prefix and a trailing checksum byte.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Text;
using System.IO;
using PayLTool;
using ZenbeVia;

namespace BelriRen
{
    class Converter_Sharp : AbstractConverter
    {
        /// <summary>
        /// Holds the raw BelriRenPort text as read by ReadSetting; no number conversion is done.
        /// </summary>
        string m_strSvrPort;
        string m_strDefaultLocCode = string.Empty;
        string m_strDefaultRegCode = string.Empty;
        /// <summary>
        /// Maps IPs to location and register codes and is searched by SetLocationRegister; it
        /// starts as an empty array.
        /// </summary>
        RenvoliaRegisterIP[] m_PTreeIP = new RenvoliaRegisterIP[0];
        /// <summary>
        /// This field is static, so the last transaction number is shared by all instances and kept
        /// between requests. FromInputMessage replaces or increments it for each UM request.
        /// </summary>
        static string m_strTransNo = string.Empty;
        /// <summary>
        /// Holds the receipt text kept per source IP. It is written by ToOutputMessage and read by
        /// both TransformReceipt methods, and it ends up with one entry per IP.
        /// </summary>
        List<receipt> m_Receipts = new List<receipt>();

        /// <summary>
        /// ReadSetting runs here, so a missing configuration file makes construction itself throw.
        /// </summary>
        public Converter_Sharp(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
            ReadSetting();
        }

        /// <summary>
        /// ISO-8859-1 is a single-byte encoding, so each character maps to one byte; PrepResult
        /// depends on this to round-trip its length and checksum bytes through strings.
        /// </summary>
        public override Encoding ClientEncoding
        {
            get { return Encoding.GetEncoding("iso-8859-1"); }
        }
        /// <summary>
        /// Looks for the settings file under common application data first and falls back to
        /// Renvolia.ini in the working directory; if neither exists, it throws.
        /// </summary>
        private void ReadSetting()
        {
            XmlNodeList pl;
            string strConf = string.Empty;

            try
            {
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strConf = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Renvolia\Renvolia\Renvolia.ini";
                    if (!File.Exists(strConf))
                    {
                        strConf = Environment.CurrentDirectory + @"\Renvolia.ini";
                    }
                }
                else
                {
                    strConf = Environment.CurrentDirectory + @"\Renvolia.ini";
                }
            }
            catch (Exception ex)
            {
                // An exception while resolving the special-folder path is logged, and the file in
                // the working directory is tried instead.
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
                strConf = Environment.CurrentDirectory + @"\Renvolia.ini";
            }

            if (File.Exists(strConf))
            {
                // The raw text is kept so that the plain tag search below still works when the
                // file is not well-formed XML.
                string strMsg = File.ReadAllText(strConf);

                XmlDocument xml = new XmlDocument();
                // With no resolver, loading does not fetch external DTDs or entities.
                xml.XmlResolver = null;
                try
                {
                    xml.Load(strConf);
                }
                catch (XmlException)
                {
                }
                // Takes the BelriRenPort element if the file parses as XML; otherwise falls back
                // to a plain tag search on the raw text.
                pl = xml.GetElementsByTagName("BelriRenPort");
                if (pl.Count >= 1)
                {
                    // Only the first BelriRenPort element is used if several are present.
                    m_strSvrPort = pl[0].InnerXml;
                }
                else
                {
                    m_strSvrPort = MsgTool.GetXMLTagValue(strMsg, "BelriRenPort");
                }
            }
            else
            {
                throw new Exception("Configuration file is missing");
            }
        }

        /// <summary>
        /// All four markers are empty; replies are framed by PrepResult's length byte and checksum
        /// instead.
        /// </summary>
        public override string InputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        public override string InputMsgStartIndicator
        {
            get
            {
                return "";
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        public override string OutputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        public override string OutputMsgStartIndicator
        {
            get
            {
                return "";
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        /// <summary>
        /// With empty markers this is just the XML declaration plus the error body, and it is not
        /// passed through PrepResult.
        /// </summary>
        public override string TimeOutError
        {
            get
            {
                return @"<?xml version=""1.0"" standalone=""yes""?>" + OutputMsgStartIndicator +
                @"<ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText>" + OutputMsgEndIndicator;
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        /// <summary>
        /// Returns either a TRANS request for the host or a framed reply for the client, or throws
        /// an exception that carries reply text. ClInfo is only read for SourceIP, and the cashier
        /// is always "1".
        /// </summary>
        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            string strCashier = "1";
            string strCommand;
            string strAmount;
            string strTransNo = string.Empty;
            string strLicenseData;
            string strMsgStripped;
            string[] strPar;
            // These prefix bytes start every 210 and 200 reply built here; ToOutputMessage uses an
            // identical array.
            byte[] byteDly210 = new byte[]{0x0B, 0x00, 0x0C, 0x00, 0x0D, 0x0A};

            // A request shorter than 10 characters cannot hold the 9-character prefix plus a
            // command, so it gets a framed 210 Incomplete data reply.
            if (MsgReq.Length < 10)
            {
                strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "210 Incomplete data " + Environment.NewLine;
                return PrepResult(strMsgStripped);
            }
            // The first 9 characters are a prefix that is dropped for command matching and echoed
            // back in the thrown replies.
            strMsgStripped = MsgReq.Substring(9);
            if (strMsgStripped.StartsWith("UE0"))
            {
                // UE0 gets a fixed 200 reply without any request to the host.
                strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "200 1234567890123456=1234567890123 *" + Environment.NewLine;
                return PrepResult(strMsgStripped);
            }
            else if (strMsgStripped.StartsWith("UF1"))
            {
                // For UF1, C1, UT0, UT1 and UP98 the reply is the exception message, not a return
                // value: the echoed prefix, a newline and OK. These replies are not framed by
                // PrepResult.
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("C1"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("UT0"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("UT1"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("UP98"))
            {
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("UP96"))
            {
                // UP96 answers with a fixed multi-line text in the same thrown, unframed form.
                throw new Exception(MsgReq.Substring(0, 9) + Environment.NewLine + "NOV CHK --- --- Ver.: 3.40" + Environment.NewLine +
                    Environment.NewLine +
                    "ON OFF OFF OFF" + Environment.NewLine +
                    Environment.NewLine +
                    "OK" + Environment.NewLine);
            }
            else if (strMsgStripped.StartsWith("UM"))
            {
                // A UM command needs more than 4 characters so that the two-character action field
                // after "UM" exists.
                if (strMsgStripped.Length <= 4)
                {
                    strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "210 Incomplete data " + Environment.NewLine;
                    return PrepResult(strMsgStripped);
                }
                // The two characters after "UM" are trimmed before matching, so "UM 4 ..." yields
                // " 4", which is trimmed to "4" and maps to action 00.
                if (strMsgStripped.Substring(2, 2).Trim() == "4")//STAT
                {
                    strCommand = "00";
                }
                else if (strMsgStripped.Substring(2, 2).Trim() == "8")//SVAL
                {
                    strCommand = "10";
                }
                else if (strMsgStripped.Substring(2, 2).Trim() == "9")//VOID
                {
                    strCommand = "30";
                }
                else
                {
                    strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "210 Unrecognized action type " + Environment.NewLine;
                    return PrepResult(strMsgStripped);
                }

                // Fields are split on single spaces starting at the action field, so runs of
                // spaces produce empty fields and shift positions. At least 10 fields are required
                // because the amount is field 7 and the ticket is field 9.
                strLicenseData = strMsgStripped.Substring(2);
                strPar = strLicenseData.Split(Convert.ToChar(" "));

                if (strPar.Length < 10)
                {
                    strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "210 Incomplete data " + Environment.NewLine;
                    return PrepResult(strMsgStripped);
                }
            }
            else if (strMsgStripped.StartsWith("UP97"))
            {
                int intPrintWidth;
                // After "UP" is dropped, "UP97 1 40" splits into "97", "1" and "40". Flag 1
                // selects TransformReceipt600 and any other flag selects TransformReceipt700, with
                // a non-numeric width becoming 24.
                strPar = strMsgStripped.Substring(2).Split(Convert.ToChar(" "));
                if (strPar.Length > 2)
                {
                    if (!int.TryParse(strPar[2], out intPrintWidth))
                    {
                        intPrintWidth = 24; //default to Ruby2
                    }
                    if (strPar[1] == "1")
                        return TransformReceipt600(intPrintWidth, ClInfo.SourceIP);
                    else
                        return TransformReceipt700(intPrintWidth, ClInfo.SourceIP);
                }
                else
                {
                    // When the flag and width are absent, the 600 form at width 24 is used.
                    intPrintWidth = 24; //default to Ruby2
                    return TransformReceipt600(intPrintWidth, ClInfo.SourceIP);
                }
            }
            else
            {
                // Any command not matched above gets the same framed 210 Incomplete data reply.
                strMsgStripped = Encoding.ASCII.GetString(byteDly210) + "210 Incomplete data " + Environment.NewLine;
                return PrepResult(strMsgStripped);
            }
            // Only the UM branch reaches this point, so strPar and strCommand are always set here.
            strAmount = strPar[7];
            string strTicketNo = strPar[9];
            strTransNo = strPar[9].Trim();
            int testParse;
            // A numeric ticket field becomes the stored transaction number; otherwise the stored
            // number is incremented, or starts at 1. For example, "abc" after a previous "41"
            // gives "42".
            if (int.TryParse(strTransNo, out testParse))
            {
                m_strTransNo = strTransNo;
            }
            else
            {
                if (m_strTransNo == string.Empty)
                {
                    m_strTransNo = "1";
                }
                else
                {
                    m_strTransNo = Convert.ToString(int.Parse(m_strTransNo) + 1);
                }
            }
            decimal dclTemp;
            // Same cents conversion as the other converters: "12.34" gives 1234, and an unparsable
            // amount gives "0".
            if (decimal.TryParse(strAmount, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out dclTemp))
            {
                strAmount = ((int)(dclTemp * 100)).ToString();
            }
            else
            {
                strAmount = "0";
            }

            // A void sends the untrimmed ticket field as the id to void. Other actions send the
            // stored transaction number with empty location and register.
            if (strCommand == "30")
            {
                return "<TRANS>"
                + "<REQUEST_TYPE>00</REQUEST_TYPE>"
                + "<ACTION_TYPE>30</ACTION_TYPE>"
                + "<TRANS_ID_TO_VOID>" + System.Security.SecurityElement.Escape(strTicketNo) + "</TRANS_ID_TO_VOID>"
                + "<AMOUNT>" + strAmount + "</AMOUNT>"
                + "<CASHIER>" + strCashier + "</CASHIER>"
                + "</TRANS>";
            }
            else
            {
                return "<TRANS>"
                + "<REQUEST_TYPE>00</REQUEST_TYPE>"
                + "<ACTION_TYPE>" + strCommand + "</ACTION_TYPE>"
                + "<REQ_TRANS_ID>" + m_strTransNo + "</REQ_TRANS_ID>"
                + "<AMOUNT>" + strAmount + "</AMOUNT>"
                + "<LOCATION></LOCATION>"
                + "<REGISTER></REGISTER>"
                + "<CASHIER>" + strCashier + "</CASHIER>"
                + "<IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS>"
                + "</TRANS>";
            }
        }
        /// <summary>
        /// The reply is returned unchanged and unframed when it has no TransRespCode. Otherwise the
        /// receipt for ClInfo.SourceIP is stored before the framed status line is built.
        /// </summary>
        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            byte[] byteSW = new byte[]{0x0B, 0x00, 0x0C, 0x00, 0x0D, 0x0A};

            // Spaces are stripped from most fields, including both receipts, so the stored receipt
            // lines lose their internal spacing.
            string strPayLinqTransId = MsgTool.GetXMLTagValue(Paymt3Msg, "PAYLinqTransId").Replace(" ", "");
            string strTransRespCode = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode").Replace(" ", "");
            string strTransRespMsg = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespMsg");
            string strProviderTransID = MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID").Replace(" ", "");
            string strCardNo = MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo").Replace(" ", "");
            string strCardCode = MsgTool.GetXMLTagValue(Paymt3Msg, "CardCode").Replace(" ", "");
            string strCardType = MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
            string strAmount = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount").Replace(" ", "");
            string strCustRecpt = MsgTool.GetXMLTagValue(Paymt3Msg, "CustomerReceipt").Replace(" ", "");
            string strMerchRecpt = MsgTool.GetXMLTagValue(Paymt3Msg, "MerchantReceipt").Replace(" ", "");
            string strCardEntryMode = MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode").ToUpper().Replace(" ", "");

            string strResponse = string.Empty;
            if (strTransRespCode == "") return Paymt3Msg;
            if (m_Receipts.Count == 0)
            {
                if (strCardEntryMode == "I" || strCardEntryMode == "C")
                {
                    receipt recp = new receipt(ClInfo.SourceIP, Environment.NewLine + strCustRecpt);
                    m_Receipts.Add(recp);
                }
                else
                {
                    receipt recp = new receipt(ClInfo.SourceIP, Environment.NewLine + strMerchRecpt + Environment.NewLine + Environment.NewLine
                    + Environment.NewLine + strCustRecpt);
                    m_Receipts.Add(recp);
                }
            }
            else
            {
                if (m_Receipts.Find(x => x.IP == ClInfo.SourceIP) == null)
                {
                    receipt recp = new receipt(ClInfo.SourceIP, string.Empty);
                    m_Receipts.Add(recp);
                }
                else
                {
                    m_Receipts.Find(x => x.IP == ClInfo.SourceIP).SetRecp(string.Empty);
                }
                if (strCardEntryMode == "I" || strCardEntryMode == "C")
                {
                    m_Receipts.Find(x => x.IP == ClInfo.SourceIP).CustRecp =
                     Environment.NewLine + strCustRecpt;
                }
                else
                {
                    m_Receipts.Find(x => x.IP == ClInfo.SourceIP).CustRecp =
                    Environment.NewLine + strMerchRecpt + Environment.NewLine + Environment.NewLine
                    + Environment.NewLine + strCustRecpt;
                }
            }
            // Code 0 gives a 200 line with authorization, amount and stored transaction number;
            // ProcessedAmount "1234" prints as $12.34, formatted in the current culture.
            if (strTransRespCode == "0")
            {
                strResponse = Encoding.ASCII.GetString(byteSW) + "200 C " + strProviderTransID + " $"
                + string.Format("{0:0.00}", Convert.ToDouble(strAmount) / 100) + " "
                + m_strTransNo + " AUTH # " + strProviderTransID + " "
                + Environment.NewLine;
            }
            else if (strTransRespCode == "300")
            {
                // Code 300 becomes a 210 line and every other nonzero code a 211 line. Messages
                // over 35 characters are cut to their first 35 characters after the code is
                // logged.
                if (strTransRespMsg.Length > 35)
                {
                    PayLLogger.WriteDebugMsg("********** " + strTransRespCode + " **********");
                    strTransRespMsg = strTransRespMsg.Substring(0, 35);
                }
                strResponse = Encoding.ASCII.GetString(byteSW) + "210 " + strTransRespMsg + Environment.NewLine;
            }
            else
            {
                if (strTransRespMsg.Length > 35)
                {
                    PayLLogger.WriteDebugMsg("********** " + strTransRespCode + " **********");
                    strTransRespMsg = strTransRespMsg.Substring(0, 35);
                }
                strResponse = Encoding.ASCII.GetString(byteSW) + "211 " + strTransRespMsg + Environment.NewLine;
           }

            return PrepResult(strResponse);
        }

        /// <summary>
        /// Splits the IP's stored receipt into lines and frames one record per printed line: header
        /// bytes, a running counter L, the text length and the text. A line longer than intWidth is
        /// split only once, so the remainder is kept whole even if it is still too wide. At width
        /// 24 a 30-character line gives records 0 and 1, with 24 and 6 characters. An empty line
        /// becomes a length-1 record holding a space, and an unknown IP yields one such record
        /// followed by the closing header-and-footer record.
        /// </summary>
        private string TransformReceipt600(int intWidth, string strIP)//handler for first printing capability of Ruby2
        {
            Encoding ecd = ClientEncoding;

            string strTmp = string.Empty;
            string strReceipt = string.Empty;
            int k;
            int L = 0;
            
            byte[] byteHeader = new byte[] { 0x84, 0x00, 0x0C, 0x00, 0x0D, 0x0A };
            byte[] byteFooter = new byte[] { 0x45, 0x4F, 0x42, 0x0D, 0x0A };

            strReceipt = m_Receipts.Find(x => x.IP == strIP)?.CustRecp ?? string.Empty;
            string[] receiptLines = strReceipt.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
            strReceipt = string.Empty;
            for (k = 0; k <= receiptLines.Length - 1; k++)
            {
                if (receiptLines[k].Length > 0)
                {
                    if (receiptLines[k].Length > intWidth)
                    {
                        strTmp = ecd.GetString(byteHeader) + L + " " + intWidth + " " + receiptLines[k].Substring(0, intWidth) + Environment.NewLine;
                        strReceipt += PrepResult(strTmp);
                        L++;
                        if (receiptLines[k].Substring(intWidth).Trim().Length > 0)
                        {
                            strTmp = ecd.GetString(byteHeader) + L + " " + receiptLines[k].Substring(intWidth).Length + " " + receiptLines[k].Substring(intWidth) + Environment.NewLine;
                            strReceipt += PrepResult(strTmp);
                            L++;
                        }
                    }
                    else
                    {
                        strTmp = ecd.GetString(byteHeader) + L + " " + receiptLines[k].Length + " " + receiptLines[k] + Environment.NewLine;
                        strReceipt += PrepResult(strTmp);
                        L++;
                    }
                }
                else
                {
                    strTmp = ecd.GetString(byteHeader) + L + " " + 1 + "  " + Environment.NewLine;
                    strReceipt += PrepResult(strTmp);
                    L++;
                }
            }
            strTmp = ecd.GetString(byteHeader) + ecd.GetString(byteFooter);
            strReceipt += PrepResult(strTmp);

            return strReceipt;
        }
        /// <summary>
        /// Same layout as TransformReceipt600, except that header byte 1 is set at the start of
        /// each source line from BitConverter.GetBytes(L)[0], the low byte on little-endian
        /// platforms. Both records of a split line therefore share that value, and it wraps after
        /// 255.
        /// </summary>
        private string TransformReceipt700(int intWidth, string strIP)//handler for second printing capability of Ruby2
        {
            Encoding ecd = ClientEncoding;
            string strTmp = string.Empty;
            string strReceipt = string.Empty;
            int k;
            int L = 0;
     
            byte[] byteHeader = new byte[] { 0x01, 0x00, 0x0C, 0x00, 0x0D, 0x0A };
            byte[] byteFooter = new byte[] { 0x45, 0x4F, 0x42, 0x0D, 0x0A };

            strReceipt = m_Receipts.Find(x => x.IP == strIP)?.CustRecp ?? string.Empty;

            string[] receiptLines = strReceipt.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
            strReceipt = string.Empty;
            for (k = 0; k <= receiptLines.Length - 1; k++)
            {
                byteHeader[1] =BitConverter.GetBytes(L)[0];
                if (receiptLines[k].Length > 0)
                {
                    if (receiptLines[k].Length > intWidth)
                    {
                        strTmp = ecd.GetString(byteHeader) + L + " " + intWidth + " " + receiptLines[k].Substring(0, intWidth) + Environment.NewLine;
                        strReceipt += PrepResult(strTmp);
                        L++;
                        if (receiptLines[k].Substring(intWidth).Trim().Length > 0)
                        {
                            strTmp = ecd.GetString(byteHeader) + L + " " + receiptLines[k].Substring(intWidth).Length + " " + receiptLines[k].Substring(intWidth) + Environment.NewLine;
                            strReceipt += PrepResult(strTmp);
                            L++;
                        }
                    }
                    else
                    {
                        strTmp = ecd.GetString(byteHeader) + L + " " + receiptLines[k].Length + " " + receiptLines[k] + Environment.NewLine;
                        strReceipt += PrepResult(strTmp);
                        L++;
                    }
                }
                else
                {
                    strTmp = ecd.GetString(byteHeader) + L + " " + 1 + "  " + Environment.NewLine;
                    strReceipt += PrepResult(strTmp);
                    L++;
                }
            }
            strTmp = ecd.GetString(byteHeader) + ecd.GetString(byteFooter);
            strReceipt += PrepResult(strTmp);

            return strReceipt;
        }

        /// <summary>
        /// The sum is taken modulo 256 because byte addition wraps: 0xF0 + 0x20 gives 0x10.
        /// </summary>
        private byte CalculateCheckSum(byte[] byteArray)
        {
            byte chksum = 0x00;
            foreach (var b in byteArray)
            {
                chksum += b;
            }
            return chksum;
        }
        /// <summary>
        /// Prepends a zero byte and a byte holding the encoded length of the text, then appends the
        /// checksum of everything so far, prefix included. For example, a 5-byte text becomes 0x00,
        /// 0x05, the 5 bytes and their sum. Text longer than 255 encoded bytes makes Convert.ToByte
        /// throw OverflowException.
        /// </summary>
        private string PrepResult(string strRetVal)
        {
            Encoding ecd = ClientEncoding;
            strRetVal = ecd.GetString(
                new byte[]
                {
                    0x00,
                    Convert.ToByte(ecd.GetBytes(strRetVal).Length)
                })
           + strRetVal;

            strRetVal = strRetVal + ecd.GetString(
                new byte[] { CalculateCheckSum(ecd.GetBytes(strRetVal)) });
            return strRetVal;
        }

        /// <summary>
        /// Matches the trimmed source IP against m_PTreeIP and copies the first matching entry's
        /// location and register into cInfo, returning true. A blank IP or no match returns false
        /// and leaves cInfo as it was.
        /// </summary>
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
    }
}
