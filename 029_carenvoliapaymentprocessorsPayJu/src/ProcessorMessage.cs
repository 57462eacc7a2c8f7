/*
 * Builds the form fields for PayJunction smart terminal requests and supplies URL templates for
 * the PayJunction REST API. A caller sets properties on a ProcessorMessage and calls one of the
 * GetRequest…Message methods, which returns an ordered list of name/value pairs. That list is
 * paired with an EndPoints template: GetEndPoint fills the {0} host and leaves {1}/{2} to be
 * filled afterwards. The message methods read at most TerminalID and AmountBase; the other
 * properties are stored but not written into any list here. Constants give names to API string
 * values (card types, entry methods, actions, statuses) and to terminal return codes.
 */
#region "  Imports      " // Ignore formatting

using System;
using System.Collections.Generic;
using System.Globalization;

#endregion
#region "  Project      " // Ignore formatting

namespace ca.renvolia.paymentprocessors.PayJunction
{
    /// <summary>
    /// Holds the settings of one terminal request in plain mutable properties. Each
    /// GetRequest…Message call builds a new list from the current values, so changing a property
    /// after a call does not alter a list already returned.
    /// </summary>
    public class ProcessorMessage
    {
        #region "  Class    " // Ignore formatting

        #region "  API Variable Mapping    " // Ignore formatting

        /// <summary>
        /// Card and account type strings as the API spells them; CHECKING and SAVINGS are bank
        /// account types kept in the same group as the card brands. These are ordinary strings, so
        /// matching them with == is exact and case-sensitive.
        /// </summary>
        internal const string PAYJUNCTION_CardTypes_AMEX = "AMERICAN_EXPRESS";
        internal const string PAYJUNCTION_CardTypes_CHECKING = "CHECKING";
        internal const string PAYJUNCTION_CardTypes_SAVINGS = "SAVINGS";
        internal const string PAYJUNCTION_CardTypes_JCB = "JCB";
        internal const string PAYJUNCTION_CardTypes_MASTERCARD = "MASTERCARD";
        internal const string PAYJUNCTION_CardTypes_DINERCLUB = "DINERS";
        internal const string PAYJUNCTION_CardTypes_DISCOVER = "DISCOVER";
        internal const string PAYJUNCTION_CardTypes_VISA = "VISA";
        internal const string PAYJUNCTION_CardTypes_UNKNOWN = "UNKNOWN";
        internal const string PAYJUNCTION_CardTypes_GENERALLEDGER = "GENERAL_LEDGER";

        /// <summary>
        /// Entry method strings; SWIPED has the same form as the example given on
        /// ProcessorResponseMessage.method.
        /// </summary>
        internal const string PAYJUNCTION_Method_Swiped = "SWIPED";
        internal const string PAYJUNCTION_Method_Keyed = "KEYED";
        internal const string PAYJUNCTION_Method_Chip = "CHIP";
        internal const string PAYJUNCTION_Method_Recurring = "RECURRING";
        internal const string PAYJUNCTION_Method_Instant = "INSTANT";
        internal const string PAYJUNCTION_Method_Contactless = "CONTACTLESS";

        /// <summary>
        /// Prompt text and the two button labels that GetRequestPromptMessage sends, CREDIT first
        /// and DEBIT second.
        /// </summary>
        internal const string PAYJUNCTION_Menu_Select_Card = "Please select a card type";
        internal const string PAYJUNCTION_Menu_Option_Credit = "CREDIT";
        internal const string PAYJUNCTION_Menu_Option_Debit = "DEBIT";

        /// <summary>
        /// Only REFUND is written into a request, by GetRequestRefundMessage; the payment request
        /// sends no action pair at all.
        /// </summary>
        internal const string PAYJUNCTION_ACTION_REFUND = "REFUND";
        internal const string PAYJUNCTION_ACTION_CHARGE = "CHARGE";

        /// <summary>
        /// Status values; GetRequestVoidMessage sends VOID as its only pair.
        /// </summary>
        internal const string PAYJUNCTION_STATUS_HOLD = "HOLD";
        internal const string PAYJUNCTION_STATUS_CAPTURE = "CAPTURE";
        internal const string PAYJUNCTION_STATUS_VOID = "VOID";

        #endregion
        #region "  Return Codes    " // Ignore formatting

        /// <summary>
        /// Terminal return codes kept as strings, because some contain letters ("A0", "ZJ") and a
        /// numeric parse would make "00" equal "0". Where two codes share a meaning, the name
        /// carries the code as a suffix (ExpiredCard33 and ExpiredCard54), because constant names
        /// must be unique. Unlike the internal API mapping above, these are public and visible
        /// outside the assembly.
        /// </summary>
        public const string CTPAX_ReturnCode_TransactionApproved = "00";
        public const string CTPAX_ReturnCode_GuidanceDocumentProposalRefused = "01";
        public const string CTPAX_ReturnCode_ReferToTheCardIssuer = "02";
        public const string CTPAX_ReturnCode_InvalidMerchant = "03";
        public const string CTPAX_ReturnCode_DeclinedSeizeCard = "04";
        public const string CTPAX_ReturnCode_TransactionDeclined = "05";
        public const string CTPAX_ReturnCode_FormatError = "06";
        public const string CTPAX_ReturnCode_CardSeizedSpecialConditions = "07";
        public const string CTPAX_ReturnCode_RecognizeWithApprovedID = "08";
        public const string CTPAX_ReturnCode_RequestBeingProcessed = "09";
        public const string CTPAX_ReturnCode_ApprovedForAPartialAmount = "10";
        public const string CTPAX_ReturnCode_VIPApproved = "11";
        public const string CTPAX_ReturnCode_InvalidTransaction = "12";
        public const string CTPAX_ReturnCode_InvalidAmount = "13";
        public const string CTPAX_ReturnCode_InvalidCardNumber14 = "14";
        public const string CTPAX_ReturnCode_InvalidIssuer = "15";
        public const string CTPAX_ReturnCode_ApprovedUpdateTrack3 = "16";
        public const string CTPAX_ReturnCode_CanceledByTheClient = "17";
        public const string CTPAX_ReturnCode_ConflictWithTheClient = "18";
        public const string CTPAX_ReturnCode_RetryTransaction = "19";
        public const string CTPAX_ReturnCode_InvalidResponse = "20";
        public const string CTPAX_ReturnCode_NoActionTaken = "21";
        public const string CTPAX_ReturnCode_SuspectedAbnormality = "22";
        public const string CTPAX_ReturnCode_InvalidTransactionFees = "23";
        public const string CTPAX_ReturnCode_ActionFileNotReceived = "24";
        public const string CTPAX_ReturnCode_RecordNotFound = "25";
        public const string CTPAX_ReturnCode_DuplicateRecord = "26";
        public const string CTPAX_ReturnCode_SystemErrorAcquirer27 = "27";
        public const string CTPAX_ReturnCode_SystemErrorAcquirer28 = "28";
        public const string CTPAX_ReturnCode_SystemErrorAcquirer29 = "29";
        public const string CTPAX_ReturnCode_InvalidFormat = "30";
        public const string CTPAX_ReturnCode_BankNotSupported = "31";
        public const string CTPAX_ReturnCode_PartiallyFilled = "32";
        public const string CTPAX_ReturnCode_ExpiredCard33 = "33";
        public const string CTPAX_ReturnCode_SuspectedFraudSeizeCard = "34";
        public const string CTPAX_ReturnCode_ContactAcquirerSeizeCard = "35";
        public const string CTPAX_ReturnCode_RestrictedCard = "36";
        public const string CTPAX_ReturnCode_CallTheSecurityOfTheAcquirer = "37";
        public const string CTPAX_ReturnCode_MaximumNumberOfPINInputAttemptsReachedSeizeCard = "38";
        public const string CTPAX_ReturnCode_NoCreditAccountLinkedToTheCard = "39";
        public const string CTPAX_ReturnCode_UnsupportedTransaction = "40";
        public const string CTPAX_ReturnCode_LostCard = "41";
        public const string CTPAX_ReturnCode_NoUniversalAccount = "42";
        public const string CTPAX_ReturnCode_StolenCard = "43";
        public const string CTPAX_ReturnCode_NoInvestmentAccount = "44";
        public const string CTPAX_ReturnCode_InsufficientFunds = "51";
        public const string CTPAX_ReturnCode_NoCheckingAccount = "52";
        public const string CTPAX_ReturnCode_NoSavingsAccount = "53";
        public const string CTPAX_ReturnCode_ExpiredCard54 = "54";
        public const string CTPAX_ReturnCode_InvalidPIN = "55";
        public const string CTPAX_ReturnCode_InactiveCard = "56";
        public const string CTPAX_ReturnCode_TransactionNotAllowedWithThisCard = "57";
        public const string CTPAX_ReturnCode_TransactionNotAllowedOnThisTerminal = "58";
        public const string CTPAX_ReturnCode_SuspectedFraudRefuse = "59";
        public const string CTPAX_ReturnCode_ContactAcquirerRefuse = "60";
        public const string CTPAX_ReturnCode_WithdrawalLimitExceededForThisAccount = "61";
        public const string CTPAX_ReturnCode_LimitedUseCard = "62";
        public const string CTPAX_ReturnCode_MACSecurityFailure = "63";
        public const string CTPAX_ReturnCode_OriginalAmountIncorrect = "64";
        public const string CTPAX_ReturnCode_CardUseFrequencyLimitReached = "65";
        public const string CTPAX_ReturnCode_CallTheSecurityOfTheAcquirerRefuse = "66";
        public const string CTPAX_ReturnCode_NoATM = "67";
        public const string CTPAX_ReturnCode_ResponseTimedOut = "68";
        public const string CTPAX_ReturnCode_MaximumNumberOfPINInputAttemptsReached = "75";
        public const string CTPAX_ReturnCode_InvalidTransactionDate77 = "77";
        public const string CTPAX_ReturnCode_MaximumNumberOfInvalidPINsReached = "78";
        public const string CTPAX_ReturnCode_InvalidPINBlock = "81";
        public const string CTPAX_ReturnCode_PINLengthError = "82";
        public const string CTPAX_ReturnCode_InvalidTransactionSequenceNumber = "84";
        public const string CTPAX_ReturnCode_PINKeySynchronizationError = "87";
        public const string CTPAX_ReturnCode_MACKeySynchronizationError = "88";
        public const string CTPAX_ReturnCode_AbortInProgress = "90";
        public const string CTPAX_ReturnCode_IssuingBanksSystemIsInoperative = "91";
        public const string CTPAX_ReturnCode_CannotFindFinancialInstitution = "92";
        public const string CTPAX_ReturnCode_ViolationOfTheLaw = "93";
        public const string CTPAX_ReturnCode_DuplicateTransaction = "94";
        public const string CTPAX_ReturnCode_ErrorOfApproximation = "95";
        public const string CTPAX_ReturnCode_AcquirersSystemIsFaulty = "96";
        /// <summary>
        /// These four-digit codes are the only ones longer than two characters, so code that
        /// assumes a fixed width of two would cut them short.
        /// </summary>
        public const string CTPAX_ReturnCode_OneOrMoreTerminalsAreBusy = "3666";
        public const string CTPAX_ReturnCode_SemiIntegratedTerminalIsBusy = "3667";
        public const string CTPAX_ReturnCode_WaitingForARecovery = "3668";
        public const string CTPAX_ReturnCode_InexistentTerminalAndOrMerchant = "3777";
        public const string CTPAX_ReturnCode_PaymentServerDidNotReturnATransactionResponse = "A0";
        public const string CTPAX_ReturnCode_CommunicationProblemWithPaymentServer = "A1";
        public const string CTPAX_ReturnCode_ProblemSendingTheTransactionToPaymentServer = "A2";
        public const string CTPAX_ReturnCode_ProblemWritingTransactionList = "A3";
        public const string CTPAX_ReturnCode_ResponseProblem = "A4";
        public const string CTPAX_ReturnCode_BankManagerError = "B1";
        public const string CTPAX_ReturnCode_InvalidSequenceNumber = "B2";
        public const string CTPAX_ReturnCode_TransactionCodeNotSupportedByTerminal = "B3";
        public const string CTPAX_ReturnCode_CardNotSupportedByTerminal = "B4";
        public const string CTPAX_ReturnCode_InvalidAcquirersResponseFormat = "B5";
        public const string CTPAX_ReturnCode_NetworkSwitchIsIncapableOfDeliveringTheMessage = "B6";
        public const string CTPAX_ReturnCode_FormatOfTheHeaderForTheBankingResponseIsInvalid = "B7";
        public const string CTPAX_ReturnCode_MaximumNumberOfPINTriesReached = "BH";
        public const string CTPAX_ReturnCode_NoAvailableSession = "H0";
        public const string CTPAX_ReturnCode_LinkOutOfOrder = "H1";
        public const string CTPAX_ReturnCode_TelecommunicationSessionClosingInProgress = "H2";
        public const string CTPAX_ReturnCode_ApplicationCannotEstablishTelecommunicationLinkBecauseItsDataStructuresAreFull = "H3";
        public const string CTPAX_ReturnCode_InvalidParameter = "H4";
        public const string CTPAX_ReturnCode_TheReceivedDataIsCorrupted = "H6";
        public const string CTPAX_ReturnCode_BatchClosingRequired = "M0";
        public const string CTPAX_ReturnCode_TerminalIsNotInitialized = "M1";
        public const string CTPAX_ReturnCode_AttemptingToCancelAnUnknownTransaction = "M2";
        public const string CTPAX_ReturnCode_TreatmentOfTheSAF = "M3";
        public const string CTPAX_ReturnCode_InvalidTransactionM4 = "M4";
        public const string CTPAX_ReturnCode_InvalidTransactionAmount = "M5";
        public const string CTPAX_ReturnCode_InvalidCardNumberM6 = "M6";
        public const string CTPAX_ReturnCode_InvalidCardExpirationDate = "M7";
        public const string CTPAX_ReturnCode_ErrorProcessingAcquirersResponse = "M8";
        public const string CTPAX_ReturnCode_PartialSuccessOfAMultipurchaserTransaction = "M9";
        public const string CTPAX_ReturnCode_AdministrativeTransactionFailure = "MA";
        public const string CTPAX_ReturnCode_RequestToCloseABatchFileWhichIsAlreadyClosed = "MB";
        public const string CTPAX_ReturnCode_PriorityReversalPendingInTheSAFFile = "MC";
        public const string CTPAX_ReturnCode_ConfirmationMessageOfThePurchaserOnStandbyInSAF = "MD";
        public const string CTPAX_ReturnCode_MainModuleDetectedInvalidResponse = "ME";
        public const string CTPAX_ReturnCode_RectificationForcedByHPOS = "MF";
        public const string CTPAX_ReturnCode_CancelledTransaction = "MH";
        public const string CTPAX_ReturnCode_TheTerminalIndicatesThatTheBatchIsOffBalance = "MI";
        public const string CTPAX_ReturnCode_TheTerminalIndicatesThatTheBatchIsEmpty = "MJ";
        public const string CTPAX_ReturnCode_PINPadModuleError = "P2";
        public const string CTPAX_ReturnCode_PINPadCommunicationError = "P3";
        public const string CTPAX_ReturnCode_TransactionAuthenticationError = "P4";
        public const string CTPAX_ReturnCode_PINPadTimedOut = "P5";
        public const string CTPAX_ReturnCode_TransactionCancelledByClientOnPINPad = "P6";
        public const string CTPAX_ReturnCode_MagneticCardReadingError = "P7";
        public const string CTPAX_ReturnCode_ErrorOnNumberOfTracks = "P8";
        public const string CTPAX_ReturnCode_TerminalBusy = "P9";
        public const string CTPAX_ReturnCode_UnexpectedTerminalBehavior = "PD";
        public const string CTPAX_ReturnCode_NAKReceivedFromTerminal = "PE";
        public const string CTPAX_ReturnCode_DriverReset = "PF";
        public const string CTPAX_ReturnCode_BankModuleInternalError = "PN";
        public const string CTPAX_ReturnCode_TransactionReversed = "PP";
        public const string CTPAX_ReturnCode_CommunicationErrorWithTerminalPR = "PR";
        public const string CTPAX_ReturnCode_FollowingPRTheRecoveryCantGetTheInformationForTheTransactionPS = "PS";
        public const string CTPAX_ReturnCode_FollowingPRTheRecoveryCantGetTheInformationForTheTransactionPT = "PT";
        public const string CTPAX_ReturnCode_CommunicationErrorWithTerminalPU = "PU";
        public const string CTPAX_ReturnCode_ErrorCommunicatingWithTerminal = "PV";
        public const string CTPAX_ReturnCode_DriverRestartedWhileATransactionIsInProgress = "PW";
        public const string CTPAX_ReturnCode_CantWriteOnDriversHardDisk = "PX";
        public const string CTPAX_ReturnCode_Timeout = "PZ";
        public const string CTPAX_ReturnCode_InvalidTransactionDateQ0 = "Q0";
        public const string CTPAX_ReturnCode_MerchantsAmountLimitReached = "Q7";
        public const string CTPAX_ReturnCode_UnknownError = "Q9";
        public const string CTPAX_ReturnCode_TransactionAlreadyInProgressForRequestedTerminal = "T0";
        public const string CTPAX_ReturnCode_HPOSInternalError = "T1";
        public const string CTPAX_ReturnCode_PaymentApplicationReceivedAFormatError = "T2";
        public const string CTPAX_ReturnCode_TerminalNumberNotFoundOnPaymentServerToWhichTransactionWasSent = "T3";
        public const string CTPAX_ReturnCode_WrongAPIversion = "T4";
        public const string CTPAX_ReturnCode_ProlongationTimePassedForTheTPV = "Z0";
        public const string CTPAX_ReturnCode_AcquirersResponseTimedOut = "Z1";
        public const string CTPAX_ReturnCode_AcquirerUnavailableConnectionBetweenPaymentSolutionAndOrAcquirersTwoHostSitesIsSevered = "Z2";
        public const string CTPAX_ReturnCode_ServerProblems = "Z3";
        public const string CTPAX_ReturnCode_TransactionsPINPadInteractionTimedOut = "Z4";
        public const string CTPAX_ReturnCode_NoDialTone = "Z5";
        public const string CTPAX_ReturnCode_InvalidPhoneNumber = "Z6";
        public const string CTPAX_ReturnCode_FailedModemConnection = "Z7";
        public const string CTPAX_ReturnCode_OccupiedLine = "Z8";
        public const string CTPAX_ReturnCode_RediallingOnTheLine = "Z9";
        public const string CTPAX_ReturnCode_ConnectionBetweenPaymentSolutionAndAcquirerIsSevered = "ZA";
        public const string CTPAX_ReturnCode_ProtocolMaximumNumberOfSendAttemptsReached = "ZB";
        public const string CTPAX_ReturnCode_ProtocolTimedOut = "ZC";
        public const string CTPAX_ReturnCode_Connection3201BetweenPaymentServerAndAcquirerWasSeveredWhileSendingATransaction = "ZD";
        public const string CTPAX_ReturnCode_CommunicationDriverInternalError = "ZE";
        public const string CTPAX_ReturnCode_ConnectionDisabled = "ZF";
        public const string CTPAX_ReturnCode_NoResponseForCodeDATAPAC = "ZG";
        public const string CTPAX_ReturnCode_NoResponseForThePROFCommand = "ZH";
        public const string CTPAX_ReturnCode_AcquirersPrimaryHostSiteUnavailableConnectionsBetweenPaymentSolutionAndAcquirerAreSevered = "ZI";
        public const string CTPAX_ReturnCode_AcquirersSecondaryHostSiteUnavailableConnectionsBetweenPaymentSolutionAndSecondaryAcquirerAreSevered = "ZJ";

        #endregion
        #region "  Read Only Class Variables     " // Ignore formatting

        /// <summary>
        /// Format for one form pair with a leading ampersand.
        /// string.Format(__JSON_KVPREQUESTFORMAT, "terminalId", "5") gives "&amp;terminalId=5", so
        /// joining the pairs of a list gives "&amp;terminalId=5&amp;amountBase=12.50", starting
        /// with '&amp;'. The format itself does no URL encoding, so values are inserted exactly as
        /// given.
        /// </summary>
        internal const string __JSON_KVPREQUESTFORMAT = "&{0}={1}";
        /// <summary>
        /// Formatting with a JSON text s yields "&amp;payload=" followed by s unchanged, so the
        /// whole body travels as one field.
        /// </summary>
        internal const string __JSON_REQUESTFORMAT = "&payload={0}";

        #endregion
        #region "  Class Variables     " // Ignore formatting

        /// <summary>
        /// Starts at NONE. No method here reads Action; the kind of request depends on which
        /// GetRequest…Message method is called.
        /// </summary>
        private ProcessorMessage.ACTIONTYPES _action = ProcessorMessage.ACTIONTYPES.NONE;
        /// <summary>
        /// All amounts are doubles and default to 0. Only _amountBase is sent, formatted to two
        /// decimals by the payment and refund messages.
        /// </summary>
        private double _amountBase;
        private double _amountShipping;
        private double _amountSurcharge;
        private double _amountTip;
        /// <summary>
        /// Sent as terminalId by the payment, refund and prompt messages. It is 0 until set, and an
        /// unset value is sent as "0".
        /// </summary>
        private int _terminalID;

        /// <summary>
        /// These flags default to false, and no message method sends them.
        /// </summary>
        private bool _showReceiptPrompt;
        private bool _showSignaturePrompt;
        private bool _allowTips;
        private ProcessorMessage.KEYEDTYPES _keyed = ProcessorMessage.KEYEDTYPES.NONE;

        private int _invoiceNumber;
        /// <summary>
        /// The string fields start as empty strings rather than null, so their getters return ""
        /// unless a caller assigns null.
        /// </summary>
        private string _purchaseOrderNumber = string.Empty;
        private string _billingIdentifier = string.Empty;
        private string _billingEmail = string.Empty;
        private string _shippingIdentifier = string.Empty;
        private string _shippingEmail = string.Empty;
        private string _note = string.Empty;
        private string _terms = string.Empty;
        private string _text = string.Empty;
        /// <summary>
        /// Unlike the string fields, _buttons starts as null. GetRequestPromptMessage does not read
        /// it and sends its own two buttons.
        /// </summary>
        private string[] _buttons;
        private bool _interruptBusyTerminal;

        #endregion
        #region "  Enums    " // Ignore formatting

        /// <summary>
        /// NONE is value 0 and is the field default, so an unset Action is distinguishable from
        /// CHARGE and REFUND.
        /// </summary>
        public enum ACTIONTYPES
        {
            NONE,
            CHARGE,
            REFUND
        }

        /// <summary>
        /// NONE is value 0 and is the default held in _keyed.
        /// </summary>
        public enum KEYEDTYPES
        {
            NONE,
            ALLOW,
            FORCE
        }

        #endregion
        #region "  Class Properties    " // Ignore formatting

        /// <summary>
        /// Plain getter/setter pairs with no checks. Any value, including null strings and negative
        /// or unrounded amounts, is stored as given.
        /// </summary>
        public ProcessorMessage.ACTIONTYPES Action
        {
            get { return _action; }
            set { _action = value; }
        }

        /// <summary>
        /// The only amount the message methods read. A negative value passes through to the
        /// formatted string with a minus sign, for example -5 becomes "-5.00".
        /// </summary>
        public double AmountBase
        {
            get { return _amountBase; }
            set { _amountBase = value; }
        }

        public double AmountShipping
        {
            get { return _amountShipping; }
            set { _amountShipping = value; }
        }

        public double AmountSurcharge
        {
            get { return _amountSurcharge; }
            set { _amountSurcharge = value; }
        }

        public double AmountTip
        {
            get { return _amountTip; }
            set { _amountTip = value; }
        }

        public int TerminalID
        {
            get { return _terminalID; }
            set { _terminalID = value; }
        }

        public bool ShowReceiptPrompt
        {
            get { return _showReceiptPrompt; }
            set { _showReceiptPrompt = value; }
        }

        public bool ShowSignaturePrompt
        {
            get { return _showSignaturePrompt; }
            set { _showSignaturePrompt = value; }
        }

        public bool AllowTips
        {
            get { return _allowTips; }
            set { _allowTips = value; }
        }

        public ProcessorMessage.KEYEDTYPES Keyed
        {
            get { return _keyed; }
            set { _keyed = value; }
        }

        public int InvoiceNumber
        {
            get { return _invoiceNumber; }
            set { _invoiceNumber = value; }
        }

        public string PurchaseOrderNumber
        {
            get { return _purchaseOrderNumber; }
            set { _purchaseOrderNumber = value; }
        }

        public string BillingIdentifier
        {
            get { return _billingIdentifier; }
            set { _billingIdentifier = value; }
        }

        public string BillingEmail
        {
            get { return _billingEmail; }
            set { _billingEmail = value; }
        }

        /// <summary>
        /// Exposes _shippingIdentifier under the spelling ShippingIdentfier, which callers must
        /// use.
        /// </summary>
        public string ShippingIdentfier
        {
            get { return _shippingIdentifier; }
            set { _shippingIdentifier = value; }
        }

        public string ShippingEmail
        {
            get { return _shippingEmail; }
            set { _shippingEmail = value; }
        }

        public string Note
        {
            get { return _note; }
            set { _note = value; }
        }

        public string Terms
        {
            get { return _terms; }
            set { _terms = value; }
        }

        public string Text
        {
            get { return _text; }
            set { _text = value; }
        }

        /// <summary>
        /// Returns the stored array reference itself, so element changes made through the getter
        /// are seen by this object.
        /// </summary>
        public string[] Buttons
        {
            get { return _buttons; }
            set { _buttons = value; }
        }

        /// <summary>
        /// Stored only; none of the message methods reads it.
        /// </summary>
        public bool InterruptBusyTerminal
        {
            get { return _interruptBusyTerminal; }
            set { _interruptBusyTerminal = value; }
        }

        #endregion
        #region "  Class Constructors  " // Ignore formatting

        /// <summary>
        /// All initial state comes from the field initializers; the constructor adds nothing.
        /// </summary>
        public ProcessorMessage()
            : base()
        {

        }

        #endregion
        #region "  Class Functions     " // Ignore formatting

        /// <summary>
        /// Builds the pairs for a payment request: terminalId, then amountBase. AmountBase is
        /// rounded to two decimals with the invariant culture, so the separator is always '.': 12.5
        /// gives "12.50", 2.999 gives "3.00", and 12 gives "12.00". A comma-decimal culture such as
        /// French Canadian would otherwise produce "12,50". No action pair is added, and the tip,
        /// shipping and surcharge amounts are not sent.
        /// </summary>
        public List<KeyValuePair<string, string>> GetRequestPaymentMessage()
        {
            return new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("terminalId", TerminalID.ToString()),
                new KeyValuePair<string, string>("amountBase", AmountBase.ToString("0.00", CultureInfo.InvariantCulture).ToString())
            };
        }

        /// <summary>
        /// Gives the same two pairs as the payment request, with the amount formatted the same way,
        /// plus action=REFUND. Only that third pair marks the request as a refund.
        /// </summary>
        public List<KeyValuePair<string, string>> GetRequestRefundMessage()
        {
            return new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("terminalId", TerminalID.ToString()),
                new KeyValuePair<string, string>("amountBase", AmountBase.ToString("0.00", CultureInfo.InvariantCulture).ToString()),
                new KeyValuePair<string, string>("action", PAYJUNCTION_ACTION_REFUND)
            };
        }

        /// <summary>
        /// Returns a new empty list; a status request carries no form fields from this object.
        /// </summary>
        public List<KeyValuePair<string, string>> GetRequestPaymentStatusMessage()
        {
            return new List<KeyValuePair<string, string>>();
        }

        /// <summary>
        /// Builds a prompt that asks the customer to choose credit or debit. The key buttons[]
        /// appears twice, which a list of pairs allows but a Dictionary would reject as a duplicate
        /// key. List order keeps CREDIT before DEBIT. The Text and Buttons properties are not used;
        /// the text and both buttons come from the constants.
        /// </summary>
        public List<KeyValuePair<string, string>> GetRequestPromptMessage()
        {
            return new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("terminalId", TerminalID.ToString()),
                new KeyValuePair<string, string>("text", ProcessorMessage.PAYJUNCTION_Menu_Select_Card),
                new KeyValuePair<string, string>("buttons[]", ProcessorMessage.PAYJUNCTION_Menu_Option_Credit),
                new KeyValuePair<string, string>("buttons[]", ProcessorMessage.PAYJUNCTION_Menu_Option_Debit)
            };
        }

        /// <summary>
        /// Sends only status=VOID, with no terminalId or amount, so the list by itself identifies
        /// no transaction.
        /// </summary>
        public List<KeyValuePair<string, string>> GetRequestVoidMessage()
        {
            return new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("status", ProcessorMessage.PAYJUNCTION_STATUS_VOID)
            };
        }

        #endregion

        #endregion
    }

    /// <summary>
    /// URL templates where {0} is the host and {1}/{2} are the ids or query strings noted on each
    /// template. The "" + prefix leaves the value unchanged, because concatenating two constants
    /// still yields a constant.
    /// </summary>
    public static class EndPoints
    {
        /// <summary>
        /// A mutable static rather than a const, so it can be changed at run time. GetEndPoint
        /// reads it on every call, so a change affects every URL built afterwards by any caller in
        /// the process.
        /// </summary>
        public static string EndPointHostName = "api.payjunction.com";

        public const string Invoices = "" + "https://{0}/invoices";
        /// <summary>
        /// {1} is placed after "?" as a whole query string, and nothing here encodes it.
        /// </summary>
        public const string GetInvoicesQuery = "" + "https://{0}/invoices/?{1}";
        public const string GetInvoicesID = "" + "https://{0}/invoices/{1}";
        public const string InvoicesVoid = "" + "https://{0}/invoices/{1}/void"; // {1} will have the id
        public const string InvoicesReopen = "" + "https://{0}/invoices/{1}/reopen";
        public const string InvoicesReminder = "" + "https://{0}/invoices/{1}/send-reminder";
        public const string InvoicesFiles = "" + "https://{0}/invoices/files";

        public const string SmartTerminalRequestPayment = "" + "https://{0}/smartterminals/{1}/request-payment";
        public const string SmartTerminalRequestSign = "" + "https://{0}/smartterminals/{1}/request-signature";
        public const string SmartTerminalRequestPrompt = "" + "https://{0}/smartterminals/{1}/request-prompt";
        public const string SmartTerminalMain = "" + "https://{0}/smartterminals/{1}/main";
        public const string SmartTerminalRequests = "" + "https://{0}/smartterminals/requests/{1}";
        public const string SmartTerminalImage = "" + "https://{0}/signatures/smartterminals/{1}/image";
        public const string SmartTerminalList = "" + "https://{0}/smartterminals/";

        public const string TerminalsList = "" + "https://{0}/terminals";

        public const string Webhooks = "" + "https://{0}/webhooks";
        public const string WebhooksByID = "" + "https://{0}/webhooks/{1}"; //id

        public const string Transactions = "" + "https://{0}/transactions";
        public const string TransactionsByID = "" + "https://{0}/transactions/{1}";
        public const string TransactionsQuery = "" + "https://{0}/transactions?{1}";

        public const string TransactionsNotesByTransactionID = "" + "https://{0}/transactions/{1}/notes"; //transaction id
        public const string TransactionsNotesByNoteID = "" + "https://{0}/transactions/{1}/notes/{2}"; //transaction id, note id

        public const string TransactionsReceiptLatest = "" + "https://{0}/transactions/{1}/receipts/latest"; //tid
        public const string TransactionsReceiptLatestThermal = "" + "https://{0}/transactions/{1}/receipts/latest/thermal"; //tid
        public const string TransactionsReceiptLatestFullpage = "" + "https://{0}/transactions/{1}/receipts/latest/fullpage"; //tid
        public const string TransactionsReceiptLatestEmail = "" + "https://{0}/transactions/{1}/receipts/latest/email"; //tid

        public const string Customers = "" + "https://{0}/customers";
        public const string CustomersByID = "" + "https://{0}/customers/{1}";
        /// <summary>
        /// The offset templates have no {2}, so string.Format ignores the extra argument that
        /// GetEndPoint passes.
        /// </summary>
        public const string CustomersOffset = "https://{0}/customers?offset={1}";
        public const string CustomersNotesByID = "" + "https://{0}/customers/{1}/notes"; //id
        public const string CustomersNotesByNoteID = "" + "https://{0}/customers/{1}/notes/{2}";
        public const string CustomersVaultsByID = "" + "https://{0}/customers/{1}/vaults";
        public const string CustomersVaultsByVaultID = "" + "https://{0}/customers/{1}/vaults/{2}";
        public const string CustomersAddressByID = "" + "https://{0}/customers/{1}/Addresses";
        public const string CustomersAddressByAddressID = "" + "https://{0}/customers/{1}/Addresses/{2}";

        public const string DepositsByID = "" + "https://{0}/deposits/{1}";
        public const string DepositsOffset = "https://{0}/deposits?offset={1}";

        public const string SettlementsByID = "" + "https://{0}/settlements/{1}";
        public const string SettlementsOffset = "https://{0}/settlements?offset={1}";

        public const string Settings = "" + "https://{0}/settings";

        public static string GetEndPoint(string endpoint)
        {
            return string.Format(endpoint, EndPointHostName, "{1}", "{2}");
        }
    }
}

#endregion
