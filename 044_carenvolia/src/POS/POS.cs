namespace ca.renvolia.POS
{
    /// <summary>
    /// Contract each POS connector implements: one request in, one response out.
    /// </summary>
    internal interface IPOS
    {
        /// <summary>
        /// Every request kind goes through this single method; the request's type selects the
        /// behaviour.
        /// </summary>
        POSResponse ProcessRequest(POSRequest request);
    }

    /// <summary>Defines the POS interfaces that can be used with the Requester/Responder connector.</summary>
    public enum POSInterfaces
    {
        /// <summary>Undefined POS interface. No interface will be used for communication to the POS.</summary>
        Undefined = 0,
        /// <summary>Interface to the Ingenico iPAT hardware payment terminal.</summary>
        IngenicoPAT = 1,
        /// <summary>Interface to the Cayenne MaitreD POS system.</summary>
        MaitreD = 2,
        /// <summary>Interface to a third party POS interface that uses the File Drop connector.</summary>
        RenvoliaFileDrop = 3,
        /// <summary>Interface to a third party POS interface that uses the IP connector.</summary>
        RenvoliaIP = 4,
        /// <summary>Interface to the JalsaLix POS system.</summary>
        JalsaLixPOS = 5,
        /// <summary>Interface to the POSitouch POS system.</summary>
        POSitouch = 6,
    }

    /// <summary>Enumeration of the different types of requests the Responder can handle.</summary>
    public enum RequestTypes
    {
        /// <summary>Undefined request.</summary>
        UNDEFINED = 0,
        /// <summary>Closes the open POS batch.</summary>
        ADMIN_CLOSEBATCH = 1,
        /// <summary>Lookup a specific check using the check number.</summary>
        QUERY_BYCHECK = 5,
        /// <summary>Lookup all active checks (on the POS) at a specific server.</summary>
        QUERY_BYSERVER = 6,
        /// <summary>Lookup all active checks at a specific table.</summary>
        QUERY_BYTABLE = 7,
        /// <summary>Begin a transaction.</summary>
        TRANSACTION_BEGIN = 10,
        /// <summary>Cancel a transaction currently in progress.</summary>
        TRANSACTION_CANCEL = 11,
        /// <summary>Complete a transaction currently in progress.</summary>
        TRANSACTION_COMPLETE = 12
    }

    /// <summary>Enumeration of the different result codes the Responder can return.</summary>
    public enum ResultCodes
    {
        /// <summary>
        /// Values are explicit and grouped by range: 0-5 success, 10s check, 30s server, 40s table,
        /// 400s request/response exchange, 500s transaction. The number, not the position, is what
        /// a cast yields, so keep existing values unchanged.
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
        /// <summary>
        /// Declared before 550 and 560, but declaration order does not affect the numeric value.
        /// </summary>
        ERROR_UNKNOWNPAYMENTMETHOD = 600,
        ERROR_COMMUNICATION = 550,
        ERROR_FORMATTING = 560,
    }

    /// <summary>Contains static string values that are used in various places in this code.</summary>
    public static class Results
    {
        /// <summary>
        /// These are const, so their text is copied into referencing assemblies at build time;
        /// changing one needs those assemblies rebuilt to match.
        /// </summary>
        public const string ERROR = "ERROR";
        public const string FAIL = "FAIL";
        public const string SUCCESS = "SUCCESS";
    }

}
