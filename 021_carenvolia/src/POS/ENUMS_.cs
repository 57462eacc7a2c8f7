/*
 * Declares POS request types, numeric result codes and three string result constants. Every enum
 * member has an explicit number, so gaps between values are unused numbers, not implied members.
 */
using System;
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace ca.renvolia.POS
{
    /// <summary>
    /// Values are grouped by range: 1 is admin, 5-7 are queries and 10-12 are transaction steps. A
    /// cast from an unlisted number still gives an unnamed value.
    /// </summary>
    public enum RequestTypes
    {
        UNDEFINED = 0,

        ADMIN_CLOSEBATCH = 1,

        QUERY_BYCHECK = 5,
        QUERY_BYSERVER = 6,
        QUERY_BYTABLE = 7,

        TRANSACTION_BEGIN = 10,
        TRANSACTION_CANCEL = 11,
        TRANSACTION_COMPLETE = 12
    }

    /// <summary>
    /// Shared responses that can be provided by PayL in addition to other statuses
    /// </summary>
    public enum ResultCodes
    {
        /// <summary>
        /// Codes below 10 mean success. Errors are grouped by subject: checks in the 10s, servers
        /// in the 30s, tables in the 40s, POS exchange in the 400s and transactions in the 500s.
        /// The TablePay ResultCodes enum repeats these numbers, so they must change together.
        /// </summary>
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
        ERROR_UNKNOWNPAYMENTMETHOD = 600
    }

    /// <summary>
    /// Text results, kept apart from the numeric ResultCodes.
    /// </summary>
    public static class Results
    {
        public const String ERROR = "ERROR";
        public const String FAIL = "FAIL";
        public const String SUCCESS = "SUCCESS";
    }
}
