/*
 * Collects the fixed codes exchanged with PAX terminals as compile-time constants in an internal
 * static class with no state and no methods. Integer groups identify the command in a manage,
 * payment or batch request, and the tender type. String groups hold card entry modes, CVM results,
 * card types, six-digit result codes and the key names of ExtData entries. The groups reuse the
 * same small integers, so a number only has meaning together with the group it came from. Being
 * const, each value is copied into the calling code when that code is compiled.
 */
namespace ca.renvolia.paymentprocessors.PAXUSA
{
    /// <summary>
    /// Constants used in BeldeTratransaction.xml files.
    /// </summary>
    static class ProcessorMessage
    {
        #region ManageTransType
        /// <summary>
        /// Manage transaction types run without gaps from 0 (UNKNOWN) to 40, one constant per
        /// value. A received number outside 0 to 40 matches none of them.
        /// </summary>
        internal const int PAX_ManageTransType_UNKNOWN = 0;
        internal const int PAX_ManageTransType_INIT = 1;
        internal const int PAX_ManageTransType_GETVAR = 2;
        internal const int PAX_ManageTransType_SETVAR = 3;
        internal const int PAX_ManageTransType_SHOWDIALOG = 4;
        internal const int PAX_ManageTransType_GETSIGNATURE = 5;
        internal const int PAX_ManageTransType_SHOWMESSAGE = 6;
        internal const int PAX_ManageTransType_CLEARMESSAGE = 7;
        internal const int PAX_ManageTransType_RESET = 8;
        internal const int PAX_ManageTransType_UPDATEIMAGE = 9;
        internal const int PAX_ManageTransType_DOSIGNATURE = 10;
        internal const int PAX_ManageTransType_DELETEIMAGE = 11;
        internal const int PAX_ManageTransType_SHOWTHANKYOU = 12;
        internal const int PAX_ManageTransType_REBOOT = 13;
        internal const int PAX_ManageTransType_GETPINBLOCK = 14;
        internal const int PAX_ManageTransType_INPUTACCOUNT = 15;
        internal const int PAX_ManageTransType_RESETMSR = 16;
        internal const int PAX_ManageTransType_INPUTTEXT = 17;
        internal const int PAX_ManageTransType_CHECKFILE = 18;
        internal const int PAX_ManageTransType_AUTHORIZECARD = 19;
        internal const int PAX_ManageTransType_COMPLETEONLINEEMV = 20;
        internal const int PAX_ManageTransType_REMOVECARD = 21;
        internal const int PAX_ManageTransType_GETEMVTLVDATA = 22;
        internal const int PAX_ManageTransType_SETEMVTLVDATA = 23;
        internal const int PAX_ManageTransType_INPUTACCOUNTWITHEMV = 24;
        internal const int PAX_ManageTransType_COMPLETECONTACTLESSEMV = 25;
        /// <summary>
        /// The set and get commands for SAF parameters are not adjacent: SETSAFPARAMETERS is 26 and
        /// GETSAFPARAMETERS is 38.
        /// </summary>
        internal const int PAX_ManageTransType_SETSAFPARAMETERS = 26;
        internal const int PAX_ManageTransType_SHOWTEXTBOX = 27;
        internal const int PAX_ManageTransType_REPRINT = 28;
        internal const int PAX_ManageTransType_PRINTER = 29;
        internal const int PAX_ManageTransType_SHOWITEM = 30;
        internal const int PAX_ManageTransType_CARDINSERTDETECTION = 31;
        internal const int PAX_ManageTransType_TOKENADMINISTRATIVE = 32;
        internal const int PAX_ManageTransType_SHOWDIALOGFORM = 33;
        internal const int PAX_ManageTransType_CAMERASCAN = 34;
        internal const int PAX_ManageTransType_VASSETMERCHANTPARAMETERS = 35;
        internal const int PAX_ManageTransType_VASPUSHDATA = 36;
        internal const int PAX_ManageTransType_MIFARECARD = 37;
        internal const int PAX_ManageTransType_GETSAFPARAMETERS = 38;
        internal const int PAX_ManageTransType_SESSIONKEYINJECTION = 39;
        internal const int PAX_ManageTransType_MACCALCULATION = 40;
        #endregion

        #region PaymentTransType
        /// <summary>
        /// Payment transaction types run without gaps from 0 (UNKNOWN) to 45. The same integers
        /// reappear in other groups: 1 is AUTH here, INIT among manage types, BATCHCLOSE among
        /// batch types and CREDIT among tender types. Reading one of these numbers therefore needs
        /// to know which group it belongs to.
        /// </summary>
        internal const int PAX_PaymentTransType_UNKNOWN = 0;
        internal const int PAX_PaymentTransType_AUTH = 1;
        internal const int PAX_PaymentTransType_SALE = 2;
        internal const int PAX_PaymentTransType_RETURN = 3;
        internal const int PAX_PaymentTransType_VOID = 4;
        internal const int PAX_PaymentTransType_POSTAUTH = 5;
        internal const int PAX_PaymentTransType_FORCEAUTH = 6;
        internal const int PAX_PaymentTransType_CAPTURE = 7;
        internal const int PAX_PaymentTransType_REPEATSALE = 8;
        internal const int PAX_PaymentTransType_CAPTUREALL = 9;
        internal const int PAX_PaymentTransType_ADJUST = 10;
        internal const int PAX_PaymentTransType_INQUIRY = 11;
        internal const int PAX_PaymentTransType_ACTIVATE = 12;
        internal const int PAX_PaymentTransType_DEACTIVATE = 13;
        internal const int PAX_PaymentTransType_RELOAD = 14;
        internal const int PAX_PaymentTransType_VOIDSALE = 15;
        internal const int PAX_PaymentTransType_VOIDRETURN = 16;
        internal const int PAX_PaymentTransType_VOIDAUTH = 17;
        internal const int PAX_PaymentTransType_VOIDPOSTAUTH = 18;
        internal const int PAX_PaymentTransType_VOIDFORCEAUTH = 19;
        internal const int PAX_PaymentTransType_VOIDWITHDRAWL = 20;
        internal const int PAX_PaymentTransType_REVERSAL = 21;
        internal const int PAX_PaymentTransType_WITHDRAWL = 22;
        internal const int PAX_PaymentTransType_ISSUE = 23;
        internal const int PAX_PaymentTransType_CASHOUT = 24;
        internal const int PAX_PaymentTransType_REPLACE = 25;
        internal const int PAX_PaymentTransType_MERGE = 26;
        internal const int PAX_PaymentTransType_REPORTLOST = 27;
        internal const int PAX_PaymentTransType_REDEEM = 28;
        internal const int PAX_PaymentTransType_STATUSCHECK = 29;
        internal const int PAX_PaymentTransType_SETUP = 30;
        /// <summary>
        /// INIT also exists as a manage transaction type with value 1, while this payment INIT is
        /// 31, so the two names are not interchangeable.
        /// </summary>
        internal const int PAX_PaymentTransType_INIT = 31;
        internal const int PAX_PaymentTransType_VERIFY = 32;
        internal const int PAX_PaymentTransType_REACTIVATE = 33;
        internal const int PAX_PaymentTransType_FORCEDISSUE = 34;
        internal const int PAX_PaymentTransType_FORCEDADD = 35;
        internal const int PAX_PaymentTransType_UNLOAD = 36;
        internal const int PAX_PaymentTransType_RENEW = 37;
        internal const int PAX_PaymentTransType_TOKENIZE = 38;
        internal const int PAX_PaymentTransType_GETCONVERTDETAIL = 39;
        internal const int PAX_PaymentTransType_CONVERT = 40;
        internal const int PAX_PaymentTransType_INCREMENTALAUTH = 41;
        internal const int PAX_PaymentTransType_BALANCEWITHLOCK = 42;
        internal const int PAX_PaymentTransType_REDEMPTIONWITHUNLOCK = 43;
        internal const int PAX_PaymentTransType_REWARDS = 44;
        internal const int PAX_PaymentTransType_REENTER = 45;
        #endregion

        #region BatchTransType
        /// <summary>
        /// Batch transaction types start at 1 and, unlike the manage and payment groups, have no
        /// UNKNOWN entry, so 0 matches none of them.
        /// </summary>
        internal const int PAX_BatchTransType_BATCHCLOSE = 1;
        internal const int PAX_BatchTransType_FORCEBATCHCLOSE = 2;
        internal const int PAX_BatchTransType_BATCHCLEAR = 3;
        internal const int PAX_BatchTransType_PURGEBATCH = 4;
        internal const int PAX_BatchTransType_SAFUPLOAD = 5;
        internal const int PAX_BatchTransType_DELETESAFFILE = 6;
        internal const int PAX_BatchTransType_DELETETRANSACTION = 7;
        #endregion

        #region CardEntryTypes

        /// <summary>
        /// Card entry types are one-character strings from "0" to "5" rather than integers.
        /// Matching by string equality needs that exact text: "01" does not equal
        /// CardEntryTypes_Swipe.
        /// </summary>
        internal const string CardEntryTypes_Manual = "0";
        internal const string CardEntryTypes_Swipe = "1";
        internal const string CardEntryTypes_Contactless = "2";
        internal const string CardEntryTypes_Scanner = "3";
        internal const string CardEntryTypes_Chip = "4";
        /// <summary>
        /// ChipFallBackSwipe has its own value "5", separate from Swipe "1", so a match against
        /// CardEntryTypes_Swipe alone does not include it.
        /// </summary>
        internal const string CardEntryTypes_ChipFallBackSwipe = "5";
        #endregion

        #region Extdata

        /// <summary>
        /// These ExtData key names are mixed case, while ExtData.GetValue trims and upper-cases its
        /// argument before the lookup. GetValue(EXTDATA_AmountDue) therefore looks for "AMOUNTDUE".
        /// ExtData declares no constructor, so its dictionary compares keys case-sensitively. The
        /// entry is found only if it was stored under an upper-case key; one stored as "AmountDue"
        /// returns String.Empty.
        /// </summary>
        public const string EXTDATA_AID = "AID";
        /// <summary>
        /// These constants are declared public, but ProcessorMessage has no access modifier and is
        /// therefore internal, so they are reachable only inside this assembly.
        /// </summary>
        public const string EXTDATA_AmountDue = "AmountDue";
        public const string EXTDATA_APPLAB = "APPLAB";
        public const string EXTDATA_APPPN  = "APPPN";
        public const string EXTDATA_ARC = "ARC";
        public const string EXTDATA_ATC = "ATC";
        public const string EXTDATA_AVSMessage = "AVSMessage";
        public const string EXTDATA_BatchNum = "BatchNum";
        public const string EXTDATA_Birth = "Birth";
        public const string EXTDATA_CashBackAmount = "CashBackAmount";
        public const string EXTDATA_CheckIDType = "CheckIDType";
        public const string EXTDATA_CheckIDValue = "CheckIDValue";
        public const string EXTDATA_CheckNum = "CheckNum";
        public const string EXTDATA_CheckRoutingNum = "CheckRoutingNum";
        public const string EXTDATA_CheckSaleType = "CheckSaleType";
        public const string EXTDATA_CheckType = "CheckType";
        public const string EXTDATA_ChgamtNum = "ChgamtNum";
        public const string EXTDATA_CurrentInstallment = "CurrentInstallment";
        public const string EXTDATA_CVM = "CVM";
        public const string EXTDATA_CVVMessage = "CVVMessage";
        public const string EXTDATA_DisamtNum = "DisamtNum";
        public const string EXTDATA_EBTFoodStampVoucher = "EBTFoodStampVoucher";
        public const string EXTDATA_ECommerceSecureType = "ECommerceSecureType";
        public const string EXTDATA_ECRRefNum = "ECRRefNum";
        public const string EXTDATA_EDCTYPE = "EDCTYPE";
        public const string EXTDATA_ExpDate = "ExpDate";
        public const string EXTDATA_FPSOffline = "FPSOffline";
        public const string EXTDATA_FPSReceiptModeNum = "FPSReceiptModeNum";
        public const string EXTDATA_FPSSignStatusNum = "FPSSignStatusNum";
        public const string EXTDATA_GuestNum = "GuestNum";
        public const string EXTDATA_HostCode = "HostCode";
        public const string EXTDATA_HostResp = "HostResp";
        public const string EXTDATA_HostTraceNum = "HostTraceNum";
        public const string EXTDATA_IAD = "IAD";
        public const string EXTDATA_Installments = "Installments";
        public const string EXTDATA_MerchantFee = "MerchantFee";
        public const string EXTDATA_MOTOCommerceOrderNum = "MOTOCommerceOrderNum";
        public const string EXTDATA_MOTOECommerceMode = "MOTOECommerceMode";
        public const string EXTDATA_MOTOECommerceTransaType = "MOTOECommerceTransaType";
        public const string EXTDATA_NewAccountNo = "NewAccountNo";
        public const string EXTDATA_ORIGTIP = "ORIGTIP";
        public const string EXTDATA_PhoneNum = "PhoneNum";
        public const string EXTDATA_PLCardPresent = "PLCardPresent";
        public const string EXTDATA_PLCustCode = "PLCustCode";
        public const string EXTDATA_PLEntryMode = "PLEntryMode";
        public const string EXTDATA_PLNameOnCard = "PLNameOnCard";
        public const string EXTDATA_PLPONumber = "PLPONumber";
        public const string EXTDATA_PLZip = "PLZip";
        public const string EXTDATA_SurchargeAmt = "SurchargeAmt";
        public const string EXTDATA_SignStatusNum = "SignStatusNum";
        public const string EXTDATA_TableNum = "TableNum";
        public const string EXTDATA_TaxAmount = "TaxAmount";
        public const string EXTDATA_TaxExempt = "TaxExempt";
        public const string EXTDATA_TaxExemptID = "TaxExemptID";
        public const string EXTDATA_TC = "TC";
        public const string EXTDATA_TicketNum = "TicketNum";
        public const string EXTDATA_TipAmount = "TipAmount";
        public const string EXTDATA_TSI = "TSI";
        public const string EXTDATA_TVR = "TVR";
        public const string EXTDATA_VoucherNumber = "VoucherNumber";
        /// <summary>
        /// The constant name ends in HRefNum, but the key it holds is "HREF", and lookups through
        /// ExtData.GetValue use that text.
        /// </summary>
        public const string EXTDATA_HRefNum = "HREF";

        #endregion

        #region PAX_TenderTypes
        /// <summary>
        /// Tender types run from 0 (ALL) to 9. EBT at 9 is a separate value from EBT_FOODSTAMP at 4
        /// and EBT_CASHBENEFIT at 5.
        /// </summary>
        internal const int PAX_TenderTypes_ALL = 0;
        internal const int PAX_TenderTypes_CREDIT = 1;
        internal const int PAX_TenderTypes_DEBIT = 2;
        internal const int PAX_TenderTypes_CHECK = 3;
        internal const int PAX_TenderTypes_EBT_FOODSTAMP = 4;
        internal const int PAX_TenderTypes_EBT_CASHBENEFIT = 5;
        internal const int PAX_TenderTypes_GIFT = 6;
        internal const int PAX_TenderTypes_LOYALTY = 7;
        internal const int PAX_TenderTypes_CASH = 8;
        internal const int PAX_TenderTypes_EBT = 9;
        #endregion

        #region PAXResponseCodes
        /// <summary>
        /// Result codes are six-character strings with leading zeros and are matched as exact text,
        /// so "0" or a padded "000000 " does not equal PAX_ResponseCodes_Success.
        /// </summary>
        internal const string PAX_ResponseCodes_Success = "000000";
        /// <summary>
        /// Three success codes differ only in the last digit: 0 for success, 1 for offline and 2
        /// for partial. A check against PAX_ResponseCodes_Success alone treats an offline or
        /// partial approval as something other than success.
        /// </summary>
        internal const string PAX_ResponseCodes_SuccessOffline = "000001";
        internal const string PAX_ResponseCodes_SuccessPartial = "000002";
        /// <summary>
        /// Declined is "000100", which is outside both the three success codes and the error series
        /// that follows. That series runs from "100001" to "100011".
        /// </summary>
        internal const string PAX_ResponseCodes_Declined = "000100";
        internal const string PAX_ResponseCodes_Timeout = "100001";
        internal const string PAX_ResponseCodes_Aborted = "100002";
        internal const string PAX_ResponseCodes_DataFormatError = "100003";
        internal const string PAX_ResponseCodes_UnsupportedTrans = "100004";
        internal const string PAX_ResponseCodes_UnsupportedEDC = "100005";
        internal const string PAX_ResponseCodes_BatchFailed = "100006";
        internal const string PAX_ResponseCodes_ConnectError = "100007";
        internal const string PAX_ResponseCodes_SendError = "100008";
        internal const string PAX_ResponseCodes_ReceiveError = "100009";
        internal const string PAX_ResponseCodes_CommError = "100010";
        internal const string PAX_ResponseCodes_DuplicateTransaction = "100011";
        #endregion

        #region PAX_CVMTypes
        /// <summary>
        /// CVM results are one-digit strings from "0" (failed) to "7" (no CVM required). Values "3"
        /// and "5" pair a PIN method with a signature.
        /// </summary>
        internal const string PAX_CVMTypes_FailedCVM = "0";
        internal const string PAX_CVMTypes_PlaintextOfflinePIN = "1";
        internal const string PAX_CVMTypes_OnlinePIN = "2";
        internal const string PAX_CVMTypes_PlaintextOfflinePINAndSignature = "3";
        internal const string PAX_CVMTypes_EncipheredOfflinePIN = "4";
        internal const string PAX_CVMTypes_EncipheredOfflinePIAndSignature = "5";
        internal const string PAX_CVMTypes_Signature = "6";
        internal const string PAX_CVMTypes_NoCVMRequired = "7";
        #endregion

        #region PAX_CardTypes
        /// <summary>
        /// The first five card types hold their names in upper case, while the rest hold digit
        /// strings from "5" to "9". A card-type value is therefore compared against a name or a
        /// digit depending on which constant is used.
        /// </summary>
        internal const string PAX_CardTypes_VISA = "VISA";
        internal const string PAX_CardTypes_MASTERCARD = "MASTERCARD";
        internal const string PAX_CardTypes_AMEX = "AMEX";
        internal const string PAX_CardTypes_DEBIT = "DEBIT";
        internal const string PAX_CardTypes_DISCOVER = "DISCOVER";
        internal const string PAX_CardTypes_DINERCLUB = "5";
        internal const string PAX_CardTypes_ENROUTE = "6";
        internal const string PAX_CardTypes_JCB = "7";
        internal const string PAX_CardTypes_REVOLUTIONCARD = "8";
        internal const string PAX_CardTypes_OTHER = "9";
        #endregion
    }
}
