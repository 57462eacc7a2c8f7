using System;
using System.IO;
using PayLTool;
using ZenbeVia;

namespace BelriRen
{
    /// <summary>
    /// Converter for POS systems that exchange the service's own &lt;TRANS&gt; request as a file:
    /// the request comes in on the port as the file holds it, goes to the service with the POS's
    /// address added, and the service's reply comes back on the connection. When FileDropPath is
    /// set, the reply is also written there as &lt;REQ_TRANS_ID&gt;.xml for the POS to pick up.
    /// </summary>
    class Converter_FileDrop : AbstractConverter
    {
        /// <summary>The folder that receives the replies (Renvolia.ini FileDropPath).</summary>
        internal static string FileDropPath = string.Empty;

        private const string TRANS_START = "<TRANS>";
        private const string TRANS_END = "</TRANS>";

        public Converter_FileDrop(string Pm3host, int Pm3Port)
            : base(Pm3host, Pm3Port)
        {
        }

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
            get { return TRANS_START + "<TransRespCode>" + BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.ProcessTimeOut) + "</TransRespCode><TransRespMsg>Time out</TransRespMsg>" + TRANS_END; }
            set { throw new NotSupportedException(); }
        }

        public override string FromInputMessage(string MsgReq, ref RoutingInfo ClInfo, ref string OrigAmt)
        {
            int intStart = MsgReq.ToUpper().IndexOf(TRANS_START);
            int intEnd = MsgReq.ToUpper().IndexOf(TRANS_END);
            if (intStart < 0 || intEnd < intStart)
            {
                throw new Exception(TRANS_START + "<TransRespCode>" + BeldeTra.ResponseCodeUtils.GetValue(BeldeTra.ResponseCodes.MessageFormatInvalid) + "</TransRespCode><TransRespMsg>Invalid data format</TransRespMsg>" + TRANS_END);
            }
            string strTrans = MsgReq.Substring(intStart, intEnd - intStart);
            OrigAmt = MsgTool.GetXMLTagValue(strTrans, "AMOUNT");
            if (string.IsNullOrEmpty(MsgTool.GetXMLTagValue(strTrans, "IP_ADDRESS")))
            {
                strTrans += "<IP_ADDRESS>" + ClInfo.SourceIP + "</IP_ADDRESS>";
            }
            return strTrans + TRANS_END;
        }

        public override string ToOutputMessage(string Paymt3Msg, RoutingInfo ClInfo, string OrigAmt)
        {
            if (!string.IsNullOrEmpty(FileDropPath))
            {
                string strId = MsgTool.GetXMLTagValue(Paymt3Msg, "reqtransid");
                if (string.IsNullOrEmpty(strId))
                {
                    strId = DateTime.Now.ToString("yyyyMMddHHmmssfff");
                }
                Directory.CreateDirectory(FileDropPath);
                File.WriteAllText(Path.Combine(FileDropPath, strId + ".xml"), Paymt3Msg);
                PayLLogger.WriteDebugMsg("Reply dropped in " + Path.Combine(FileDropPath, strId + ".xml"));
            }
            return Paymt3Msg;
        }
    }
}
