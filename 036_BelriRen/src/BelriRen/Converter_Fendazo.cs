/*
 * Converts between a serial device's frames and the server's XML. Device frames are STX, then
 * fields split by the field separator, then ETX; they become a TRANS XML request, and the server's
 * tagged XML reply becomes a field list again. FromInputMessage and ToOutputMessage share the
 * static m_Receipts table, keyed by sender IP. It carries the transaction type from request to
 * reply and keeps the last reply, so a resend request can be answered again. When a CommPort
 * setting exists, the constructor also starts a background listener that relays serial frames over
 * TCP to the local BelriRenPort and writes each answer back with an LRC byte.
 */
using System;
using System.Xml;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.IO.Ports;
using System.Text;
using System.Net.NetworkInformation;
using System.Threading;
using PayLTool;
using System.Security.Cryptography;
using ZenbeVia;

namespace BelriRen
{
    class Converter_Fendazo : AbstractConverter
    {

        /// <summary>
        /// These Nullable&lt;char&gt; fields act as plain characters in the string concatenations
        /// and Convert.ToString calls below; each gives the one-character string of its control
        /// code.
        /// </summary>
        System.Nullable<char> MSG_STX = (char)0x02;
        System.Nullable<char> MSG_ETX = (char)0x03;
        System.Nullable<char> MSG_ACK = (char)0x06;
        private const char FIELD_SEPARATOR = (char)28;

        private static bool boolRecp = true;


        
        /// <summary>
        /// Static and loaded from the BelriRenPort setting; the listener thread connects its TCP
        /// client to this port.
        /// </summary>
        private static int m_intSvrPort;

        /// <summary>
        /// Static and shared by every instance; when empty, no serial listener is started.
        /// </summary>
        private static string m_strCommPort = string.Empty; 

        private string m_strInvoice = string.Empty;
        /// <summary>
        /// Static counter appended to REQ_TRANS_ID; it runs from 1 to 999 and then wraps to 0.
        /// </summary>
        private static int intCounter = 0;

        private static string m_strTransNo = string.Empty;
        /// <summary>
        /// From the HeartBeat setting; when true, the listener sends periodic query bytes to the
        /// device while it waits for the server.
        /// </summary>
        private bool m_boolIniHB;
        /// <summary>
        /// From the ASCIIOutput setting; it chooses between ASCII and ISO-8859-1 for text sent to
        /// the device.
        /// </summary>
        private bool m_boolASCII;

        /// <summary>
        /// Set by the listener while it waits for the server reply and cleared afterwards;
        /// HeartBeat polls it to know when to stop.
        /// </summary>
        private bool boolHeartBeat;
        private string m_strSvrPort;
        private string m_strDefaultLocCode = string.Empty;
        private string m_strDefaultRegCode = string.Empty;
        ZenbeVia.RenvoliaRegisterIP[] m_PTreeIP;

        /// <summary>
        /// Per-IP slot. Because Receipt is a struct stored in an array, Set calls made through
        /// m_Receipts[index] change the stored element; calling them on a copied local would leave
        /// the table unchanged.
        /// </summary>
        private struct Receipt
        {
            public string IP;
            /// <summary>
            /// Last full reply built for this IP, still ending with its field separator; it is
            /// returned again for resend requests.
            /// </summary>
            public string SecondResponse;
            /// <summary>
            /// Device-side type code from the last request, echoed after tag 100 in the reply and
            /// cleared once used.
            /// </summary>
            public string TransType;

            public void SetIP(string value)
            {
                this.IP = value;
            }
            public void SetResponse(string value)
            {
                this.SecondResponse = value;
            }
            public void SetTransType(string value)
            {
                this.TransType = value;
            }
        }

        /// <summary>
        /// Static, so all converter instances share one table; it starts null and grows by one
        /// entry for each new IP.
        /// </summary>
        static Receipt[] m_Receipts = null;

        /// <summary>
        /// Settings are read first because the listener thread uses the ports they load; a missing
        /// settings file or bad port throws from ReadSetting, and no thread is started.
        /// </summary>
        public Converter_Fendazo(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
            

            ReadSetting();

            PayLTool.PayLLogger.WriteDebugMsg("m_strCommPort: " + m_strCommPort);

            //Start the thread to listen the commport request
            if (!string.IsNullOrEmpty(m_strCommPort))
            {
                PayLTool.PayLLogger.WriteDebugMsg("Start Comm port thread");
                System.Threading.Thread objTh = new System.Threading.Thread(startCommPortListener);
                objTh.Start();
            }

        }

        /// <summary>
        /// ISO-8859-1 maps each byte from 0 to 255 to the character with the same code, so frames,
        /// control characters and the LRC byte pass between bytes and strings unchanged.
        /// </summary>
        public override Encoding ClientEncoding
        {
            get
            {
                return System.Text.Encoding.GetEncoding("iso-8859-1");
            }

        }

        /// <summary>
        /// With ASCII, characters above 127 come out as '?' when text is round-tripped through this
        /// encoding. For example, the É in APPROUVÉ does.
        /// </summary>
        public Encoding OutputEncoding
        {
            get
            {
                if (m_boolASCII)
                {
                    return System.Text.Encoding.ASCII;
                }
                else
                {
                    return System.Text.Encoding.GetEncoding("iso-8859-1");
                }
            }

        }

        /// <summary>
        /// Looks for Renvolia.ini under CommonApplicationData\Renvolia\Renvolia first, then in the
        /// current directory. The file must be XML. Throws when neither file exists, which fails
        /// the constructor.
        /// </summary>
        private void ReadSetting()
        {
            string strIniPath = string.Empty;
            string strProjectPath = string.Empty;

            XmlNodeList mynode;
            try
            {
                // If the common application data folder is empty or lacks the file, the current
                // directory is used; an exception while building the path falls back the same way.
                if (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) != "")
                {
                    strIniPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Renvolia\\Renvolia\\Renvolia.ini";
                    if (!System.IO.File.Exists(strIniPath))
                    {
                        strIniPath = Environment.CurrentDirectory + "\\Renvolia.ini";
                    }
                }
                else
                {
                    strIniPath = Environment.CurrentDirectory + "\\Renvolia.ini";
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex.Message);
                strIniPath = Environment.CurrentDirectory + "\\Renvolia.ini";
            }

            if (File.Exists(strIniPath))
            {
                // The file is kept as raw text as well, because the MsgTool lookups below take the
                // string while the element lookups use the parsed document.
                string strIniContent = File.ReadAllText(strIniPath);
                XmlDocument xml = new XmlDocument();
                xml.Load(strIniPath);
                

                // m_strSvrPort takes the first BelriRenPort element's inner XML, or the MsgTool
                // lookup when no such element is found.
                mynode = xml.GetElementsByTagName("BelriRenPort");
                if (mynode.Count >= 1)
                {
                    m_strSvrPort = mynode[0].InnerXml;
                }
                else
                {
                    m_strSvrPort = MsgTool.GetXMLTagValue(strIniContent, "BelriRenPort");
                }

                // CommPort is set only when the element exists, so when it is absent the static
                // keeps its earlier value, which is empty on first use.
                mynode = xml.GetElementsByTagName("CommPort");
                if (mynode.Count >= 1)
                {
                    m_strCommPort = mynode[0].InnerXml;
                 }

                
                // int.Parse throws on a missing or non-numeric port, which fails the constructor.
                m_intSvrPort = int.Parse(MsgTool.GetXMLTagValue(strIniContent, "BelriRenPort"));

                
                // A HeartBeat or ASCIIOutput value that is missing or does not parse defaults to
                // false.
                if (!bool.TryParse(MsgTool.GetXMLTagValue(strIniContent, "HeartBeat"), out m_boolIniHB))
                {
                    m_boolIniHB = false;
                }

                if (!bool.TryParse(MsgTool.GetXMLTagValue(strIniContent, "ASCIIOutput"), out m_boolASCII))
                {
                    m_boolASCII = false;
                }
            }
            else
            {
                throw new Exception("Configuration file is missing: " + strIniPath);
            }

            




        }



        /// <summary>
        /// All four indicator properties return empty strings and discard assignments, so no
        /// framing text is added here; STX and ETX are handled in FromInputMessage and the
        /// listener.
        /// </summary>
        public override string InputMsgEndIndicator
        {
            get
            {
                return "";
            }
            set
            {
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
            }
        }

        /// <summary>
        /// Builds the timeout reply as XML with ErrorCode -1; the empty indicators add nothing
        /// around it, and assignments are ignored.
        /// </summary>
        public override string TimeOutError
        {
            get
            {
                string strResult = "<?xml version=\"1.0\" standalone=\"yes\"?>" +
                OutputMsgStartIndicator +
                "<ErrorCode>-1</ErrorCode>" +
                "<ResultText>Time out</ResultText>" +
                OutputMsgEndIndicator;

                return strResult;
            }
            set
            {
            }
        }

        /// <summary>
        /// First finds or creates the m_Receipts slot for ClInfo.SourceIP, so the slot exists even
        /// when the message is a resend. Otherwise the text between STX and ETX is split on the
        /// field separator. The first field is the transaction type, and each later field is a
        /// three-digit tag followed by its value. The result is a TRANS request with empty LOCATION
        /// and REGISTER.
        /// </summary>
        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            int intStx = -1;
            int intEtx = -1;
            string strTransType = string.Empty;
            string strAmount = string.Empty;
            string m_strReq_cashierID = string.Empty;

            bool boolFound = false;
            

            int intIndex;

            if (m_Receipts != null)
            {
                for (intIndex = 0; intIndex < m_Receipts.Length; intIndex++)
                {
                    if (m_Receipts[intIndex].IP == ClInfo.SourceIP)
                    {
                        boolFound = true;
                        break;
                    }
                }

                if (!boolFound)
                {
                    Array.Resize(ref m_Receipts, m_Receipts.Length + 1);
                    m_Receipts[m_Receipts.Length - 1].IP = ClInfo.SourceIP;
                    intIndex = m_Receipts.Length - 1;
                }

            }
            else
            {
                m_Receipts = new Receipt[1];
                m_Receipts[0].IP = ClInfo.SourceIP;
                intIndex = 0 ;
            }


            if (MsgReq != null && MsgReq.Length>0)
            {
                // The bare codes 990, 91 and 991, and 990 or 991 wrapped in STX and ETX, pass
                // through unchanged.
                if (MsgReq == "990" || MsgReq.Contains(MSG_STX + "990" + MSG_ETX) || MsgReq == "91" || MsgReq == "991" || MsgReq.Contains(MSG_STX + "991" + MSG_ETX))
                {
                    return MsgReq;
                }

                if (MsgReq.Contains(System.Convert.ToString(MSG_STX)))
                {
                    intStx = MsgReq.IndexOf(System.Convert.ToString(MSG_STX));
                }
                else
                {
                    intStx = -1;
                }
                  
                if (MsgReq.Contains(System.Convert.ToString(MSG_ETX)))
                {
                   intEtx = MsgReq.IndexOf(System.Convert.ToString(MSG_ETX));
                }

               

                // With no ETX everything after the STX is taken. When there is no STX, intStx is -1
                // and the text is taken from its first character.
                if (intEtx == -1)
                {
                    MsgReq = MsgReq.Substring(intStx + 1);
                }
                else
                {

                    // Example: with STX at index 0 and ETX at index 9, the length is 9 - 0 - 1 =
                    // 8, taking exactly the characters at indexes 1 to 8.
                    MsgReq = MsgReq.Substring(intStx + 1, intEtx - intStx - 1);
                }

                PayLTool.PayLLogger.WriteDebugMsg("MsgReq: " + MsgReq);

                string[] strMsgReq = MsgReq.Split(FIELD_SEPARATOR); // Field separator

                // Type 0 becomes action 00, 3 becomes 10 and 5 becomes 30; the slot keeps 00, 03
                // or 05 for the reply. Any other first field leaves ACTION_TYPE empty and the
                // stored type unchanged.
                switch (strMsgReq[0].Trim())
                {
                    case "0" :
                    case "00":
                        strTransType = "00";
                        m_Receipts[intIndex].SetTransType(strTransType); 

                        break;
                    case "3":
                    case "03":
                        strTransType = "10";
                        m_Receipts[intIndex].SetTransType("03");
                        break;
                    case "5":
                    case "05":
                        strTransType = "30";
                        m_Receipts[intIndex].SetTransType("05");
                        break;

                }

                // Each field after the first must be at least three characters long, because its
                // first three are read as the tag. For example, 0011000 gives tag 001 and amount
                // 1000. Unknown tags are skipped, and a repeated tag keeps its last value.
                for (int i = 1; i < strMsgReq.Length; i++)
                {

                    PayLTool.PayLLogger.WriteDebugMsg(strMsgReq[i]);
                    switch (strMsgReq[i].Substring(0, 3))
                    {
                        case "001":
                            strAmount = strMsgReq[i].Substring(3).Trim();
                            break;
                        case "003":
                            m_strReq_cashierID = strMsgReq[i].Substring(3).Trim();;
                            break;
                        case "004":
                            m_strInvoice = strMsgReq[i].Substring(3).Trim();
                            break;
                    }

                }

                // The counter is static, so it advances across all instances and callers.
                intCounter += 1;
                if (intCounter > 999)
                {
                    intCounter = 0;
                }

                // REQ_TRANS_ID is the 12-hour time hhmmss followed by the unpadded counter, so it
                // has 7 to 9 digits; for example, 02:15:07 with counter 42 gives 02150742.
                // SecurityElement.Escape turns characters such as & and < into entity references.
                string strResult = "<TRANS><REQUEST_TYPE>00</REQUEST_TYPE>" +
                                 "<ACTION_TYPE>" + strTransType + "</ACTION_TYPE>" +
                                 "<REQ_TRANS_ID>" + DateTime.Now.ToString("hhmmss") + System.Convert.ToString(intCounter) + "</REQ_TRANS_ID>" +
                                 "<AMOUNT>" + System.Security.SecurityElement.Escape(strAmount) + "</AMOUNT>" +
                                 "<LOCATION></LOCATION>" +
                                 "<REGISTER></REGISTER>" +
                                 "<CASHIER>" + System.Security.SecurityElement.Escape(m_strReq_cashierID) + "</CASHIER>" +
                                 "<IP_ADDRESS>" + System.Security.SecurityElement.Escape(ClInfo.SourceIP) + "</IP_ADDRESS>" +
                                  "</TRANS>";



                return strResult;
            }
            else
            {
                // Null or empty input is rejected with an exception.
                throw new Exception("Other error");
            }

        }

        /// <summary>
        /// Turns the server's XML reply into the field list for the device. It writes a leading
        /// result field and then appends each tag, its value and a separator in a fixed order.
        /// Optional tags appear only when the server sends a value. The built reply is stored in
        /// the sender's slot before the final trim and encoding step.
        /// </summary>
        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            string strResult = string.Empty;
            string strFinalResult = string.Empty;
            // Read before the resend check; the resend branch does not use it.
            string strTransRespCode = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode");
            string strCardName = string.Empty;
            string strCardBrand = string.Empty;
            string strCardEntryMode = string.Empty;
            string strTemp;    

            // These arrays are decoded as ISO-8859-1 to form the short replies for server codes
            // 300 and 305.
            byte[] bTransResp = { 0x31, 0x33, 0x30 };
            byte[] bCustomerCanceled = { 0x31, 0x32, 0x30 };

            int intTotalAmount = 0;

            int intAmount;
            bool boolFound = false;

            int intIndex;
            // Resend requests are answered from the last stored reply for the sending IP instead
            // of from the server message. The check here accepts the same resend forms as
            // FromInputMessage.
            if (Paymt3Msg == "990" || Paymt3Msg.Contains(MSG_STX + "990" + MSG_ETX) || Paymt3Msg == "91" || Paymt3Msg == "991" || Paymt3Msg.Contains(MSG_STX + "991" + MSG_ETX))
            {
                for (int i = 0; i < m_Receipts.Length; i++)
                {
                    if (m_Receipts[i].IP == ClInfo.SourceIP)
                    {
                        strResult = m_Receipts[i].SecondResponse;
                    }
                }
                        

            }
            else
            {


            // Same slot lookup as FromInputMessage, so a reply for an IP that never sent a request
            // still gets a slot, with an empty stored type.
            if (m_Receipts != null)
            {
                for (intIndex = 0; intIndex < m_Receipts.Length; intIndex++)
                {
                    if (m_Receipts[intIndex].IP == ClInfo.SourceIP)
                    {
                        boolFound = true;
                        break;
                    }
                }

                if (!boolFound)
                {
                    Array.Resize(ref m_Receipts, m_Receipts.Length + 1);
                    m_Receipts[m_Receipts.Length - 1].IP = ClInfo.SourceIP;
                    intIndex = m_Receipts.Length - 1;
                }

            }
            else
            {
                m_Receipts = new Receipt[1];
                m_Receipts[0].IP = ClInfo.SourceIP;
                intIndex = 0;
            }


            // Codes 300 and 305 get a short reply that is not stored with SetResponse, so a later
            // resend still returns the previous full reply.
            if (strTransRespCode == "300")
            {
                strResult = Encoding.GetEncoding("iso-8859-1").GetString(bTransResp) + FIELD_SEPARATOR;
            }
            else if (strTransRespCode == "305" )
            {
                strResult = Encoding.GetEncoding("iso-8859-1").GetString(bCustomerCanceled) + FIELD_SEPARATOR;
            }
            else
            {
                strCardName = MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
                strCardEntryMode = MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode");

                // ParseCardType returns the card kind code and fills strCardBrand through ref; the
                // brand stays empty for debit and unlisted card names.
                strCardName = ParseCardType(strCardName, ref strCardBrand);
                strCardEntryMode = ParseCardEntry(strCardEntryMode);

                // The tag 109 total adds ProcessedAmount, TipAmt and SurCharge, each counted only
                // when it parses as an int. For example, 1000 and 150 with no surcharge give 1150.
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount");
                if (!string.IsNullOrEmpty(strTemp) && int.TryParse(strTemp, out intAmount))
                {
                    intTotalAmount = intAmount;
                }

                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");
                if (!string.IsNullOrEmpty(strTemp) && int.TryParse(strTemp, out intAmount))
                {
                    intTotalAmount += intAmount;
                }

                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "SurCharge");
                if (!string.IsNullOrEmpty(strTemp) && int.TryParse(strTemp, out intAmount))
                {
                    intTotalAmount += intAmount;
                }
                // The leading result field is 000 when TransRespCode is 0, and 100 for any other
                // code, including a missing one.
                if (strTransRespCode == "0")
                {
                    strFinalResult = "000" + FIELD_SEPARATOR;
                }
                else
                {
                    strFinalResult = "100" + FIELD_SEPARATOR;
                }

                // Echoes the stored type after tag 100 (for example, 10003), then clears it, so a
                // later reply without a fresh request carries an empty type.
                strFinalResult += "100" + m_Receipts[intIndex].TransType + FIELD_SEPARATOR;
                m_Receipts[intIndex].SetTransType("");

                if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                {
                    strFinalResult += "10100" + FIELD_SEPARATOR;
                }
                else
                {
                    strFinalResult += "10110" + FIELD_SEPARATOR;
                }

                // Date and time come from the local clock when the reply is built; HH here is
                // 24-hour, unlike the hh in REQ_TRANS_ID.
                strFinalResult += "102" + DateTime.Now.ToString("yyMMdd") + FIELD_SEPARATOR;
                strFinalResult += "103" + DateTime.Now.ToString("HHmmss") + FIELD_SEPARATOR;
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount");
                // ProcessedAmount is sent as text even if it failed to parse above, so tag 104 can
                // differ from what tag 109 counted.
                strFinalResult += "104" + strTemp + FIELD_SEPARATOR;
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "105" + strTemp + FIELD_SEPARATOR;
                }
                else
                {
                    // A missing tip is sent as 1050, which is tag 105 with value 0, while a
                    // missing surcharge leaves out tag 107 entirely.
                    strFinalResult += "1050" + FIELD_SEPARATOR;
                }
                
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "SurCharge");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "107" + strTemp + FIELD_SEPARATOR;
                }

                strFinalResult += "109" + System.Convert.ToString(intTotalAmount) + FIELD_SEPARATOR;

                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "InvoiceNumber");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "110" + strTemp + FIELD_SEPARATOR;
                }

                // Tags 300, 301, 302 and 305 are always written, even with empty values.
                strFinalResult += "300" + strCardName + FIELD_SEPARATOR;
                strFinalResult += "301" + strCardBrand + FIELD_SEPARATOR;
                strFinalResult += "302" + MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo") + FIELD_SEPARATOR;
                strFinalResult += "305" + strCardEntryMode + FIELD_SEPARATOR;


                // Tag 400 appears only on approval with a ProviderTransID, forced to 8 characters.
                // For example, 12345 gets three trailing spaces, and ABCDEFGHIJ becomes ABCDEFGH.
                if (strTransRespCode == "0")
                {
                    strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID");
                    if (!string.IsNullOrEmpty(strTemp))
                    {
                        if (strTemp.Length < 8)
                        {
                            strTemp = strTemp.PadRight(8, ' ');
                        }
                        else if (strTemp.Length > 8)
                        {
                            strTemp = strTemp.Substring(0, 8);
                        }
                        strFinalResult += "400" + strTemp + FIELD_SEPARATOR;
                    }

                }


                // Tag 401 carries 025 on approval and otherwise the server's TransRespCode
                // unchanged.
                if (MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") == "0")
                {
                    strFinalResult += "401025" + FIELD_SEPARATOR;
                }
                else
                {
                    strFinalResult += "401" + MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode") + FIELD_SEPARATOR;
                }

                // Tag 402 prefers the server's text; without it, GetResponseMsg picks a fixed text
                // from the response code and CustLang.
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseMsg");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "402" + strTemp + FIELD_SEPARATOR;
                }
                else
                {
                    strFinalResult += "402" + GetResponseMsg(MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode"), MsgTool.GetXMLTagValue(Paymt3Msg, "CustLang")) + FIELD_SEPARATOR;
                }


                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseCode");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "403" + strTemp + FIELD_SEPARATOR;
                }


                // When no TerminalID is sent, tag 601 uses a fixed value.
                strTemp = MsgTool.GetXMLTagValue(Paymt3Msg, "TerminalID");
                if (!string.IsNullOrEmpty(strTemp))
                {
                    strFinalResult += "601" + strTemp + FIELD_SEPARATOR;
                }
                else
                {
                    strFinalResult += "601T123456" + FIELD_SEPARATOR;
                }

                strFinalResult += "6000" + FIELD_SEPARATOR;

                // Stored with its trailing separator; the final step trims it for both fresh and
                // resent replies.
                m_Receipts[intIndex].SetResponse(strFinalResult);

                strResult = strFinalResult;
            }
            
            }

            // Drops the last character of the reply, which in every branch that builds a reply is
            // the trailing field separator, so the register never sees an empty last field. If the
            // resend branch finds no stored response for this IP, an empty reply is returned.
            // Round-tripping through OutputEncoding turns characters it cannot
            // represent into '?' when ASCII output is on.
            if (string.IsNullOrEmpty(strResult))
            {
                return string.Empty;
            }
            return OutputEncoding.GetString(OutputEncoding.GetBytes(strResult.Substring(0, strResult.Length-1)));
        }

        /// <summary>
        /// Case-insensitive: FRA in any case gives 1, while ENG and anything else give 0. A null
        /// argument throws from ToUpper.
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

            return "0";

        }

        /// <summary>
        /// Maps listed server codes to two-digit codes; any other code, including an empty one,
        /// becomes 14, the same as 306.
        /// </summary>
        private string ParseErrorCode(string strErrorCode)
        {
            switch (strErrorCode)
            { 
                case "303":
                    strErrorCode = "10";
                    break;
                case "304" :
                    strErrorCode = "11";
                    break;
                case "305" :
                    strErrorCode = "13";
                    break;
                case "306" :
                    strErrorCode = "14";
                    break;
                case "314" :
                    strErrorCode = "95";
                    break;
                case "310":
                    strErrorCode = "30";
                    break;
                default :
                    strErrorCode = "14";
                    break;
            }

            return strErrorCode;
        }

        /// <summary>
        /// Returns 2 only for the exact text DEBIT ACCOUNT and 1 for every other value. The match
        /// is case-sensitive, so a lower-case brand counts as unlisted and sets no brand.
        /// </summary>
        private string ParseCardType(string strCardType, ref string strCardName)
        {
            switch (strCardType)
            {
                case "DEBIT ACCOUNT":
                   strCardType = "2";
                   break;
                case "VISA":
                   strCardType = "1";
                   strCardName = "VISA";
                   break;
                case "MASTERCARD":
                   strCardType = "1";
                   strCardName = "MASTERCARD";
                   break;
                case "AMERICAN EXPRESS":
                   strCardType = "1";
                   strCardName = "AMERICAN EXPRESS";
                   break;
               case "DINERS CLUB":
                   strCardType = "1";
                   strCardName = "DINERS CLUB";
                   break;
               case "DISCOVER":
                   strCardType = "1";
                   strCardName = "DISCOVER";
                   break;
               case "JCB":
                   strCardType = "1";
                   strCardName = "JBC";
                   break;
               case "CHINA UNIONPAY":
                   strCardType = "1";
                   strCardName = "UNIONPAY";
                   break;
                default:
                   strCardType = "1";
                   break;
            }

            return strCardType;
        }

        private string ParseCardEntry(string strCardEntry)
        {
            switch (strCardEntry)
            {
                case "S":
                    strCardEntry = "S";
                    break;
                case "I":
                    strCardEntry = "C";
                    break;
                case "C":
                    strCardEntry = "T";
                    break;
                case "M":
                    strCardEntry = "M";
                    break;
                default:
                    strCardEntry = "0";
                    break;
            }

            return strCardEntry;
        }

        /// <summary>
        /// Same mapping as ParseCustLang but case-sensitive, so fra gives 0 here.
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
                default :
                    strLang = "0";
                    break;
            }


            return strLang;
        }
        /// <summary>
        /// Splits on '|' and numbers each non-empty piece from tag 602, stopping after three. For
        /// example, A||B|C|D gives 602A, 603B and 604C, each followed by a separator, and drops D.
        /// </summary>
        private string ParseHeader(string strHeader)
        {
            string strResult = string.Empty;
            string[] strTemp;
            int intIndex;
            int intValue = 602;

            strTemp = strHeader.Split(System.Convert.ToChar("|"));

            for (intIndex = 0; intIndex < strTemp.Length; intIndex++)
            {
                if (!string.IsNullOrEmpty(strTemp[intIndex]))
                {
                    strResult += System.Convert.ToString(intValue) + strTemp[intIndex] + FIELD_SEPARATOR;
                    intValue++;
                }

                if (intValue == 605) break;
            }


            return strResult; 
        }

        /// <summary>
        /// Same scheme as ParseHeader, starting at tag 708 and stopping after two pieces, 708 and
        /// 709.
        /// </summary>
        private string ParseFooter(string strFooter)
        {
            string strResult = string.Empty;
            string[] strTemp;
            int intIndex;
            int intValue = 708;

            strTemp = strFooter.Split(System.Convert.ToChar("|"));

            for (intIndex = 0; intIndex < strTemp.Length; intIndex++)
            {
                if (!string.IsNullOrEmpty(strTemp[intIndex]))
                {
                    strResult += System.Convert.ToString(intValue) + strTemp[intIndex] + FIELD_SEPARATOR;
                    intValue++;
                }


                if (intValue == 710) break;
            }


            return strResult;
        }

        /// <summary>
        /// Only code 0 counts as approved; the language test is exact, so any CustLang other than
        /// FRA, including an empty one, gives English text.
        /// </summary>
        private string GetResponseMsg(string strRespCode, string strCustLang)
        {
            string strResult = string.Empty;
            if (strRespCode == "0")
            {
                if (strCustLang == "FRA")
                {
                    strResult = "APPROUVÉ";
                }
                else
                {
                    strResult = "APPROVED";
                }
            }
            else
            {
                if (strCustLang == "FRA")
                {
                    strResult = "INCOMPLET";
                }
                else
                {
                    strResult = "INCOMPLETE";
                }
            }

            return strResult;
        }

        /// <summary>
        /// Runs on its own thread while the serial port stays open. Each frame from the device is
        /// acknowledged and forwarded, STX and ETX included, over one TCP connection. The server's
        /// reply is then written back with an LRC byte. Only one frame is handled at a time,
        /// because the loop blocks on the TCP receive. When the loop ends or fails, the finally
        /// block starts a new listener thread.
        /// </summary>
        private void startCommPortListener()
        {
            PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Start Comm port listener.");
            SerialPort objSerial = null;
            TcpClient objClient = new TcpClient();
            string strData = string.Empty;
            char cSTX = (char)0x02;
            char cETX = (char)0x03;
            char cACK = (char)0x06;
            char[] cArr = new char[1];
            byte[] bSend;

            byte[] bRecv = new byte[1024];

            int intReadHead;

            int intRecv = 0;

            int intInput;
            string strSvrIP = string.Empty;
            bool boolStop = true;


            try
            {


                // A bare number such as 3 becomes com3. Because the static field keeps the
                // rewritten name, it no longer parses as a number on restart and is left alone.
                if (int.TryParse(m_strCommPort, out intInput))
                {
                    m_strCommPort = "com" + m_strCommPort;
                }

                // 19200 baud, even parity, 7 data bits and one stop bit; the device must use the
                // same line settings.
                objSerial = new SerialPort(m_strCommPort, 19200, Parity.Even, 7, StopBits.One);
                objSerial.Open();

                PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Listen to Port: " + m_strCommPort);
                // 600000 ms, ten minutes, for both TCP send and receive.
                objClient.ReceiveTimeout = 600000;
                objClient.SendTimeout = 600000;


                // Keeps the last IPv4 address of the local host. With none, the thread logs and
                // returns, and the finally block still restarts it.
                foreach (IPAddress ipAddress in Dns.GetHostEntry(string.Empty).AddressList)
                {
                    if (ipAddress.AddressFamily == AddressFamily.InterNetwork)
                    {
                        strSvrIP = ipAddress.ToString();
                    }
                }
                if (strSvrIP != string.Empty)
                {


                    objClient.Connect(strSvrIP, m_intSvrPort);
                }
                else
                {
                    PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "Local IP address not found.");
                    return;
                }



                do
                {
                    // Polls every 200 ms while idle; bytes that arrive before an STX are read one
                    // at a time and dropped.
                    if (objSerial.BytesToRead > 0)
                    {


                        objSerial.Read(cArr, 0, 1);

                        if (cArr[0] == cSTX)
                        {
                            strData = string.Empty;
                            strData += System.Convert.ToString(cArr[0]);
                            // Reads one byte at a time until ETX; with the default infinite read
                            // timeout, a frame without ETX keeps the thread here.
                            do
                            {

                                objSerial.Read(cArr, 0, 1);
                                strData += System.Convert.ToString(cArr[0]);

                            } while (cArr[0] != cETX && cArr[0] != cETX);

                            // Reads and discards at most one byte following ETX. The polls have no
                            // sleep, so a byte that arrives later is left for the outer loop,
                            // which drops it unless it is STX.
                            for (intReadHead = 0; intReadHead < 500; intReadHead++)
                            {
                                if (objSerial.BytesToRead > 0)
                                {
                                    objSerial.Read(cArr, 0, 1);
                                    break;
                                }
                            }

                            // ACK goes out before the server is contacted, so it only confirms
                            // that the frame was received.
                            objSerial.Write(System.Convert.ToString(cACK));

                            if (strData.Length > 0)
                            {
                                PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "strData: " + strData);
                                bSend = ClientEncoding.GetBytes(strData);

                                if (!objClient.Connected)
                                {
                                   
                                    objClient.Connect(strSvrIP, m_intSvrPort);
                                }

                                    objClient.Client.Send(bSend);

                                    // With HeartBeat on, a helper thread writes a query byte to
                                    // the device every five seconds while this thread waits on
                                    // Receive; clearing boolHeartBeat afterwards ends the helper
                                    // within about 200 ms.
                                    if (m_boolIniHB)
                                    {
                                        boolHeartBeat = true;
                                        Thread objTh = new Thread(() => HeartBeat(objSerial));
                                        objTh.Start();
                                    }

                                    // Blocks for up to the ten-minute receive timeout; a timeout
                                    // throws and leads into the catch block.
                                    intRecv = objClient.Client.Receive(bRecv);
                                    boolHeartBeat = false;
                                    strData = ClientEncoding.GetString(bRecv, 0, intRecv);

                                    // Only bytes already waiting are drained; the reply is treated
                                    // as complete at the first moment nothing more is available.
                                    if (objClient.Client.Available > 0)
                                    {
                                        do
                                        {
                                            PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "StrData: " + strData);
                                            intRecv = objClient.Client.Receive(bRecv);
                                            if (intRecv > 0)
                                            {
                                                strData += ClientEncoding.GetString(bRecv, 0, intRecv);
                                            }
                                        } while (intRecv > 0 && objClient.Client.Available > 0);
                                    }

                                    PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.DEBUG, "StrData: " + strData);
                                    // STX is added in front and ETX at the end when either is
                                    // missing, so the device receives a framed message.
                                    if (strData.IndexOf(cSTX) == -1)
                                    {
                                        strData = System.Convert.ToString(cSTX) + strData;
                                    }

                                    if (strData.IndexOf(cETX) == -1)
                                    {
                                        strData = strData + System.Convert.ToString(cETX);
                                    }

                                    // Waits 500 ms before answering the device.
                                    System.Threading.Thread.Sleep(500);
                                    if (m_boolASCII)
                                    {
                                        strData = OutputEncoding.GetString(OutputEncoding.GetBytes(strData));
                                    }
                                    // The LRC is computed on the final text, after the ASCII
                                    // conversion, so it covers the characters actually written.
                                    // For example, STX A ETX gives 0x41 XOR 0x03 = 0x42.
                                    objSerial.Write(strData + OutputEncoding.GetString( new byte[] { GetLRC(strData) }));

                                    strData = string.Empty;
                                

                            }
                        }
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(200);
                    }

                    cArr = new char[1];




                } while (objSerial.IsOpen);

                objSerial.Close();
                objSerial.Dispose();
                objSerial = null;
            }
            catch (Exception e)
            {
                // On any failure, the heartbeat is stopped and, if the port is open, an STX 110
                // ETX frame is sent to the device.
                boolHeartBeat = false;
                if (objSerial.IsOpen)
                {
                    objSerial.Write(System.Convert.ToString(cSTX) + "110" + System.Convert.ToString(cETX) + ClientEncoding.GetString( new byte[] { GetLRC(strData) }));
                }
                PayLTool.PayLLogger.WriteLog(PayLLogger.LogType.ERROR, e);
            }
            finally
            {
                if (objSerial != null)
                {
                    if (objSerial.IsOpen)
                    {
                        objSerial.Close();
                    }

                    objSerial.Dispose();
                    objSerial = null;
                }


                if (objClient.Connected)
                {
                    objClient.Close();
                }

                // boolStop is never set false, so the listener always restarts one second after it
                // stops, including after a failed port open or a missing IPv4 address.
                if (boolStop)
                {
                    PayLTool.PayLLogger.WriteDebugMsg("Restart Comm port thread");
                    System.Threading.Thread.Sleep(1000);
                    System.Threading.Thread objTh = new System.Threading.Thread(startCommPortListener);
                    objTh.Start();
                }



            }

        }



        

        /// <summary>
        /// The first query goes out five seconds after start and then every five seconds, and the
        /// flag is checked every 200 ms. A failed write clears boolHeartBeat and ends the loop. The
        /// method always returns true, and the thread lambda discards the value.
        /// </summary>
        private bool HeartBeat(SerialPort objSerial)
        {
            byte[] bQuery = { 0x11};

            DateTime dtHeartBeat = DateTime.Now;
            while (true)
            {
                if (dtHeartBeat.AddSeconds(5) <= DateTime.Now)
                {
                    try
                    {
                        PayLTool.PayLLogger.WriteDebugMsg("Heartbeat");
                        objSerial.Write(ClientEncoding.GetString(bQuery));
                        dtHeartBeat = DateTime.Now;
                    }
                    catch (Exception ex)
                    {
                        PayLTool.PayLLogger.WriteDebugMsg("Heartbeat quit");
                        boolHeartBeat = false;
                        return true;
                    }
                }

                System.Threading.Thread.Sleep(200);

                if (!boolHeartBeat)
                {
                    break;
                }
            }

            return true;
        }

        /// <summary>
        /// XOR of every character after the first, so a leading STX is excluded and ETX is
        /// included; an empty or one-character string gives 0. A character above 255 makes
        /// Convert.ToByte throw an OverflowException.
        /// </summary>
        private byte GetLRC(string strData)
        {
            byte bTemp;
            bTemp=0;
            for (int i = 1; i < strData.Length; i++)
            {
                bTemp ^= System.Convert.ToByte(strData[i]);
            }

            return bTemp;
        }
    }
}
