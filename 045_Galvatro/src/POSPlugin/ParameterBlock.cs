using System;
using System.Collections.Generic;
using System.Linq;
using Galvatro.Communication.Protocols;

namespace POSPlugin
{
    /// <summary>
    /// Class use to send and receive Galvatro Parameter Block data.
    /// This class inherit the Galvatro.Communication.PumpProtocol class, reconized for Galvatro Pump Protocol
    /// </summary>
    public class ParameterBlock : PumpProtocol
    {
        #region Protocol construction

        #region Protocol rules

        public const string kParamAccept = "Accept";
        public const string kParamAccount = "Account";
        public const string kParamAccountBalance = "AccountBalance";
        public const string kParamAccountOnline = "AccountOnline";
        public const string kParamAlwaysPrint = "AlwaysPrint";
        public const string kParamAmount = "Amount";
        public const string kParamAmountWTx = "AmountWTx";
        public const string kParamAppName = "AppName";
        public const string kParamApprovedAmount = "ApprovedAmount";
        public const string kParamAuthNumber = "AuthNumber";
        public const string kParamAsync = "Async";
        public const string kParamBank = "Bank";
        public const string kParamBarcode = "Barcode";
        public const string kParamBCAlignment = "BCAlignment";
        public const string kParamBCSymbologie = "BCSymbologie";
        public const string kParamBCTextPosition = "BCTextPosition";
        public const string kParamBCHeight = "BCHeight";
        public const string kParamBCWidth = "BCWidth";
        public const string kParamBitField = "BitField";
        public const string kParamButtonNumber = "ButtonNumber";
        public const string kParamCardArgument = "CardArgument";
        public const string kParamCardNumber = "CardNumber";
        public const string kParamCardType = "CardType";
        public const string kParamCashierID = "CashierID";
        public const string kParamCashierLang = "CashierLang";
        public const string kParamCashierLevel = "CashierLevel";
        public const string kParamCashierName = "CashierName";
        public const string kParamCashierNumb = "CashierNumb";
        public const string kParamChanged = "Changed";
        public const string kParamCheckConverted = "CheckConverted";
        /// <summary>
        /// This is a format pattern: the column index replaces {0}, so column 2 gives "Column2".
        /// </summary>
        public const string kParamColumnX = "Column{0}";
        /// <summary>
        /// The same pattern applies here: the column index is substituted, so column 2 gives
        /// "ColumnAlign2".
        /// </summary>
        public const string kParamColumnAlignX = "ColumnAlign{0}";
        public const string kParamColumnCount = "ColumnCount";
        public const string kParamCommodity = "Commodity";
        public const string kParamCompany = "Company";
        public const string kParamContactLang = "ContactLang";
        public const string kParamContactNumb = "ContactNumb";
        public const string kParamContextID = "ContextID";
        public const string kParamCouponUPC = "CouponUPC";
        public const string kParamCurrentSaleAmount = "CurrentSaleAmount";
        public const string kParamCustomerNumb = "CustomerNumb";
        /// <summary>
        /// The constant names differ from the keys they send: the keys are "TaxNumber1" to
        /// "TaxNumber4", without the "Customer" prefix.
        /// </summary>
        public const string kParamCustomerTaxNumber1 = "TaxNumber1";
        public const string kParamCustomerTaxNumber2 = "TaxNumber2";
        public const string kParamCustomerTaxNumber3 = "TaxNumber3";
        public const string kParamCustomerTaxNumber4 = "TaxNumber4";
        public const string kParamDecimal = "Decimal";
        public const string kParamDept = "Dept";
        public const string kParamDesc = "Desc";
        public const string kParamDestination = "Destination";
        public const string kParamDiscountAmount = "DiscountAmount";
        public const string kParamDiscountRate = "DiscountRate";
        public const string kParamDuration = "Duration";
        public const string kParamEmail = "Email";
        public const string kParamEncryption = "Encryption";
        public const string kParamFileVersion = "FileVersion";
        public const string kParamFirstName = "FirstName";
        public const string kParamFreeBe = "FreeBe";
        public const string kParamFoodstamp = "Foodstamp";
        public const string kParamFoodStampEligible = "FoodStampEligible";
        public const string kParamFoodStampExemptTaxes = "FoodStampExemptTaxes";
        public const string kParamFSAAmount = "FSAAmount";
        public const string kParamFSARxAmount = "FSARxAmount";
        public const string kParamFunction = "Function";
        /// <summary>
        /// The key sent on the wire is "Height", whatever the constant is called.
        /// </summary>
        public const string kParamHeigth = "Height";
        public const string kParamInputBuffer = "InputBuffer";
        public const string kParamInputType = "InputType";
        public const string kParamItemContextID = "ItemContextID";
        public const string kParamItemRecordType = "ItemRecordType";
        public const string kParamItemID = "ItemID";
        public const string kParamLinkedItemID = "LinkedItemID";
        public const string kParamItemNumb = "ItemNumb";
        public const string kParamItemSoldBehavior = "ItemSoldBehavior";
        public const string kParamLanguageFolder = "LanguageFolder";
        public const string kParamLastName = "LastName";
        public const string kParamLast = "Last";
        public const string kParamLeadingZeros = "LeadingZeros";
        public const string kParamLine = "Line";
        public const string kParamListItemNumber = "ListItemNumber";
        /// <summary>
        /// A title index replaces {0}, so title 1 gives "ListTitle1".
        /// </summary>
        public const string kParamListTitle = "ListTitle{0}";
        public const string kParamLocalIniFile = "LocalIniFile";
        public const string kParamLoyaltyType = "LoyaltyType";
        public const string kParamLoyaltyCard = "LoyaltyCard";
        public const string kParamMainIniFile = "MainIniFile";
        public const string kParamMax = "Max";
        public const string kParamMessage = "Message";
        public const string kParamMessageType = "MessageType";
        public const string kParamMin = "Min";
        public const string kParamName = "Name";
        public const string kParamNoChange = "NoChange";
        public const string kParamNoHold = "NoHold";
        public const string kParamOriginalFunction = "OriginalFunction";
        public const string kParamParamsVersion = "ParamsVersion";
        public const string kParamPhone = "Phone";
        public const string kParamPluginIsReceiptPrinter = "PluginIsReceiptPrinter";
        public const string kParamPluginName = "PluginName";
        public const string kParamPOSName = "POSName";
        public const string kParamPrice = "Price";
        public const string kParamPrintLineOptions = "PrintLineOptions";
        public const string kParamDoNotPrintPOSReceipt = "DoNotPrintPOSReceipt";
        public const string kParamPrintType = "PrintType";
        public const string kParamPromptForSignature = "PromptForSignature";
        public const string kParamPromptType = "PromptType";
        public const string kParamPromptIfRefund = "PromptIfRefund";
        public const string kParamPromptIfReversal = "PromptIfReversal";
        public const string kParamQty = "Qty";
        public const string kParamRawData = "RawData";
        public const string kParamReceiptType = "ReceiptType";
        public const string kParamReceiptCompleted = "ReceiptCompleted";
        public const string kParamReceiptWidth = "ReceiptWidth";
        public const string kParamRefund = "Refund";
        public const string kParamRefundMode = "RefundMode";
        public const string kParamRemainingToPay = "RemainingToPay";
        public const string kParamRes = "Res";
        public const string kParamResDesc = "ResDesc";
        public const string kParamReversal = "Reversal";
        public const string kParamReversedTransNumb = "ReversedTransNumb";
        public const string kParamReversalData = "ReversalData";
        public const string kParamRoutingNumber = "RoutingNumber";
        public const string kParamSaleTotalAmount = "SaleTotalAmount";
        public const string kParamSerial = "Serial";
        public const string kParamSCOSignatureCapture = "SCOSignatureCapture";
        public const string kParamSignature = "Signature";
        public const string kParamSignaturedCaptured = "SignaturedCaptured";
        public const string kParamStoreNumb = "StoreNumb";
        public const string kParamSubDept = "SubDept";
        public const string kParamSubTotal = "SubTotal";
        public const string kParamSubTotalRequired = "SubTotalRequired";
        public const string kParamSystemLang = "SystemLang";
        public const string kParamTaxFlags = "TaxFlags";
        public const string kParamTaxes = "Taxes";
        public const string kParamTax1 = "Tax1";
        public const string kParamTax2 = "Tax2";
        public const string kParamTax3 = "Tax3";
        public const string kParamTax4 = "Tax4";
        public const string kParamTenderAmount = "TenderAmount";
        public const string kParamTenderFunction = "TenderFunction";
        public const string kParamTenderOptions = "TenderOptions";
        public const string kParamTermNumb = "TermNumb";
        public const string kParamTimeout = "Timeout";
        public const string kParamTipAmount = "TipAmount";
        public const string kParamTipFunction = "TipFunction";
        public const string kParamTipPLUNumber = "TipPLUNumber";
        public const string kParamTaxExempt = "TaxExempt";
        public const string kParamTotal = "Total";
        public const string kParamTrack1 = "Track1";
        public const string kParamTrack2 = "Track2";
        public const string kParamTrack3 = "Track3";
        public const string kParamTraining = "Training";
        public const string kParamTransNumb = "TransNumb";
        public const string kParamTriggeredByPlugin = "TriggeredByPlugin";
        public const string kParamValue = "Value";
        public const string kParamValidation = "Validation";
        public const string kParamWeight = "Weight";
        public const string kParamWIC = "WIC";
        public const string kParamWidth = "Width";

        #endregion

        #region parameters values enum

        /// <summary>Offer both merchant and customer receipt</summary>
        public enum ReceiptType
        {
            /// <summary>Merchant have the receipt</summary>
            Merchant = 1,
            /// <summary>Customer have the receipt</summary>
            Customer = 2,
            /// <summary>Both customer and merchant must have the receipt</summary>
            CustomerAndMerchant = 3,
            /// <summary>AHC is the receipt</summary>
            Report = 4,
            /// <summary>POS have the responsibility to print the receipt.</summary>
            PartOfPOSReceipt= 5
        }

        /// <summary>Where information must be specifically displayed</summary>
        public enum Destination
        {
            /// <summary>The message is displayed for the cashier</summary>
            Cashier = 1,
            /// <summary>The message is displayed for the customer</summary>
            Customer = 2,
            /// <summary>The message is displayed for the customer and the cashier</summary>
            Both = 3
        }

        /// <summary>Which kind of data you want from the card.</summary>
        public enum CardType
        {
            /// <summary>
            /// Use the wizard tables to identify the card type.
            /// </summary>
            UseDefinitionTable = 1,

            /// <summary>
            /// You want an account number for a monetary transaction.
            /// </summary>
            Account = 2,

            /// <summary>
            /// You want an account number for a loyalty transaction.
            /// </summary>
            Loyalty = 3
        }

        /// <summary>Input method which acquired the data</summary>
        public enum InputType
        {
            /// <summary>The data was entered using the keyboard</summary>
            Keyboard = 1,
            /// <summary>The data has been scanned via a barode scanner</summary>
            Scanner = 2,
            /// <summary>The data was read from a magnetic strip reader</summary>
            MSR = 3,
            /// <summary>The data was read from a printed bank check using a magnetic reader</summary>
            MICR = 4
        }

        /// <summary>The behavior of the sold items for this transaction</summary>
        public enum ItemSoldBehavior
        {
            /// <summary>The AHC can send items to the POS</summary>
            AsWeGo = 1,
            /// <summary>The POS only send items once at the beginning of the transaction</summary>
            BeforeSubTotal = 2,
            /// <summary>The POS should not send items</summary>
            NoItems = 3
        }


        /// <summary>Item record type</summary>
        public enum ItemRecordType
        {
            /// <summary> Item sold </summary>
            Item = 1,
            /// <summary>Vendor coupon</summary>
            VendorCoupon = 2,
            /// <summary>Store coupon</summary>
            StoreCoupon = 3,
            /// <summary>Bottle deposit sale</summary>
            BottleSale = 4,
            /// <summary>Bottle deposit refund</summary>
            BottleRefund = 5,
            /// <summary>Environment fee</summary>
            EnvironmentalFee = 6,
            /// <summary>Recieve on account</summary>
            ReceiveOnAccount = 7,
            /// <summary>Gift certificate</summary>
            GiftCertificate = 8,
            /// <summary>Discount on global level</summary>
            GlobalDiscount = 9,
            /// <summary>Discount on item level</summary>
            ItemDiscount = 10,
            /// <summary>Prompt list </summary>
            PromptFromPromptList = 11,
            /// <summary>Miscellaneous</summary>
            Miscellaneous = 99,
        }

        /// <summary>Type of prompt result</summary>
        public enum PromptType
        {
            /// <summary>Prompt returns number</summary>
            Numeric = 1,
            /// <summary>Prompt returns amount</summary>
            Amount = 2,
            /// <summary>Prompt returns alphanumeric</summary>
            Alphanumeric = 3,
            /// <summary>Prompt returns uppercase alphanumeric</summary>
            AlphanumericUpper = 4,
            /// <summary>Prompt returns lowercase alphanumeric</summary>
            AlphanumericLower = 5,
            /// <summary>Prompt return full name</summary>
            AlphanumericName = 6,
            /// <summary>Prompt return date</summary>
            Date = 7,
            /// <summary>Reserved</summary>
            Reserved1 = 8,
            /// <summary>Reserved</summary>
            Reserved2 = 9,
            /// <summary>Prompt returns logical value</summary>
            Logical = 10
        }

        /// <summary>Possible logical values</summary>
        public enum Logical
        {
            /// <summary>The value is boolean and true</summary>
            ParamsTrue = 1,
            /// <summary>The value is boolean and false</summary>
            ParamsFalse = 0
        }

        /// <summary> Message displayed on POS</summary>
        public enum MessageType
        {
            /// <summary>Message is waiting for an answer</summary>
            Standard = 1,

            /// <summary>Message is waiting for confirmation</summary>
            Confirmation = 2,

            /// <summary>Message is displayed for 15 seconds and automatically disappears</summary>
            Duration15Sec = 3
        };

        /// <summary>Print kind where the information is send</summary>
        public enum PrintType
        {
            /// <summary>The information must be send to the receipt header</summary>
            Header = 1,
            /// <summary>The information must be send to the receipt footer</summary>
            Footer = 2,
            /// <summary>The information is sent on the detail line</summary>
            Coupon = 3,
            /// <summary>Information is sent to check that player will take to bank</summary>
            BankStub = 4,
            /// <summary>The information is sent on the sale receipt</summary>
            Receipt = 5,
            /// <summary>Information sent to a reprinted receipt</summary>
            ReceiptReprint = 6,
            /// <summary>The information is sent on the account stub</summary>
            AccountStub = 7,
            /// <summary>Information sent to the hold receipt</summary>
            HoldReceipt = 8,
            /// <summary>Information sent to the report printer</summary>
            Report = 9
        }

        /// <summary>Lines that are print on the receipt, the line can be a barcode</summary>
        public enum PrintLineOptions
        {
            /// <summary>The line is a normal line</summary>
            Normal = 0,
            /// <summary>The line should not be displayed on the POS</summary>
            HiddenLine = 1,
            /// <summary>The line is printed in bold</summary>
            Bold = 2,
            /// <summary>The line is printed in red </summary>
            Red = 3,
            /// <summary>The line is printed in reverse mode</summary>
            Reverse = 4,
            /// <summary>The line is printed larger on width</summary>
            DoubleWidth = 5,
            /// <summary>The line is printed larger on width and on height</summary>
            DoubleWidthAndHeight = 6,
            /// <summary>The line is a barcode</summary>
            Barcode = 7
        }

        /// <summary>Possible POS tender</summary>
        public enum POSTenders
        {
            /// <summary>
            /// A value of 0 means the tender is taken from the button pressed rather than from a
            /// fixed tender code.
            /// </summary>
            UseButtonTender = 0,
            Cash = 101,
            Check = 102,
            Coupon = 107,
            CheckECC = 128,
            Debit = 103,
            DebitVisa = 136,
            Credit = 104,
            Visa = 130,
            Mastercard = 131,
            AmericanExpress = 132,
            Discover = 133,
            OfflineCreditCard = 134,
            Diners = 135,

            VisaDebit = 136,
            Charge = 106,
            WIC = 119,
            EBTFoodstamp = 121,
            EBTCash = 122,
            Prepaid = 124,
            GenericCard = 127,
            Points = 140,
            LoyaltyPoints = 152
        }

        /// <summary>
        /// These options qualify a tender sent with the TenderOptions parameter.
        /// </summary>
        public enum POSTenderOptions
        {
            FSACard = 1,
            SignatureCaptured = 2,
            CannotReverseTransaction = 3
        }
         

        /// <summary> If a barcode is printed on a POS receipt, there are options to control the alignment of the barcode</summary>
        public enum BarcodeAlignement
        {
            Left = 1,
            Center = 2,
            Right = 3
        }

        /// <summary>If a barcode is printed on a POS receipt, there are options to control the text characters of the barcode</summary>
        public enum BarcodeTextPosition
        {
            None = 1,
            Above = 2,
            Below = 3
        }

        /// <summary>List of barcode symbologies supported</summary>
        public enum BarcodeSymbologie
        {
            UPCA = 101,
            UPCE = 102,
            EAN8 = 103,
            EAN13 = 104,
            TF = 105,
            ITF = 106,
            Codabar = 107,
            Code39 = 108,
            Code93 = 109,
            Code128 = 110,
            UPCAS = 111,
            UPCES = 112,
            UPCD1 = 113,
            UPCD2 = 114,
            UPCD3 = 115,
            UPCD4 = 116,
            UPCD5 = 117,
            EAN8S = 118,
            EAN13S = 119,
            EAN128 = 120,
            OCRA = 121,
            OCRB = 122,
            Code128Parsed = 123,
            GS1Databar = 131,
            GS1DatabarE = 132,
            GS1DatabarS = 133,
            GS1DatabarES = 134,
            PDF417 = 201,
            MAXICODE = 202
        }

        /// <summary>How information about a prompt list will be displayed</summary>
        public enum ColumnAlignment
        {
            /// <summary>Text must be displayed on the left</summary>
            Left = 1,
            /// <summary>Text must be displayed on the right</summary>
            Right = 2
        }

        #endregion

        #region parameters values

        /// <summary>Value use as CardType to identify that the card is noy monetary use</summary>
        public const string kCard = "CARD";
        /// <summary>Value use as CardType to identify that the card can be use for voice authorization</summary>
        public const string kVoiceAuthorization = "VA";
        /// <summary>Value use as CardType to identify that the card is use as Mail Order Order</summary>
        public const string kMailOrderPhoneOrder = "MOTO";
        /// <summary>Value use as CardType to identify that the card can be use for End of day processing</summary>
        public const string kEndOfDay = "EOD";
        /// <summary>Value use as CardType to identify that the card can be use for preauthorization</summary>
        public const string kPreAuthorization = "PRE-AUTH";
        /// <summary>Value use as CardType to identify that the card can be use for Capture preauthorization</summary>
        public const string kPreAuthCompletion = "CMPL";

        /// <summary>
        /// This has the same value as kCard, so either constant matches the card type "CARD".
        /// </summary>
        public const string kCType_Card = "CARD";

        public const string kCType_Credit = "CR";

        public const string kCType_FSA = "FSA";

        /// <summary>VISA Voice Authorization</summary>
        public const string kCType_VoiceAuth = "VA";

        /// <summary>Manual Entry</summary>
        public const string kCType_ManualCard = "MAN";

        /// <summary>China UnionPay POS Card</summary>
        public const string kCType_UnionPay = "UP";

        /// <summary>China UnionPay POS Card Manual Input</summary>
        public const string kCType_UnioPayManual = "UPM";

        /// <summary>Cash Payment</summary>
        public const string kCType_Cash = "CASH";

        /// <summary>Mail Order/Phone Order</summary>
        public const string kCType_MailOrderPhoneOrder = "MOTO";
        /// <summary>Mail Order</summary>
        public const string kCType_MailOrder = "MO";
        /// <summary>Phone Order</summary>
        public const string kCType_PhoneOrder = "TO";
        /// <summary>Mail Order/Phone Order with Voice Authorization</summary>
        public const string kCType_MOTOVA = "MOTOVA";

        public const string kCType_Debit = "DB";

        /// <summary>EBT Food Stamp</summary>
        public const string kCType_EBTFoodStamp = "EF";

        public const string kCType_EBTCash = "EC";

        /// <summary>EBT Voucher</summary>
        public const string kCType_EBTVoucher = "EV";

        public const string kCType_WIC = "WIC";

        public const string kCType_Prepaid = "GC";

        public const string kCType_PrepaidCreditNote = "GCCN";

        public const string kCType_Check = "CK";

        public const string kCType_CheckConv = "ECC";

        public const string kCType_LoyaltyTender = "LY";

        public const string kCType_Exchange = "XCH";

        public const string kCType_Points = "PTS";

        public const string kCType_Charge = "CHRG";
        public const string CTYPE_MENU = "MENU";

        public const string kCType_GenericBalance = "BAL";

        public const string kCType_PrepaidBalance = "BGC";

        public const string kCType_EBTBalance = "EFB";

        public const string kCType_EBTFSBalance = "EFB";

        public const string kCType_EBTCashBalance = "ECB";

        public const string kCType_LoyaltyBalance = "LYB";

        public const string kCType_DebitBalance = "DBB";

        public const string kCType_PrepaidIssue = "AGC";

        public const string kCType_PrepaidReload1 = "RGC";

        public const string kCType_PrepaidReload = "GCR";

        public const string kCType_PrepaidCustom = "GCC";

        /// <summary>Blackhawk card activation</summary>
        public const string kCType_BlackHawkActivation = "BCK";

        public const string kCType_PrepaidDeactivate = "DGC";

        public const string kCType_PrepaidEmpty = "EGC";

        public const string kCType_PrepaidBalanceTransfert = "BTGC";

        public const string kCType_PhoneActivate = "APH";

        public const string kCType_PhoneDeactivate = "DPH";

        public const string kCType_LoyaltyProfileCreation = "LPC";
        
        public const string kCType_LoyaltyProfileAssociation = "LPA";

        public const string kCType_CheckDiscount = "DISC";

        public const string kCType_RewardProgress = "RWDP";

        public const string kCType_SearchLoyalty = "LSRCH";

        /// <summary> Pre-authorized credit card transaction</summary>
        public const string kCType_PreAuth = "PRE-AUTH";
        /// <summary>Capture pre-authorized credit card</summary>
        public const string kCType_PreAuthCompletion = "CMPL";
        /// <summary>Cancel credit card pre-authorization</summary>
        public const string kCType_PreAuthVoid = "VOID";

        /// <summary>eWIC Card Balance Inquiry </summary>
        public const string kCType_EWICBalance = "EWB";

        /// <summary>eWIC Card PreAuthorization</summary>
        public const string kCType_EWICPreAuth = "EWP-AUTH";
        /// <summary>eWIC Card PreAuthorization Void</summary>
        public const string kCType_EWICPreAuthCVoid = "EWP-CVD";

        /// <summary>eWIC Card PreAuthorization Completion</summary>
        public const string kCType_EWICPreAuthComp = "EWP-CMPL";

        /// <summary>eWIC Card Balance Inquiry Manual</summary>
        public const string kCType_EWICBalanceManual = "EWBM";

        /// <summary>eWIC Card PreAuthorization Manual</summary>
        public const string kCType_EWICPreAuthManual = "EWP-AUTHM";

        public const string kCType_Adjustment = "ADJ";

        public const string kCType_Adjustment_Negative = "ADJNEG";

        public const string kCType_Cancel = "CAN";

        public const string kCType_PumpSale = "PUMPSALE";

        public const string kCType_PrepaidPumpSale = "PREPAID";

        public const string kCType_Receipt = "RECEIPT";

        /// <summary>
        /// Res "0" means success, while "1" and "2" mean approved online and offline. Codes from
        /// "101" onward report a failure or a special condition.
        /// </summary>
        public const string kResSuccess = "0";
        public const string kResApprovedOnline = "1";

        public const string kResApprovedOffline = "2";
        /// <summary>
        /// This is the logical false reply, separate from the 1xx error range.
        /// </summary>
        public const string kResFalse = "4";
        public const string kResErrProtocolVersion = "101";
        public const string kResCanceled = "102";
        public const string kResDeclined = "103";
        public const string kResException = "104";
        public const string kResError = "105";
        public const string kResTimedOut = "106";
        public const string kResProtocolError = "107";
        public const string kResNotSupported = "108";
        public const string kResNotReady = "109";
        public const string kResDenied = "110";
        public const string kResBackendMessage = "111";

        #endregion

        #endregion

        #region Static class methods

        /// <summary>
        /// Return a new ParameterBlock created from a string using the Galvatro format.
        /// </summary>
        /// <param name="inData">String following Galvatro format</param>
        /// <returns>Create a ParameterBlock with parameter in inData</returns>
        public static ParameterBlock ParseParameters(string inData)
        {
            // Only the unsplit input is parsed below, so the whole string is treated as a single
            // block.
            List<string> arrayList = GetParameterBlockStringList(inData);

            string tempString = inData;                        
            
            ParameterBlock parameter = new ParameterBlock();
            Dictionary<string, string> parmsList = null;
            // Extract parameters out od "{" and "}", format "Name = Value" to "Name, Value"
            // and split property to the according lines
            ParsePumpFormat(ref tempString, ref parmsList); 
            // The new block takes the dictionary produced by the parser as its parameter list.
            parameter.ParameterList = parmsList;     

            return parameter;
        }

        /// <summary>
        /// OutParameter method to create a Galvatro parameter block.
        /// This method extract and create all parameter block from a string
        /// </summary>
        /// <param name="inData">String following Galvatro format</param>
        /// <param name="inBlockArray">List of ParameterBlock</param>
        public static void ParseParameters(string inData, out List<ParameterBlock> inBlockArray)
        {
            string tempString = inData;            

            inBlockArray = new List<ParameterBlock>();
            ParameterBlock parameter;
            // Each block needs its own dictionary. The list is reassigned after every block so the
            // blocks never share entries.
            Dictionary<string, string> parmsList = new Dictionary<string, string>();

            List<string> arrayList = GetParameterBlockStringList(tempString);

            // Blocks are added in the same order they appear in inData.
            for (int i = 0; i < arrayList.Count; i++)
            {
                string temporaryString = arrayList[i];
                ParsePumpFormat(ref temporaryString, ref parmsList);
                parameter = new ParameterBlock();
                parameter.ParameterList = parmsList;
                inBlockArray.Add(parameter);

                // A fresh dictionary is required here. Reusing the previous one would make every
                // block in inBlockArray point to the same parameters.
                parmsList = new Dictionary<string, string>();
            }
        }
        #endregion
       
        #region Class methode
        /// <summary>
        /// Return a list of string containing all parameter block contains in a string in a manner than asynchronuos call can be managed if inData was split. 
        /// Parameters blocks are identify by "{" and "}" for start and end of a galvatro parameter block.
        /// </summary>
        /// <param name="inData">String containing Galvatro parameter </param>
        public static List<string> GetParameterBlockStringList(string inData)
        {
            // Splits the text into "{...}" blocks. Each pass takes the first "{" up to the first
            // "}" and then drops everything through that "}". Nested braces are not supported, and
            // text between blocks is discarded. For example, "{A=1}{B=2}" yields "{A=1}" and
            // "{B=2}".
            List<string> tempList = new List<string>();
            string strTemp = string.Empty;
            string strData = inData;
            
            // Read until all characters are read
            while (strData != string.Empty)
            {
                // mark start line of a parameter block
                int indexStart = strData.IndexOf("{");
                // mark end line of a parameter block
                int indexEnd = strData.IndexOf("}");
                if (indexStart < 0 || indexEnd < 0) { break; }
                // filter content only between block "{" and the  final "}"
                strTemp = strData.Substring(indexStart, (indexEnd - indexStart + 1));

                // Add all information that are inside both tags "{" and "}" 
                if (strTemp.Length > 0) { tempList.Add(strTemp); }
                // remove from the inData all informations that use to populate a value in the list
                strData = strData.Remove(0, indexEnd + 1);
            }           

            return tempList;
        }

        /// <summary>
        /// Deternine if the version of the ParameterBlock structure you are looking for is compatible with the one in the parameter block at hand
        /// </summary>
        /// <param name="inPluginMajor">Major Version Requested</param>
        /// <param name="inPluginMinor">Minor Version Requested</param>
        /// <returns>True if the format is compatible</returns>
        public bool IsParamsVersionOK(int inPluginMajor, int inPluginMinor)
        {
            // An empty block has no ParamsVersion and is treated as incompatible.
            if (this.ParameterList.Count == 0)
            {
                return false;
            }

            string paramsVersion;
            this.ParameterList.TryGetValue(kParamParamsVersion, out paramsVersion);

            if (paramsVersion == null)
            {
                return false;
            }

            // The version is read as "major.minor", and a value without a dot is taken as major
            // with minor 0. Convert.ToInt32 throws FormatException for non-numeric parts.
            int dotPos = paramsVersion.IndexOf('.');

            int version;
            int subVersion;

            if (dotPos > -1)
            {                
                version = Convert.ToInt32(paramsVersion.Substring(0, dotPos));

                // Everything after the first dot is the minor part, so "2.3.1" would fail to
                // convert.
                paramsVersion = paramsVersion.Remove(0, dotPos + 1);

                subVersion = Convert.ToInt32(paramsVersion);
            }
            else
            {                
                version = Convert.ToInt32(paramsVersion);
                subVersion = 0;
            }
            // The check is major-first, then minor. Block "2.3" is accepted by a plugin asking for
            // 2.1 or 1.9, but rejected by one asking for 2.4. Block "3" is accepted by any request
            // with major 2.
            return (((version > inPluginMajor) || ((version == inPluginMajor) && (subVersion >= inPluginMinor))));
        }

        /// <summary>
        /// Return a string containing normalize ParameterBlock value for result and resultDescription.
        /// </summary>
        /// <param name="inRes">Result</param>
        /// <param name="inResDesc">Result description</param>
        public static string SetResOutParams(string inRes, string inResDesc)
        {
            // Builds a reply that contains only Res and ResDesc, formatted as a parameter block
            // string.
            ParameterBlock inBlock = new ParameterBlock();
            inBlock[kParamRes] = inRes;
            inBlock[kParamResDesc] = inResDesc;
            return inBlock.FormatParametersToString();
        }

        /// <summary>
        /// Return a string containing normalize ParameterBlock for a success result.
        /// </summary>
        public static string SetSuccessResOutParams()
        {
            ParameterBlock inBlock = new ParameterBlock();
            // The success reply carries Res = "0" and no description.
            inBlock[kParamRes] = kResSuccess;            
            return inBlock.FormatParametersToString();
        }

        /// <summary>
        /// Return a string with credit card number mask with "X".
        /// </summary>
        /// <param name="inCardNumberToMask">Credit card number</param>
        /// <returns>Mask credit card number</returns>
        public static string MaskCardNumber(string inCardNumberToMask)
        {
            // Keeps the last four characters and replaces every earlier one with "X". For example,
            // "4111111111111111" becomes "XXXXXXXXXXXX1111". Input of four characters or fewer is
            // returned unchanged, and null throws on the Length access.
            string maskedCreditCardNumber = string.Empty;

            // the last four digits must be unmasked
            if (inCardNumberToMask.Length > 4)
            {
                // The loop walks from the last character backwards, prepending each result, so the
                // output has the same length as the input.
                for (int i = inCardNumberToMask.Length - 1; i > -1; i--)
                {
                    // Length - i is the 1-based position counted from the end. Positions 1 to 4
                    // are kept and all others are masked.
                    if (inCardNumberToMask.Length - i > 4)
                    {
                        maskedCreditCardNumber = "X" + maskedCreditCardNumber;
                    }
                    else
                    {
                        maskedCreditCardNumber = Convert.ToString(inCardNumberToMask[i]) + maskedCreditCardNumber;
                    }
                }
            }
            else
            {
                maskedCreditCardNumber = inCardNumberToMask;
            }

            return maskedCreditCardNumber;
        }

        #endregion
    }

    /// <summary>
    /// Class to use if you want to print a prompt list
    /// </summary>
    public class PromptListColumnInformation
    {
        public string ListTitleId { get; set; }

        /// <summary>
        /// This uses the nested ColumnAlignments enum, whose values match
        /// ParameterBlock.ColumnAlignment.
        /// </summary>
        public PromptListColumnInformation.ColumnAlignments ColumnAlignment { get; set; }

        /// <summary>How the column text is aligned</summary>
        public enum ColumnAlignments
        {
            Left = 1,
            Right = 2
        }
    }
}
