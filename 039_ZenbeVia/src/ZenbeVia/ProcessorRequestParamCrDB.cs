using System;
using System.Xml;

namespace ZenbeVia
{
    /// <summary>
    /// Request Entity class for MSG Transaction 
    /// </summary>
    public struct ProcessorRequestParamCrDB
    {
        /// <summary>
        /// Request Message Identified No e.g. POS Invoice No 
        /// </summary>
        public string MessageIdentifier;
        /// <summary>
        /// Transaction Amount
        /// </summary>
        public string Amount;
        /// <summary>
        /// Transaction Type<para />
        /// ACTION_PURCHASE<para />
        /// ACTION_INCREMENT<para />
        /// ACTION_FORCEAUTH<para />
        /// ACTION_TIP_ADJUST<para />
        /// ACTION_REFUND<para />
        /// ACTION_REFUND_FORCE<para />
        /// ACTION_REFUND_CASHBACK<para />
        /// ACTION_TOKENIZE<para />
        /// ACTION_BALANCE_INQ<para />
        /// ACTION_HISTORY_INQ<para />
        /// ACTION_TRANS_INQ<para />
        /// ACTION_TRANS_UPDATE_POS_TRNNO<para />
        /// ACTION_TERM_INIT<para />
        /// ACTION_TERM_PING<para />
        /// ACTION_TERM_GETTERMINALLOG<para />
        /// ACTION_TERM_GET_BATCH_TOTALS<para />
        /// ACTION_REVERSAL<para />
        /// ACTION_CLOSE_BATCH_AUTO<para />
        /// ACTION_CLOSE_TERM<para />
        /// ACTION_CLOSE_PROC<para />
        /// ACTION_CLOSE_BATCHCLOSE<para />
        /// ACTION_CLOSE_BATCHCLOSEALL<para />
        /// ACTION_ACK<para />
        /// ACTION_GET_LAST_TRANS<para />
        /// ACTION_GET_LAST_RENVOLIA_TRANS<para />
        /// ACTION_VOID<para />
        /// ACTION_VOID_LAST_TERMINAL_TRANS<para />
        /// ACTION_ACTIVATE_MULTI<para />
        /// ACTION_ACTIVATE<para />
        /// ACTION_PURCHASE_PREAUTH<para />
        /// ACTION_PURCHASE_PREAUTHCOMMIT<para />
        /// ACTION_PURCHASE_PREAUTHCANCEL<para />
        /// MSGConstant.ACTION_VIPCARD_ADDREWARD<para />
        /// MSGConstant.ACTION_VIPCARD_SUBTRACTREWARD<para />
        /// </summary>
        public string Action;
        /// <summary>
        /// Transaction Type<para />
        /// </summary>
        public string VoidOrigTransType;
        /// <summary>
        /// Authorization code of the original transaction to void
        /// </summary>
        public string VoidOrigAthCode;
        /// <summary>
        /// Invoice no of the original transaction to void
        /// </summary>
        public string VoidOrigInvoiceNo;
        /// <summary>
        /// Gets or sets the transaction time out reject the transaction.
        /// //if user set this try  value,than it have prority for TransTo value. otherwise send try value as null
        /// </summary>
        public string TransTO;
        /// <summary>
        /// MessageConstant.PORT_RS232
        /// MessageConstant.PORT_LAN
        /// MessageConstant.PORT_USB
        /// </summary>
        public string SerialPort;
        /// <summary>
        /// This field and the next two are sent and read as plain tags with the same names.
        /// </summary>
        public string CompType;
        public string LogComm;
        public string Version;
        /// <summary>
        /// A struct field, so it is never null, and SerializeRequest calls it without a check.
        /// </summary>
        public ProcessorRequestParamCrDBCustomParam CustomValue;
         
        /// <summary>
        /// Serialize request based on <see cref="ProcessorRequestParamCrDB"/>
        /// </summary>
        /// <returns>Serialized XML Request Message</returns>
        public string SerializeRequest()
        { 
            // Every tag is written even when empty. CustomParam is filled from CustomValue's own
            // serializer and nested inside ReqInfo.
            return "<ReqInfo>" +
                    "<MessageIdentifier>" + ((string.IsNullOrEmpty(this.MessageIdentifier) == true) ? string.Empty : this.MessageIdentifier.ToString()) + "</MessageIdentifier>" +
                    "<Amount>" + ((string.IsNullOrEmpty(this.Amount) == true) ? string.Empty : this.Amount.ToString()) + "</Amount>" +
                    "<Action>" + ((string.IsNullOrEmpty(this.Action) == true) ? string.Empty : this.Action.ToString()) + "</Action>" +
                    "<TransTO>" + ((string.IsNullOrEmpty(this.TransTO) == true) ? string.Empty : this.TransTO.ToString()) + "</TransTO>" +
                    "<VoidOrigTransType>" + ((string.IsNullOrEmpty(this.VoidOrigTransType) == true) ? string.Empty : this.VoidOrigTransType.ToString()) + "</VoidOrigTransType>" +
                    "<VoidOrigAthCode>" + ((string.IsNullOrEmpty(this.VoidOrigAthCode) == true) ? string.Empty : this.VoidOrigAthCode.ToString()) + "</VoidOrigAthCode>" +
                    "<VoidOrigInvoiceNo>" + ((string.IsNullOrEmpty(this.VoidOrigInvoiceNo) == true) ? string.Empty : this.VoidOrigInvoiceNo.ToString()) + "</VoidOrigInvoiceNo>" +
                    "<CompType>" + ((string.IsNullOrEmpty(this.CompType) == true) ? string.Empty : this.CompType.ToString()) + "</CompType>" +
                    "<LogComm>" + ((string.IsNullOrEmpty(this.LogComm) == true) ? string.Empty : this.LogComm.ToString()) + "</LogComm>" +
                    "<SerialPort>" + ((string.IsNullOrEmpty(this.SerialPort) == true) ? string.Empty : this.SerialPort.ToString()) + "</SerialPort>" +
                    "<Version>" + ((string.IsNullOrEmpty(this.Version) == true) ? string.Empty : this.Version.ToString()) + "</Version>" +
                    "<CustomParam>" + this.CustomValue.SerializeToXML().ToString() + "</CustomParam>" +
                    "</ReqInfo>";
        }
         
             
        /// <summary>
        /// Xml Request to Instance/Object  
        /// </summary>
        /// <param name="Param">XML Request</param>
        public void DeSerializeXMLRequest(string Param)
        {
            // Reads each tag by name, so tag order in the message does not matter.
            this.MessageIdentifier = MsgTool.GetXMLTagValue(Param, "MessageIdentifier");
            this.Amount = MsgTool.GetXMLTagValue(Param, "Amount");
            this.Action = MsgTool.GetXMLTagValue(Param, "Action");
            this.VoidOrigTransType = MsgTool.GetXMLTagValue(Param, "VoidOrigTransType");
            this.VoidOrigAthCode = MsgTool.GetXMLTagValue(Param, "VoidOrigAthCode");
            this.VoidOrigInvoiceNo = MsgTool.GetXMLTagValue(Param, "VoidOrigInvoiceNo");
            this.CompType = MsgTool.GetXMLTagValue(Param, "CompType");
            this.LogComm = MsgTool.GetXMLTagValue(Param, "LogComm");
            this.SerialPort = MsgTool.GetXMLTagValue(Param, "SerialPort");
            this.TransTO = MsgTool.GetXMLTagValue(Param, "TransTO");
            this.Version = MsgTool.GetXMLTagValue(Param, "Version");
            // Repeats the read from the earlier VoidOrigAthCode line and leaves the same value.
            this.VoidOrigAthCode = MsgTool.GetXMLTagValue(Param, "VoidOrigAthCode");
            // Passes only the inner text of CustomParam to the nested deserializer, so that text
            // must be in the form CustomValue.SerializeToXML produces.
            this.CustomValue.DeSerializeXML(MsgTool.GetXMLTagValue(Param, "CustomParam"));
        }
    }
}
