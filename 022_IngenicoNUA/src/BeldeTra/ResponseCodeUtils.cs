/*
 * Turns a response code into the decimal text of its integer value. The enum mixes implicit and
 * explicit numbering, so a member's number depends on the last explicit assignment before it.
 * GetValue just casts and formats, with no lookup table.
 */
namespace BeldeTra
{
    public static class ResponseCodeUtils
    {
        /// <summary>
        /// Success gives "0" and InvalidIdentificationToHost gives "101". An int cast to
        /// ResponseCodes that names no member still formats, so (ResponseCodes)999 gives "999".
        /// </summary>
        public static string GetValue(ResponseCodes code)
        {
            int intCode = (int)code;
            return intCode.ToString();
        }
    }
}
namespace BeldeTra {
/// <summary>
/// Members without an initializer take the previous value plus one, starting from 0, so
/// GenericError is 11. Because Success is 0, it is also the default of any unassigned field of this
/// type.
/// </summary>
public enum ResponseCodes {
    Success,
    MessageFormatInvalid,
    RequestTypeNotSuport,
    AmountInvalid,
    ActionNotSupportForType,
    ProviderGenError,
    ProviderNotSupport,
    MissingDataRequest,
    MissingProviderClientID,
    ProcessTimeOut,
    TerminalParamNotSetup,
    GenericError,
    TransactionMissing,
    AutoReversalFail,
    AckInvalidTrans,
    VoidAmtNotEqual,
    OriginalTransWithoutAmt,
    AutoReversalPreviousTransFail,
    PreviousTransUnCommit,
    InvalidTransNo,
    PostingToIncorrectTrans,
    CardWithUncommittedTrans,
    ActionNotSupportForRemoteCall,
    NoTransToPostTo,
    TablePayTableMissing,
    TerminalNotSetUp,
    CreditProviderNotSetup,
    TablePayNotAvailableForCheckOut,
    TablePayAllTerminalUsed,
    RequiredSettingNotComplete,
    NoTerminalWithOpenBatch,
    TablePayDupplicateReceipt,
    ConfilctingTransactionsOnReqTransID,
    /// <summary>
    /// CardIsNotValid through InvalidAmount run 102 to 107, and 108 has no member because
    /// DuplicateTransaction is pinned to 109.
    /// </summary>
    InvalidIdentificationToHost = 101,
    CardIsNotValid,
    PerformReturnOnDifferentCard,
    ProcessTimeoutSendReversal,
    AmountRequestIsBelowMinimumAllowedAmount,
    AmountRequestIsGreaterThanAllowedMaximum,
    InvalidAmount,
    DuplicateTransaction = 109,
    TransactionTooOldToCancel,
    CancelNotAllowed,
    CertificateOnHold,
    AmountExceedsBalance,
    InsufficientFunds,
    InvalidTransaction,
    /// <summary>
    /// This has the same value as TransactionPending below, so both give "150" and compare equal.
    /// </summary>
    PreauthPendingCardLocked = 150,
    /// <summary>
    /// Counting resumes at 116, right after InvalidTransaction at 115, so this run ends with
    /// PreauthCompleteExceedsAuthAmount at 130.
    /// </summary>
    CardExpired = 116,
    CardNumberInvalid,
    PreauthExpired,
    PreauthInvalid,
    TokenizationNotSupported,
    TokenInvalid,
    InvalidOriginalTransaction,
    AvsFailed,
    CvvFailed,
    RecurringPaymentStopPayment,
    RecurringPaymentRevokeFuturePayments,
    RecurringPaymentCancelAll,
    PreauthAlreadyCommitted,
    PreauthAlreadyCancelled,
    PreauthCompleteExceedsAuthAmount,
    TransactionPending = 150,
    TransactionCancelled = 200,
    CancelledByCustomerOnPinpad = 300,
    TerminalBusyWaitingForPreviousResponse,
    TerminalUnableToCommunicateWithFirmwareApplication,
    TransactionDeclined,
    CommunicationError,
    TimeoutWaitingForinput,
    TransactionNotCompleted,
    ChipMalfunction = 308,
    TransactionNotSupported = 310,
    TransactionNotAllowed,
    CardBlocked,
    RefundLimitedExceededForCardType,
    PaymentTerminalNotResponding,
    TransactionDeclinedSuspectedFraud,
    TransactionUseUpdatedCard,
    TransactionDeclinedDoNotRetry,
    StopPaymentDoNotRetry,
    TransactionVerifFailed,
    PleaseRetry = 400,
    CallService,
    CallForAuthorization,
    SystemNotAvailable,
    InvalidCard,
    HoldCard,
    InvalidPin,
    PinRequired,
    AccountNotSetup,
    CardNotSupported,
    CardNotSetup,
    MaximumNumberOfTransactionsExceeded,
    NotAvailable,
    NotAllowed,
    Approved,
    RetailerNotFound,
    TerminalDeactivated,
    InvalidDate,
    InvalidProgram,
    SelectAnotherAccount,
    ClosingNotAllowed,
    DayAlreadyClosed,
    UnableToProcess,
    CancellationLimit,
    /// <summary>
    /// CancellationLimit is 423, so 424 has no member.
    /// </summary>
    LoadAccepted = 425,
    AdminPinTriesExceeded = 426,
    InvalidAdminPin,
    AdminCardRequired,
    AdminPinNotOnFile,
    InvoiceAmountCashAdvance,
    IncludeAmountCard,
    InvalidPinLength,
    NumberOfPinTriesExceeded,
    ExpirationDateInvalid,
    TablePay_SplitCheck = 500,
    RenvoliaConfigurationError = 800,
    Unauthorized = 900,
    // The names 027 uses for two of the codes above.
    UnhandledException = GenericError,
    UnableToConnectToService = CommunicationError
}
}
