
/*
 * Reads and writes the flat, one-tag-per-field text messages that describe a failed processor
 * response. MsgTool finds a tag's content by plain, case-insensitive text search rather than by
 * XML parsing. ProcessorFailedResponseParam.DeSerializeXMLResponse calls it once per field to fill
 * the object's public fields from a message. SerializeResponse goes the other way, writing each
 * field that DeSerializeXMLResponse reads as its own element under a single FailedRespInfo root,
 * so its output can be fed back in. The two methods share only the public fields and need no call
 * order, but missing numeric and boolean tags either keep or reset the field's value depending on
 * how each is parsed.
 */
namespace ZenbeVia
{
    using System;
    using System.Xml.Serialization;


    #region --- Support Classes ----
    /// <summary>
    /// String helpers that pull a single element's text out of a message by locating its opening
    /// and closing tags as substrings; nothing is validated as XML.
    /// </summary>
    public static class MsgTool
    {

        /// <summary>
        /// Returns the text between the first "&lt;Tag&gt;" and the first "&lt;/Tag&gt;" found
        /// anywhere in XMLText, matched without regard to case; for example,
        /// "&lt;A&gt;&lt;CardNo&gt;1234&lt;/CardNo&gt;&lt;/A&gt;" with "CardNo" gives "1234". Only
        /// the bare form "&lt;Tag&gt;" matches, so a tag with attributes or spaces inside the
        /// brackets is not found. A tag nested inside another field's content counts if it comes
        /// first in the text. A null XMLText or strTagName throws NullReferenceException from
        /// ToUpper.
        /// </summary>
        public static string GetXMLTagValue(string XMLText, string strTagName, string defaultValue = "")
        {
            int iStartPos = 0;
            int iEndPos = 0;
            // Both the message and the tag are upper-cased with the current culture so that
            // "<cardno>" and "<CARDNO>" match "CardNo"; the positions found are then used on the
            // original text, so the returned value keeps its own casing.
            iStartPos = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");

            if (iStartPos >= 0)
            {
                // The closing tag is searched from the start of the text, not from after the
                // opening tag, so a stray "</Tag>" before the opening tag makes iEndPos smaller
                // and the default is returned even if a proper close follows.
                iEndPos = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                if (iEndPos > iStartPos)
                {
                    // Content starts after "<", the tag and ">", hence the +2; in
                    // "<A><CardNo>1234</CardNo></A>" iStartPos is 3, the content starts at 3+6+2 =
                    // 11, iEndPos is 15, and the length is 15-11 = 4. An empty element such as
                    // "<X></X>" gives length 0 and returns an empty string, not defaultValue.
                    return XMLText.Substring(iStartPos + strTagName.Length + 2, iEndPos - (iStartPos + strTagName.Length + 2));
                }
            }
            // Reached when the opening tag is absent or no closing tag follows it; this is the
            // only path that yields defaultValue.
            return defaultValue;
        }


        /// <summary>
        /// Same search as GetXMLTagValue, but returns the whole element rebuilt around its content,
        /// or string.Empty when it is not found, since this method takes no default.
        /// </summary>
        public static string GetXMLNodeAndValue(string XMLText, string strTagName)
        {
            int iStartPos = 0;
            int iEndPos = 0;
            iStartPos = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");

            if (iStartPos >= 0)
            {
                iEndPos = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                if (iEndPos > iStartPos)
                {
                    // The rebuilt tags use strTagName as the caller spelled it, not as it appeared
                    // in the message; "<cardno>12</cardno>" looked up with "CardNo" comes back as
                    // "<CardNo>12</CardNo>".
                    return string.Format("<{0}>", strTagName) + XMLText.Substring(iStartPos + strTagName.Length + 2, iEndPos - (iStartPos + strTagName.Length + 2)) + string.Format("</{0}>", strTagName);
                }
            }
            return string.Empty;
        }
    }

    /// <summary>
    /// Holds the fields of a failed processor response; DeSerializeXMLResponse fills them from a
    /// tag-per-field message and SerializeResponse writes them back as a FailedRespInfo element.
    /// </summary>
    public class ProcessorFailedResponseParam
    {
        /// <summary>
        /// DeSerializeXMLResponse keeps this value when the tag is missing or not a number.
        /// </summary>
        public int NumberOfSplits = 1;
        /// <summary>
        /// Each string field is set from the tag of the same name by DeSerializeXMLResponse,
        /// becoming an empty string when the tag is absent, and is written back by
        /// SerializeResponse with null and empty both producing an empty element.
        /// </summary>
        public string Account;
        public string BatchNo;
        public string CardBalance;
        public string CardCode;
        public string CardEntryMode;
        public string CardExpDt;
        public string CardNo;
        public string CashBack;
        public string Cashier;
        public string CEndorse;

        public string CustCardDesc;
        public string CustLang;
        public string CustName;
        public string CustRef;
        public string CvmResult;

        public string DebitRRN;

        public string EmvAid;
        public string EmvName;
        public string EmvTsi;
        public string EmvTvr;

        public string Footer;
        public string Header;

        public string HostRespCode;
        public string HostRespText;

        public string InvoiceNo;

        public string MEndorse;

        public string MenuChoice;
        public string MerchID;
        public string MerchName;
        public string MerchCode;
        public string MessageIdentifier;
        public string MimeType;
        public string ProcessAmt;
        public string ProviderTransID;
        public string ReqTransID;
        public string ResponseCode;
        public string SequenceNumber;

        public string Signature;
        public string SignatureReq;
        public string Surcharge;

        public string TermID;
        public string TerminalLog;
        public string TerminalReceipt;
        public string MerchantReceipt;
        public string GiftCardReceipt;
        public string TermRefNo;
        public string TipAmt;
        public string Token;
        public string TokenExp;
        public string Trace;
        public string TransactionReferenceNumber;

        public string TransDate;
        public string TransStatus;
        public string TransTime;

        public string Verbiage;

        #region DCSID=EMV0015 - added check-reader fields
        public string RenvoliaResponseCode;
        #endregion

        #region DCSID=EMV0025 - new elements added for offline host transactions
        public string EMVAc;
        /// <summary>
        /// Read from the tag spelled "EmvAcType" but written as "EMVAcType"; the case-insensitive
        /// lookup makes the two spellings match, so the value survives a round trip.
        /// </summary>
        public string EMVAcType;
        public string EMVAIP;
        public string EMVAppLabel;
        public string EMVATC;
        public string EMVCMVR;
        public string EMVIACDF;
        public string EMVIACDN;
        public string EMVIACOL;
        public string EMVIAD;
        public string EMVPS;
        public string EMVRFIDTTQ;
        public string EMVUPD;
        public string EmvRFIDCTQ;
        public string EMVTc;
        public string EMVTcd;

        #endregion

        #region DCSID=EMV0023 - HostCardEntryCode added
        public string HostCardEntryCode;
        public string HostStatusMerch;
        public string HostStatusCust;
        /// <summary>
        /// DeSerializeXMLResponse passes this field straight to bool.TryParse as the out target, so
        /// a missing or unreadable tag sets it to false rather than keeping its current value.
        /// </summary>
        public bool IsPartialApproval = false;
        #endregion

        #region DCSID=EMV0034 - HostCardType added
        public string HostCardType;
        #endregion

        #region DCSID=EMV0034
        /// <summary>
        /// Like IsPartialApproval, reset to false by bool.TryParse when the Demo tag is missing or
        /// not "true"/"false".
        /// </summary>
        public bool Demo = false;
        /// <summary>
        /// Deserialisation keeps this value when the PrintReceipt tag is missing or unreadable.
        /// </summary>
        public bool PrintReceipt = true;
        #endregion

        #region DCSID = VMCD - 7
        /// <summary>
        /// Starts as an empty string, but DeSerializeXMLResponse replaces it with the raw text
        /// between the VoucherXml tags, including any markup inside it.
        /// </summary>
        public string VoucherXml = string.Empty;
        public string HostISOCode;
        #endregion

        /// <summary>
        /// Written by int.TryParse as its out target, so a missing or non-numeric tag sets it to 0
        /// even if it held another value before.
        /// </summary>
        public int VIPRewardPercentage = 0;
        /// <summary>
        /// Same parsing rule as VIPRewardPercentage: 0 whenever the CardStatus tag is absent or not
        /// an integer.
        /// </summary>
        public int CardStatus = 0;

        /// <summary>
        /// Fills every field from Param by calling MsgTool.GetXMLTagValue once per tag; each call
        /// upper-cases and scans the whole message again, and the calls do not depend on each
        /// other's order. Strings take the text as found, without trimming or unescaping. A null
        /// Param throws NullReferenceException on the first lookup. Fields the message does not
        /// mention are overwritten too, so reusing one instance for several messages does not carry
        /// values over, apart from NumberOfSplits and PrintReceipt, which keep their current
        /// values.
        /// </summary>
        public void DeSerializeXMLResponse(string Param)
        {
            MessageIdentifier = MsgTool.GetXMLTagValue(Param, "MessageIdentifier", "");
            ProcessAmt = MsgTool.GetXMLTagValue(Param, "ProcessAmt", "");
            CardBalance = MsgTool.GetXMLTagValue(Param, "CardBalance", "");
            ProviderTransID = MsgTool.GetXMLTagValue(Param, "ProviderTransID", "");
            TransDate = MsgTool.GetXMLTagValue(Param, "TransDate", "");
            TransTime = MsgTool.GetXMLTagValue(Param, "TransTime", "");
            Verbiage = MsgTool.GetXMLTagValue(Param, "Verbiage", "");
            CardExpDt = MsgTool.GetXMLTagValue(Param, "CardExpDt", "");
            ResponseCode = MsgTool.GetXMLTagValue(Param, "ResponseCode", "");
            CardCode = MsgTool.GetXMLTagValue(Param, "CardCode", "");
            CardNo = MsgTool.GetXMLTagValue(Param, "CardNo", "");
            InvoiceNo = MsgTool.GetXMLTagValue(Param, "InvoiceNo", "");
            CardEntryMode = MsgTool.GetXMLTagValue(Param, "CardEntryMode", "");
            // The only string field with a non-empty default: an absent TipAmt tag gives "0", but
            // an empty "<TipAmt></TipAmt>", as SerializeResponse writes for a null or empty
            // TipAmt, reads back as an empty string.
            TipAmt = MsgTool.GetXMLTagValue(Param, "TipAmt", "0");
            TerminalReceipt = MsgTool.GetXMLTagValue(Param, "TerminalReceipt", "");
            MenuChoice = MsgTool.GetXMLTagValue(Param, "MenuChoice", "");
            Signature = MsgTool.GetXMLTagValue(Param, "Signature", "");
            MimeType = MsgTool.GetXMLTagValue(Param, "MimeType", "");
            EmvName = MsgTool.GetXMLTagValue(Param, "EmvName", "");
            EmvAid = MsgTool.GetXMLTagValue(Param, "EmvAid", "");
            EmvTvr = MsgTool.GetXMLTagValue(Param, "EmvTvr", "");
            EmvTsi = MsgTool.GetXMLTagValue(Param, "EmvTsi", "");
            Trace = MsgTool.GetXMLTagValue(Param, "Trace", "");
            MEndorse = MsgTool.GetXMLTagValue(Param, "MEndorse", "");
            CEndorse = MsgTool.GetXMLTagValue(Param, "CEndorse", "");
            Header = MsgTool.GetXMLTagValue(Param, "Header", "");
            Footer = MsgTool.GetXMLTagValue(Param, "Footer", "");
            Account = MsgTool.GetXMLTagValue(Param, "Account", "");
            CustLang = MsgTool.GetXMLTagValue(Param, "CustLang", "");
            Token = MsgTool.GetXMLTagValue(Param, "Token", "");
            TokenExp = MsgTool.GetXMLTagValue(Param, "TokenExp", "");
            ReqTransID = MsgTool.GetXMLTagValue(Param, "ReqTransID", "");
            Surcharge = MsgTool.GetXMLTagValue(Param, "Surcharge", "");
            SignatureReq = MsgTool.GetXMLTagValue(Param, "SignatureReq", "");
            CvmResult = MsgTool.GetXMLTagValue(Param, "CvmResult", "");
            CustRef = MsgTool.GetXMLTagValue(Param, "CustRef", "");
            DebitRRN = MsgTool.GetXMLTagValue(Param, "DebitRRN", "");
            TransStatus = MsgTool.GetXMLTagValue(Param, "TransStatus", "");
            TermRefNo = MsgTool.GetXMLTagValue(Param, "TermRefNo", "");
            HostRespText = MsgTool.GetXMLTagValue(Param, "HostRespText", "");
            HostRespCode = MsgTool.GetXMLTagValue(Param, "HostRespCode", "");
            BatchNo = MsgTool.GetXMLTagValue(Param, "BatchNo", "");
            TermID = MsgTool.GetXMLTagValue(Param, "TermID", "");
            MerchID = MsgTool.GetXMLTagValue(Param, "MerchID", "");
            CustName = MsgTool.GetXMLTagValue(Param, "CustName", "");
            CustCardDesc = MsgTool.GetXMLTagValue(Param, "CustCardDesc", "");
            SequenceNumber = MsgTool.GetXMLTagValue(Param, "SequenceNumber", "");
            TransactionReferenceNumber = MsgTool.GetXMLTagValue(Param, "TransactionReferenceNumber", "");

            #region DCSID=EMV0015 - added check-reader fields
            RenvoliaResponseCode = MsgTool.GetXMLTagValue(Param, "RenvoliaResponseCode", "");
            #endregion

            #region DCSID=EMV0020 - MerchantReceipt just for EMV, terminalReceipt for voyager
            // MerchantReceipt and TerminalReceipt are separate tags and are read independently;
            // neither falls back to the other.
            MerchantReceipt = MsgTool.GetXMLTagValue(Param, "MerchantReceipt", "");
            #endregion
            #region DCSID=EMV0025 - new elements added for offline host transactions
            EMVAc = MsgTool.GetXMLTagValue(Param, "EMVAc", "");
            // The tag name here differs in case from the field and from the tag SerializeResponse
            // writes; matching ignores case, so either spelling in a message is accepted.
            EMVAcType = MsgTool.GetXMLTagValue(Param, "EmvAcType", "");
            EMVAIP = MsgTool.GetXMLTagValue(Param, "EMVAIP", "");
            EMVAppLabel = MsgTool.GetXMLTagValue(Param, "EMVAppLabel", "");
            EMVATC = MsgTool.GetXMLTagValue(Param, "EMVATC", "");
            EMVCMVR = MsgTool.GetXMLTagValue(Param, "EMVCMVR", "");
            EMVIACDF = MsgTool.GetXMLTagValue(Param, "EMVIACDF", "");
            EMVIACDN = MsgTool.GetXMLTagValue(Param, "EMVIACDN", "");
            EMVIACOL = MsgTool.GetXMLTagValue(Param, "EMVIACOL", "");
            EMVIAD = MsgTool.GetXMLTagValue(Param, "EMVIAD", "");
            EMVPS = MsgTool.GetXMLTagValue(Param, "EMVPS", "");
            EMVRFIDTTQ = MsgTool.GetXMLTagValue(Param, "EMVRFIDTTQ", "");
            EMVUPD = MsgTool.GetXMLTagValue(Param, "EMVUPD", "");
            EmvRFIDCTQ = MsgTool.GetXMLTagValue(Param, "EmvRFIDCTQ", "");
            EMVTc = MsgTool.GetXMLTagValue(Param, "EMVTc", "");
            EMVTcd = MsgTool.GetXMLTagValue(Param, "EMVTcd", "");
            #endregion
            #region DCSID=EMV0023 - HostCardEntryCode added
            HostCardEntryCode = MsgTool.GetXMLTagValue(Param, "HostCardEntryCode", "");
            HostStatusMerch = MsgTool.GetXMLTagValue(Param, "HostStatusMerch", "");
            HostStatusCust = MsgTool.GetXMLTagValue(Param, "HostStatusCust", "");
            #endregion
            TerminalLog = MsgTool.GetXMLTagValue(Param, "TerminalLog", "");
            #region DCSID=EMV0034 - HostCardType added
            HostCardType = MsgTool.GetXMLTagValue(Param, "HostCardType", "");
            #endregion            
            #region DCSID=EMV0034
            // The out argument is the field itself, so a failed parse leaves Demo false;
            // bool.TryParse accepts "true" or "false" in any case with surrounding whitespace.
            bool.TryParse(MsgTool.GetXMLTagValue(Param, "Demo", ""), out Demo);
            #endregion
            #region DCSID = VMCD - 7
            HostISOCode = MsgTool.GetXMLTagValue(Param, "HostISOCode", "");
            #endregion
            CashBack = MsgTool.GetXMLTagValue(Param, "CashBack", "");
            MerchName = MsgTool.GetXMLTagValue(Param, "MerchName", "");
            Cashier = MsgTool.GetXMLTagValue(Param, "Cashier", "");
            #region DCSID = VMCD - 9
            // Returns the voucher content verbatim; if it holds its own elements, they stay inside
            // this string and are not parsed into fields here.
            VoucherXml = MsgTool.GetXMLTagValue(Param, "VoucherXml", "");
            #endregion
            // A message without NumberOfSplits keeps the field default of 1.
            int splits;
            // int.TryParse accepts surrounding whitespace and a sign, so " 3 " gives 3 and "-2"
            // gives -2; no range check follows, while "", "abc" or an out-of-range number leave
            // the field unchanged.
            if (int.TryParse(MsgTool.GetXMLTagValue(Param, "NumberOfSplits", ""), out splits)) NumberOfSplits = splits;
            // Unlike NumberOfSplits, the field is the out target, so a missing IsPartialApproval
            // tag resets it to false.
            bool.TryParse(MsgTool.GetXMLTagValue(Param, "IsPartialApproval", ""), out IsPartialApproval);

            #region DCSID = VMCD - 23
            // A missing or unreadable PrintReceipt keeps the field default of true.
            bool printReceipt;
            if (bool.TryParse(MsgTool.GetXMLTagValue(Param, "PrintReceipt", ""), out printReceipt)) PrintReceipt = printReceipt;
            #endregion
            #region DCSID = RLOY-3 - VIPRewardPercentage and VIPReward Status
            // Both integer fields are out targets: "15" gives 15, while a missing or unreadable
            // tag gives 0 rather than the previous value.
            int.TryParse(MsgTool.GetXMLTagValue(Param, "VIPRewardPercentage", ""), out VIPRewardPercentage);
            int.TryParse(MsgTool.GetXMLTagValue(Param, "CardStatus", ""), out CardStatus);
            #endregion
        }

        /// <summary>
        /// Builds the message as one string concatenation, writing the fields in a fixed order
        /// inside a single FailedRespInfo element; its output can be passed to
        /// DeSerializeXMLResponse, which finds tags by position and does not care about order.
        /// </summary>
        public string SerializeResponse()
        {
            // Values are inserted without XML escaping, so text holding "<" or "&" or markup goes
            // in as is and comes back unchanged through GetXMLTagValue's substring search. The
            // integers are written with ToString, and the booleans are lower-cased to "true" or
            // "false", which bool.TryParse reads back.
            return "<FailedRespInfo>"
                                    + "<MessageIdentifier>" + (string.IsNullOrEmpty(MessageIdentifier) ? string.Empty : MessageIdentifier.ToString()) + "</MessageIdentifier>"
                                    + "<ProcessAmt>" + (string.IsNullOrEmpty(ProcessAmt) ? string.Empty : ProcessAmt.ToString()) + "</ProcessAmt>"
                                    + "<CardBalance>" + (string.IsNullOrEmpty(CardBalance) ? string.Empty : CardBalance.ToString()) + "</CardBalance>"
                                    + "<ProviderTransID>" + (string.IsNullOrEmpty(ProviderTransID) ? string.Empty : ProviderTransID.ToString()) + "</ProviderTransID>"
                                    + "<TransDate>" + (string.IsNullOrEmpty(TransDate) ? string.Empty : TransDate.ToString()) + "</TransDate>"
                                    + "<TransTime>" + (string.IsNullOrEmpty(TransTime) ? string.Empty : TransTime.ToString()) + "</TransTime>"
                                    + "<ResponseCode>" + (string.IsNullOrEmpty(ResponseCode) ? string.Empty : ResponseCode.ToString()) + "</ResponseCode>"
                                    + "<CardExpDt>" + (string.IsNullOrEmpty(CardExpDt) ? string.Empty : CardExpDt.ToString()) + "</CardExpDt>"
                                    + "<Verbiage>" + (string.IsNullOrEmpty(Verbiage) ? string.Empty : Verbiage.ToString()) + "</Verbiage>"
                                    + "<CardCode>" + (string.IsNullOrEmpty(CardCode) ? string.Empty : CardCode.ToString()) + "</CardCode>"
                                    + "<CardNo>" + (string.IsNullOrEmpty(CardNo) ? string.Empty : CardNo.ToString()) + "</CardNo>"
                                    + "<InvoiceNo>" + (string.IsNullOrEmpty(InvoiceNo) ? string.Empty : InvoiceNo.ToString()) + "</InvoiceNo>"
                                    + "<CardEntryMode>" + (string.IsNullOrEmpty(CardEntryMode) ? string.Empty : CardEntryMode.ToString()) + "</CardEntryMode>"
                                    + "<TipAmt>" + (string.IsNullOrEmpty(TipAmt) ? string.Empty : TipAmt.ToString()) + "</TipAmt>"
                                    + "<TerminalReceipt>" + (string.IsNullOrEmpty(TerminalReceipt) ? string.Empty : TerminalReceipt.ToString()) + "</TerminalReceipt>"
                                    + "<MenuChoice>" + (string.IsNullOrEmpty(MenuChoice) ? string.Empty : MenuChoice.ToString()) + "</MenuChoice>"
                                    + "<Signature>" + (string.IsNullOrEmpty(Signature) ? string.Empty : Signature.ToString()) + "</Signature>"
                                    + "<MimeType>" + (string.IsNullOrEmpty(MimeType) ? string.Empty : MimeType.ToString()) + "</MimeType>"
                                    + "<EmvName>" + (string.IsNullOrEmpty(EmvName) ? string.Empty : EmvName.ToString()) + "</EmvName>"
                                    + "<EmvAid>" + (string.IsNullOrEmpty(EmvAid) ? string.Empty : EmvAid.ToString()) + "</EmvAid>"
                                    + "<EmvTvr>" + (string.IsNullOrEmpty(EmvTvr) ? string.Empty : EmvTvr.ToString()) + "</EmvTvr>"
                                    + "<EmvTsi>" + (string.IsNullOrEmpty(EmvTsi) ? string.Empty : EmvTsi.ToString()) + "</EmvTsi>"
                                    + "<Trace>" + (string.IsNullOrEmpty(Trace) ? string.Empty : Trace.ToString()) + "</Trace>"
                                    + "<MEndorse>" + (string.IsNullOrEmpty(MEndorse) ? string.Empty : MEndorse.ToString()) + "</MEndorse>"
                                    + "<CEndorse>" + (string.IsNullOrEmpty(CEndorse) ? string.Empty : CEndorse.ToString()) + "</CEndorse>"
                                    + "<Header>" + (string.IsNullOrEmpty(Header) ? string.Empty : Header.ToString()) + "</Header>"
                                    + "<Footer>" + (string.IsNullOrEmpty(Footer) ? string.Empty : Footer.ToString()) + "</Footer>"
                                    + "<Account>" + (string.IsNullOrEmpty(Account) ? string.Empty : Account.ToString()) + "</Account>"
                                    + "<CustLang>" + (string.IsNullOrEmpty(CustLang) ? string.Empty : CustLang.ToString()) + "</CustLang>"
                                    + "<Token>" + (string.IsNullOrEmpty(Token) ? string.Empty : Token.ToString()) + "</Token>"
                                    + "<TokenExp>" + (string.IsNullOrEmpty(TokenExp) ? string.Empty : TokenExp.ToString()) + "</TokenExp>"
                                    + "<ReqTransID>" + (string.IsNullOrEmpty(ReqTransID) ? string.Empty : ReqTransID.ToString()) + "</ReqTransID>"
                                    + "<Surcharge>" + (string.IsNullOrEmpty(Surcharge) ? string.Empty : Surcharge.ToString()) + "</Surcharge>"
                                    + "<SignatureReq>" + (string.IsNullOrEmpty(SignatureReq) ? string.Empty : SignatureReq.ToString()) + "</SignatureReq>"
                                    + "<CvmResult>" + (string.IsNullOrEmpty(CvmResult) ? string.Empty : CvmResult.ToString()) + "</CvmResult>"
                                    + "<CustRef>" + (string.IsNullOrEmpty(CustRef) ? string.Empty : CustRef.ToString()) + "</CustRef>"
                                    + "<DebitRRN>" + (string.IsNullOrEmpty(DebitRRN) ? string.Empty : DebitRRN.ToString()) + "</DebitRRN>"
                                    + "<TransStatus>" + (string.IsNullOrEmpty(TransStatus) ? string.Empty : TransStatus.ToString()) + "</TransStatus>"
                                    + "<TermRefNo>" + (string.IsNullOrEmpty(TermRefNo) ? string.Empty : TermRefNo.ToString()) + "</TermRefNo>"
                                    + "<HostRespText>" + (string.IsNullOrEmpty(HostRespText) ? string.Empty : HostRespText.ToString()) + "</HostRespText>"
                                    + "<HostRespCode>" + (string.IsNullOrEmpty(HostRespCode) ? string.Empty : HostRespCode.ToString()) + "</HostRespCode>"
                                    + "<BatchNo>" + (string.IsNullOrEmpty(BatchNo) ? string.Empty : BatchNo.ToString()) + "</BatchNo>"
                                    + "<TermID>" + (string.IsNullOrEmpty(TermID) ? string.Empty : TermID.ToString()) + "</TermID>"
                                    + "<MerchID>" + (string.IsNullOrEmpty(MerchID) ? string.Empty : MerchID.ToString()) + "</MerchID>"
                                    + "<CustName>" + (string.IsNullOrEmpty(CustName) ? string.Empty : CustName.ToString()) + "</CustName>"
                                    + "<CustCardDesc>" + (string.IsNullOrEmpty(CustCardDesc) ? string.Empty : CustCardDesc.ToString()) + "</CustCardDesc>"
                                    + "<SequenceNumber>" + (string.IsNullOrEmpty(SequenceNumber) ? string.Empty : SequenceNumber.ToString()) + "</SequenceNumber>"
                                    + "<TransactionReferenceNumber>" + (string.IsNullOrEmpty(TransactionReferenceNumber) ? string.Empty : TransactionReferenceNumber.ToString()) + "</TransactionReferenceNumber>"
                                    #region DCSID=EMV0015 - added check-reader fields

                                     + "<RenvoliaResponseCode>" + (string.IsNullOrEmpty(RenvoliaResponseCode) ? string.Empty : RenvoliaResponseCode.ToString()) + "</RenvoliaResponseCode>"
                                    #endregion
                                    #region DCSID=EMV0020 - MerchantReceipt just for EMV, terminalReceipt for voyager

                                    + "<MerchantReceipt>" + (string.IsNullOrEmpty(MerchantReceipt) ? string.Empty : MerchantReceipt.ToString()) + "</MerchantReceipt>"
                                    #endregion
                                    #region DCSID=EMV0025 - new elements added for offline host transactions
                                    + "<EMVAc>" + (string.IsNullOrEmpty(EMVAc) ? string.Empty : EMVAc.ToString()) + "</EMVAc>"
                                    + "<EMVAcType>" + (string.IsNullOrEmpty(EMVAcType) ? string.Empty : EMVAcType.ToString()) + "</EMVAcType>"
                                    + "<EMVAIP>" + (string.IsNullOrEmpty(EMVAIP) ? string.Empty : EMVAIP.ToString()) + "</EMVAIP>"
                                    + "<EMVAppLabel>" + (string.IsNullOrEmpty(EMVAppLabel) ? string.Empty : EMVAppLabel.ToString()) + "</EMVAppLabel>"
                                    + "<EMVATC>" + (string.IsNullOrEmpty(EMVATC) ? string.Empty : EMVATC.ToString()) + "</EMVATC>"
                                    + "<EMVCMVR>" + (string.IsNullOrEmpty(EMVCMVR) ? string.Empty : EMVCMVR.ToString()) + "</EMVCMVR>"
                                    + "<EMVIACDF>" + (string.IsNullOrEmpty(EMVIACDF) ? string.Empty : EMVIACDF.ToString()) + "</EMVIACDF>"
                                    + "<EMVIACDN>" + (string.IsNullOrEmpty(EMVIACDN) ? string.Empty : EMVIACDN.ToString()) + "</EMVIACDN>"
                                    + "<EMVIACOL>" + (string.IsNullOrEmpty(EMVIACOL) ? string.Empty : EMVIACOL.ToString()) + "</EMVIACOL>"
                                    + "<EMVIAD>" + (string.IsNullOrEmpty(EMVIAD) ? string.Empty : EMVIAD.ToString()) + "</EMVIAD>"
                                    + "<EMVPS>" + (string.IsNullOrEmpty(EMVPS) ? string.Empty : EMVPS.ToString()) + "</EMVPS>"
                                    + "<EMVRFIDTTQ>" + (string.IsNullOrEmpty(EMVRFIDTTQ) ? string.Empty : EMVRFIDTTQ.ToString()) + "</EMVRFIDTTQ>"
                                    + "<EMVUPD>" + (string.IsNullOrEmpty(EMVUPD) ? string.Empty : EMVUPD.ToString()) + "</EMVUPD>"
                                    + "<EmvRFIDCTQ>" + (string.IsNullOrEmpty(EmvRFIDCTQ) ? string.Empty : EmvRFIDCTQ.ToString()) + "</EmvRFIDCTQ>"
                                    + "<EMVTc>" + (string.IsNullOrEmpty(EMVTc) ? string.Empty : EMVTc.ToString()) + "</EMVTc>"
                                    + "<EMVTcd>" + (string.IsNullOrEmpty(EMVTcd) ? string.Empty : EMVTcd.ToString()) + "</EMVTcd>"

                                    #endregion
                                    #region DCSID=EMV0023 - HostCardEntryCode added

                                    + "<HostCardEntryCode>" + (string.IsNullOrEmpty(HostCardEntryCode) ? string.Empty : HostCardEntryCode.ToString()) + "</HostCardEntryCode>"
                                    + "<HostStatusMerch>" + (string.IsNullOrEmpty(HostStatusMerch) ? string.Empty : HostStatusMerch.ToString()) + "</HostStatusMerch>"
                                    + "<HostStatusCust>" + (string.IsNullOrEmpty(HostStatusCust) ? string.Empty : HostStatusCust.ToString()) + "</HostStatusCust>"
                                    #endregion
                                    + "<TerminalLog>" + (string.IsNullOrEmpty(TerminalLog) ? string.Empty : TerminalLog.ToString()) + "</TerminalLog>"
                                    #region DCSID=EMV0034 - HostCardType added

                                    + "<HostCardType>" + (string.IsNullOrEmpty(HostCardType) ? string.Empty : HostCardType.ToString()) + "</HostCardType>"
                                    #endregion                                    
                                    #region DCSID = VMCD - 7
                                    + "<HostISOCode>" + (string.IsNullOrEmpty(HostISOCode) ? string.Empty : HostISOCode.ToString()) + "</HostISOCode>"
                                    #endregion
                                    + "<CashBack>" + (string.IsNullOrEmpty(CashBack) ? string.Empty : CashBack.ToString()) + "</CashBack>"
                                    + "<MerchName>" + (string.IsNullOrEmpty(MerchName) ? string.Empty : MerchName.ToString()) + "</MerchName>"
                                    + "<Cashier>" + (string.IsNullOrEmpty(Cashier) ? string.Empty : Cashier.ToString()) + "</Cashier>"
                                    + "<VoucherXml>" + (string.IsNullOrEmpty(VoucherXml) ? string.Empty : VoucherXml.ToString()) + "</VoucherXml>"
                                    + "<NumberOfSplits>" + NumberOfSplits.ToString() + "</NumberOfSplits>"
                                    + "<IsPartialApproval>" + IsPartialApproval.ToString().ToLower() + "</IsPartialApproval>"
                                    #region DCSID=EMV0034

                                    + "<Demo>" + Demo.ToString().ToLower() + "</Demo>"
                                    #endregion
                                    #region DCSID=VMCD - 23

                                    + "<PrintReceipt>" + PrintReceipt.ToString().ToLower() + "</PrintReceipt>"
                                    #endregion
                                    + "<VIPRewardPercentage>" + VIPRewardPercentage.ToString() + "</VIPRewardPercentage>"
                                    + "<CardStatus>" + CardStatus.ToString() + "</CardStatus>"
                                    + "</FailedRespInfo>";

        }

    }
    #endregion
}
