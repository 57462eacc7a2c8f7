/*
 * Translates between PAX-framed messages and the service's TRANS XML. FromInputMessage cuts the
 * span from the first STX to the first ETX into FS-separated fields, maps the transaction type to
 * an action type and builds the XML. It also keeps the transaction type and ECR reference in
 * instance fields, and ToOutputMessage echoes them later, so it must run first on the same
 * instance. ToOutputMessage maps TransRespCode to a six-digit result and packs the reply's tags
 * into caret-separated subfields. Frame builds every outgoing message, including the error replies
 * thrown as exception text and the timeout reply.
 */
using System;
using System.Security;
using System.Text;
using PayLTool;
using ZenbeVia;

namespace BelriRen
{
    /// <summary>
    /// Converter for POS systems that drive a PAX terminal over TCP: the listener acknowledges each
    /// connection with ACK, the POS sends STX, fields separated by FS, ETX and an LRC (the XOR of
    /// every byte after STX up to and including ETX), and the reply comes back framed the same way.
    /// Request T00 (credit): command, version, transaction type (01 sale, 02 return, 16/17/18 void),
    /// amount information (amount^tip^... in cents), account information, trace information
    /// (ECR reference^invoice^auth code^original reference). Reply T01: status, command, version,
    /// result code, result text, host information (host code^host text^auth code^reference),
    /// transaction type, amount information, account information (card^entry mode^expiry^...),
    /// trace information (transaction number^ECR reference^time).
    /// </summary>
    class Converter_PAX : AbstractConverter
    {
        private const char STX = (char)0x02;
        private const char ETX = (char)0x03;
        private const char FS = (char)0x1C;
        /// <summary>
        /// Separates subfields inside one FS field, as in amount^tip or
        /// reference^invoice^auth^original.
        /// </summary>
        private const string SUB = "^";
        private const string VERSION = "1.28";

        /// <summary>
        /// Result codes for the T01 reply; ToOutputMessage picks one, and any service code it does
        /// not recognise becomes RESULT_FORMATERROR.
        /// </summary>
        private const string RESULT_OK = "000000";
        private const string RESULT_DECLINED = "000100";
        private const string RESULT_TIMEOUT = "100001";
        private const string RESULT_ABORTED = "100002";
        private const string RESULT_FORMATERROR = "100003";
        private const string RESULT_UNSUPPORTED = "100004";

        /// <summary>
        /// FromInputMessage sets these from the request's transaction type and ECR reference, and
        /// ToOutputMessage reads them back, so a reply carries the values of the last request
        /// parsed on this instance.
        /// </summary>
        private string m_strTransType = string.Empty;
        private string m_strEcrRef = string.Empty;

        public Converter_PAX(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
        }

        public override Encoding ClientEncoding
        {
            // ISO-8859-1 maps each character to one byte from 0 to 255, so the control characters
            // and the LRC, which Frame stores as a char up to 0xFF, pass through unchanged in both
            // directions.
            get { return Encoding.GetEncoding("iso-8859-1"); }
        }

        /// <summary>
        /// All four indicators are empty because FromInputMessage finds the frame by searching for
        /// STX and ETX itself; the setters throw because the values are fixed.
        /// </summary>
        public override string InputMsgStartIndicator
        {
            get { return ""; }
            set { throw new NotSupportedException(); }
        }

        public override string InputMsgEndIndicator
        {
            get { return ""; }
            set { throw new NotSupportedException(); }
        }

        public override string OutputMsgStartIndicator
        {
            get { return ""; }
            set { throw new NotSupportedException(); }
        }

        public override string OutputMsgEndIndicator
        {
            get { return ""; }
            set { throw new NotSupportedException(); }
        }

        public override string TimeOutError
        {
            // Built like any reply, e.g. STX 0 FS T01 FS 1.28 FS 100001 FS TIMEOUT ETX, then the
            // LRC.
            get { return Frame("T01", RESULT_TIMEOUT, "TIMEOUT"); }
            set { throw new NotSupportedException(); }
        }

        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            // Only the first STX and the first ETX count; text outside them, including the
            // trailing LRC, is not read.
            int intStx = MsgReq.IndexOf(STX);
            int intEtx = MsgReq.IndexOf(ETX);
            if (intStx < 0 || intEtx < intStx)
            {
                // The exception text is itself a complete framed T01 reply carrying the
                // format-error result.
                throw new Exception(Frame("T01", RESULT_FORMATERROR, "DATA FORMAT ERROR"));
            }
            // Field order: 0 command, 1 version, 2 transaction type, 3 amount information, 4
            // account information, 5 trace information; field 4 is not read.
            string[] strFields = MsgReq.Substring(intStx + 1, intEtx - intStx - 1).Split(FS);
            if (strFields[0] != "T00")
            {
                // The reply command echoes the request's command with its last character set to 1,
                // so A00 becomes A01; a command that is not three characters long gets T01.
                throw new Exception(Frame(strFields[0].Length == 3 ? strFields[0].Substring(0, 2) + "1" : "T01", RESULT_UNSUPPORTED, "UNSUPPORTED TRANS"));
            }

            string strAction;
            // Field returns an empty string for a missing field, so a request that is too short
            // falls to the default case and is refused as unsupported.
            m_strTransType = Field(strFields, 2);
            // PAX type to ACTION_TYPE: 01 (sale) gives 00, 02 (return) gives 10, and all three
            // void types give 30.
            switch (m_strTransType)
            {
                case "01":
                    strAction = "00";
                    break;
                case "02":
                    strAction = "10";
                    break;
                case "16":
                case "17":
                case "18":
                    strAction = "30";
                    break;
                default:
                    throw new Exception(Frame("T01", RESULT_UNSUPPORTED, "UNSUPPORTED TRANS"));
            }

            // Splitting an empty field still yields one empty element, so index 0 exists even when
            // the amount or trace field is missing.
            string[] strAmounts = Field(strFields, 3).Split('^');
            string[] strTrace = Field(strFields, 5).Split('^');
            // The first amount subfield, in cents, is passed on unchanged; e.g. 1250^0 sends
            // AMOUNT 1250.
            OrigAmt = strAmounts[0];
            m_strEcrRef = strTrace[0];
            PayLLogger.WriteDebugMsg("PAX " + m_strTransType + " amount " + OrigAmt + " ref " + m_strEcrRef);

            // A void names the original by the fourth trace subfield; e.g. trace R7^INV2^A11^9001
            // voids 9001 under REQ_TRANS_ID R7. With fewer than four subfields, TRANS_ID_TO_VOID
            // is empty.
            if (strAction == "30")
            {
                // SecurityElement.Escape turns characters such as < and & in POS values into XML
                // entities, so they cannot change the TRANS structure.
                return "<TRANS>"
                + "<REQUEST_TYPE>00</REQUEST_TYPE>"
                + "<ACTION_TYPE>30</ACTION_TYPE>"
                + "<REQ_TRANS_ID>" + SecurityElement.Escape(m_strEcrRef) + "</REQ_TRANS_ID>"
                + "<TRANS_ID_TO_VOID>" + SecurityElement.Escape(strTrace.Length > 3 ? strTrace[3] : string.Empty) + "</TRANS_ID_TO_VOID>"
                + "<AMOUNT>" + SecurityElement.Escape(OrigAmt) + "</AMOUNT>"
                + "<IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS>"
                + "</TRANS>";
            }
            // Sale and return send empty LOCATION and REGISTER elements.
            return "<TRANS>"
            + "<REQUEST_TYPE>00</REQUEST_TYPE>"
            + "<ACTION_TYPE>" + strAction + "</ACTION_TYPE>"
            + "<REQ_TRANS_ID>" + SecurityElement.Escape(m_strEcrRef) + "</REQ_TRANS_ID>"
            + "<AMOUNT>" + SecurityElement.Escape(OrigAmt) + "</AMOUNT>"
            + "<LOCATION></LOCATION>"
            + "<REGISTER></REGISTER>"
            + "<IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS>"
            + "</TRANS>";
        }

        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            string strRespCode = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespCode");
            string strRespMsg = MsgTool.GetXMLTagValue(Paymt3Msg, "TransRespMsg");
            string strResult;
            // Codes are compared as decimal strings of the enum values; a missing TransRespCode
            // reads as empty and falls through to RESULT_FORMATERROR.
            if (strRespCode == ((int)ProcessorResponseCode.Approved).ToString())
            {
                strResult = RESULT_OK;
                // An approval always reports OK, whatever text the service sent.
                strRespMsg = "OK";
            }
            else if (strRespCode == ((int)ProcessorResponseCode.Declined).ToString())
            {
                strResult = RESULT_DECLINED;
            }
            else if (strRespCode == ((int)ProcessorResponseCode.UserCancel).ToString())
            {
                strResult = RESULT_ABORTED;
            }
            else if (strRespCode == ((int)BeldeTra.ResponseCodes.RequestTypeNotSuport).ToString())
            {
                strResult = RESULT_UNSUPPORTED;
            }
            else if (strRespCode == ((int)BeldeTra.ResponseCodes.ProcessTimeOut).ToString())
            {
                strResult = RESULT_TIMEOUT;
            }
            else
            {
                strResult = RESULT_FORMATERROR;
            }

            // Host information is the host response code, host message, provider transaction id
            // and service transaction id, joined by ^.
            string strHost = MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseCode") + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "HostResponseMsg") + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "ProviderTransID") + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "PAYLinqTransId");
            string strAmount = MsgTool.GetXMLTagValue(Paymt3Msg, "ProcessedAmount") + SUB + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "TipAmt");
            // The card type comes after four empty subfields, in the seventh position.
            string strAccount = MsgTool.GetXMLTagValue(Paymt3Msg, "CardNo") + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "cardentrymode") + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "CardExpDt") + SUB + SUB + SUB + SUB
                + MsgTool.GetXMLTagValue(Paymt3Msg, "CardTypeUsed");
            // Trace information is the service transaction id, the request's ECR reference and the
            // local time as yyyyMMddHHmmss.
            string strTrace = MsgTool.GetXMLTagValue(Paymt3Msg, "PAYLinqTransId") + SUB
                + m_strEcrRef + SUB + DateTime.Now.ToString("yyyyMMddHHmmss");

            // The transaction type echoes the one FromInputMessage stored from the request.
            return Frame("T01", strResult, strRespMsg, strHost, m_strTransType, strAmount, strAccount, strTrace);
        }

        private static string Field(string[] fields, int index)
        {
            // An index past the end reads as an empty string instead of throwing.
            return index < fields.Length ? fields[index] : string.Empty;
        }

        /// <summary>STX, status 0, command, version, the fields, ETX and the LRC.</summary>
        private static string Frame(string strCommand, params string[] fields)
        {
            StringBuilder sb = new StringBuilder();
            // Status is always 0 in frames built here; the version follows the command.
            sb.Append(STX).Append('0').Append(FS).Append(strCommand).Append(FS).Append(VERSION);
            foreach (string f in fields)
            {
                sb.Append(FS).Append(f);
            }
            sb.Append(ETX);
            byte lrc = 0;
            // Starts at index 1 to skip STX and runs through ETX; e.g. if those bytes XOR to 0x41,
            // the frame ends with the character A.
            for (int i = 1; i < sb.Length; i++)
            {
                lrc ^= (byte)sb[i];
            }
            // The LRC is appended as a char of the same value, which ClientEncoding writes as one
            // byte.
            return sb.Append((char)lrc).ToString();
        }
    }
}
