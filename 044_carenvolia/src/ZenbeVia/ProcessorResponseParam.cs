/*
 * Holds one payment processor response as flat public fields and converts it to and from a
 * RespInfo XML string. DeSerializeXMLResponse pulls each field out of a response string by tag
 * name through MsgTool.GetXMLTagValue. It rebuilds earlier failed attempts from a nested
 * FailedResponse block and parses the numeric and boolean tags last. SerializeResponse writes the
 * fields back under the same tag names, and each failed attempt is serialized by
 * ProcessorFailedResponseParam. MoveToFailure copies the current values into a new
 * ProcessorFailedResponseParam and appends it to FailedResponse, so that list gathers snapshots of
 * earlier attempts made on the same object.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using System.Collections.Generic;

namespace ZenbeVia
{
    /// <summary>
    /// Several fields are kept under one name and exchanged under another: ApprovedAmount as
    /// ProcessAmt, AuthCode as ProviderTransID, TransId as ReqTransID, CardType as CardCode, Tip as
    /// TipAmt, TerminalID as TermID, MerchantID as MerchID and Language as CustLang. The XML tags
    /// and the ProcessorFailedResponseParam members use the second spelling, so search by tag name
    /// when tracing a value through the three methods.
    /// </summary>
    public class ProcessorResponseParam
    {
        /// <summary>
        /// SerializeResponse writes the root tags as string literals rather than through this
        /// constant, so renaming the root element means editing both places.
        /// </summary>
        public const string __XMLROOTNODENAME = "RespInfo";
       
        /// <summary>
        /// DeSerializeXMLResponse overwrites most string fields in this group with the tag text or
        /// with the fallback passed to GetXMLTagValue, so a value set before a read does not
        /// survive it. MerchantCode is the exception: neither DeSerializeXMLResponse nor
        /// SerializeResponse touches it, and only MoveToFailure copies it.
        /// </summary>
        public string Account;
        public string BatchNo;
        public string CardBalance;
        public string CardType;
        /// <summary>
        /// Exchanged under the CardCodePT tag in both directions.
        /// </summary>
        public string CardTypePT;
        public string CardEntryMode;
        public string CardExpirationDate;
        public string CardNumber;
        public string CashBack;
        public string Cashier;
        public string CustomerEndorse;
        public string CustomerCardDescription;
        public string Language;
        /// <summary>
        /// SerializeResponse wraps this in XText, so characters such as &amp; or &lt; in a name are
        /// escaped rather than written into the markup as they are.
        /// </summary>
        public string CustomerName;
        public string CustomerReference;
        public string CvmResult;
        public string DebitRRN;
        public string EmployeeId;
        public string EmployeeName;
        public string EmvAid;
        public string EmvName;
        public string EmvTsi;
        public string EmvTvr;
        /// <summary>
        /// Header and Footer are also written through XText, so free-form header or footer text is
        /// escaped on output.
        /// </summary>
        public string Footer;
        public string Header;
        public string HostRespCode;
        public string HostRespText;
        public string InvoiceNo;
        public string MerchantEndorse;
        public string MenuChoice;
        public string MerchantID;
        public string MerchantName;
        public string MerchantCode;
        public string MessageIdentifier;
        public string MimeType;

        /// <summary>
        /// Exchanged as the ProcessAmt tag, and MoveToFailure copies it into ProcessAmt on the
        /// snapshot.
        /// </summary>
        public string ApprovedAmount;
        /// <summary>
        /// Read from and written to the ProviderTransID tag, and MoveToFailure copies it into
        /// ProviderTransID as well.
        /// </summary>
        public string AuthCode;
        /// <summary>
        /// Exchanged as the ReqTransID tag in both directions and in the failure snapshot.
        /// </summary>
        public string TransId;
        public string ResponseCode;
        public string SequenceNumber;
		public string Signature;
        public string SignatureReq;
		public string Surcharge;
		/// <summary>
		/// Exchanged as the TermID tag and copied into TermID by MoveToFailure.
		/// </summary>
		public string TerminalID;
		public string TerminalLog;
		/// <summary>
		/// Written through XText like the other receipt fields, so receipt text is escaped instead
		/// of being inserted raw.
		/// </summary>
		public string TerminalReceipt;
        /// <summary>
        /// MerchantReceipt and GiftCardReceipt both go through XText on output; a null becomes an
        /// empty element through the ?? fallback.
        /// </summary>
        public string MerchantReceipt;
        public string GiftCardReceipt;
        public string TermRefNo;
        /// <summary>
        /// Read with the fallback "0" rather than an empty string, as are TipAmtCustomer and
        /// TipAmtIncluded. A response without TipAmt therefore leaves Tip as "0", which
        /// SerializeResponse writes back as &lt;TipAmt&gt;0&lt;/TipAmt&gt;.
        /// </summary>
        public string Tip;
		public string TipAmtCustomer;
		public string TipAmtIncluded;
        public string Token;
        public string TokenExp;
        public string Trace;
        public string TransactionReferenceNumber;
        public string TransDate;
        public string TransStatus;
        public string TransTime;
        public string Verbiage;

        /// <summary>
        /// Starts at 1. DeSerializeXMLResponse keeps the current value when the NumberOfSplits tag
        /// is missing or not an integer.
        /// </summary>
        public int    NumberOfSplits = 1;
        public string RenvoliaResponseCode;

        /// <summary>
        /// Starts true. DeSerializeXMLResponse keeps the current value unless the PrintReceipt tag
        /// holds a value bool.TryParse accepts.
        /// </summary>
        public bool   PrintReceipt = true;
        /// <summary>
        /// SerializeResponse inserts this value without escaping, so its content lands in the
        /// output inside the VoucherXml element exactly as stored.
        /// </summary>
        public string VoucherXml = String.Empty;
        public string CVDResponse = String.Empty;
        /// <summary>
        /// The empty-string start gives SerializeResponse a value to write as
        /// &lt;DeviceId&gt;&lt;/DeviceId&gt; before any read, since that line calls
        /// DeviceId.ToString() directly.
        /// </summary>
        public string DeviceId = String.Empty;

        /// <summary>
        /// The tag names used in both directions are the same as these field names, except for
        /// EMVTC, which travels as EMVTc.
        /// </summary>
        public string EMVAc;//Application Cryptogram
        public string EMVAcType;//Cryptogram Information Data
        public string EMVAIP;//Application Interchange Profile
        public string EMVAppLabel;//Application Label
        public string EMVATC;//Application Transaction Counter
        public string EMVCMVR;//CVM Results
        public string EMVIACDF;//Issuer Application Data　Format Code
        public string EMVIACDN;//Issuer Application Data　Derivation Count
        public string EMVIACOL;//Issuer Application Data　Offline Counters
        public string EMVIAD;//Issuer Application Data　Derivation Key Index
        public string EMVPS;//Panel Serial Number
        public string EMVRFIDTTQ;//EMV Reader Capabilities
        public string EMVUPD;//Unpredictable Number
        public string EmvRFIDCTQ;//RFID Reader Capabilities
        /// <summary>
        /// Read and written under the EMVTc tag, and copied into the snapshot's EMVTc member.
        /// </summary>
        public string EMVTC;
        public string EMVTcd;
        public string HostCardEntryCode;
        public string HostStatusMerch;

        /// <summary>
        /// VoidOrigAuthCode and VoidOrigRef are appended to the output without a null test. In C#,
        /// concatenating a null string yields nothing, so a null still produces an empty element.
        /// </summary>
        public string VoidOrigAuthCode = "";
        public string VoidOrigRef = "";

        public string HostStatusCust;
        /// <summary>
        /// Written as lowercase true or false. bool.TryParse ignores case on read, and any other
        /// text, including a missing tag, resets it to false.
        /// </summary>
        public bool IsPartialApproval=false;
        public string HostCardType;
        public string HostISOCode;

        /// <summary>
        /// Null until MoveToFailure or DeSerializeXMLResponse adds a first entry, and both create
        /// the list lazily. Neither method clears it, so entries accumulate across calls on the
        /// same object. SerializeResponse leaves out the FailedResponse element when the list is
        /// null or empty.
        /// </summary>
        public List<ProcessorFailedResponseParam> FailedResponse;
        public bool Demo = false;
        /// <summary>
        /// VIPRewardPercentage and CardStatus are written as plain integers. On read, a missing or
        /// non-integer tag resets them to 0; for example, "12.5" gives 0 because int.TryParse
        /// rejects a decimal point.
        /// </summary>
        public int VIPRewardPercentage;
        public int CardStatus = 0;
        /// <summary>
        /// Donation, CurrencyCode and BankResponseCode are read as text and appended raw after the
        /// FailedResponse block, with no escaping or null test.
        /// </summary>
        public string Donation;
        public string CurrencyCode;
        public string BankResponseCode;

        public string tip_CustomerGratuity = "";
        public string tip_IncludedGratuity = "";
        /// <summary>
        /// DeviceProcessor, DeviceType and Processor start empty and are replaced by
        /// DeSerializeXMLResponse with the tag text or an empty string.
        /// </summary>
        public string DeviceProcessor = "";
        public string DeviceType = "";
        public string Processor = "";

        /// <summary>
        /// Both indexes are parsed with int.TryParse straight into the field, so a missing or
        /// non-integer tag sets them to 0; they are written back with ToString.
        /// </summary>
        public int SplitIndex;
        public int PaymentIndex;


        #region "FailedResponse Implementation"
        /// <summary>
        /// Snapshots the current response into a new ProcessorFailedResponseParam and appends it to
        /// FailedResponse, creating the list on first use. The current fields are left in place, so
        /// the call has to come before the next DeSerializeXMLResponse overwrites them, or the
        /// snapshot gets the new values instead. Calling it twice without a read in between appends
        /// two records with the same values.
        /// </summary>
        public void MoveToFailure()
        {
            //Add Current Element to Failed Response So that List gets building
            ProcessorFailedResponseParam FailedResp = new ProcessorFailedResponseParam();
            // Strings are assigned by reference and ints and bools by value. Because strings are
            // immutable, later assignments to this object's fields do not reach the snapshot.
            FailedResp.Account = this.Account;
            FailedResp.BatchNo = this.BatchNo;
            FailedResp.CardBalance = this.CardBalance;
            // The snapshot's members use the XML tag spellings, so renamed fields map across here:
            // CardType to CardCode, CardExpirationDate to CardExpDt, CardNumber to CardNo.
            FailedResp.CardCode = this.CardType;
            FailedResp.CardEntryMode = this.CardEntryMode;
            FailedResp.CardExpDt = this.CardExpirationDate;
            FailedResp.CardNo = this.CardNumber;
            FailedResp.CardStatus = this.CardStatus;
            FailedResp.CashBack = this.CashBack;
            FailedResp.Cashier = this.Cashier;
            FailedResp.CEndorse = this.CustomerEndorse;
            FailedResp.CustCardDesc = this.CustomerCardDescription;
            FailedResp.CustLang = this.Language;
            FailedResp.CustName = this.CustomerName;
            FailedResp.CustRef = this.CustomerReference;
            FailedResp.CvmResult = this.CvmResult;
            FailedResp.DebitRRN = this.DebitRRN;
            FailedResp.Demo = this.Demo;
            FailedResp.EMVAc = this.EMVAc;
            FailedResp.EMVAcType = this.EMVAcType;
            FailedResp.EmvAid = this.EmvAid;
            FailedResp.EMVAIP = this.EMVAIP;
            FailedResp.EMVAppLabel = this.EMVAppLabel;
            FailedResp.EMVATC = this.EMVATC;
            FailedResp.EMVCMVR = this.EMVCMVR;
            FailedResp.EMVIACDF = this.EMVIACDF;
            FailedResp.EMVIACDN = this.EMVIACDN;
            FailedResp.EMVIACOL = this.EMVIACOL;
            FailedResp.EMVIAD = this.EMVIAD;
            FailedResp.EmvName = this.EmvName;
            FailedResp.EMVPS = this.EMVPS;
            FailedResp.EmvRFIDCTQ = this.EmvRFIDCTQ;
            FailedResp.EmvTsi = this.EmvTsi;
            FailedResp.EmvTvr = this.EmvTvr;
            FailedResp.EMVUPD = this.EMVUPD;
            FailedResp.EMVTc = this.EMVTC;
            FailedResp.EMVTcd = this.EMVTcd;
            FailedResp.Footer = this.Footer;
            FailedResp.Header = this.Header;
            FailedResp.HostCardEntryCode = this.HostCardEntryCode;
            FailedResp.HostCardType = this.HostCardType;
            FailedResp.HostISOCode = this.HostISOCode;
            FailedResp.HostRespCode = this.HostRespCode;
            FailedResp.HostRespText = this.HostRespText;
            FailedResp.HostStatusCust = this.HostStatusCust;
            FailedResp.HostStatusMerch = this.HostStatusMerch;
            FailedResp.InvoiceNo = this.InvoiceNo;
            FailedResp.IsPartialApproval = this.IsPartialApproval;
            FailedResp.MEndorse = this.MerchantEndorse;
            FailedResp.MenuChoice = this.MenuChoice;
            FailedResp.MerchantReceipt = this.MerchantReceipt;
            FailedResp.MerchCode = this.MerchantCode;
            FailedResp.MerchID = this.MerchantID;
            FailedResp.MerchName = this.MerchantName;
            FailedResp.MessageIdentifier = this.MessageIdentifier;
            FailedResp.MimeType = this.MimeType;
            FailedResp.NumberOfSplits = this.NumberOfSplits;
            FailedResp.RenvoliaResponseCode = this.RenvoliaResponseCode;
            FailedResp.PrintReceipt = this.PrintReceipt;
            // ApprovedAmount, AuthCode and TransId go to ProcessAmt, ProviderTransID and
            // ReqTransID, the same tags they are exchanged under in XML.
            FailedResp.ProcessAmt = this.ApprovedAmount;
            FailedResp.ProviderTransID = this.AuthCode;
            FailedResp.ReqTransID = this.TransId;
            FailedResp.ResponseCode = this.ResponseCode;
            FailedResp.SequenceNumber = this.SequenceNumber;
            FailedResp.Signature = this.Signature;
            FailedResp.SignatureReq = this.SignatureReq;
            FailedResp.Surcharge = this.Surcharge;
            FailedResp.TermID = this.TerminalID;
            FailedResp.TerminalLog = this.TerminalLog;
            FailedResp.TerminalReceipt = this.TerminalReceipt;
            FailedResp.TermRefNo = this.TermRefNo;
            // Tip maps to TipAmt, matching its XML tag.
            FailedResp.TipAmt = this.Tip;
            FailedResp.Token = this.Token;
            FailedResp.TokenExp = this.TokenExp;
            FailedResp.Trace = this.Trace;
            FailedResp.TransactionReferenceNumber = this.TransactionReferenceNumber;
            FailedResp.TransDate = this.TransDate;
            FailedResp.TransStatus = this.TransStatus;
            FailedResp.TransTime = this.TransTime;
            FailedResp.Verbiage = this.Verbiage;
            FailedResp.VIPRewardPercentage = this.VIPRewardPercentage;
            FailedResp.VoucherXml = VoucherXml;

            // The field has no initializer, so the first snapshot creates the list here.
            if (FailedResponse == null)
            {
                FailedResponse = new List<ProcessorFailedResponseParam>();
            }

            FailedResponse.Add(FailedResp);
        }
        #endregion  //#region "FailedResponse Implementation"

        /// <summary>
        /// Fills this object from a response string in three stages. First each string field is
        /// taken from its tag in the whole Param. Then the records under FailedResponse are
        /// appended. Last, the numeric and boolean tags are parsed. On an object that already holds
        /// a response, the string fields are replaced, but FailedResponse is extended rather than
        /// replaced.
        /// </summary>
        public void DeSerializeXMLResponse(string Param)
        {
            // The third argument is the fallback value for a missing tag. Every string field below
            // uses an empty string except the three tip amounts, which use "0".
            MessageIdentifier               =MsgTool.GetXMLTagValue(Param,"MessageIdentifier","");
            ApprovedAmount                  =MsgTool.GetXMLTagValue(Param,"ProcessAmt","");
            CardBalance                     =MsgTool.GetXMLTagValue(Param,"CardBalance","");
            // ProviderTransID lands in AuthCode and ReqTransID (below) in TransId;
            // SerializeResponse writes them back under the same tags.
            AuthCode                        =MsgTool.GetXMLTagValue(Param,"ProviderTransID","");
            TransDate                       =MsgTool.GetXMLTagValue(Param,"TransDate","");
            TransTime                       =MsgTool.GetXMLTagValue(Param,"TransTime","");
            Verbiage                        =MsgTool.GetXMLTagValue(Param,"Verbiage","");
            CardExpirationDate              =MsgTool.GetXMLTagValue(Param,"CardExpDt","");
            ResponseCode                    =MsgTool.GetXMLTagValue(Param,"ResponseCode","");
            CardType                        =MsgTool.GetXMLTagValue(Param,"CardCode","");
            CardTypePT                      =MsgTool.GetXMLTagValue(Param,"CardCodePT","");
            CardNumber                      =MsgTool.GetXMLTagValue(Param,"CardNo","");
            InvoiceNo                       =MsgTool.GetXMLTagValue(Param,"InvoiceNo","");
            CardEntryMode                   =MsgTool.GetXMLTagValue(Param,"CardEntryMode","");
            // A response with no TipAmt leaves Tip as "0" rather than empty, and the same holds
            // for the two tip fields that follow.
            Tip                             =MsgTool.GetXMLTagValue(Param,"TipAmt","0");
            TipAmtCustomer                  =MsgTool.GetXMLTagValue(Param,"TipAmtCustomer","0");
            TipAmtIncluded                  =MsgTool.GetXMLTagValue(Param,"TipAmtIncluded","0");
            TerminalReceipt                 =MsgTool.GetXMLTagValue(Param,"TerminalReceipt","");
            MenuChoice                      =MsgTool.GetXMLTagValue(Param, "MenuChoice", "");
            Signature                       =MsgTool.GetXMLTagValue(Param,"Signature","");
            MimeType                        =MsgTool.GetXMLTagValue(Param,"MimeType","");
            EmvName                         =MsgTool.GetXMLTagValue(Param,"EmvName","");
            EmvAid                          =MsgTool.GetXMLTagValue(Param,"EmvAid","");
            EmvTvr                          =MsgTool.GetXMLTagValue(Param,"EmvTvr","");
            EmvTsi                          =MsgTool.GetXMLTagValue(Param,"EmvTsi","");
            Trace                           =MsgTool.GetXMLTagValue(Param,"Trace","");
            MerchantEndorse                 =MsgTool.GetXMLTagValue(Param,"MEndorse","");
            CustomerEndorse                 =MsgTool.GetXMLTagValue(Param,"CEndorse","");
            Header                          =MsgTool.GetXMLTagValue(Param,"Header","");
            Footer                          =MsgTool.GetXMLTagValue(Param,"Footer","");
            Account                         =MsgTool.GetXMLTagValue(Param,"Account","");
            Language                        =MsgTool.GetXMLTagValue(Param,"CustLang","");
            Token                           =MsgTool.GetXMLTagValue(Param,"Token","");
            TokenExp                        =MsgTool.GetXMLTagValue(Param,"TokenExp","");
            TransId                         =MsgTool.GetXMLTagValue(Param,"ReqTransID","");
            Surcharge                       =MsgTool.GetXMLTagValue(Param,"Surcharge","");
            SignatureReq                    =MsgTool.GetXMLTagValue(Param,"SignatureReq","");
            CvmResult                       =MsgTool.GetXMLTagValue(Param,"CvmResult","");
            CustomerReference               =MsgTool.GetXMLTagValue(Param,"CustRef","");
            DebitRRN                        =MsgTool.GetXMLTagValue(Param,"DebitRRN","");
            TransStatus                     =MsgTool.GetXMLTagValue(Param,"TransStatus","");
            TermRefNo                       =MsgTool.GetXMLTagValue(Param,"TermRefNo","");
            HostRespText                    =MsgTool.GetXMLTagValue(Param,"HostRespText","");
            HostRespCode                    =MsgTool.GetXMLTagValue(Param,"HostRespCode","");
            BatchNo                         =MsgTool.GetXMLTagValue(Param,"BatchNo","");
            TerminalID                      =MsgTool.GetXMLTagValue(Param,"TermID","");
            MerchantID                      =MsgTool.GetXMLTagValue(Param,"MerchID","");
            CustomerName                    =MsgTool.GetXMLTagValue(Param,"CustName","");
            CustomerCardDescription         =MsgTool.GetXMLTagValue(Param,"CustCardDesc","");
            SequenceNumber                  =MsgTool.GetXMLTagValue(Param,"SequenceNumber","");
            TransactionReferenceNumber      =MsgTool.GetXMLTagValue(Param,"TransactionReferenceNumber","");
            RenvoliaResponseCode          =MsgTool.GetXMLTagValue(Param,"RenvoliaResponseCode","");
            MerchantReceipt                 =MsgTool.GetXMLTagValue(Param,"MerchantReceipt","");
            GiftCardReceipt                 =MsgTool.GetXMLTagValue(Param,"GiftCardReceipt","");

            EMVAc                           =MsgTool.GetXMLTagValue(Param,"EMVAc",""); //Application Cryptogram
	        EMVAcType                       =MsgTool.GetXMLTagValue(Param,"EMVAcType",""); //Cryptogram Information Data
            EMVAIP                          =MsgTool.GetXMLTagValue(Param, "EMVAIP", ""); //Application Interchange Profile
            EMVAppLabel                     =MsgTool.GetXMLTagValue(Param, "EMVAppLabel", ""); //Application Label
            EMVATC                          =MsgTool.GetXMLTagValue(Param, "EMVATC", ""); //Application Transaction Counter
            EMVCMVR                         =MsgTool.GetXMLTagValue(Param, "EMVCMVR", ""); //CVM Results
            EMVIACDF                        =MsgTool.GetXMLTagValue(Param, "EMVIACDF", ""); //Issuer Application Data　Format Code
            EMVIACDN                        =MsgTool.GetXMLTagValue(Param, "EMVIACDN", ""); //Issuer Application Data　Derivation Count
            EMVIACOL                        =MsgTool.GetXMLTagValue(Param, "EMVIACOL", ""); //Issuer Application Data　Offline Counters
            EMVIAD                          =MsgTool.GetXMLTagValue(Param, "EMVIAD", ""); //Issuer Application Data　Derivation Key Index
            EMVPS                           =MsgTool.GetXMLTagValue(Param, "EMVPS", ""); //Panel Serial Number
            EMVRFIDTTQ                      =MsgTool.GetXMLTagValue(Param, "EMVRFIDTTQ", ""); //EMV Reader Capabilities
            EMVUPD                          =MsgTool.GetXMLTagValue(Param, "EMVUPD", ""); //Unpredictable Number
            EmvRFIDCTQ                      =MsgTool.GetXMLTagValue(Param, "EmvRFIDCTQ", ""); //RFID Reader Capabilities
	        // The tag is spelled EMVTc, not the field's EMVTC.
	        EMVTC                           =MsgTool.GetXMLTagValue(Param,"EMVTc","");
            EMVTcd                          =MsgTool.GetXMLTagValue(Param,"EMVTcd","");
            HostCardEntryCode               =MsgTool.GetXMLTagValue(Param,"HostCardEntryCode","");
            HostStatusMerch                 =MsgTool.GetXMLTagValue(Param,"HostStatusMerch","");
            HostStatusCust                  =MsgTool.GetXMLTagValue(Param,"HostStatusCust","");
            TerminalLog                     =MsgTool.GetXMLTagValue(Param,"TerminalLog","");
            HostCardType                    =MsgTool.GetXMLTagValue(Param,"HostCardType","");
            HostISOCode                     =MsgTool.GetXMLTagValue(Param,"HostISOCode","");
            CashBack                        =MsgTool.GetXMLTagValue(Param,"CashBack","");
            MerchantName                       =MsgTool.GetXMLTagValue(Param,"MerchName","");
            Cashier                         =MsgTool.GetXMLTagValue(Param,"Cashier","");
            VoucherXml                      =MsgTool.GetXMLTagValue(Param,"VoucherXml","");
            CVDResponse                     =MsgTool.GetXMLTagValue(Param,"CVDResponse","");
            DeviceId                        =MsgTool.GetXMLTagValue(Param,"DeviceId","");
            Donation                        =MsgTool.GetXMLTagValue(Param,"Donation","");
            CurrencyCode                    =MsgTool.GetXMLTagValue(Param,"CurrencyCode","");
            BankResponseCode                =MsgTool.GetXMLTagValue(Param,"BankResponseCode","");
            VoidOrigAuthCode                =MsgTool.GetXMLTagValue(Param,"VoidOrigAuthCode","");
            VoidOrigRef                     =MsgTool.GetXMLTagValue(Param,"VoidOrigRef","");
            DeviceProcessor                 =MsgTool.GetXMLTagValue(Param,"DeviceProcessor","");
            Processor                       =MsgTool.GetXMLTagValue(Param,"Processor","");
            DeviceType                      =MsgTool.GetXMLTagValue(Param,"DeviceType","");
            EmployeeId                      =MsgTool.GetXMLTagValue(Param, "EmployeeId", "");
            EmployeeName                    =MsgTool.GetXMLTagValue(Param,"EmployeeName","");
			// The whole FailedResponse block as one string. It is empty when the response carries
			// no earlier attempts, and in that case the loop below does not run.
			string strFailedResponseData = MsgTool.GetXMLTagValue(Param, "FailedResponse", "");
            // Each pass takes the first FailedRespInfo element left in the block, parses it into a
            // new record, appends the record, and then cuts the string just past that element's
            // closing tag. Example: with
            // "<FailedRespInfo>A</FailedRespInfo><FailedRespInfo>B</FailedRespInfo>", the first
            // pass parses A and leaves the second element. The second pass parses B and leaves an
            // empty string, which ends the loop.
            while (strFailedResponseData.Length > 0)
            {
                ProcessorFailedResponseParam oFailedResp = new ProcessorFailedResponseParam();

                string fRespInfo = MsgTool.GetXMLTagValue(strFailedResponseData, "FailedRespInfo", "");
                // An empty result ends the loop whether the tag is absent or present with no
                // content. In the latter case, any FailedRespInfo elements after it are not read.
                if (fRespInfo == String.Empty) //No more record
                    break;

				// Each record parses itself through its own DeSerializeXMLResponse, given only the
				// inner content of its FailedRespInfo element.
				oFailedResp.DeSerializeXMLResponse(fRespInfo);
                // The list is created lazily here too. Records parsed from the response go after
                // any snapshots MoveToFailure already added.
                if (FailedResponse == null)
                {
                    FailedResponse = new List<ProcessorFailedResponseParam>();
                }
                FailedResponse.Add(oFailedResp);

				// Drops everything up to and including the first closing tag, so the next lookup
				// sees the following record. Example: for "<FailedRespInfo>A</FailedRespInfo>X",
				// IndexOf gives 17 and the closing tag's length is 17, so Substring(34) leaves
				// "X".
				strFailedResponseData = strFailedResponseData.Substring(strFailedResponseData.IndexOf(@"</FailedRespInfo>")+@"</FailedRespInfo>".Length);
            }

            // TryParse calls run after the string fields. A missing or malformed value sets the
            // field to 0 or false; NumberOfSplits and PrintReceipt keep their current value instead.
            int splits;
            // Example: "3" sets NumberOfSplits to 3, while "" or "two" leaves whatever it held,
            // which is 1 on a fresh object.
            if (int.TryParse(MsgTool.GetXMLTagValue(Param,"NumberOfSplits",""), out splits)) NumberOfSplits = splits;
            // Because the out argument is the field itself, bool.TryParse stores false whenever
            // parsing fails. "TRUE" or "True" still parse as true because case is ignored.
            bool.TryParse(MsgTool.GetXMLTagValue(Param,"Demo",""), out Demo);
            bool.TryParse(MsgTool.GetXMLTagValue(Param,"IsPartialApproval",""), out IsPartialApproval);
            bool printReceipt;
            // Example: a response without PrintReceipt leaves it true on a fresh object, or at the
            // value a previous read set.
            if (bool.TryParse(MsgTool.GetXMLTagValue(Param, "PrintReceipt", ""), out printReceipt)) PrintReceipt = printReceipt;
            // Example: "15" gives 15, while "15%" or a missing tag gives 0.
            int.TryParse(MsgTool.GetXMLTagValue(Param,"VIPRewardPercentage",""), out VIPRewardPercentage);
            int.TryParse(MsgTool.GetXMLTagValue(Param, "CardStatus", ""), out CardStatus);
            // SplitIndex and PaymentIndex follow the same rule: any text int.TryParse rejects
            // leaves them at 0.
            int.TryParse(MsgTool.GetXMLTagValue(Param, "SplitIndex", ""), out SplitIndex);
            int.TryParse(MsgTool.GetXMLTagValue(Param, "PaymentIndex", ""), out PaymentIndex);
        }
        /// <summary>
        /// Builds the RespInfo XML by string concatenation in a fixed order. The string fields come
        /// first, then the FailedResponse block when there are entries, then the integer and
        /// boolean fields and the remaining strings. Tag names match those DeSerializeXMLResponse
        /// reads, including the renamed ones such as ProcessAmt and ProviderTransID.
        /// </summary>
        public string SerializeResponse() 
        {
            string strSerializedStr = "";

            strSerializedStr = "<RespInfo>"; 
            // Each IsNullOrEmpty test turns a null field into an empty element, for example
            // <MessageIdentifier></MessageIdentifier>; ToString on a string returns the same
            // string. Values written this way are inserted without escaping.
            strSerializedStr = strSerializedStr + "<MessageIdentifier>"  + (String.IsNullOrEmpty(this.MessageIdentifier)  ? String.Empty : this.MessageIdentifier.ToString())  + "</MessageIdentifier>"; 
            strSerializedStr = strSerializedStr + "<ProcessAmt>"         + (String.IsNullOrEmpty(this.ApprovedAmount)         ? String.Empty : this.ApprovedAmount.ToString())         + "</ProcessAmt>"; 
            strSerializedStr = strSerializedStr + "<CardBalance>"        + (String.IsNullOrEmpty(this.CardBalance)        ? String.Empty : this.CardBalance.ToString())        + "</CardBalance>"; 
            strSerializedStr = strSerializedStr + "<ProviderTransID>"    + (String.IsNullOrEmpty(this.AuthCode)    ? String.Empty : this.AuthCode.ToString())    + "</ProviderTransID>"; 
            strSerializedStr = strSerializedStr + "<TransDate>"          + (String.IsNullOrEmpty(this.TransDate)          ? String.Empty : this.TransDate.ToString())          + "</TransDate>"; 
            strSerializedStr = strSerializedStr + "<TransTime>"          + (String.IsNullOrEmpty(this.TransTime)          ? String.Empty : this.TransTime.ToString())          + "</TransTime>"; 
            strSerializedStr = strSerializedStr + "<ResponseCode>"       + (String.IsNullOrEmpty(this.ResponseCode)       ? String.Empty : this.ResponseCode.ToString())       + "</ResponseCode>"; 
            strSerializedStr = strSerializedStr + "<CardExpDt>"          + (String.IsNullOrEmpty(this.CardExpirationDate) ? String.Empty : this.CardExpirationDate.ToString()) + "</CardExpDt>"; 
            strSerializedStr = strSerializedStr + "<Verbiage>"           + (String.IsNullOrEmpty(this.Verbiage)           ? String.Empty : this.Verbiage.ToString())           + "</Verbiage>"; 
            strSerializedStr = strSerializedStr + "<CardCode>"           + (String.IsNullOrEmpty(this.CardType)           ? String.Empty : this.CardType.ToString())           + "</CardCode>"; 
            strSerializedStr = strSerializedStr + "<CardCodePT>"         + (String.IsNullOrEmpty(this.CardTypePT)         ? String.Empty : this.CardTypePT.ToString())         + "</CardCodePT>"; 
            strSerializedStr = strSerializedStr + "<CardNo>"             + (String.IsNullOrEmpty(this.CardNumber)         ? String.Empty : this.CardNumber.ToString())         + "</CardNo>"; 
            strSerializedStr = strSerializedStr + "<InvoiceNo>"          + (String.IsNullOrEmpty(this.InvoiceNo)          ? String.Empty : this.InvoiceNo.ToString())          + "</InvoiceNo>"; 
            strSerializedStr = strSerializedStr + "<CardEntryMode>"      + (String.IsNullOrEmpty(this.CardEntryMode)      ? String.Empty : this.CardEntryMode.ToString())      + "</CardEntryMode>"; 
            strSerializedStr = strSerializedStr + "<TipAmt>"             + (String.IsNullOrEmpty(this.Tip)             ? String.Empty : this.Tip.ToString())             + "</TipAmt>"; 
			strSerializedStr = strSerializedStr + "<TipAmtCustomer>"     + (String.IsNullOrEmpty(this.TipAmtCustomer)     ? String.Empty : this.TipAmtCustomer.ToString())     + "</TipAmtCustomer>"; 
			strSerializedStr = strSerializedStr + "<TipAmtIncluded>"     + (String.IsNullOrEmpty(this.TipAmtIncluded)     ? String.Empty : this.TipAmtIncluded.ToString())     + "</TipAmtIncluded>"; 
            // XText's string form escapes XML special characters, so receipt text containing & or
            // < stays character data. The ?? turns a null into an empty element, since the XText
            // constructor needs a value.
            strSerializedStr = strSerializedStr + "<TerminalReceipt>"    + new XText(this.TerminalReceipt ??"")                +   "</TerminalReceipt>"; 
            strSerializedStr = strSerializedStr + "<MenuChoice>"         + (String.IsNullOrEmpty(this.MenuChoice)         ? String.Empty : this.MenuChoice.ToString())         + "</MenuChoice>"; 
            strSerializedStr = strSerializedStr + "<Signature>"          + (String.IsNullOrEmpty(this.Signature)          ? String.Empty : this.Signature.ToString())          + "</Signature>"; 
            strSerializedStr = strSerializedStr + "<MimeType>"           + (String.IsNullOrEmpty(this.MimeType)           ? String.Empty : this.MimeType.ToString())           + "</MimeType>"; 
            strSerializedStr = strSerializedStr + "<EmvName>"            + (String.IsNullOrEmpty(this.EmvName)            ? String.Empty : this.EmvName.ToString())            + "</EmvName>"; 
            strSerializedStr = strSerializedStr + "<EmvAid>"             + (String.IsNullOrEmpty(this.EmvAid)             ? String.Empty : this.EmvAid.ToString())             + "</EmvAid>";
            strSerializedStr = strSerializedStr + "<EmvTvr>"             + (String.IsNullOrEmpty(this.EmvTvr)             ? String.Empty : this.EmvTvr.ToString())             + "</EmvTvr>"; 
            strSerializedStr = strSerializedStr + "<EmvTsi>"             + (String.IsNullOrEmpty(this.EmvTsi)             ? String.Empty : this.EmvTsi.ToString())             + "</EmvTsi>"; 
            strSerializedStr = strSerializedStr + "<Trace>"              + (String.IsNullOrEmpty(this.Trace)              ? String.Empty : this.Trace.ToString())              + "</Trace>"; 
            strSerializedStr = strSerializedStr + "<MEndorse>"           + (String.IsNullOrEmpty(this.MerchantEndorse)    ? String.Empty : this.MerchantEndorse.ToString())    + "</MEndorse>"; 
            strSerializedStr = strSerializedStr + "<CEndorse>"           + (String.IsNullOrEmpty(this.CustomerEndorse)    ? String.Empty : this.CustomerEndorse.ToString())    + "</CEndorse>"; 
            // Example: a Header of "A & B" is written as <Header>A &amp; B</Header>, whereas the
            // same text in a plain field would go out with a bare &.
            strSerializedStr = strSerializedStr + "<Header>"             + new XText(this.Header??"")                         + "</Header>"; 
            strSerializedStr = strSerializedStr + "<Footer>"             + new XText(this.Footer??"")                         + "</Footer>"; 
            strSerializedStr = strSerializedStr + "<Account>"            + (String.IsNullOrEmpty(this.Account)                     ? String.Empty : this.Account.ToString())            + "</Account>"; 
            strSerializedStr = strSerializedStr + "<CustLang>"           + (String.IsNullOrEmpty(this.Language)           ? String.Empty : this.Language.ToString())           + "</CustLang>"; 
            strSerializedStr = strSerializedStr + "<Token>"              + (String.IsNullOrEmpty(this.Token)              ? String.Empty : this.Token.ToString())              + "</Token>"; 
            strSerializedStr = strSerializedStr + "<TokenExp>"           + (String.IsNullOrEmpty(this.TokenExp)           ? String.Empty : this.TokenExp.ToString())           + "</TokenExp>"; 
            strSerializedStr = strSerializedStr + "<ReqTransID>"         + (String.IsNullOrEmpty(this.TransId)            ? String.Empty : this.TransId.ToString())            + "</ReqTransID>"; 
            strSerializedStr = strSerializedStr + "<Surcharge>"          + (String.IsNullOrEmpty(this.Surcharge)          ? String.Empty : this.Surcharge.ToString())          + "</Surcharge>"; 
            strSerializedStr = strSerializedStr + "<SignatureReq>"       + (String.IsNullOrEmpty(this.SignatureReq)       ? String.Empty : this.SignatureReq.ToString())       + "</SignatureReq>"; 
            strSerializedStr = strSerializedStr + "<CvmResult>"          + (String.IsNullOrEmpty(this.CvmResult)          ? String.Empty : this.CvmResult.ToString())          + "</CvmResult>"; 
            strSerializedStr = strSerializedStr + "<CustRef>"            + (String.IsNullOrEmpty(this.CustomerReference)  ? String.Empty : this.CustomerReference.ToString())  + "</CustRef>"; 
            strSerializedStr = strSerializedStr + "<DebitRRN>"           + (String.IsNullOrEmpty(this.DebitRRN)           ? String.Empty : this.DebitRRN.ToString())           + "</DebitRRN>"; 
            strSerializedStr = strSerializedStr + "<TransStatus>"        + (String.IsNullOrEmpty(this.TransStatus)        ? String.Empty : this.TransStatus.ToString())        + "</TransStatus>"; 
            strSerializedStr = strSerializedStr + "<TermRefNo>"          + (String.IsNullOrEmpty(this.TermRefNo)          ? String.Empty : this.TermRefNo.ToString())          + "</TermRefNo>"; 
            strSerializedStr = strSerializedStr + "<HostRespText>"       + (String.IsNullOrEmpty(this.HostRespText)       ? String.Empty : this.HostRespText.ToString())       + "</HostRespText>"; 
            strSerializedStr = strSerializedStr + "<HostRespCode>"       + (String.IsNullOrEmpty(this.HostRespCode)       ? String.Empty : this.HostRespCode.ToString())      + "</HostRespCode>"; 
            strSerializedStr = strSerializedStr + "<BatchNo>"            + (String.IsNullOrEmpty(this.BatchNo)            ? String.Empty : this.BatchNo.ToString())            + "</BatchNo>"; 
            strSerializedStr = strSerializedStr + "<TermID>"             + (String.IsNullOrEmpty(this.TerminalID)         ? String.Empty : this.TerminalID.ToString())         + "</TermID>"; 
            strSerializedStr = strSerializedStr + "<MerchID>"            + (String.IsNullOrEmpty(this.MerchantID)         ? String.Empty : this.MerchantID.ToString())         + "</MerchID>"; 
            // Customer names are escaped through XText in the same way as Header and Footer.
            strSerializedStr = strSerializedStr + "<CustName>"           + new XText(this.CustomerName??"")                    + "</CustName>"; 
            strSerializedStr = strSerializedStr + "<CustCardDesc>"       + (String.IsNullOrEmpty(this.CustomerCardDescription) ? String.Empty : this.CustomerCardDescription.ToString()) +   "</CustCardDesc>"; 
            strSerializedStr = strSerializedStr + "<SequenceNumber>"     + (String.IsNullOrEmpty(this.SequenceNumber)     ? String.Empty : this.SequenceNumber.ToString())     +   "</SequenceNumber>"; 
            strSerializedStr = strSerializedStr + "<TransactionReferenceNumber>" + (String.IsNullOrEmpty(this.TransactionReferenceNumber) ? String.Empty : this.TransactionReferenceNumber.ToString()) + "</TransactionReferenceNumber>"; 
            strSerializedStr = strSerializedStr + "<RenvoliaResponseCode>" + (String.IsNullOrEmpty(this.RenvoliaResponseCode) ? String.Empty : this.RenvoliaResponseCode.ToString()) + "</RenvoliaResponseCode>"; 
            // Both receipt texts go through XText, matching TerminalReceipt above.
            strSerializedStr = strSerializedStr + "<MerchantReceipt>"    + new XText(this.MerchantReceipt??"")+ "</MerchantReceipt>";
            strSerializedStr = strSerializedStr + "<GiftCardReceipt>"    + new XText(this.GiftCardReceipt??"")+ "</GiftCardReceipt>";
            strSerializedStr = strSerializedStr + "<EMVAc>"              + (String.IsNullOrEmpty(this.EMVAc)              ? String.Empty : this.EMVAc.ToString())              + "</EMVAc>";	//Application Cryptogram
            strSerializedStr = strSerializedStr + "<EMVAcType>"          + (String.IsNullOrEmpty(this.EMVAcType)          ? String.Empty : this.EMVAcType.ToString())          + "</EMVAcType>"; //Cryptogram Information Data
            strSerializedStr = strSerializedStr + "<EMVAIP>"             + (String.IsNullOrEmpty(this.EMVAIP)             ? String.Empty : this.EMVAIP.ToString())             + "</EMVAIP>"; //Application Interchange Profile
            strSerializedStr = strSerializedStr + "<EMVAppLabel>"        + (String.IsNullOrEmpty(this.EMVAppLabel)        ? String.Empty : this.EMVAppLabel.ToString())        + "</EMVAppLabel>"; //Application Label
            strSerializedStr = strSerializedStr + "<EMVATC>"             + (String.IsNullOrEmpty(this.EMVATC)             ? String.Empty : this.EMVATC.ToString())             + "</EMVATC>"; //Application Transaction Counter
            strSerializedStr = strSerializedStr + "<EMVCMVR>"            + (String.IsNullOrEmpty(this.EMVCMVR)            ? String.Empty : this.EMVCMVR.ToString())            + "</EMVCMVR>"; //CVM Results
            strSerializedStr = strSerializedStr + "<EMVIACDF>"           + (String.IsNullOrEmpty(this.EMVIACDF)           ? String.Empty : this.EMVIACDF.ToString())           + "</EMVIACDF>"; //Issuer Application Data Format Code
            strSerializedStr = strSerializedStr + "<EMVIACDN>"           + (String.IsNullOrEmpty(this.EMVIACDN)           ? String.Empty : this.EMVIACDN.ToString())           + "</EMVIACDN>"; //Issuer Application Data Derivation Count
            strSerializedStr = strSerializedStr + "<EMVIACOL>"           + (String.IsNullOrEmpty(this.EMVIACOL)           ? String.Empty : this.EMVIACOL.ToString())           + "</EMVIACOL>"; //Issuer Application Data Offline Counters
            strSerializedStr = strSerializedStr + "<EMVIAD>"             + (String.IsNullOrEmpty(this.EMVIAD)             ? String.Empty : this.EMVIAD.ToString())             + "</EMVIAD>"; //Issuer Application Data Derivation Key Index
            strSerializedStr = strSerializedStr + "<EMVPS>"              + (String.IsNullOrEmpty(this.EMVPS)              ? String.Empty : this.EMVPS.ToString())              + "</EMVPS>"; //Panel Serial Number
            strSerializedStr = strSerializedStr + "<EMVRFIDTTQ>"         + (String.IsNullOrEmpty(this.EMVRFIDTTQ)         ? String.Empty : this.EMVRFIDTTQ.ToString())         + "</EMVRFIDTTQ>"; //EMV Reader Capabilities
            strSerializedStr = strSerializedStr + "<EMVUPD>"             + (String.IsNullOrEmpty(this.EMVUPD)             ? String.Empty : this.EMVUPD.ToString())             + "</EMVUPD>"; //Unpredictable Number
            strSerializedStr = strSerializedStr + "<EmvRFIDCTQ>"         + (String.IsNullOrEmpty(this.EmvRFIDCTQ)         ? String.Empty : this.EmvRFIDCTQ.ToString())         + "</EmvRFIDCTQ>"; //RFID Reader Capabilities
            // The field EMVTC is written under the tag EMVTc, the spelling DeSerializeXMLResponse
            // looks for.
            strSerializedStr = strSerializedStr + "<EMVTc>"              + (String.IsNullOrEmpty(this.EMVTC)              ? String.Empty : this.EMVTC.ToString())              + "</EMVTc>";
            strSerializedStr = strSerializedStr + "<EMVTcd>"             + (String.IsNullOrEmpty(this.EMVTcd)             ? String.Empty : this.EMVTcd.ToString())             + "</EMVTcd>";
            strSerializedStr = strSerializedStr + "<HostCardEntryCode>"  + (String.IsNullOrEmpty(this.HostCardEntryCode)  ? String.Empty : this.HostCardEntryCode.ToString())  + "</HostCardEntryCode>";
            strSerializedStr = strSerializedStr + "<HostStatusMerch>"    + (String.IsNullOrEmpty(this.HostStatusMerch)    ? String.Empty : this.HostStatusMerch.ToString())    + "</HostStatusMerch>";
            strSerializedStr = strSerializedStr + "<HostStatusCust>"     + (String.IsNullOrEmpty(this.HostStatusCust)     ? String.Empty : this.HostStatusCust.ToString())     + "</HostStatusCust>";
            strSerializedStr = strSerializedStr + "<TerminalLog>"        + (String.IsNullOrEmpty(this.TerminalLog)        ? String.Empty : this.TerminalLog.ToString())        + "</TerminalLog>";
            strSerializedStr = strSerializedStr + "<HostCardType>"       + (String.IsNullOrEmpty(this.HostCardType)       ? String.Empty : this.HostCardType.ToString())       + "</HostCardType>";
            strSerializedStr = strSerializedStr + "<HostISOCode>"        + (String.IsNullOrEmpty(this.HostISOCode)        ? String.Empty : this.HostISOCode.ToString())        + "</HostISOCode>";
            strSerializedStr = strSerializedStr + "<CashBack>"           + (String.IsNullOrEmpty(this.CashBack)           ? String.Empty : this.CashBack.ToString())           + "</CashBack>";
            strSerializedStr = strSerializedStr + "<MerchName>"          + (String.IsNullOrEmpty(this.MerchantName)       ? String.Empty : this.MerchantName.ToString())       + "</MerchName>";
            strSerializedStr = strSerializedStr + "<Cashier>"            + (String.IsNullOrEmpty(this.Cashier)            ? String.Empty : this.Cashier.ToString())            + "</Cashier>";
            // VoucherXml is appended as stored, without XText, so any markup it holds becomes
            // child content of the VoucherXml element.
            strSerializedStr = strSerializedStr + "<VoucherXml>"         + (String.IsNullOrEmpty(this.VoucherXml)         ? String.Empty : this.VoucherXml.ToString())         + "</VoucherXml>";
            strSerializedStr = strSerializedStr + "<CVDResponse>"        + (String.IsNullOrEmpty(this.CVDResponse)        ? String.Empty : this.CVDResponse.ToString())        + "</CVDResponse>";
            // The block is written only when there is at least one entry. Otherwise the element is
            // left out, and reading this output back finds an empty FailedResponse value and skips
            // the parse loop.
            if (FailedResponse != null && FailedResponse.Count > 0)
            {
                strSerializedStr += @"<FailedResponse>";
                foreach (ProcessorFailedResponseParam item in FailedResponse)
                {
                    // The read loop splits the block on FailedRespInfo elements, so each item's
                    // SerializeResponse output has to be one such element for a later read to
                    // recover it.
                    strSerializedStr += item.SerializeResponse();
                }
	            strSerializedStr += @"</FailedResponse>";
            }
            // Example: a NumberOfSplits of 2 writes <NumberOfSplits>2</NumberOfSplits>, which
            // DeSerializeXMLResponse parses back to 2.
            strSerializedStr = strSerializedStr + "<NumberOfSplits>" + NumberOfSplits.ToString()       + "</NumberOfSplits>";
            // bool.ToString gives "True" or "False", and ToLower turns these into "true" or
            // "false". bool.TryParse accepts either form on the way back.
            strSerializedStr = strSerializedStr + "<IsPartialApproval>" + IsPartialApproval.ToString().ToLower() + "</IsPartialApproval>";
            strSerializedStr = strSerializedStr + "<Demo>" + Demo.ToString().ToLower()                 +   "</Demo>";
            strSerializedStr = strSerializedStr + "<PrintReceipt>" + PrintReceipt.ToString().ToLower() + "</PrintReceipt>";//Payment Page Implementation
            strSerializedStr = strSerializedStr + "<VIPRewardPercentage>" + VIPRewardPercentage.ToString() + "</VIPRewardPercentage>";
            strSerializedStr = strSerializedStr + "<CardStatus>" + CardStatus.ToString() + "</CardStatus>";
            // DeviceId has no IsNullOrEmpty test here, unlike the fields above, and relies on its
            // string value.
            strSerializedStr = strSerializedStr + "<DeviceId>" + DeviceId.ToString() + "</DeviceId>";
            // Donation, CurrencyCode and BankResponseCode are appended directly; a null
            // concatenates as an empty string, giving an empty element.
            strSerializedStr = strSerializedStr + "<Donation>" + Donation + "</Donation>";
            strSerializedStr = strSerializedStr + "<CurrencyCode>" + CurrencyCode + "</CurrencyCode>";
            strSerializedStr = strSerializedStr + "<BankResponseCode>" + BankResponseCode + "</BankResponseCode>";
            // Both indexes are written as integers, so a zero from a failed parse on read comes
            // back out as 0.
            strSerializedStr = strSerializedStr + "<SplitIndex>" + SplitIndex.ToString() + "</SplitIndex>"; ;
            strSerializedStr = strSerializedStr + "<PaymentIndex>" + PaymentIndex.ToString() + "</PaymentIndex>"; ;

            // The void references and the processor and device fields are written raw; a null
            // gives an empty element, and the text is not escaped.
            strSerializedStr = strSerializedStr + "<VoidOrigAuthCode>" + VoidOrigAuthCode + "</VoidOrigAuthCode>"; ;
            strSerializedStr = strSerializedStr + "<VoidOrigRef>" + VoidOrigRef + "</VoidOrigRef>"; ;
            strSerializedStr = strSerializedStr + "<Processor>" + Processor + "</Processor>"; ;
            strSerializedStr = strSerializedStr + "<DeviceProcessor>" + DeviceProcessor + "</DeviceProcessor>"; ;
            strSerializedStr = strSerializedStr + "<DeviceType>" + DeviceType + "</DeviceType>"; ;
            // EmployeeId and EmployeeName are the last fields written, read back by the two final
            // string lookups in DeSerializeXMLResponse.
            strSerializedStr = strSerializedStr + "<EmployeeId>" + EmployeeId + "</EmployeeId>"; ;
            strSerializedStr = strSerializedStr + "<EmployeeName>" + EmployeeName + "</EmployeeName>"; ;

            // Closes the same RespInfo root opened at the start, the name also held in
            // __XMLROOTNODENAME.
            strSerializedStr = strSerializedStr + "</RespInfo>"; 

            return strSerializedStr;
        }
    }
}
