/*
 * Translates between a payment terminal's character-framed messages and the XML transaction format
 * exchanged with a payment server. FromInputMessage turns a framed terminal request into a TRANS
 * XML request. ToOutputMessage turns the server's XML reply into a field-separated terminal
 * response. Both methods find or add a per-client-IP entry in the shared static m_Receipts array,
 * so the response can echo the request's transaction type and a "990" request can replay the last
 * full response. When a CommPort setting exists, the constructor also starts a thread that reads
 * frames from the serial port, relays them over TCP to the configured server port, and writes each
 * reply back with a checksum character.
 */
using System;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Net;
using System.IO;
using System.Threading;
using System.Security;
using System.Configuration;
using System.Xml;
using System.Xml.Serialization;
using PayLTool;
using ZenbeVia;
using System.IO.Ports;

namespace BelriRen
{
    class Converter_IngenicoICT250 : AbstractConverter
    {
        /// <summary>
        /// Per-source-IP record holding the client IP, the last full terminal response built for
        /// it, and the transaction type of its pending request. Because Receipt is a struct, the
        /// setters change the stored entry only when called directly on an array element, as this
        /// code does.
        /// </summary>
        struct Receipt
        {
            public string IP;
            public string SecondResponse;
            public string TransType;

            public void SetIP(string value)
            {
                IP = value;
            }
            public void SetResponse(string value)
            {
                SecondResponse = value;
            }
            public void SetTransType(string value)
            {
                TransType = value;
            }
        }
        /// <summary>
        /// Joins the response fields and splits the request fields.
        /// </summary>
        private const Char FIELD_SEPARATOR = '\u001C';
        /// <summary>
        /// Frame markers used by FromInputMessage and ToOutputMessage; the listener thread declares
        /// its own char locals with the same values.
        /// </summary>
        private Char? MSG_STX = '\u0002';
        private Char? MSG_ETX = '\u0003';
        private Char? MSG_ACK = '\u0006';
        /// <summary>
        /// Server port parsed from BelriRenPort; it is static, so all instances and their listener
        /// threads share it.
        /// </summary>
        private static int m_intSvrPort;
        /// <summary>
        /// HeartBeat ini flag; when true, the listener sends periodic bytes to the terminal while
        /// it waits for the server.
        /// </summary>
        private bool m_boolIniHB = false;
        /// <summary>
        /// ASCIIOutput ini flag; it selects OutputEncoding and makes the listener push each reply
        /// through ASCII before writing it.
        /// </summary>
        private bool m_boolASCII = false;
        private string m_strDefaultLocCode = string.Empty;
        private string m_strDefaultRegCode = string.Empty;
        /// <summary>
        /// Shared by the listener and the HeartBeat thread. The listener sets it before waiting on
        /// the server and clears it once the reply arrives or an error occurs, which ends the
        /// heartbeat loop.
        /// </summary>
        private bool boolHeartBeat;
        string m_strSvrPort = string.Empty;
        private ZenbeVia.RenvoliaRegisterIP[] m_PTreeIP;
        private static bool boolRecp = true;
        /// <summary>
        /// Static list of per-IP records. An entry is added the first time an IP is seen and is
        /// never removed.
        /// </summary>
        private static Receipt[] m_Receipts;
        /// <summary>
        /// Serial port name from the ini. The listener prefixes a bare number with "com" and stores
        /// the rewritten value back here.
        /// </summary>
        private static string m_strCommPort = string.Empty;
        /// <summary>
        /// Supplies the REQ_TRANS_ID suffix; it runs 1 to 999 and then wraps to 0.
        /// </summary>
        private static int intCounter = 0;
        private static string m_strTransNo = string.Empty;

        /// <summary>
        /// The ini is read first, so a missing config file throws here and no listener starts. The
        /// serial listener thread starts only when a CommPort value was found, and it restarts
        /// itself whenever it ends.
        /// </summary>
        public Converter_IngenicoICT250(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
            ReadSetting();
            PayLLogger.WriteDebugMsg("m_strCommPort: " + m_strCommPort);
            //start com port thread
            if (!string.IsNullOrEmpty(m_strCommPort))
            {
                PayLLogger.WriteDebugMsg("Start Comm port thread");
                Thread argThread = new Thread(startCommPortListener);
                argThread.Start();
            }
        }

        /// <summary>
        /// ISO-8859-1 maps each byte 0–255 to the char of the same value, so socket bytes and the
        /// checksum byte survive GetString/GetBytes unchanged.
        /// </summary>
        public override Encoding ClientEncoding
        {
            get
            {
                return Encoding.GetEncoding("iso-8859-1");
            }
        }


        /// <summary>
        /// ASCII when ASCIIOutput is true; otherwise the same single-byte Latin-1 encoding as
        /// ClientEncoding. The listener uses it for its serial writes.
        /// </summary>
        public Encoding OutputEncoding
        {
            get
            {
                if (m_boolASCII == true)
                { return Encoding.ASCII; }
                else
                { return Encoding.GetEncoding("iso-8859-1"); }
            }
        }
        /// <summary>
        /// Read Ingenico ICT250 config from the ini file
        /// </summary>

        private void ReadSetting()
        {
            string strFilePath1 = string.Empty;

            // Looks for Renvolia.ini under the common application data folder first, then in the
            // current directory. Any error while resolving the folder falls back to the current
            // directory.
            try
            {
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strFilePath1 = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Renvolia\Renvolia\" + "Renvolia.ini";

                    if (!File.Exists(strFilePath1))
                    { strFilePath1 = Environment.CurrentDirectory + @"\Renvolia.ini"; }
                }
                else
                { strFilePath1 = Environment.CurrentDirectory + @"\Renvolia.ini"; }
            }
            catch (Exception ex)
            {
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, ex.Message);
                strFilePath1 = Environment.CurrentDirectory + @"\Renvolia.ini";
            }

            // The file is loaded as XML, so it must be well-formed or doc.Load throws. Values are
            // read both through the DOM and through MsgTool lookups on the raw text.
            if (File.Exists(strFilePath1))
            {
                string strIni = File.ReadAllText(strFilePath1);
                XmlDocument doc = new XmlDocument();
                doc.Load(strFilePath1);

                System.Xml.XmlNodeList xmlNL;
                xmlNL = doc.GetElementsByTagName("BelriRenPort");
                if (xmlNL.Count >= 1)
                {
                    m_strSvrPort = xmlNL[0].InnerXml;
                }
                else
                {
                    m_strSvrPort = MsgTool.GetXMLTagValue(strIni, "BelriRenPort");
                }

                xmlNL = doc.GetElementsByTagName("CommPort");
                if (xmlNL.Count >= 1)
                {
                    m_strCommPort = xmlNL[0].InnerXml;
                }

                // int.Parse throws when BelriRenPort is missing or not numeric, so a numeric
                // server port is required even when the DOM lookup already filled m_strSvrPort.
                m_intSvrPort = int.Parse(MsgTool.GetXMLTagValue(strIni, "BelriRenPort"));

                // Missing or unparsable HeartBeat and ASCIIOutput values leave both flags false.
                if (!bool.TryParse(MsgTool.GetXMLTagValue(strIni, "HeartBeat"), out m_boolIniHB)) { m_boolIniHB = false; }
                if (!bool.TryParse(MsgTool.GetXMLTagValue(strIni, "ASCIIOutput"), out m_boolASCII)) { m_boolASCII = false; }
           }
            else
            {
                throw new Exception("Configuration file is missing: " + strFilePath1);
            }

        }
        /// <summary>
        /// This converter uses no start or end indicators: all four indicator getters return empty
        /// text and their setters throw.
        /// </summary>
        public override string InputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
                throw new NotImplementedException();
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
                throw new NotImplementedException();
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
                throw new NotImplementedException();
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
                throw new NotImplementedException();
            }
        }


        /// <summary>
        /// With empty indicators, the timeout reply is just the XML declaration followed by
        /// ErrorCode -1 and a "Time out" ResultText.
        /// </summary>
        public override string TimeOutError
        {
            get
            {
                return "<?xml version=\"1.0\" standalone=\"yes\"?>" + OutputMsgStartIndicator + "<ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText>" + OutputMsgEndIndicator;
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Turns one framed terminal request into the server's TRANS XML. It first finds or adds
        /// the m_Receipts entry for ClInfo.SourceIP, so index i is valid in every branch below. It
        /// then strips the frame, splits the fields and maps the transaction code. OrigAmt is not
        /// used.
        /// </summary>
        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            int intMSG_STX, intMSG_ETX;
            string strAction = string.Empty;
            string strAmount = string.Empty;
            string strCashier = string.Empty;
            string strTaxAmount = string.Empty;
            int i;

            bool Found = false;
            if (m_Receipts != null)
            {
                for (i = 0; i < m_Receipts.Length; i++)
                {
                    if (m_Receipts[i].IP == ClInfo.SourceIP)
                    {
                        Found = true;
                        break;
                    }
                }
                if (!Found)
                {
                    Array.Resize<Receipt>(ref m_Receipts, m_Receipts.Length + 1);
                    m_Receipts[m_Receipts.Length - 1].IP = ClInfo.SourceIP;
                    i = m_Receipts.Length - 1;
                }
            }
            else
            {
                m_Receipts = new Receipt[1];
                m_Receipts[0].IP = ClInfo.SourceIP;
                i = 0;
            }

            // Null or empty input throws "Other error", after the receipt entry has already been
            // added.
            if (MsgReq != null && MsgReq.Length > 0)
            {
                // A "990" request, bare or framed, is returned unchanged so that ToOutputMessage
                // can recognise it and replay the stored response.
                if (MsgReq == "990" || MsgReq.Contains(Convert.ToString(MSG_STX) + "990" + Convert.ToString(MSG_ETX)))
                {
                    return MsgReq;
                }
                // Content is taken between the first STX and the first ETX. Without an STX the
                // start index is 0, so the first character is still dropped; without an ETX
                // everything after that point is kept. Example: STX "03" FS "0011250" ETX becomes
                // "03" FS "0011250".
                if (MsgReq.Contains(Convert.ToString(MSG_STX)))
                {
                    intMSG_STX = MsgReq.IndexOf(Convert.ToString(MSG_STX));
                }
                else { intMSG_STX = 0; }

                if (MsgReq.Contains(Convert.ToString(MSG_ETX)))
                {
                    intMSG_ETX = MsgReq.IndexOf(Convert.ToString(MSG_ETX));
                }
                else { intMSG_ETX = -1; }

                if (intMSG_ETX == -1) { MsgReq = MsgReq.Substring(intMSG_STX + 1); }
                else { MsgReq = MsgReq.Substring(intMSG_STX + 1, intMSG_ETX - intMSG_STX - 1); }
                
                PayLLogger.WriteDebugMsg("MsgReq: " + MsgReq);
                string[] strArray = MsgReq.Split(FIELD_SEPARATOR);

                // The first field is the transaction code. "0", "3" and "5", with or without a
                // leading zero, map to ACTION_TYPE 00, 10 and 30, and the two-digit form is saved
                // as TransType for the response. Any other code leaves ACTION_TYPE empty and
                // TransType unchanged.
                switch (strArray[0].Trim())
                {
                    case "0": case "00":
                        strAction = "00";  
                        m_Receipts[i].SetTransType(strAction);
                        break;
                    case "3": case "03":
                        strAction = "10"; 
                        m_Receipts[i].SetTransType("03");
                        break;
                    case "5": case "05":
                        strAction = "30"; 
                        m_Receipts[i].SetTransType("05");
                        break;
                }

                // Each later field starts with a three-character code: 001 is the amount, 003 the
                // cashier and 099 the tax; other codes are ignored. A field shorter than three
                // characters makes Substring throw. Example: "0011250" gives amount "1250".
                for (int j = 1; j < strArray.Length; j++)
                {
                    PayLLogger.WriteDebugMsg(strArray[j]);
                    switch (strArray[j].Substring(0, 3))
                    {
                        case "001":
                            strAmount = strArray[j].Substring(3).Trim();
                            break;
                        case "003":
                            strCashier = strArray[j].Substring(3).Trim();
                            break;
                        case "099":
                            strTaxAmount = strArray[j].Substring(3).Trim();
                            break;
                    }
                }

                intCounter++;
                if (intCounter > 999) { intCounter = 0; }

                // REQ_TRANS_ID is the 12-hour "hhmmss" time plus the counter, so 02:15:30 PM with
                // counter 7 gives "0215307"; its length varies with the counter. Amount, cashier
                // and tax are XML-escaped, the source IP is inserted as is, and LOCATION and
                // REGISTER stay empty.
                return "<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>" + strAction + "</ACTION_TYPE><REQ_TRANS_ID>" +
                    DateTime.Now.ToString("hhmmss") + Convert.ToString(intCounter) + "</REQ_TRANS_ID><AMOUNT>" +
                    SecurityElement.Escape(strAmount) + "</AMOUNT><LOCATION></LOCATION><REGISTER></REGISTER><CASHIER>" + SecurityElement.Escape(strCashier) +
                    "</CASHIER><IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS><TAXAMOUNT>" + SecurityElement.Escape(strTaxAmount) + "</TAXAMOUNT></TRANS>";
            }
            else
            {
                throw new Exception("Other error");
            }
         }

        /// <summary>
        /// Convert response msg from Renvolia to the terminal format
        /// </summary>
        /// <param name="Paymt3Msg"></param>
        /// <param name="ClInfo"></param>
        /// <param name="OrigAmt"></param>
        /// <returns></returns>
        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            string strRetMsg = string.Empty;
            string strErrCode = string.Empty;
            string strAmount = string.Empty;


            // TransRespCode drives the whole reply: "300" and "305" each produce one fixed field,
            // and anything else produces a full field list. Each field is a numeric field code
            // followed by its value and the separator. The final separator is cut off before
            // returning.
            string strRespCode = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode");
            string strCardType = String.Empty;
            string strEM = String.Empty;
            string strTemp;
            // Fixed byte sequences, turned into text through ISO-8859-1, for the two one-field
            // replies.
            byte[] bytePTSuccess = { 0x31, 0x32, 0x30 };
            byte[] bytePTFail = { 0x31, 0x33, 0x30 };
            Int32 intTransAMt = 0, i;
            int j;
            bool Found = false;
            // A "990" request replays the SecondResponse stored for this source IP by the last
            // full reply, without building anything new.
            if (Paymt3Msg == "990" || Paymt3Msg.Contains(Convert.ToString(MSG_STX) + "990" + Convert.ToString(MSG_ETX)))
            {
                for (j = 0; j < m_Receipts.Length; j++)
                {
                    if (m_Receipts[j].IP == ClInfo.SourceIP)
                    {
                        strRetMsg = m_Receipts[j].SecondResponse;
                    }
                }
            }

            else
            {
                // Same find-or-add of the per-IP entry as in FromInputMessage, so j indexes this
                // client's entry.
                if (m_Receipts != null)
                {
                    for (j = 0; j < m_Receipts.Length; j++)
                    {
                        if (m_Receipts[j].IP == ClInfo.SourceIP)
                        {
                            Found = true;
                            break;
                        }
                    }
                    if (!Found)
                    {
                        Array.Resize<Receipt>(ref m_Receipts, m_Receipts.Length + 1);
                        m_Receipts[m_Receipts.Length - 1].IP = ClInfo.SourceIP;
                        j = m_Receipts.Length - 1;
                    }
                }
                else
                {
                    m_Receipts = new Receipt[1];
                    m_Receipts[0].IP = ClInfo.SourceIP;
                    j = 0;
                }
                // The one-field replies are not stored in SecondResponse, so a later "990" still
                // replays the previous full reply.
                if (strRespCode == "300")
                {
                    strRetMsg = Encoding.GetEncoding("iso-8859-1").GetString(bytePTSuccess) + FIELD_SEPARATOR;
                }
                else if (strRespCode == "305")
                {
                    strRetMsg = Encoding.GetEncoding("iso-8859-1").GetString(bytePTFail) + FIELD_SEPARATOR;
                }
                else
                {
                    strCardType = MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
                    strEM = MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode");

                    strCardType = ParseCardType(strCardType);
                    strEM = ParseCardEntry(strEM);

                    // The total for field 109 is ProcessedAmount plus TipAmt plus SurCharge, each
                    // counted only when it parses as Int32. Example: 1000, 150 and 50 give
                    // "1091200"; a non-numeric tip is skipped.
                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount");
                    if (!string.IsNullOrEmpty(strTemp) && Int32.TryParse(strTemp, out i))
                    { intTransAMt = i; }

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");
                    if (!string.IsNullOrEmpty(strTemp) && Int32.TryParse(strTemp, out i))
                    { intTransAMt += i; }

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "SurCharge");
                    if (!string.IsNullOrEmpty(strTemp) && Int32.TryParse(strTemp, out i))
                    { intTransAMt += i; }

                    // The leading status field is "000" for TransRespCode "0" and "100" for any
                    // other code.
                    if (strRespCode == "0")
                    {
                        strRetMsg = "000" + FIELD_SEPARATOR;
                    }
                    else
                    {
                        strRetMsg = "100" + FIELD_SEPARATOR;
                    }

                    // Field 100 echoes the TransType saved by FromInputMessage for this IP and
                    // then clears it, so a reply that follows no fresh request carries an empty
                    // type.
                    strRetMsg = strRetMsg + "100" + m_Receipts[j].TransType + FIELD_SEPARATOR;
                    m_Receipts[j].SetTransType("");
                    if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                    {
                        strRetMsg = strRetMsg + "10100" + FIELD_SEPARATOR;
                    }
                    else
                    {
                        strRetMsg = strRetMsg + "10110" + FIELD_SEPARATOR;
                    }



                    // Date and time come from the local clock at reply time, using 24-hour time,
                    // unlike the 12-hour REQ_TRANS_ID.
                    strRetMsg = strRetMsg + "102" + DateTime.Now.ToString("yyMMdd") + FIELD_SEPARATOR;
                    strRetMsg = strRetMsg + "103" + DateTime.Now.ToString("HHmmss") + FIELD_SEPARATOR;

                    // Field 104 is always present and is "0" when ProcessedAmount is absent; tip
                    // field 105 likewise defaults to "0". Surcharge 107, invoice 110 and host code
                    // 403 are omitted when empty.
                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount");
                    if (string.IsNullOrEmpty(strTemp)) { strTemp = "0"; }
                    strRetMsg = strRetMsg + "104" + strTemp + FIELD_SEPARATOR;

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        strRetMsg = strRetMsg + "105" + strTemp + FIELD_SEPARATOR;
                    }
                    else
                    { strRetMsg = strRetMsg + "1050" + FIELD_SEPARATOR; }

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "SurCharge");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        strRetMsg = strRetMsg + "107" + strTemp + FIELD_SEPARATOR;
                    }

                    strRetMsg = strRetMsg + "109" + Convert.ToString(intTransAMt) + FIELD_SEPARATOR;

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "InvoiceNumber");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        strRetMsg = strRetMsg + "110" + strTemp + FIELD_SEPARATOR;
                    }

                    // A missing TerminalReference gets a fixed value in field 112. TerminalID in
                    // field 601 and ProviderTransID in field 400 (approvals only) fall back to
                    // fixed values the same way.
                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TerminalReference");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        strRetMsg = strRetMsg + "112" + strTemp + FIELD_SEPARATOR;
                    }
                    else
                    { strRetMsg = strRetMsg + "11212345" + FIELD_SEPARATOR; }

                    // Card type and entry mode are the codes from ParseCardType and
                    // ParseCardEntry; CardNo is copied as received.
                    strRetMsg = strRetMsg + "300" + strCardType + FIELD_SEPARATOR;

                    strRetMsg = strRetMsg + "302" + MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo") + FIELD_SEPARATOR;

                    strRetMsg = strRetMsg + "306" + strEM + FIELD_SEPARATOR;

                    if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                    {
                        strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID");
                        if (!string.IsNullOrEmpty(strTemp))
                        {
                            strRetMsg = strRetMsg + "400" + strTemp + FIELD_SEPARATOR;
                        }
                        else
                        {
                            if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                            {
                                strRetMsg = strRetMsg + "40012345" + FIELD_SEPARATOR;
                            }
                        }
                    }


                    // Field 401 carries "AA" on approval and otherwise the raw TransRespCode.
                    if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                    {
                        strRetMsg = strRetMsg + "401" + "AA" + FIELD_SEPARATOR;
                    }
                    else
                    {
                        strRetMsg = strRetMsg + "401" + MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") + FIELD_SEPARATOR;
                    }

                    // Field 402 prefers the host's message text and falls back to GetResponseMsg's
                    // approved or incomplete text in the customer's language. When
                    // Program.m_removeDiacritics is set, accents are stripped from either text.
                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseMsg");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        if ((Program.m_removeDiacritics))
                        {
                            strRetMsg = strRetMsg + "402" + Utilities.RemoveDiacritics(strTemp) + FIELD_SEPARATOR;
                        }
                        else
                        {
                            strRetMsg = strRetMsg + "402" + strTemp + FIELD_SEPARATOR;
                        }
                    }
                    else
                    {
                        if ((Program.m_removeDiacritics))
                        {
                            strRetMsg = strRetMsg + "402" + Utilities.RemoveDiacritics(GetResponseMsg(MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode"), MsgTool.GetXMLTagValue(Paymt3Msg, "CustLang"))) + FIELD_SEPARATOR;
                        }
                        else
                        {
                            strRetMsg = strRetMsg + "402" + GetResponseMsg(MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode"), MsgTool.GetXMLTagValue(Paymt3Msg, "CustLang")) + FIELD_SEPARATOR;
                        }

                    }


                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseCode");
                    if (!string.IsNullOrEmpty(strTemp))
                    {

                        strRetMsg = strRetMsg + "403" + strTemp + FIELD_SEPARATOR;
                    }

                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TerminalID");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        strRetMsg = strRetMsg + "601" + strTemp + FIELD_SEPARATOR;
                    }
                    else
                    {
                        strRetMsg = strRetMsg + "601" + "T123456" + FIELD_SEPARATOR;
                    }

                    // The full reply is stored per IP with its trailing separator, so a later
                    // "990" from the same client replays it exactly. The final Substring trims
                    // that separator on both paths.
                    strRetMsg = strRetMsg + "6000" + FIELD_SEPARATOR;
                    m_Receipts[j].SecondResponse = strRetMsg;
                }
            }
            return strRetMsg.Substring(0, strRetMsg.Length - 1);
        }


        /// <summary>
        /// Case-insensitive language mapping: "FRA" gives "1", while "ENG" and anything else give
        /// "0". ToUpper throws on null.
        /// </summary>
        private string ParseCustLang(string strCustLang)
        {

            if (strCustLang.ToUpper() == "ENG")
            {
                return "0";
            }
            else if (strCustLang.ToUpper() == "FRA")
            {
                return "1";
            }
            else
            {
                 return "0";
            }
         }

        /// <summary>
        /// Maps server error codes to two-digit terminal codes; any code not listed falls to "14".
        /// </summary>
        private string ParseErrorCode(string strErrorCode)
        {
            switch (strErrorCode)
            {
                case "303":
                    //CHECK CALL ISSUER
                    strErrorCode = "10";
                    break;
                case "304":
                    //EXPIRED CARD
                    strErrorCode = "11";
                    break;
                case "305":
                    //INVALID AMOUNT
                    strErrorCode = "13";
                    break;
                case "306":
                    //INVALID CARD NUMBER
                    strErrorCode = "14";
                    break;
                case "314":
                    //NOT SUPPORTED
                    strErrorCode = "95";
                    break;
                case "310":
                    strErrorCode = "30";
                    break;
                default:
                    //INVALID CARD/TRANSACTION
                    strErrorCode = "14";
                    break;
            }

            return strErrorCode;
        }

        /// <summary>
        /// Maps card-type names, matched exactly and case-sensitively, to two-digit codes. Any
        /// other name, including empty, gives "08".
        /// </summary>
        private string ParseCardType(string strCardType)
        {
            switch (strCardType)
            {
                case "DEBIT ACCOUNT":
                    strCardType = "00";
                    break;
                case "VISA":
                    strCardType = "01";
                    break;
                case "MASTERCARD":
                    strCardType = "02";
                    break;
                case "AMERICAN EXPRESS":
                    strCardType = "03";
                    break;
                case "DINERS CLUB":
                    strCardType = "04";
                    break;
                case "DISCOVER":
                    strCardType = "05";
                    break;
                case "JCB":
                    strCardType = "06";
                    break;
                case "CHINA UNIONPAY":
                    strCardType = "07";
                    break;
                default:
                    strCardType = "08";
                    break;
            }

            return strCardType;
        }

        /// <summary>
        /// Maps entry-mode letters to digit codes; an unknown letter is treated as swiped, giving
        /// "0".
        /// </summary>
        private string ParseCardEntry(string strCardEntry)
        {
            switch (strCardEntry)
            {
                case "S":
                    //SWIPED
                    strCardEntry = "0";
                    break;
                case "I":
                    //Insert
                    strCardEntry = "1";
                    break;
                case "C":
                    //Contactless
                    strCardEntry = "2";
                    break;
                case "M":
                    //Manually Keyed In
                    strCardEntry = "3";
                    break;
                case "N":
                    //Manually Keyed with No Authentication
                    strCardEntry = "6";
                    break;
                default:
                    //Default - SWIPED
                    strCardEntry = "0";
                    break;
            }

            return strCardEntry;
        }

        /// <summary>
        /// Exact-match variant of ParseCustLang: only "FRA" yields "1", and null yields "0" instead
        /// of throwing.
        /// </summary>
        private string ParseLanguage(string strLang)
        {
            switch (strLang)
            {
                case "ENG":
                    strLang = "0";
                    break;
                case "FRA":
                    strLang = "1";
                    break;
                default:
                    strLang = "0";
                    break;
            }

            return strLang;
        }

        /// <summary>
        /// Splits on '|' and numbers each non-empty line from 700 upward; blank lines use no
        /// number. Example: "A||B" gives "700A" FS "701B" FS, and the result keeps its trailing
        /// separator.
        /// </summary>
        private string ParseHeader(string strHeader)
        {
            string strRetMsg = string.Empty;
            string[] strHeaderLineArray;
            int Counter;
            int intStart = 700;

            strHeaderLineArray = strHeader.Split(Convert.ToChar("|"));

            for (Counter = 0; Counter < strHeaderLineArray.Length; Counter++)
            {
                if (!string.IsNullOrEmpty(strHeaderLineArray[Counter]))
                {
                    strRetMsg = strRetMsg + Convert.ToString(intStart) + strHeaderLineArray[Counter] + FIELD_SEPARATOR;
                    intStart++;
                }
            }

            return strRetMsg;
        }

        /// <summary>
        /// Same numbering scheme as ParseHeader, starting at 707.
        /// </summary>
        private string ParseFooter(string strFooter)
        {
            string strRetMsg = string.Empty;
            string[] strHeaderLineArray;
            int Counter;
            int intStart = 707;

            strHeaderLineArray = strFooter.Split(Convert.ToChar("|"));

            for (Counter = 0; Counter < strHeaderLineArray.Length; Counter++)
            {
                if (!string.IsNullOrEmpty(strHeaderLineArray[Counter]))
                {
                    strRetMsg = strRetMsg + Convert.ToString(intStart) + strHeaderLineArray[Counter] + FIELD_SEPARATOR;
                    intStart++;
                }
            }

            return strRetMsg;
        }

        /// <summary>
        /// Same numbering scheme as ParseHeader, starting at 714.
        /// </summary>
        private string ParseMEndorse(string strMEndorse)
        {
            string strRetMsg = string.Empty;
            string[] strHeaderLineArray;
            int Counter;
            int intStart = 714;

            strHeaderLineArray = strMEndorse.Split(Convert.ToChar("|"));

            for (Counter = 0; Counter < strHeaderLineArray.Length; Counter++)
            {
                if (!string.IsNullOrEmpty(strHeaderLineArray[Counter]))
                {
                    strRetMsg = strRetMsg + Convert.ToString(intStart) + strHeaderLineArray[Counter] + FIELD_SEPARATOR;
                    intStart++;
                }
            }

            return strRetMsg;
        }

        /// <summary>
        /// Same numbering scheme as ParseHeader, also starting at 714.
        /// </summary>
        private string ParseCEndorse(string strCEndorse)
        {
            string strRetMsg = string.Empty;
            string[] strHeaderLineArray;
            int Counter;
            int intStart = 714;

            strHeaderLineArray = strCEndorse.Split(Convert.ToChar("|"));

            for (Counter = 0; Counter < strHeaderLineArray.Length; Counter++)
            {
                if (!string.IsNullOrEmpty(strHeaderLineArray[Counter]))
                {
                    strRetMsg = strRetMsg + Convert.ToString(intStart) + strHeaderLineArray[Counter] + FIELD_SEPARATOR;
                    intStart++;
                }
            }

            return strRetMsg;
        }

        /// <summary>
        /// Returns approved text only for code "0"; any other code, including null, gives
        /// incomplete text. French text is used only when the language is exactly "FRA".
        /// </summary>
        private string GetResponseMsg(string strRespCode, string strCustLang)
        {
            string strRetMsg = string.Empty;

            if (strRespCode == "0" && strCustLang == "FRA")
            {
                strRetMsg = "APPROUVÉ";                
            }
            else if(strRespCode == "0")
            {
                strRetMsg = "APPROVED";
            }
            else if (strRespCode != "0" && strCustLang == "FRA")
            {
                strRetMsg = "INCOMPLET";
            }
            else if (strRespCode != "0")
            {
                strRetMsg = "INCOMPLETE";
            }

            return strRetMsg;
        }

        /// <summary>
        /// Serial-to-TCP bridge run on its own thread. It opens the port, connects once, then loops
        /// while the port is open, handling one framed request at a time. However the method ends,
        /// the finally block closes both ends and starts a new listener thread after one second.
        /// </summary>
        private void startCommPortListener()
        {

            PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Start Comm port listener.");
            SerialPort objSerial = null;
            TcpClient objVPoSClient = new TcpClient();
            string strData = string.Empty;
            Char MSG_STX = '\u0002';
            Char MSG_ETX = '\u0003';
            Char MSG_ACK = '\u0006';

            char[] charBuffer = new char[1];
            Byte[] byteData;
            Byte[] rcvBuffer = new Byte[1024];
            int rcvBytes;
            int intFirstRead;
            int iCommPort = 0;
            string strLocalIP = string.Empty;
            bool boolIsRestart = true;

            try
            {
                // "3" becomes "com3". The rewritten static value is reused on restart, where
                // TryParse fails, so no second prefix is added.
                if (int.TryParse(m_strCommPort, out iCommPort)) { m_strCommPort = "com" + m_strCommPort; }

                // 19200 baud, even parity, 7 data bits, one stop bit.
                objSerial = new SerialPort(m_strCommPort, 19200, Parity.Even, 7, StopBits.One);
                objSerial.Open();
                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Listen to Port: " + m_strCommPort);

                // Ten-minute send and receive timeouts bound how long a relay waits on the server;
                // when the receive times out it throws, and the thread restarts.
                objVPoSClient.ReceiveTimeout = 600000;//10 mins
                objVPoSClient.SendTimeout = 600000;//10 mins

                //try to connect to Renvolia
                IPAddress[] aIPs = Dns.GetHostEntry(@"").AddressList;
                // The last IPv4 address in the lookup result is used. If there is none, the method
                // returns and the finally block still restarts the thread.
                foreach (IPAddress aIP in aIPs)
                {
                    if (aIP.AddressFamily == AddressFamily.InterNetwork)
                    {
                        strLocalIP = aIP.ToString();
                    }
                }

                if (strLocalIP != string.Empty) { objVPoSClient.Connect(strLocalIP, m_intSvrPort); }
                else
                {
                    PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Local IP address not found.");
                    return;
                }


                do
                {
                    // Polls every 200 ms when no input is waiting. Bytes that arrive before an STX
                    // are read and discarded one at a time.
                    if (objSerial.BytesToRead > 0)
                    {
                        objSerial.Read(charBuffer, 0, 1);

                        // Collects everything from STX through ETX inclusive, blocking on each
                        // one-character Read until the next character arrives.
                        if (charBuffer[0] == MSG_STX)
                        {
                            strData = string.Empty;
                            strData += Convert.ToString(charBuffer[0]);
                            do
                            {
                                objSerial.Read(charBuffer, 0, 1);
                                strData += Convert.ToString(charBuffer[0]);
                            } while (charBuffer[0] != MSG_ETX && charBuffer[0] != MSG_ETX);

                            // After ETX, one more byte is read and discarded unchecked if it shows
                            // up within 500 rapid polls. ACK is then written before the server is
                            // contacted.
                            for (intFirstRead = 0; intFirstRead < 500; intFirstRead++)
                            {
                                if (objSerial.BytesToRead > 0)
                                {
                                    objSerial.Read(charBuffer, 0, 1);
                                    break;
                                }
                            }

                            objSerial.Write(Convert.ToString(MSG_ACK));

                            //Send to Renvolia
                            if (strData.Length > 0)
                            {
                                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "strData: " + strData);
                                // The whole frame, markers included, is sent to the server,
                                // reconnecting first if the socket has dropped.
                                byteData = ClientEncoding.GetBytes(strData);
                                if (!objVPoSClient.Connected) { objVPoSClient.Connect(strLocalIP, m_intSvrPort); }
                                objVPoSClient.Client.Send(byteData);
                                // The heartbeat thread runs only during the blocking Receive
                                // below; clearing boolHeartBeat afterwards ends it within about
                                // 200 ms.
                                if (m_boolIniHB == true)
                                {
                                    boolHeartBeat = true;
                                    Thread heartbeat = new Thread(() => HeartBeat(objSerial));
                                    heartbeat.Start();
                                }
                                //Receive from Renvolia
                                rcvBytes = objVPoSClient.Client.Receive(rcvBuffer);
                                boolHeartBeat = false;
                                strData = ClientEncoding.GetString(rcvBuffer, 0, rcvBytes);

                                

                                // Extra chunks are read only while data is already available, so
                                // the code does not wait for a reply that arrives split across a
                                // gap.
                                if (objVPoSClient.Client.Available > 0)
                                {
                                    do
                                    {
                                        PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "StrData: " + strData);
                                        rcvBytes = objVPoSClient.Client.Receive(rcvBuffer);
                                        if (rcvBytes > 0) { strData += ClientEncoding.GetString(rcvBuffer, 0, rcvBytes); }
                                    } while (rcvBytes > 0 && objVPoSClient.Client.Available > 0);
                                }

                                PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "StrData: " + strData);

                                // Missing frame markers are added so the terminal always receives
                                // an STX…ETX frame.
                                if (strData.IndexOf(MSG_STX) == -1) { strData = Convert.ToString(MSG_STX) + strData; }
                                if (strData.IndexOf(MSG_ETX) == -1) { strData = strData + Convert.ToString(MSG_ETX); }
                                Thread.Sleep(500);
                                // In ASCII mode, characters above 127 become '?' before the write.
                                if (m_boolASCII == true) { strData = OutputEncoding.GetString(OutputEncoding.GetBytes(strData)); }
                                // The GetLRC checksum is appended as a single character in the
                                // output encoding.
                                objSerial.Write(strData + OutputEncoding.GetString(new byte[] { GetLRC(strData) }));
                                strData = string.Empty;
                            }
                        }
                    }
                    else
                    {
                        Thread.Sleep(200);
                    }
                    //Release memory
                    charBuffer = new char[1];
                } while (objSerial.IsOpen);
                objSerial.Close();
                objSerial.Dispose();
                objSerial = null;

            }
            catch (Exception e)
            {
                // On any error, the heartbeat is stopped and, if the port is still open, a fixed
                // framed code is written to the terminal with a checksum computed over strData.
                boolHeartBeat = false;
                if (objSerial.IsOpen) { objSerial.Write(Convert.ToString(MSG_STX) + "110" + Convert.ToString(MSG_ETX) + ClientEncoding.GetString(new byte[] { GetLRC(strData) })); }
                PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e);
            }
            finally
            {
                if (objSerial != null)
                {
                    if (objSerial.IsOpen)
                    { objSerial.Close(); }
                    objSerial.Dispose();
                    objSerial = null;
                }
                if (objVPoSClient.Connected)
                { objVPoSClient.Close(); }
                if (boolIsRestart)
                {
                    PayLLogger.WriteDebugMsg("Restart Comm port thread");
                    Thread.Sleep(1000);
                    Thread argthread = new Thread(startCommPortListener);
                    argthread.Start();
                }
            }
        }
        /// <summary>
        /// Writes a fixed single byte to the terminal every 5 seconds, checking every 200 ms, until
        /// boolHeartBeat is cleared or a write throws. It returns true in both cases.
        /// </summary>
        private bool HeartBeat(SerialPort objSerial)
        {
            Byte[] bHeartBeat = { 0x11 };
            DateTime boundTime = DateTime.Now;
            do
            {
                if (boundTime.AddSeconds(5) <= DateTime.Now)
                {
                    try
                    {
                        PayLTool.PayLLogger.WriteDebugMsg("Heartbeat");
                        objSerial.Write(ClientEncoding.GetString(bHeartBeat));
                        boundTime = DateTime.Now;
                    }
                    catch (Exception)
                    {
                        PayLTool.PayLLogger.WriteDebugMsg("Heartbeat quit");
                        boolHeartBeat = false;
                        return true;
                    }
                }
                Thread.Sleep(200);
            } while (boolHeartBeat);
            return true;
        }

        /// <summary>
        /// XOR of every character after index 0, so a leading STX is excluded and ETX is included.
        /// Example: STX "AB" ETX gives 0x41 ^ 0x42 ^ 0x03 = 0x00. A character above 255 makes
        /// Convert.ToByte throw.
        /// </summary>
        private byte GetLRC(string strData)
        {
            byte iLRC = 0;
            for (int i = 1; i < strData.Length; i++)
            {
                iLRC ^= Convert.ToByte(strData[i]);
            }
            return iLRC;
        }

    }
}
