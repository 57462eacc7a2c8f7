/*
 * Converts a client's XML payment request into a TRANS request for the payment host, and converts
 * the host's XML reply back into a PLResponse document for the client. FromInputMessage reads the
 * request tags and maps the command to an action code. It also fills location and register on the
 * caller's RoutingInfo when they are missing, and turns the amount into whole cents.
 * ToOutputMessage reads the reply tags and builds either an approval body, with each receipt split
 * into numbered line tags by TransformReceipt, or an error body. The input markers are empty, the
 * output markers wrap every reply, and every marker setter throws NotSupportedException.
 */
using System;
using PayLTool;
using ZenbeVia;

namespace BelriRen
{
    class Converter_Precidia : AbstractConverter
    {
        /// <summary>
        /// Used as the location, together with the register default below, when neither RoutingInfo
        /// nor a long enough ClientMAC supplies one.
        /// </summary>
        string m_strDefaultLocCode = string.Empty;
        string m_strDefaultRegCode = string.Empty;

        public Converter_Precidia()
        {
        }

        public Converter_Precidia(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
        }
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
        /// <summary>
        /// These two output markers wrap every reply built by ToOutputMessage and TimeOutError, so
        /// changing them changes the root element of each response.
        /// </summary>
        public override string OutputMsgEndIndicator
        {
            get
            {
                return "</PLResponse>";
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
                return "<PLResponse>";
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        /// <summary>
        /// Uses the same XML declaration and PLResponse wrapper as ToOutputMessage, with ErrorCode
        /// -1, so a time-out reads like any other error reply.
        /// </summary>
        public override string TimeOutError
        {
            get
            {
                return @"<?xml version=""1.0"" standalone=""yes""?>" + OutputMsgStartIndicator + @"<ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText>" + OutputMsgEndIndicator;
            }
            set
            {
                throw new NotSupportedException();
            }
        }
        /// <summary>
        /// ClInfo is passed by ref, so a location and register chosen here persist for the caller;
        /// OrigAmt is left unchanged.
        /// </summary>
        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            string strCashier = MsgTool.GetXMLTagValue(MsgReq, "ClientId");
            string strTransId = MsgTool.GetXMLTagValue(MsgReq, "Id");
            string strCommand = MsgTool.GetXMLTagValue(MsgReq, "Command");
            string strAmount = MsgTool.GetXMLTagValue(MsgReq, "Amount");
            string strClientMac = MsgTool.GetXMLTagValue(MsgReq, "ClientMAC");
            string strRecNum = MsgTool.GetXMLTagValue(MsgReq, "RecNum");

            // The command match ignores case through ToUpper, so "ccsale" and "CCSale" both map to
            // action code 00.
            if (strCommand.ToUpper() == "CCSALE")
            {
                strCommand = "00";
            }
            else if (strCommand.ToUpper() == "CCREFUND")
            {
                strCommand = "10";
            }
            else if (strCommand.ToUpper() == "CCVOID")
            {
                strCommand = "30";
            }
            else
            {
                // Any other command stops the conversion with an exception whose message is an
                // ErrorCode -1 fragment that contains the whole request.
                throw new Exception("<ErrorCode>-1</ErrorCode><ResultText>Unreconized command code: " + MsgReq + "</ResultText>");
            }

            // Both fields are overwritten together whenever either one is missing. For example,
            // ClientMAC "ABCD1234" gives location "ABCD" and register "1234"; a MAC shorter than 8
            // characters uses the defaults instead.
            if (string.IsNullOrEmpty(ClInfo.Loc) || string.IsNullOrEmpty(ClInfo.Register))
            {
                if (!string.IsNullOrEmpty(strClientMac) && strClientMac.Length >= 8)
                {
                    ClInfo.Loc = strClientMac.Substring(0, 4);
                    ClInfo.Register = strClientMac.Substring(4, 4);
                }
                else
                {
                    ClInfo.Loc = m_strDefaultLocCode;
                    ClInfo.Register = m_strDefaultRegCode;
                }
            }

            decimal dclTemp;
            // The amount is parsed with the invariant culture and truncated to whole cents:
            // "12.345" becomes 1234 and "1,234.50" becomes 123450. A missing or unparsable amount
            // becomes "0", and cents beyond the int range make the cast throw OverflowException.
            if (decimal.TryParse(strAmount, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out dclTemp))
            {
                strAmount = ((int)(dclTemp * 100)).ToString();
            }
            else
            {
                strAmount = "0";
            }

            // A void refers to the earlier record number and sends no location, register or IP. A
            // sale or refund sends the request id and the routing details instead.
            if (strCommand == "30")
            {
                return "<TRANS>"
                + "<REQUEST_TYPE>00</REQUEST_TYPE>"
                + "<ACTION_TYPE>30</ACTION_TYPE>"
                + "<TRANS_ID_TO_VOID>" + System.Security.SecurityElement.Escape(strRecNum) + "</TRANS_ID_TO_VOID>"
                + "<AMOUNT>" + strAmount + "</AMOUNT>"
                + "<CASHIER>" + System.Security.SecurityElement.Escape(strCashier) + "</CASHIER>"
                + "</TRANS>";
            }
            else
            {
                return "<TRANS>"
                + "<REQUEST_TYPE>00</REQUEST_TYPE>"
                + "<ACTION_TYPE>" + strCommand + "</ACTION_TYPE>"
                + "<REQ_TRANS_ID>" + System.Security.SecurityElement.Escape(strTransId) + "</REQ_TRANS_ID>"
                + "<AMOUNT>" + strAmount + "</AMOUNT>"
                + "<LOCATION>" + System.Security.SecurityElement.Escape(ClInfo.Loc) + "</LOCATION>"
                + "<REGISTER>" + System.Security.SecurityElement.Escape(ClInfo.Register) + "</REGISTER>"
                + "<CASHIER>" + System.Security.SecurityElement.Escape(strCashier) + "</CASHIER>"
                + "<IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS>"
                + "</TRANS>";
            }
        }
        /// <summary>
        /// Code 0 builds an approval, code 999 is logged and then aborts the current thread so that
        /// nothing is returned, and any other code is passed through as an error; ClInfo and
        /// OrigAmt are not read.
        /// </summary>
        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            string strPayLinqTransId = MsgTool.GetXMLTagValue(Paymt3Msg, "PAYLinqTransId");
            string strTransRespCode = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode");
            string strTransRespMsg = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespMsg");
            string strProviderTransID = MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID");
            string strCardNo = MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo");
            string strCardCode = MsgTool.GetXMLTagValue(Paymt3Msg, "CardCode");
            string strCardType = MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
            string strAmount = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount");
            string strCustRecpt = MsgTool.GetXMLTagValue(Paymt3Msg, "CustomerReceipt");
            string strMerchRecpt = MsgTool.GetXMLTagValue(Paymt3Msg, "MerchantReceipt");
            string strCardEntryMode = MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode").ToUpper();
            string strTipAmt = MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");

            string strMessage = string.Empty;
            if (strTransRespCode == "0")
            {
                if (string.IsNullOrEmpty(strTipAmt))
                {
                    strTipAmt = "0";
                }
                strMessage += "<Result>APPROVED</Result>";
                strMessage += "<ResultText>APPROVAL</ResultText>";
                strMessage += "<Authorization>" + strProviderTransID + "</Authorization>";
                strMessage += "<CardNumber>" + strCardNo + "</CardNumber>";
                strMessage += "<CardType>" + strCardCode + "</CardType>";
                // ProcessedAmount arrives in cents and is divided by 100, so "1234" gives 12.34.
                // decimal.Parse uses the current culture and throws if the tag is empty.
                strMessage += "<AuthAmt>" + (decimal.Parse(strAmount) / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) + "</AuthAmt>";
                strMessage += "<RecNum>"+ strPayLinqTransId +"</RecNum>";
                // Each receipt gets two lines of 38 spaces above and below it before being split
                // into numbered line tags, so a three-line receipt yields tags Receipt1 to
                // Receipt7.
                strMessage += "<ReceiptCustomer>" + TransformReceipt("".PadLeft(38) + "\r\n"
                + "".PadLeft(38) + "\r\n"
                + strCustRecpt + "\r\n" + "".PadLeft(38) + "\r\n" + "".PadLeft(38) + "\r\n") + "</ReceiptCustomer>";

                strMessage += "<Receipt>" + TransformReceipt("".PadLeft(38) + "\r\n"
                + "".PadLeft(38) + "\r\n"
                + strMerchRecpt + "\r\n" + "".PadLeft(38) + "\r\n" + "".PadLeft(38) + "\r\n") + "</Receipt>";
            }
            else if (strTransRespCode == "999")
            {
                PayLLogger.WriteDebugMsg("strTransRespCode: " + strTransRespCode);
                System.Threading.Thread.CurrentThread.Abort();
            }
            else
            {
                // The host's response code and message are copied as-is into ErrorCode and
                // ResultText.
                strMessage += "<ErrorCode>" + strTransRespCode + "</ErrorCode>";
                strMessage += "<ResultText>" + strTransRespMsg + "</ResultText>";
            }

            return @"<?xml version=""1.0"" standalone=""yes""?>" + OutputMsgStartIndicator + strMessage + OutputMsgEndIndicator;
        }

        /// <summary>
        /// Wraps each line in a tag numbered from 1, for example "A\r\nB" becomes
        /// &lt;Receipt1&gt;A&lt;/Receipt1&gt;&lt;Receipt2&gt;B&lt;/Receipt2&gt;. Peek ends the loop
        /// at the end of the text, so a trailing line break adds no empty tag.
        /// </summary>
        private string TransformReceipt(string sReceipt)
        {
            using (System.IO.StringReader readStr = new System.IO.StringReader(sReceipt))
            {
                string strNew = string.Empty;
                int intLineCount = 1;
                while (readStr.Peek() != -1)
                {
                    strNew += "<Receipt" + intLineCount.ToString() + ">" + readStr.ReadLine()
                    + "</Receipt" + intLineCount.ToString() + ">";
                    intLineCount++;
                }
                return strNew;
            }
        }
    }
}
