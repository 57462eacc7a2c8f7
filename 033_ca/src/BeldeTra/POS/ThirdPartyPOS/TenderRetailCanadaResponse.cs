// =================================================================================
// 
//	FILE :		TenderRetailCanadaResponse.cs
// =================================================================================
using System;

// =================================================================================
namespace BeldeTra.POS.ThirdPartyPOS
{
	/// <summary>
	/// Tender Retail Canada response to a PAYL_INPUTREQUEST
	/// </summary>
	internal class TenderRetailCanadaResponse
	{
        // Current Language
		internal const string	__LANG_ENGLISH										= "ENGLISH [48]";
		internal const string	__LANG_FRENCH										= "FRENCH [49]";

        // Card payment methods
        internal const string __CARDENTRYMETHOD_NFC = "TAP_ICC [51]";
        internal const string __CARDENTRYMETHOD_SWIPE = "SWIPED [49]";
        internal const string __CARDENTRYMETHOD_CHIP = "ICC [53]";
        internal const string __CARDENTRYMETHOD_MANUAL = "MANUAL [50]";

        // Account types
        internal const string __ACCOUNT_CHECKING = "CHEQUING [49]";
        internal const string __ACCOUNT_SAVINGS = "SAVINGS [50]";
        internal const string __ACCOUNT_UNKNOWN = "DEFAULT [48]";

        // Card Scheme
        internal const string __CARDTYPE_AMEX = "AMEX [51]";
        internal const string __CARDTYPE_CARTEBLANCHE = "";
        internal const string __CARDTYPE_CHINAUNIONPAY = "";
        internal const string __CARDTYPE_DEBIT = "DEBIT [60]";
        internal const string __CARDTYPE_DINERS = "DINERS [54]";
        internal const string __CARDTYPE_DISCOVER = "DISCOVER [52]";
        internal const string __CARDTYPE_JCB = "JCB [55]";
        internal const string __CARDTYPE_LASER = "";
        internal const string __CARDTYPE_MASTERCARD = "MC [49]";
        internal const string __CARDTYPE_VISA = "VISA [50]";

        // Response codes
        internal const string __RESPONSECODE_APPROVED			            = "[49]";
		internal const string __RESPONSECODE_COMMUNICATIONERROR             = "[80]";
        internal const string __RESPONSECODE_DECLINED                       = "[48]";
		internal const string __RESPONSECODE_INVALIDCARD		            = "[70]";

        // Transaction Status
        internal const string __TRANSACTIONSTATUS_APPROVED = "1 [49]";
        internal const string __TRANSACTIONSTATUS_APPROVEDOFFLINE = "2 [50]";
        internal const string __TRANSACTIONSTATUS_DECLINED = "0 [48]";

        // Transaction attributes
        /// <summary>Tip</summary>
        internal string Tip
		{
			// Tip and the wrapper properties that follow are how code outside the class fills the
			// Native_ values, because every Native_ property has a private setter;
			// GetNativePOSMessage reads the Native_ values, not these wrappers.
			get { return this.Native_TIP; }
			set { this.Native_TIP 				= value; }
		}
        /// <summary>CashBack</summary>
        internal string CashBack
		{
			get { return this.Native_CBK; }
			set { this.Native_CBK 				= value; }
		}

        /// <summary>ApprovedAmount</summary>
        internal string ApprovedAmount
		{
			get { return this.Native_TAT; }
			// Setting ApprovedAmount writes the same string to Native_TAT and Native_AMT, so the
			// AMT and TAT fields of the reply carry equal values. The getter reads Native_TAT
			// only.
			set { this.Native_TAT 				= value;
                  this.Native_AMT               = value; }
		}

        /// <summary>CardNumber</summary>
        internal string CardNumber
		{
            get { return this.Native_CRN; }
			set { this.Native_CRN 				= value; }
		}

        /// <summary>ApprovalCode</summary>
        internal string ApprovalCode
		{
            get { return this.Native_AUT; }
			set { this.Native_AUT 				= value; }
		}

        /// <summary>CardLanguage</summary>
        internal string CardLanguage
        {
            get { return this.Native_LNG; }
            set { this.Native_LNG = value; }
        }

        /// <summary>TransactionDate</summary>
        internal string TransactionDate
		{
            get { return this.Native_DAT; }
			set { this.Native_DAT 				= value; }
		}

        /// <summary>TransactionTime</summary>
        internal string TransactionTime
		{
            get { return this.Native_TIM; }
			set { this.Native_TIM 				= value; }
		}

        /// <summary>Sequence</summary>
        internal string Sequence
		{
            get { return this.Native_SEQ; }
			set { this.Native_SEQ 				= value; }
		}

        /// <summary>Entry Method</summary>
        internal string CardEntryMethod
        {
            get { return this.Native_SWP; }
            set { this.Native_SWP = value; }
        }

        /// <summary>CardType</summary>
        internal string CardType
        {
            get { return this.Native_CRT; }
            set { this.Native_CRT = value; }
        }

        /// <summary>Account (Credit, Cheque, Savings etc)</summary>
        internal string Account
        {
            get { return this.Native_DBA; }
            set { this.Native_DBA = value; }
        }

        /// <summary>Surcharge</summary>
        internal string Surcharge
		{
            get { return this.Native_FEE; }
			set { this.Native_FEE 				= value; }
		}

        /// <summary>DisplayText</summary>
        internal string DisplayText
		{
            get { return this.Native_DSP; }
			set { this.Native_DSP 				= value; }
		}

        /// <summary>AVS</summary>
        internal string AVS
        {
            get { return this.Native_AVS; }
            set { this.Native_AVS = value; }
        }

        /// <summary>SignatureRequired</summary>
        internal string SignatureRequired
		{
            get { return this.Native_SIG; }
			set { this.Native_SIG 				= value; }
		}

        /// <summary>InvoiceNumber</summary>
        internal string InvoiceNumber
        {
            get { return this.Native_INV; }
            set { this.Native_INV = value; }
        }

        /// <summary>TerminalId</summary>
        internal string TerminalId
        {
            get { return this.Native_TRM; }
            set { this.Native_TRM = value; }
        }

        /// <summary>Application ID</summary>
        internal string AID
        {
            get { return this.Native_AID; }
            set { this.Native_AID = value; }
        }

        /// <summary>Application Label</summary>
        internal string AppLabel
        {
            // The getter pads to at least 16 characters and maps a never-set label to 16 spaces.
            // PadRight never truncates, so a label longer than 16 comes back whole.
            get { return (this.Native_APL ?? string.Empty).PadRight(16, ' '); }
            // The stored label is padded before it is kept, so "VISA" is stored as "VISA" plus 12
            // spaces. A null value throws NullReferenceException here, because PadRight is called
            // on it.
            set { this.Native_APL = value.PadRight(16, ' '); }
        }

        /// <summary>Transaction Verification Result</summary>
        internal string TVR
        {
            get { return this.Native_TVR; }
            set { this.Native_TVR = value; }
        }

        /// <summary>Authorization Request Cryptogram</summary>
        internal string ARQ
        {
            get { return this.Native_ARQ; }
            set { this.Native_ARQ = value; }
        }

        /// <summary>Application Transaction Counter</summary>
        internal string ATC
        {
            get { return this.Native_ATC; }
            set { this.Native_ATC = value; }
        }

        /// <summary>Unpredicable Number (random generion). To be used by POS in ARPC (Authorisation Response Cryptogram)</summary>
        internal string UPN
        {
            get { return this.Native_UPN; }
            set { this.Native_UPN = value; }
        }

        /// <summary>Cryptogram Verification Reason. The method used to verify the cryptogram.</summary>
        internal string CVR
        {
            get { return this.Native_CVR; }
            set { this.Native_CVR = value; }
        }

        /// <summary>Card Application Interchange Profile</summary>
        internal string AIP
        {
            get { return this.Native_AIP; }
            set { this.Native_AIP = value; }
        }

        /// <summary>Issuer Application Data</summary>
        internal string IAD
        {
            get { return this.Native_IAD; }
            set { this.Native_IAD = value; }
        }

        /// <summary>Cryptogram Information Data</summary>
        internal string CID
        {
            get { return this.Native_CID; }
            set { this.Native_CID = value; }
        }

        /// <summary>
        /// Transaction Certificate Confirmation, if the TC has been confirmed or not.
        /// This is returned if the terminal cannot setup an online connection to confirm the ARQC .
        /// </summary>
        internal string TCC
        {
            get { return this.Native_TCC; }
            set { this.Native_TCC = value; }
        }

        /// <summary>Transaction Certification Data</summary>
        internal string TCD
        {
            get { return this.Native_TCD; }
            set { this.Native_TCD = value; }
        }

        /// <summary>Terminal generated Random number</summary>
        internal string TRI
        {
            get { return this.Native_TRI; }
            set { this.Native_TRI = value; }
        }

        /// <summary>Receipt printed for the Customer/Client</summary>
        internal string ReceiptCustomer
        {
            get { return this._receiptCustomer; }
            set { this._receiptCustomer = value; }
        }

        /// <summary>Receipt printed for the Merchant</summary>
        internal string ReceiptMerchant
        {
            get { return this._receiptMerchant; }
            set { this._receiptMerchant = value; }
        }

        /// <summary>
        /// Both receipts start as empty strings rather than null. The message builder appends
        /// ReceiptCustomer directly, and it skips the merchant part only when ReceiptMerchant is
        /// null or empty.
        /// </summary>
        private string _receiptCustomer = string.Empty;
        private string _receiptMerchant = string.Empty;

        /// <summary> Transaction Status value testing </summary>
        internal string TransactionStatus
        {
            // TransactionStatus is stored in Native_ISO, so it is emitted as the ISO field of the
            // reply.
            get { return this.Native_ISO; }
            set { this.Native_ISO = value; }
        }

        // Override attributes
        /// <summary>
        /// NativePOSMessage formats the data in java (type) strings for the requesting POS (PAYL_INPUTREQUEST)
        /// </summary>
        internal string NativePOSMessage
		{
			// The message is rebuilt on each read. It reflects the flags and fields as they are at
			// that moment, so set them before reading this property.
			get { return this.GetNativePOSMessage(); }
		}
        // =============================================================================
        internal bool IsApproved { get; set; }
        /// <summary>
        /// GetNativePOSMessage tests IsApproved first, then IsCancelled, then IsDeclined. If
        /// several flags are true, the first one in that order decides the header. GetStatusMessage
        /// likewise lets IsCancelled win over IsDeclined.
        /// </summary>
        internal bool IsCancelled { get; set; }
        internal bool IsDeclined { get; set; }
        // =================================================== Native Tender Retail attributes
        internal string Native_TRM { get; private set; }
		internal string Native_OPR { get; private set; }
		internal string Native_MRC { get; private set; }
        //
		internal string Native_AMT { get; private set; }
        internal string Native_CBK { get; private set; }
        internal string Native_TAT { get; private set; }
        internal string Native_TIP { get; private set; }
        internal string Native_FEE { get; private set; }
        internal string Native_TOK { get; private set; }
        internal string Native_CRN { get; private set; }
        internal string Native_TYP { get; private set; }
        internal string Native_PYT { get; private set; }
        internal string Native_CRT { get; private set; }
        internal string Native_DBA { get; private set; }
        internal string Native_LNG { get; private set; }
        internal string Native_SWP { get; private set; }
        internal string Native_AUT { get; private set; }
        internal string Native_REF { get; private set; }
        internal string Native_SEQ { get; private set; }
        internal string Native_DAT { get; private set; }
        internal string Native_TIM { get; private set; }
        internal string Native_RCP { get; private set; }
        internal string Native_SIG { get; private set; }
        internal string Native_DSP { get; private set; }
        internal string Native_PPD { get; private set; }
        internal string Native_AVS { get; private set; }
        internal string Native_REI { get; private set; }
        internal string Native_ISO { get; private set; }
        internal string Native_B24 { get; private set; }
        internal string Native_INV { get; private set; }
        internal string Native_PSD { get; private set; }
        internal string Native_CST { get; private set; }
        internal string Native_HST { get; private set; }
        internal string Native_GHT { get; private set; }
        internal string Native_LHT { get; private set; }
        internal string Native_PHT { get; private set; }
        internal string Native_TRI { get; private set; } // EMV Terminal Random number
        internal string Native_VVC { get; private set; } // Vive Visa Token
        internal string Native_VCL { get; private set; } // Vive Visa Login
        internal string Native_AID { get; private set; }
        internal string Native_APL { get; private set; }
        internal string Native_TVR { get; private set; }
        internal string Native_ARQ { get; private set; }
        internal string Native_ATC { get; private set; }
        internal string Native_UPN { get; private set; }
        internal string Native_CVR { get; private set; }
        internal string Native_AIP { get; private set; }
        internal string Native_IAD { get; private set; }
        internal string Native_CID { get; private set; }
        internal string Native_TCC { get; private set; } //Transaction Certificate Confirmation.  If the TC has been confirmed or not.
        internal string Native_TCD { get; private set; }
        internal string Native_PRN { get; private set; }
        // =============================================================================

        /// <summary>
        /// Builds the native POS message from the tender retail data values.
        /// </summary>
        private string GetNativePOSMessage()
		{
			// msg is captured by both delegates, and each call appends to it in place. The order
			// of the addField calls below is therefore the order of the fields in the reply.
			string msg 			= string.Empty;
			Action<string, string> addField = delegate(string fieldId, string fieldValue)
            {
                // Each field starts with CRLF and has the form "ID:value", with the id
                // upper-cased. For example, addField("trm", "42") appends "\r\nTRM:42". A null
                // value becomes an empty string through string.Format.
                msg += string.Format("\r\n{0}:{1}", fieldId.ToUpper(), fieldValue);
            };

            // This delegate gives a fixed-width field. It cuts the value to fieldLength
            // characters, then pads it with spaces to fieldLength. For example, "ABC" with length
            // 16 becomes "ABC" plus 13 spaces, a 20-character value keeps its first 16 characters,
            // and null becomes 16 spaces.
            Action<string, string,int> addPaddedField = delegate (string fieldId, string fieldValue, int fieldLength)
                {
                    string temp = fieldValue ?? string.Empty;
                    string outputValue = temp.Length < fieldLength ? temp : temp.Substring(0, fieldLength);
                    msg += string.Format("\r\n{0}:{1}", fieldId.ToUpper(), outputValue.PadRight(fieldLength, ' '));
                };

			// The reply opens with control character 0x02, then "ANS", another 0x02 and a space.
			// The matching 0x03 is appended at the very end, after the receipt block.
			msg					= string.Format("{0}ANS{0} ", (char)0x02); // Reply to request

            // The header line is a one-letter status, a 41-character slot, a 53-character slot and
            // CRLF, 95 characters before the line break. Each branch below fills these slots in
            // its own way.
            if (this.IsApproved)
            {
                // The approval code fills the 41-character slot, and "00" padded to 53 fills the
                // second one. For example, "123456" gives "A123456" plus 35 spaces, then "00" plus
                // 51 spaces. PadRight does not truncate, so a code longer than 41 characters
                // pushes the later columns right. A null ApprovalCode throws here.
                msg += "A" + ApprovalCode.PadRight(41, ' ') + "00".PadRight(53, ' ') + "\r\n";
                // After the header, a 0x1c-delimited RCP marker and a RES line follow. The RES
                // value is chosen per branch: approved, cancelled and declined each use their own
                // literal.
                msg += string.Format("{0}RCP{0}RES:1[49]", (char)0x1c);
            }
            else if (this.IsCancelled)
            {
                // A cancelled reply uses "E" and puts the localized status text in the
                // 41-character slot, with the second slot left blank. The French cancelled text is
                // 23 characters and the English one is 25, so both fit the slot.
                msg += "E" + GetStatusMessage().PadRight(41, ' ') + String.Empty.PadRight(53, ' ') + "\r\n";
                msg += string.Format("{0}RCP{0}RES:h[104]", (char)0x1c);
            }
            else if (this.IsDeclined)
            {
                // A declined reply uses "F" with the declined text. Its RES literal is the same
                // one the no-flag branch below uses.
                msg += "F" + GetStatusMessage().PadRight(41, ' ') + String.Empty.PadRight(53, ' ') + "\r\n";
                msg += string.Format("{0}RCP{0}RES:0[48]", (char)0x1c);
            }
            else
            {
                // No flag is set here, so the header is "F" followed by a blank 41-character slot
                // with no status text. The RES line matches the declined branch.
                msg += "F" + String.Empty.PadRight(41, ' ') + String.Empty.PadRight(53, ' ') + "\r\n";
                // Both the declined branch and the no-flag branch emit this RES line, so the two
                // differ only in the status text inside the header slot.
                msg += string.Format("{0}RCP{0}RES:0[48]", (char)0x1c);
            }

            // The fields are written in a fixed order. Most come straight from the Native_ values;
            // the exceptions are noted at the lines where they occur.
            addField("TRM", this.Native_TRM);
            addField("OPR", this.Native_OPR);
            addField("MRC", this.Native_MRC);
            addField("AMT", this.Native_AMT);
            addField("CBK", this.Native_CBK);
            addField("TAT", this.Native_TAT);
            addField("TIP", this.Native_TIP);
            addField("FEE", this.Native_FEE);
            addField("CRN", this.Native_CRN);
            // TYP is derived from IsApproved alone ("4" when approved, otherwise "0"), and
            // Native_TYP is not read. EXP is always the literal "****".
            addField("TYP", this.IsApproved ? "4" : "0");
            addField("EXP", "****");
            addField("CRT", this.Native_CRT);
            addField("DBA", this.Native_DBA);
            addField("LNG", this.Native_LNG);
            addField("SWP", this.Native_SWP);
            addField("AUT", this.Native_AUT);
            addField("REF", this.Native_REF);
            addField("SEQ", this.Native_SEQ);
            addField("DAT", this.Native_DAT);
            addField("TIM", this.Native_TIM);
            // When the transaction is not approved, both RCP and DSP carry the localized status
            // text from GetStatusMessage. When it is approved, both carry Native_DSP, the value
            // set through DisplayText.
            addField("RCP", !this.IsApproved ? GetStatusMessage() : this.Native_DSP);
            addField("SIG", this.Native_SIG);
            addField("DSP", !this.IsApproved ? GetStatusMessage() : this.Native_DSP);
            addField("PPD", this.Native_PPD);
            addField("AVS", this.Native_AVS);
            // REI is always the literal "UNKNOWN [0]", and Native_REI is not read. TR2, a few
            // lines below, is always empty.
            addField("REI", "UNKNOWN [0]");
            addField("ISO", this.Native_ISO);
            addField("B24", this.Native_B24);
            addField("INV", this.Native_INV);
            addField("TR2", string.Empty);
            addField("PSD", this.Native_PSD);
            // CST is the only fixed-width field, always exactly 16 characters, because it goes
            // through addPaddedField. A value longer than 16 characters loses everything past the
            // 16th.
            addPaddedField("CST", this.Native_CST, 16);
            addField("HST", this.Native_HST);
            addField("GHT", this.Native_GHT);
            addField("LHT", this.Native_LHT);
            addField("PHT", this.Native_PHT);
            addField("VVC", this.Native_VVC); // Vive Visa Token
            addField("VCL", this.Native_VCL); // Vive Visa Login


            // Receipt data
            msg += string.Format("\r\n{0}RCT{0}", (char)0x1c) + this.ReceiptCustomer + (!(string.IsNullOrEmpty(this.ReceiptMerchant)) ? "\u001B" + this.ReceiptMerchant : string.Empty);
            
            // Just above, the receipt block opens with 0x1c, "RCT" and 0x1c, followed by the
            // customer receipt. The merchant receipt is added after an ESC character only when it
            // is non-empty. The closing 0x03 then ends the message.
            msg += "\u0003";

            return msg.Trim();
		}
        // =============================================================================
        private string GetStatusMessage()
        {
            // French text is chosen when either the current culture or the current UI culture of
            // the calling thread has the two-letter name "fr". For example, fr-CA formatting with
            // an English UI still yields French. Any other language yields English.
            if (System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName.Equals("fr", StringComparison.InvariantCulture) || System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.Equals("fr", StringComparison.InvariantCulture))
            {
                // IsCancelled is checked before IsDeclined, matching the order used by
                // GetNativePOSMessage. When neither flag is set, the "not completed" text is
                // returned. That text is what RCP and DSP carry in the header branch where no flag
                // is set.
                if (this.IsCancelled)
                {
                    return "CANCELLER PAR LE CLIENT";
                }
                else if (this.IsDeclined)
                {
                    return "TRANSACTION REFUSÉE";
                }
                else
                {
                    return "NON COMPLETEE";
                }
            }
            else
            {
                // The English texts mirror the French branch case for case, so the choice of text
                // depends only on the flags, never on IsApproved.
                if (this.IsCancelled)
                {
                    return "CANCELLED BY THE CUSTOMER";
                }
                else if (this.IsDeclined)
                {
                    return "TRANSACTION DECLINED";
                }
                else
                {
                    return "NOT COMPLETED";
                }
            }
        }

    }
}
// *********************************** End of File ********************************
