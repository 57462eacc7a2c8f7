using System;
using System.Linq;

namespace ZenbeVia
{
    /// <summary>
    /// Response Entity class for MSG Transaction 
    /// </summary>
    public class ProcessorResponseParam
    {
        /// <summary>
        /// Names the root tag that SerializeResponse writes, but that method spells the tag out as
        /// a literal, so the two must be changed together.
        /// </summary>
        public const string __XMLROOTNODENAME = "RespInfo";
        #region EMV
        /// <summary>
        /// Summary authentication information
        /// </summary>
        public string EMVAc;
        /// <summary>
        /// Summary AC type
        /// provide by host transaction for base II settlement
        /// </summary>
        public string EMVAcType;
        /// <summary>
        /// Summary application interchange profile
        /// </summary>
        public string EMVAIP;
        /// <summary>
        /// DF name
        /// </summary>
        public string EmvName; 
        /// <summary>
        /// Summary Application label
        /// </summary>
        public string EMVAppLabel;
        /// <summary>
        /// 9F36 is a Visa defined data element. It is the Application Transaction Counter. Used in generating cryptograms. It's functionality is the same as the Transaction Sequence Counter, but because it never gets reset it may be more secure for cryptogram generation.
        //DF63:(DF: Tag) tag65 – Visa specific data referred as A transaction sequence counter
        /// </summary>
        public string EMVATC;
        /// <summary>
        /// Filled only by DeSerializeXMLResponse; SerializeResponse never writes it.
        /// </summary>
        public string Account;
        /// <summary>
        /// Cardholder verification method result
        /// </summary>
        public string CvmResult;
        /// <summary>
        /// Cardholder verification result - DF80
        /// </summary>
        public string EMVCMVR;
        /// <summary>
        /// Card issuer action code - Default
        /// </summary>
        public string EMVIACDF;
        /// <summary>
        /// Card issuer action code - Denial
        /// </summary>
        public string EMVIACDN;
        /// <summary>
        /// Card issuer action code - Online
        /// </summary>
        public string EMVIACOL;
        /// <summary>
        /// Issuer application data
        /// </summary>
        public string EMVIAD;
        /// <summary>
        /// Panel serial
        /// </summary>
        public string EMVPS;
        /// <summary>
        /// This and the next two EMV fields are read by the tags EMVUPD, EmvTsi and EmvTvr; only
        /// EmvTsi and EmvTvr are written back.
        /// </summary>
        public string EMVUPD;
        public string EmvTsi;
        public string EmvTvr;
        #endregion

        /// <summary>
        /// Read from the response but not written back by SerializeResponse, like most fields below
        /// that are not in its tag list.
        /// </summary>
        public string BatchNo;
        /// <summary>
        /// Kept as text, so a balance is passed through exactly as the message gave it.
        /// </summary>
        public string CardBalance;
        /// <summary>
        /// Card Code
        /// </summary> 
        public string CardCode;
        /// <summary>
        /// Card Code used by Renvolia system
        /// </summary>
        public string CardCodePT;
        /// <summary>
        /// Card Entry Mode
        /// </summary>
        public string CardEntryMode;
        /// <summary>
        /// Card Expiry Date
        /// </summary>
        public string CardExpDt;
        /// <summary>
        /// Card No
        /// </summary>
        public string CardNo;
        /// <summary>
        /// Read from the tag CashBack; never serialized.
        /// </summary>
        public string CashBack;
        /// <summary>
        /// Customer Email Address
        /// </summary>
        public string CEndorse;
        /// <summary>
        /// Read from the tag CustCardDesc; never serialized.
        /// </summary>
        public string CustCardDesc;
        /// <summary>
        /// Customer Language
        /// </summary>
        public string CustLang;
        /// <summary>
        /// This field and the next two are read by their own names as tags and are not serialized.
        /// </summary>
        public string CustName;
        public string CustRef;
        public string DebitRRN;
        /// <summary>
        /// EMV Transaction Contactless
        /// </summary>
        public string EmvRFIDCTQ;
        /// <summary>
        /// EMV Transaction Contactless
        /// </summary>
        public string EMVRFIDTTQ;
        /// <summary>
        /// Application Preferred Name
        /// </summary>
        public string EmvAid;
        /// <summary>
        /// Footer of Receipt
        /// </summary>
        public string Footer;
        /// <summary>
        /// Header of Receipt
        /// </summary>
        public string Header;
        /// <summary>
        /// Host Response Code
        /// </summary>
        public string HostRespCode;
        /// <summary>
        /// Host Response Message
        /// </summary>
        public string HostRespText;
        /// <summary>
        /// Written back under the same tag name, InvoiceNo.
        /// </summary>
        public string InvoiceNo;
        /// <summary>
        /// Merchant Email Address
        /// </summary>
        public string MEndorse;
        /// <summary>
        /// Survives a round trip: it is both read and written under the tag MenuChoice.
        /// </summary>
        public string MenuChoice;
        /// <summary>
        /// Read from MerchID; not written back.
        /// </summary>
        public string MerchID;
        /// <summary>
        /// DBA Name
        /// </summary>
        public string MerchName;
        /// <summary>
        /// Merchant Code
        /// </summary>
        public string MerchCode;
        /// <summary>
        /// POSTransNo / Invoice No
        /// </summary>
        public string MessageIdentifier;
        /// <summary>
        /// ZenbeVia Response mime type
        /// </summary>
        public string MimeType; 
        /// <summary>
        /// Processed Amount
        /// </summary>
        public string ProcessAmt;
        /// <summary>
        /// Provider/Host Transaction ID
        /// </summary>
        public string ProviderTransID;
        /// <summary>
        /// ZenbeVia Provider Transaction ID
        /// </summary>
        public string ReqTransID;
        /// <summary>
        /// Response Code
        /// </summary>
        public string ResponseCode;
        /// <summary>
        /// Response Message
        /// </summary>
        public string TransResponseMessage;
        /// <summary>
        /// Zenbevia Transaction Request ID. Visa. Unique data. For Void or Refund use this
        /// </summary>
        public string SequenceNumber;
        /// <summary>
        /// Signature data provide in case manual signature 
        /// </summary> 
        public string Signature;
        /// <summary>
        /// Signature required
        /// </summary>
        public string SignatureReq;
        /// <summary>
        /// ZenbeVia side Surcharge
        /// </summary>
        public string Surcharge;
        /// <summary>
        /// Terminal ID
        /// </summary>
        public string TermID;
        /// <summary>
        /// Commuinication Log
        /// </summary>
        public string TerminalLog;
        /// <summary>
        /// Customer Receipt. Provide HTML formatted receipt
        /// </summary>
        public string CustomerReceipt;
        /// <summary>
        /// Terminal Receipt. Provide HTML formatted receipt
        /// </summary>
        public string TerminalReceipt;
        /// <summary>
        /// Merchant Receipt. Provide HTML formatted receipt
        /// </summary>
        public string MerchantReceipt;
        /// <summary>
        /// Read from the tag TermRefNo; not serialized.
        /// </summary>
        public string TermRefNo;
        /// <summary>
        /// Tip amount
        /// </summary>
        public string TipAmt;
        /// <summary>
        /// Token
        /// </summary>
        public string Token;
        /// <summary>
        /// Token Expiry Date
        /// </summary>
        public string TokenExp;
        /// <summary>
        /// Trace is written back; the four fields after it are only read.
        /// </summary>
        public string Trace;
        public string TransactionReferenceNumber;
        public string TransDate;
        public string TransStatus;
        public string TransTime;
        /// <summary>
        /// Message from host
        /// </summary>
        public string Verbiage;
        /// <summary>
        /// Platform response code
        /// </summary>
        public string RenvoliaResponseCode;
        /// <summary>
        /// POS Validation - Host Card Entry Code
        /// </summary>
        public string HostCardEntryCode;
        /// <summary>
        /// POS Validation - Host Status Merchant
        /// </summary>
        public string HostStatusMerch;
        /// <summary>
        /// POS Validation - Host Status Customer
        /// </summary>
        public string HostStatusCust;
        /// <summary>
        /// POS Validation - Number of splits
        /// </summary>
        public int NumberOfSplits = 1;
        /// <summary>
        /// POS Validation - Print Receipt
        /// </summary>
        public bool PrintReceipt = true;
        /// <summary>
        /// POS Validation - Partial Approval = True | False
        /// </summary>
        public bool IsPartialApproval;
        /// <summary>
        /// POS Validation - Debit / Credit
        /// </summary>
        public string HostCardType;
        /// <summary>
        /// Demo Mode
        /// </summary>
        public bool Demo;
        /// <summary>
        /// Read from the tag HostISOCode and never serialized.
        /// </summary>
        public string HostISOCode;
        /// <summary>
        /// Percentage for VIP to calculate
        /// </summary>
        public int VIPRewardPercentage;
        /// <summary>
        /// Card Status
        /// </summary>
        public int CardStatus;
        /// <summary>
        /// Convert XML string to Instance/Object
        /// </summary>
        /// <param name="Param">XML String</param>
        public void DeSerializeXMLResponse(string Param)
        {
            // Fields are read by tag name, so their order here does not matter. Tags missing from
            // Param overwrite earlier values, except where a fallback tag or a parse failure
            // applies.
            this.MessageIdentifier = MsgTool.GetXMLTagValue(Param, "MessageIdentifier");
            // Two tag names are accepted for the amount; ProcessAmt wins when both are present and
            // non-empty.
            this.ProcessAmt = MsgTool.GetXMLTagValue(Param, "ProcessAmt");
            if (string.IsNullOrEmpty(this.ProcessAmt))
            {
                this.ProcessAmt = MsgTool.GetXMLTagValue(Param, "ProcessedAmount");
            }
            this.CardBalance = MsgTool.GetXMLTagValue(Param, "CardBalance");
            this.ProviderTransID = MsgTool.GetXMLTagValue(Param, "ProviderTransID");
            this.TransDate = MsgTool.GetXMLTagValue(Param, "TransDate");
            this.TransTime = MsgTool.GetXMLTagValue(Param, "TransTime");
            this.Verbiage = MsgTool.GetXMLTagValue(Param, "Verbiage");
            this.CardExpDt = MsgTool.GetXMLTagValue(Param, "CardExpDt");
            this.ResponseCode = MsgTool.GetXMLTagValue(Param, "ResponseCode");
            // Falls back to TransRespCode only when ResponseCode is missing or empty;
            // SerializeResponse always writes the ResponseCode name.
            if (string.IsNullOrEmpty(this.ResponseCode) == true)
            {
                this.ResponseCode = MsgTool.GetXMLTagValue(Param, "TransRespCode");
            } 
            // Read from TransRespMsg, and not written back by SerializeResponse.
            this.TransResponseMessage = MsgTool.GetXMLTagValue(Param, "TransRespMsg");
            this.CardCode = MsgTool.GetXMLTagValue(Param, "CardCode");
            this.CardCodePT = MsgTool.GetXMLTagValue(Param, "CardCodePT");
            this.CardNo = MsgTool.GetXMLTagValue(Param, "CardNo");
            this.InvoiceNo = MsgTool.GetXMLTagValue(Param, "InvoiceNo");
            this.CardEntryMode = MsgTool.GetXMLTagValue(Param, "CardEntryMode");
            this.TipAmt = MsgTool.GetXMLTagValue(Param, "TipAmt");
            this.TerminalReceipt = MsgTool.GetXMLTagValue(Param, "TerminalReceipt");
            this.MenuChoice = MsgTool.GetXMLTagValue(Param, "MenuChoice");
            this.Signature = MsgTool.GetXMLTagValue(Param, "Signature");
            this.MimeType = MsgTool.GetXMLTagValue(Param, "MimeType");
            this.EmvName = MsgTool.GetXMLTagValue(Param, "EmvName");
            this.EmvAid = MsgTool.GetXMLTagValue(Param, "EmvAid");
            this.EmvTvr = MsgTool.GetXMLTagValue(Param, "EmvTvr");
            this.EmvTsi = MsgTool.GetXMLTagValue(Param, "EmvTsi");
            this.Trace = MsgTool.GetXMLTagValue(Param, "Trace");
            this.MEndorse = MsgTool.GetXMLTagValue(Param, "MEndorse");
            this.CEndorse = MsgTool.GetXMLTagValue(Param, "CEndorse");
            this.Header = MsgTool.GetXMLTagValue(Param, "Header");
            this.Footer = MsgTool.GetXMLTagValue(Param, "Footer");
            this.Account = MsgTool.GetXMLTagValue(Param, "Account");
            this.CustLang = MsgTool.GetXMLTagValue(Param, "CustLang");
            this.Token = MsgTool.GetXMLTagValue(Param, "Token");
            this.TokenExp = MsgTool.GetXMLTagValue(Param, "TokenExp");
            this.ReqTransID = MsgTool.GetXMLTagValue(Param, "ReqTransID");
            this.Surcharge = MsgTool.GetXMLTagValue(Param, "Surcharge");
            this.SignatureReq = MsgTool.GetXMLTagValue(Param, "SignatureReq");
            this.CvmResult = MsgTool.GetXMLTagValue(Param, "CvmResult");
            this.CustRef = MsgTool.GetXMLTagValue(Param, "CustRef");
            this.DebitRRN = MsgTool.GetXMLTagValue(Param, "DebitRRN");
            this.TransStatus = MsgTool.GetXMLTagValue(Param, "TransStatus");
            this.TermRefNo = MsgTool.GetXMLTagValue(Param, "TermRefNo");
            this.HostRespText = MsgTool.GetXMLTagValue(Param, "HostRespText");
            this.HostRespCode = MsgTool.GetXMLTagValue(Param, "HostRespCode");
            this.BatchNo = MsgTool.GetXMLTagValue(Param, "BatchNo");
            this.TermID = MsgTool.GetXMLTagValue(Param, "TermID");
            this.MerchID = MsgTool.GetXMLTagValue(Param, "MerchID");
            this.CustName = MsgTool.GetXMLTagValue(Param, "CustName");
            this.CustCardDesc = MsgTool.GetXMLTagValue(Param, "CustCardDesc");
            this.SequenceNumber = MsgTool.GetXMLTagValue(Param, "SequenceNumber");
            this.TransactionReferenceNumber = MsgTool.GetXMLTagValue(Param, "TransactionReferenceNumber");
            this.RenvoliaResponseCode = MsgTool.GetXMLTagValue(Param, "RenvoliaResponseCode");
            this.CustomerReceipt = MsgTool.GetXMLTagValue(Param, "CustomerReceipt");
            this.MerchantReceipt = MsgTool.GetXMLTagValue(Param, "MerchantReceipt");
            this.EMVAc = MsgTool.GetXMLTagValue(Param, "EMVAc");
            // The tag is spelled EmvAcType, unlike the field name, so matching it depends on how
            // GetXMLTagValue compares case.
            this.EMVAcType = MsgTool.GetXMLTagValue(Param, "EmvAcType");
            this.EMVAIP = MsgTool.GetXMLTagValue(Param, "EMVAIP");
            this.EMVAppLabel = MsgTool.GetXMLTagValue(Param, "EMVAppLabel");
            this.EMVATC = MsgTool.GetXMLTagValue(Param, "EMVATC");
            this.EMVCMVR = MsgTool.GetXMLTagValue(Param, "EMVCMVR");
            this.EMVIACDF = MsgTool.GetXMLTagValue(Param, "EMVIACDF");
            this.EMVIACDN = MsgTool.GetXMLTagValue(Param, "EMVIACDN");
            this.EMVIACOL = MsgTool.GetXMLTagValue(Param, "EMVIACOL");
            this.EMVIAD = MsgTool.GetXMLTagValue(Param, "EMVIAD");
            this.EMVPS = MsgTool.GetXMLTagValue(Param, "EMVPS");
            this.EMVRFIDTTQ = MsgTool.GetXMLTagValue(Param, "EMVRFIDTTQ");
            this.EMVUPD = MsgTool.GetXMLTagValue(Param, "EMVUPD");
            this.EmvRFIDCTQ = MsgTool.GetXMLTagValue(Param, "EmvRFIDCTQ");
            this.HostCardEntryCode = MsgTool.GetXMLTagValue(Param, "HostCardEntryCode");
            this.HostStatusMerch = MsgTool.GetXMLTagValue(Param, "HostStatusMerch");
            this.HostStatusCust = MsgTool.GetXMLTagValue(Param, "HostStatusCust");
            this.TerminalLog = MsgTool.GetXMLTagValue(Param, "TerminalLog");
            this.HostCardType = MsgTool.GetXMLTagValue(Param, "HostCardType");
            this.HostISOCode = MsgTool.GetXMLTagValue(Param, "HostISOCode");
            this.CashBack = MsgTool.GetXMLTagValue(Param, "CashBack");
            this.MerchName = MsgTool.GetXMLTagValue(Param, "MerchName");            
            // A missing or unparseable NumberOfSplits keeps the current value, the default of 1
            // unless set earlier.
            int splits;
            if (int.TryParse(MsgTool.GetXMLTagValue(Param, "NumberOfSplits"), out splits)) this.NumberOfSplits = splits;
            bool.TryParse(MsgTool.GetXMLTagValue(Param, "Demo"), out this.Demo);
            bool.TryParse(MsgTool.GetXMLTagValue(Param, "IsPartialApproval"), out this.IsPartialApproval);
            // Likewise a missing or unparseable PrintReceipt keeps the current value, the default
            // of true unless set earlier.
            bool printReceipt;
            if (bool.TryParse(MsgTool.GetXMLTagValue(Param, "PrintReceipt"), out printReceipt)) this.PrintReceipt = printReceipt;
            // A value such as "15%" fails to parse and gives 0.
            int.TryParse(MsgTool.GetXMLTagValue(Param, "VIPRewardPercentage"), out VIPRewardPercentage);
            int.TryParse(MsgTool.GetXMLTagValue(Param, "CardStatus"), out this.CardStatus); 
        }
        /// <summary>
        /// Serialize response based on <see cref="ProcessorResponseParam"/>
        /// </summary>
        /// <returns>Serialized XML Response Message</returns>
        public string SerializeResponse()
        {
            // Writes only a subset of fields, so a DeSerialize then Serialize round trip drops the
            // EMV detail, receipts other than TerminalReceipt, tokens and host codes. Values are
            // inserted without escaping.
            return "<RespInfo>" +
                    "<MessageIdentifier>" + ((string.IsNullOrEmpty(this.MessageIdentifier) == true) ? string.Empty : this.MessageIdentifier.ToString()) + "</MessageIdentifier>" +
                    "<ProcessAmt>" + ((string.IsNullOrEmpty(this.ProcessAmt) == true) ? string.Empty : this.ProcessAmt.ToString()) + "</ProcessAmt>" +
                    "<CardBalance>" + ((string.IsNullOrEmpty(this.CardBalance) == true) ? string.Empty : this.CardBalance.ToString()) + "</CardBalance>" +
                    "<ProviderTransID>" + ((string.IsNullOrEmpty(this.ProviderTransID) == true) ? string.Empty : this.ProviderTransID.ToString()) + "</ProviderTransID>" +
                    "<TransDate>" + ((string.IsNullOrEmpty(this.TransDate) == true) ? string.Empty : this.TransDate.ToString()) + "</TransDate>" +
                    "<TransTime>" + ((string.IsNullOrEmpty(this.TransTime) == true) ? string.Empty : this.TransTime.ToString()) + "</TransTime>" +
                    "<ResponseCode>" + ((string.IsNullOrEmpty(this.ResponseCode) == true) ? string.Empty : this.ResponseCode.ToString()) + "</ResponseCode>" +
                    "<CardExpDt>" + ((string.IsNullOrEmpty(this.CardExpDt) == true) ? string.Empty : this.CardExpDt.ToString()) + "</CardExpDt>" +
                    "<Verbiage>" + ((string.IsNullOrEmpty(this.Verbiage) == true) ? string.Empty : this.Verbiage.ToString()) + "</Verbiage>" +
                    "<CardCode>" + ((string.IsNullOrEmpty(this.CardCode) == true) ? string.Empty : this.CardCode.ToString()) + "</CardCode>" +
                    "<CardNo>" + ((string.IsNullOrEmpty(this.CardNo) == true) ? string.Empty : this.CardNo.ToString()) + "</CardNo>" +
                    "<InvoiceNo>" + ((string.IsNullOrEmpty(this.InvoiceNo) == true) ? string.Empty : this.InvoiceNo.ToString()) + "</InvoiceNo>" +
                    "<CardEntryMode>" + ((string.IsNullOrEmpty(this.CardEntryMode) == true) ? string.Empty : this.CardEntryMode.ToString()) + "</CardEntryMode>" +
                    "<TipAmt>" + ((string.IsNullOrEmpty(this.TipAmt) == true) ? string.Empty : this.TipAmt.ToString()) + "</TipAmt>" +
                    "<TerminalReceipt>" + ((string.IsNullOrEmpty(this.TerminalReceipt) == true) ? string.Empty : this.TerminalReceipt.ToString()) + "</TerminalReceipt>" +
                    "<MenuChoice>" + ((string.IsNullOrEmpty(this.MenuChoice) == true) ? string.Empty : this.MenuChoice.ToString()) + "</MenuChoice>" +
                    "<Signature>" + ((string.IsNullOrEmpty(this.Signature) == true) ? string.Empty : this.Signature.ToString()) + "</Signature>" +
                    "<MimeType>" + ((string.IsNullOrEmpty(this.MimeType) == true) ? string.Empty : this.MimeType.ToString()) + "</MimeType>" +
                    "<EmvName>" + ((string.IsNullOrEmpty(this.EmvName) == true) ? string.Empty : this.EmvName.ToString()) + "</EmvName>" +
                    "<EmvAid>" + ((string.IsNullOrEmpty(this.EmvAid) == true) ? string.Empty : this.EmvAid.ToString()) + "</EmvAid>" +
                    "<EmvTvr>" + ((string.IsNullOrEmpty(this.EmvTvr) == true) ? string.Empty : this.EmvTvr.ToString()) + "</EmvTvr>" +
                    "<EmvTsi>" + ((string.IsNullOrEmpty(this.EmvTsi) == true) ? string.Empty : this.EmvTsi.ToString()) + "</EmvTsi>" +
                    "<Trace>" + ((string.IsNullOrEmpty(this.Trace) == true) ? string.Empty : this.Trace.ToString()) + "</Trace>" +
                    "</RespInfo>";
        }
         
    }
}
