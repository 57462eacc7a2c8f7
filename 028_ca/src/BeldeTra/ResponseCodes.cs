/*
 * Defines the numeric result codes the web services report, and a helper that turns a code into
 * its decimal text. The values sit in bands with gaps between them: 0–32, 101–130, 150, 200,
 * 300–319, 400–434, and then 500, 800 and 900. ResponseCodeUtils.GetValue writes a member's
 * underlying integer, not its name, so the number assigned here is the text that leaves the
 * program.
 */
using System.Linq;

namespace BeldeTra
{
    /// <summary>
    /// All the possible response codes from the web services.
    /// </summary>
    public enum ResponseCodes
    {
        /// <summary>
        /// Success is the only member at zero, and zero is the default value of any ResponseCodes
        /// field or variable. A field that is never assigned therefore reads as Success.
        /// </summary>
        Success = 0,
	    MessageFormatInvalid = 1,
	    RequestTypeNotSuport = 2,
	    AmountInvalid = 3,
        ActionNotSupportForType = 4,
        ProviderGenError = 5,
	    ProviderNotSupport = 6,
	    MissingDataRequest = 7,
	    MissingProviderClientID = 8,
	    ProcessTimeOut = 9,
	    TerminalParamNotSetup = 10,
	    GenericError = 11,
	    TransactionMissing = 12,
	    AutoReversalFail = 13,
	    AckInvalidTrans = 14,
	    VoidAmtNotEqual = 15,
	    OriginalTransWithoutAmt = 16,
	    AutoReversalPreviousTransFail = 17,
	    PreviousTransUnCommit = 18,
	    InvalidTransNo = 19,
	    PostingToIncorrectTrans = 20,
        CardWithUncommittedTrans = 21,
        ActionNotSupportForRemoteCall = 22,
	    NoTransToPostTo = 23,
	    TablePayTableMissing = 24,
	    TerminalNotSetUp = 25,
	    CreditProviderNotSetup = 26,
	    TablePayNotAvailableForCheckOut = 27,
	    TablePayAllTerminalUsed = 28,
	    RequiredSettingNotComplete = 29,
	    NoTerminalWithOpenBatch = 30,
	    TablePayDupplicateReceipt = 31,
	    ConfilctingTransactionsOnReqTransID = 32,
        
        /// <summary>
        /// Numbering jumps from 32 to 101 here, so no member takes 33 to 100. Within this band 108
        /// is also unused.
        /// </summary>
        InvalidIdentificationToHost = 101,
        CardIsNotValid = 102,
	    PerformReturnOnDifferentCard = 103,
	    ProcessTimeoutSendReversal = 104,
	    AmountRequestIsBelowMinimumAllowedAmount = 105,
	    AmountRequestIsGreaterThanAllowedMaximum = 106,
	    InvalidAmount = 107,
        DuplicateTransaction = 109,	
	    TransactionTooOldToCancel = 110,
	    CancelNotAllowed = 111,
	    CertificateOnHold = 112,
        AmountExceedsBalance = 113,
        InsufficientFunds = 114,
	    InvalidTransaction = 115,
	    /// <summary>
	    /// This member is set to 150, the same value as TransactionPending below. Both names give
	    /// "150" from GetValue and cannot be told apart once converted to a number or string.
	    /// </summary>
	    PreauthPendingCardLocked = 150,
	    CardExpired = 116,
	    CardNumberInvalid=117,
	    PreauthExpired = 118,
	    PreauthInvalid = 119,
	    TokenizationNotSupported = 120,
	    TokenInvalid = 121,
	    InvalidOriginalTransaction = 122,
	    AvsFailed = 123,
	    CvvFailed = 124,
	    RecurringPaymentStopPayment = 125,
	    RecurringPaymentRevokeFuturePayments = 126,
	    RecurringPaymentCancelAll = 127,
	    PreauthAlreadyCommitted = 128,
	    PreauthAlreadyCancelled = 129,
	    PreauthCompleteExceedsAuthAmount = 130,
	    
        TransactionPending = 150,
	    TransactionCancelled = 200,
	    /// <summary>
	    /// The 300 band runs from 300 to 319 but has no members at 307 or 309.
	    /// </summary>
	    CancelledByCustomerOnPinpad = 300,
	    TerminalBusyWaitingForPreviousResponse = 301,
	    TerminalUnableToCommunicateWithFirmwareApplication = 302,
	    TransactionDeclined = 303,
	    CommunicationError = 304,
	    TimeoutWaitingForinput = 305,	
        TransactionNotCompleted = 306,
	    ChipMalfunction = 308,
	    TransactionNotSupported = 310,
        TransactionNotAllowed = 311,
	    CardBlocked = 312,
	    RefundLimitedExceededForCardType = 313,
	    PaymentTerminalNotResponding = 314,
	    TransactionDeclinedSuspectedFraud = 315,
	    TransactionUseUpdatedCard = 316,
	    TransactionDeclinedDoNotRetry = 317,
	    StopPaymentDoNotRetry = 318,
	    TransactionVerifFailed = 319,
	
        /// <summary>
        /// The 400 band runs from 400 to 434, with 424 unused. As everywhere in the enum,
        /// renumbering a member changes the text GetValue produces for it.
        /// </summary>
        PleaseRetry = 400,
        CallService = 401,
        CallForAuthorization = 402,
        SystemNotAvailable = 403,
        InvalidCard = 404,
        HoldCard = 405,
        InvalidPin = 406,
        PinRequired = 407,
        AccountNotSetup = 408,
        CardNotSupported = 409,
        CardNotSetup = 410,
        MaximumNumberOfTransactionsExceeded = 411,
        NotAvailable = 412,
        NotAllowed = 413,
        Approved = 414,
        RetailerNotFound = 415,
        TerminalDeactivated = 416,
        InvalidDate = 417,
        InvalidProgram = 418,
        SelectAnotherAccount = 419,
        ClosingNotAllowed = 420,
        DayAlreadyClosed = 421,
        UnableToProcess = 422,
        CancellationLimit = 423,
        LoadAccepted = 425,
        AdminPinTriesExceeded = 426,
        InvalidAdminPin = 427,
        AdminCardRequired = 428,
        AdminPinNotOnFile = 429,
        InvoiceAmountCashAdvance = 430,
        IncludeAmountCard = 431,
        InvalidPinLength = 432,
        NumberOfPinTriesExceeded = 433,
        ExpirationDateInvalid = 434,
    
        TablePay_SplitCheck = 500,
	    RenvoliaConfigurationError = 800,
	    Unauthorized = 900
    }

    public static class ResponseCodeUtils
    {
        /// <summary>
        /// Casts the member to int and formats it with int.ToString, so InsufficientFunds gives
        /// "114" and TablePay_SplitCheck gives "500". The cast does not check the value against the
        /// enum, so (ResponseCodes)999 still yields "999".
        /// </summary>
        static public string GetValue(ResponseCodes code)
        {
            return ((int)code).ToString();
        }

    }
}
