using ca.renvolia.POS;
using System;

namespace ca.renvolia.TablePay
{
    /// <summary>
    /// Source of request
    /// </summary>
    public enum SourceTypes
    {
        /// <summary>
        /// Identifies which front end issued a request. 0 means the source was not set.
        /// </summary>
        UNDEFINED = 0,
        NATIVE = 1,
        UNIO = 2
    }

    /// <summary>
    /// Request types supported to TablePay
    /// The RequestType will be passed with the request document and utilized to process the request accordingly
    /// </summary>
    public enum RequestTypes
    {
        UNDEFINED = 0,

        // ADMIN
        ADMIN_CLOSEBATCH = 1,

        #region QUERYING (5-19)
        QUERY_CHECKBYCHECKNUMBER = 5,
        QUERY_CHECKSBYSERVERNUMBER = 6,
        QUERY_CHECKSBYTABLENUMBER = 7,
        QUERY_TABLESBYSERVERNUMBER = 8,
        #endregion

        #region TRANSACTION (10-29)
        TRANSACTION_BEGIN = 10,
        TRANSACTION_CANCEL = 11,
        TRANSACTION_COMPLETE = 12,
        TRANSACTION_SPLITCHECK = 15,
        #endregion

        #region QUEUE (49-59)
        QUEUE_CLEARQUEUE = 50,
        #endregion

        /// <summary>
        /// These values lie inside the TRANSACTION region's stated range (20) and past the QUEUE
        /// range (90-99). They do not collide with any current value.
        /// </summary>
        query = 20,
        queryReceipt = 30,
        queryReceiptByRenvoliaTransId = 31,

        queryTransactionHistory = 40,

        postPayment = 90,
        postPaymentSimple = 91,
        postSurvey = 95,

        suspendPayment = 99
    }

    /// <summary>
    /// Mirrors the shared ca.renvolia.POS.ResultCodes numbering and adds ERROR_PAYMENTSUSPENDFAILED
    /// and ERROR_LICENSE_MISMATCH, so shared values must stay identical in both enums.
    /// </summary>
    public enum ResultCodes
    {
        SUCCESS = 0,
        SUCCESS_ACKNOWLEDGEMENT = 1,
        SUCCESS_CHECKNOTSETTLED = 2,
        SUCCESS_CHECKSETTLED = 3,
        SUCCESS_CHECKSPLIT = 5,

        ERROR_CHECKNOTFOUND = 10,
        ERROR_CHECKSETTLED = 11,
        ERROR_CHECKNOTASSIGNEDTOSERVER = 12,
        ERROR_CHECKLOCKED = 13,

        ERROR_SERVERNOTFOUND = 30,
        ERROR_NOCHECKSFORSERVER = 31,
        ERROR_NOTABLESFORSERVER = 32,

        ERROR_TABLENOTFOUND = 40,
        ERROR_NOCHECKSFORTABLE = 41,
        ERROR_TABLENOTASSIGNEDTOSERVER = 42,
        ERROR_TABLEINUSE = 43,

        ERROR_PAYMENTSUSPENDFAILED = 50,

        ERROR_POSREQUESTDROPFAIL = 400,
        ERROR_POSREQUESTDROPBACKUPFAIL = 401,
        ERROR_POSRESPONSENOTFOUND = 402,
        ERROR_POSRESPONSENOTREADABLE = 403,

        ERROR_TRANSACTIONCANCELLED = 500,
        ERROR_TRANSACTIONFAILED = 501,
        ERROR_UNSPECIFIED = 502,
        ERROR_TERMINALNOTCONFIGURED = 503,

        ERROR_COMMUNICATION = 550,
        ERROR_FORMATTING = 560,
        ERROR_UNKNOWNPAYMENTMETHOD = 600,
        ERROR_LICENSE_MISMATCH = 1000,


    }

    /// <summary>
    /// Supported features passed through TablePay to the POS.
    /// </summary>
    [Flags]
    public enum TablePaySupportedFeatures
    {
        /// <summary>
        /// Undefined is 0, so HasFlag(Undefined) is always true. Test for no features by comparing
        /// the value to 0 instead.
        /// </summary>
        Undefined = 0,

        AllowConfiguration = 1,

        UseTablePayQueue = 2,

        RequireServerEntry = 128,

        RequireTableNumberEntry = 256,
        RequireCheckNumberEntry = 512,

        SelectTableByEntry = 1024,
        SelectTableByList = 2048,

        SelectCheckByEntry = 16384,
        SelectCheckByList = 32768
    }
}
