/*
 * Defines the numeric result codes as one enum and a helper that turns a code into the decimal
 * text of its number. Codes sit in numbered bands marked by the comments inside the enum. Numbers
 * are set by hand, so the sequence has gaps (there is no 108) and is not in strict order (150
 * appears between 115 and 116).
 */
namespace BeldeTra {
    /// <summary>
    /// Every member has an explicit number, so reordering members leaves values alone, but changing
    /// a number changes what GetValue returns and what a cast from int maps back to. Success is 0,
    /// which is also the value of an unassigned ResponseCodes field.
    /// </summary>
    public enum ResponseCodes {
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
        //Returned when TablePay has no table configured
        TablePayTableMissing = 24,
        TerminalNotSetUp = 25,
        CreditProviderNotSetup = 26,
        TablePayNotAvailableForCheckOut = 27,
        TablePayAllTerminalUsed = 28,
        RequiredSettingNotComplete = 29,
        NoTerminalWithOpenBatch = 30,
        TablePayDupplicateReceipt = 31,
        ConfilctingTransactionsOnReqTransID = 32,
        //CFT or Beanstream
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
        /// PreauthPendingCardLocked has the same value, 150, as TransactionPending further down.
        /// The two compare equal and both give "150" from GetValue. Casting 150 back, or calling
        /// ToString on either, cannot tell them apart, because ToString returns only one of the two
        /// names.
        /// </summary>
        PreauthPendingCardLocked = 150,
        CardExpired = 116,
        CardNumberInvalid = 117,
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
        //EMP
        TransactionPending = 150,
        TransactionCancelled = 200,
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
        //CFT
        PleaseRetry = 400,
        CallService = 401,
        CallForAuthorization = 402,
        SystemNotAvailable = 403,
        InvalidCard = 404,
        HoldCard = 405,
        InvalidPin = 406,
        PinRequired = 407,
        AccountNotSetup = 408,
        //Card not supported by the client (ex:visa not supported by the client)
        CardNotSupported = 409,
        CardNotSetup = 410,
        MaximumNumberOfTransactionsExceeded = 411,
        NotAvailable = 412,
        NotAllowed = 413,
        /// <summary>
        /// Approved is 414, not 0, so a test against Success alone does not match it.
        /// </summary>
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
        //TablePay NG
        TablePay_SplitCheck = 500,
        //Only for TablePay NG
        RenvoliaConfigurationError = 800,
        //Only for TablePay NG
        Unauthorized = 900
    };

    public static class ResponseCodeUtils {
        /// <summary>
        /// Casts to the underlying int and formats that, so the result is the number, not the
        /// member name: TransactionDeclined gives "303". A value with no named member, such as
        /// (ResponseCodes)999, still yields "999".
        /// </summary>
        public static string GetValue(ResponseCodes code) {
            return ((int)code).ToString();
        }
    }
}
