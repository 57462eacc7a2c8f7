using System;
using System.Xml;

namespace ZenbeVia
{
    /// <summary>
    /// Request Entity class for MSG Transaction 
    /// </summary>
    public struct ProcessorRequestParam
    {
        /// <summary>
        /// Request Message Identified No e.g. POS Invoice No 
        /// </summary>
        public string MessageIdentifier;
        /// <summary>
        /// Gift Card No
        /// </summary>
        public string AccountNumber;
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
        /// POS Terminal Name
        /// </summary>
        public string CardType;
        /// <summary>
        /// Client ID
        /// </summary>
        public string ClientRegisterID;
        /// <summary>
        /// Client UID
        /// </summary>
        public string ClientUID;
        /// <summary>
        /// Client Password
        /// </summary>
        public string ClientPwd;
        /// <summary>
        /// Gets or sets the transaction time out reject the transaction.
        /// //if user set this try  value,than it have prority for TransTo value. otherwise send try value as null
        /// </summary>
        public string TransTO;
        /// <summary>
        /// Currency Code
        /// </summary>
        public string CurrencyCode;
        /// <summary>
        /// UserID/Cashier/AssocUser
        /// </summary>
        public string Cashier;
        /// <summary>
        /// Location ID/Store ID
        /// </summary>
        public string LocID;
        /// <summary>
        /// Terminal ID
        /// </summary>
        public string RegID;
        /// <summary>
        /// Voif trans no
        /// </summary>
        public string VoidTransID;
        /// <summary>
        /// POS Transaction No
        /// </summary>
        public string POSTransNo;
        /// <summary>
        /// Serialize request based on <see cref="ProcessorRequestParam"/>
        /// </summary>
        /// <returns>Serialized XML Request Message</returns>
        public string SerializeRequest()
        {
            // Every tag is always written, even when its field is empty, so the receiver sees a
            // fixed set of tags. Values are inserted raw without escaping, so a value holding "<"
            // or "&" changes the tag text the reader finds.
            return "<ReqInfo>" +
                    "<MessageIdentifier>" + ((string.IsNullOrEmpty(this.MessageIdentifier) == true) ? string.Empty : this.MessageIdentifier.ToString()) + "</MessageIdentifier>" +
                    "<AccountNumber>" + ((string.IsNullOrEmpty(this.AccountNumber) == true) ? string.Empty : this.AccountNumber.ToString()) + "</AccountNumber>" +
                    "<Action>" + ((string.IsNullOrEmpty(this.Action) == true) ? string.Empty : this.Action.ToString()) + "</Action>" +
                    "<Amount>" + ((string.IsNullOrEmpty(this.Amount) == true) ? string.Empty : this.Amount.ToString()) + "</Amount>" +
                    "<CardType>" + ((string.IsNullOrEmpty(this.CardType) == true) ? string.Empty : this.CardType.ToString()) + "</CardType>" +
                    "<ClientRegisterID>" + ((string.IsNullOrEmpty(this.ClientRegisterID) == true) ? string.Empty : this.ClientRegisterID.ToString()) + "</ClientRegisterID>" +
                    "<VoidTransID>" + ((string.IsNullOrEmpty(this.VoidTransID) == true) ? string.Empty : this.VoidTransID.ToString()) + "</VoidTransID>" +
                    "<ClientUID>" + ((string.IsNullOrEmpty(this.ClientUID) == true) ? string.Empty : this.ClientUID.ToString()) + "</ClientUID>" +
                    "<ClientPwd>" + ((string.IsNullOrEmpty(this.ClientPwd) == true) ? string.Empty : this.ClientPwd.ToString()) + "</ClientPwd>" +
                    "<TransTO>" + ((string.IsNullOrEmpty(this.TransTO) == true) ? string.Empty : this.TransTO.ToString()) + "</TransTO>" +
                    "<CurrencyCode>" + ((string.IsNullOrEmpty(this.CurrencyCode) == true) ? string.Empty : this.CurrencyCode.ToString()) + "</CurrencyCode>" +
                    "<Cashier>" + ((string.IsNullOrEmpty(this.Cashier) == true) ? string.Empty : this.Cashier.ToString()) + "</Cashier>" +
                    "<LocID>" + ((string.IsNullOrEmpty(this.LocID) == true) ? string.Empty : this.LocID.ToString()) + "</LocID>" +
                    "<RegID>" + ((string.IsNullOrEmpty(this.RegID) == true) ? string.Empty : this.RegID.ToString()) + "</RegID>" +
                    "<POSTransNo>" + ((string.IsNullOrEmpty(this.POSTransNo) == true) ? string.Empty : this.POSTransNo.ToString()) + "</POSTransNo>" +
                    "</ReqInfo>";
        }
         
             
        /// <summary>
        /// Xml Request to Instance/Object  
        /// </summary>
        /// <param name="Param">XML Request</param>
        public void DeSerializeXMLRequest(string Param)
        {
            // Each field is read by its own tag name, so tag order in the message does not matter.
            // This overwrites every field, including ones whose tags are absent from the message.
            this.MessageIdentifier = MsgTool.GetXMLTagValue(Param, "MessageIdentifier");
            this.AccountNumber = MsgTool.GetXMLTagValue(Param, "AccountNumber");
            this.Amount = MsgTool.GetXMLTagValue(Param, "Amount");
            this.Action = MsgTool.GetXMLTagValue(Param, "Action");
            this.CardType = MsgTool.GetXMLTagValue(Param, "CardType");
            this.VoidTransID = MsgTool.GetXMLTagValue(Param, "VoidTransID");
            this.ClientRegisterID = MsgTool.GetXMLTagValue(Param, "ClientRegisterID");
            this.ClientUID = MsgTool.GetXMLTagValue(Param, "ClientUID");
            // The password travels as plain tag text in both directions, like every other field.
            this.ClientPwd = MsgTool.GetXMLTagValue(Param, "ClientPwd");
            this.TransTO = MsgTool.GetXMLTagValue(Param, "TransTO");
            this.CurrencyCode = MsgTool.GetXMLTagValue(Param, "CurrencyCode");
            this.Cashier = MsgTool.GetXMLTagValue(Param, "Cashier");
            this.LocID = MsgTool.GetXMLTagValue(Param, "LocID");
            this.RegID = MsgTool.GetXMLTagValue(Param, "RegID");
            // SerializeRequest writes exactly the tags read here, so a round trip keeps all
            // fields; a field added to one method must also be added to the other.
            this.POSTransNo = MsgTool.GetXMLTagValue(Param, "POSTransNo");
        } 
    }
}
