/*
 * Holds the fixed strings and byte markers of a JSON message protocol. These are the framing bytes
 * that wrap a message, a two-decimal amount format, error and status codes, the command names a
 * request can carry, two result words and the message-type words. Every member is static or const,
 * so callers read values straight off the class with no instance. The class has no access
 * modifier, so it is internal to this assembly.
 */
using System.Text;

namespace GlobalUPA
{
    class GlobalUPAConstants
    {
        /// <summary>
        /// This custom numeric format gives at least one integer digit and exactly two rounded
        /// decimals, so 5m gives "5.00" and 0.456m gives "0.46". The '.' stands for the current
        /// culture's decimal separator, so a comma culture yields "5,00" unless an invariant
        /// culture is passed to ToString.
        /// </summary>
        public const string DECIMAL_FORMAT = "0.00";

        /// <summary>
        /// Start marker: control character 0x02, then a newline. Both are ASCII, so UTF-8 encodes
        /// each as one byte and the array is two bytes long. Arrays can't be const in C#, so this
        /// is a static field built once when the class is first used.
        /// </summary>
        public static byte[] STX = Encoding.UTF8.GetBytes(new char[] { '\x02', '\n' });
        /// <summary>
        /// End marker, three bytes: newline, control character 0x03, newline. Together with STX, a
        /// body placed between the two markers sits on its own lines, and each marker sits on a
        /// line of its own.
        /// </summary>
        public static byte[] ETX = Encoding.UTF8.GetBytes(new char[] { '\n', '\x03', '\n' });

        #region Response Code 

        /// <summary>
        /// This is the only code here made of bare digits. Every other code is a letter prefix
        /// followed by digits, and each constant's name includes that code before its description.
        /// </summary>
        public const string RES_SUCCESS = "00";
        public const string RES_APP000_ERROR_IN_TRANSACTION = "APP000";
        public const string RES_APP001_TRANSACTION_CANCELED_BY_USER = "APP001";
        public const string RES_APP002_TIMEOUT = "APP002";
        public const string RES_APP003_INVALID_JSON_FORMAT = "APP003";
        public const string RES_APP005_COMMAND_NOT_ALLOWED_IN_THE_CURRENT_APPLICATION_MODE = "APP005";
        public const string RES_APP006_TRANSACTION_CANNOT_BE_CANCELED = "APP006";
        public const string RES_APP007_TRANSACTION_CANCELED = "APP007";
        public const string RES_APP009_COMMAND_NOT_ALLOWED_IN_THE_CURRENT_STATE = "APP009";
        public const string RES_APP010_INVALID_FILE = "APP010";
        public const string RES_APP011_MUST_ACTIVATE_DEVICE = "APP011";
        public const string RES_AUTHCOMP003_PRE_AUTH_AMOUNT_REQUIRED = "AUTHCOMP003";
        public const string RES_BAL001_TRANSACTION_CANCELED_BALANCE_INQUIRY_NOT_SUPPORTED = "BAL001";
        public const string RES_BATCH001_EMPTY_BATCH = "BATCH001";
        public const string RES_BATCH002_NO_BATCH_AVAILABLE = "BATCH002";
        public const string RES_CARD002_CARD_BLOCKED = "CARD002";
        public const string RES_CARD003_CHIP_APPLICATION_BLOCKED = "CARD003";
        public const string RES_CARD004_UNABLE_TO_GENERATE_CHIP_CRYPTOGRAM = "CARD004";
        public const string RES_CARD005_UNABLE_TO_SELECT_CHIP_APPLICATION = "CARD005";
        public const string RES_CARD006_CARD_REMOVED_TOO_SOON = "CARD006";
        public const string RES_CARD007_EMV_ERROR = "CARD007";
        public const string RES_CARD009_CONTACTLESS_NOT_PERMITTED = "CARD009";
        public const string RES_CARD011_CONTACT_CARD_NOT_SUPPORTED = "CARD011";
        public const string RES_COF001_CARD_ON_FILE_INDICATOR_REQUIRED = "COF001";
        public const string RES_COF002_CARD_BRAND_TRANS_ID_REQUIRED = "COF002";
        public const string RES_COF003_CARD_ON_FILE_REQUIRED = "COF003";
        public const string RES_COF004_UNKNOWN_COF_DATA_INCLUDED = "COF004";
        public const string RES_CPC001_NOT_A_COMMERCIAL_CARD_CANNOT_UPDATE_TAX = "CPC001";
        public const string RES_CPC002_INVALID_CPC_TAX_AMOUNT = "CPC002";
        public const string RES_DL001_DATA_LAKE_FILE_IN_USE = "DL001";
        public const string RES_DWNLD001_UNABLE_TO_PROCEED_WITH_DOWNLOAD = "DWNLD001";
        public const string RES_DWNLD002_NOTHING_TO_DOWNLOAD = "DWNLD002";
        public const string RES_ENC001_INVALID_ENCRYPTION_TYPE = "ENC001";
        public const string RES_ENC002_ENCRYPTION_INITIALIZATION_FAILED = "ENC002";
        public const string RES_ENC003_NO_ENCRYPTION = "ENC003";
        public const string RES_EOD003_NO_EOD_RECORD_AVAILABLE = "EOD003";
        public const string RES_ERR000_UNKNOWN_ERROR = "ERR000";
        public const string RES_ERR002_UNKNOWN_COMMAND = "ERR002";
        /// <summary>
        /// The field names in ERR003 to ERR008 (command, EcrId, requestId, message, data) match,
        /// letter for letter, the fields of GlobalUPARequest and requestCommandData.
        /// </summary>
        public const string RES_ERR003_MANDATORY_FIELD_command_NOT_PRESENT = "ERR003";
        public const string RES_ERR004_MANDATORY_FIELD_EcrId_NOT_PRESENT = "ERR004";
        public const string RES_ERR005_MANDATORY_FIELD_requestId_NOT_PRESENT = "ERR005";
        public const string RES_ERR006_MANDATORY_FIELD_message_NOT_PRESENT = "ERR006";
        public const string RES_ERR008_MANDATORY_FIELD_data_NOT_PRESENT = "ERR008";
        public const string RES_ERR009_UNKNOWN_FIELD = "ERR009";
        public const string RES_ERR010_INVALID_TYPE = "ERR010";
        public const string RES_ERR011_INVALID_LENGTH = "ERR011";
        public const string RES_ERR012_INVALID_OPTION = "ERR012";
        public const string RES_ERR013_MISSING_MANDATORY_FIELD = "ERR013";
        public const string RES_ERR014_INVALID_FORMAT = "ERR014";
        public const string RES_ERR015_INVALID_VALUE = "ERR015";
        public const string RES_ERR017_TRANSACTION_CANCELED_COMMAND_NOT_SUPPORTED = "ERR017";
        public const string RES_ERR21_POS_ALREADY_EXISTS = "ERR21";
        public const string RES_FILE001_UNABLE_TO_WRITE_FILE = "FILE001";
        public const string RES_FILE002_UNABLE_TO_RETRIEVE_CONFIGURATION = "FILE002";
        public const string RES_FILE003_FILE_UNAVAILABLE = "FILE003";
        public const string RES_HOST001_HOST_ERROR = "HOST001";
        public const string RES_HOST002_HOST_COMMUNICATIONS_ERROR = "HOST002";
        public const string RES_LDG001_TRANSACTION_CANCELED_DUE_TO_INVALID_AMOUNT = "LDG001";
        public const string RES_MKT001_INVALID_MARKET_INVOICE_NUMBER = "MKT001";
        public const string RES_MKT002_INVALID_MARKET_INVOICE_DATE_OPENTAB001_NO_OPEN_TAB_TRANSACTIONS = "MKT002";
        public const string RES_PARM001_PARAMETER_NOT_FOUND = "PARM001";
        public const string RES_PARM003 = "PARM003";
        public const string RES_PARM004_TOO_MANY_HEALTHCARE_AMOUNTS = "PARM004";
        public const string RES_PIN001_NO_KEYS_INJECTED = "PIN001";
        public const string RES_SAF001_NO_SAF_TRANSACTION = "SAF001";
        public const string RES_SAF002_SAF_COUNT_EXCEEDED = "SAF002";
        public const string RES_SAF003_SAF_AMOUNT_EXCEEDED = "SAF003";
        public const string RES_SAF004_TRANSACTION_CANCELED_DUE_TO_NOT_ALLOWED_IN_SAF_MODE = "SAF004";
        public const string RES_SALE001_TRANSACTION_CANCELED_DUE_TO_PARTIAL_APPROVAL = "SALE001";
        public const string RES_SALE002_TRANSACTION_CANCELED_DUE_TO_CVV_MISMATCH = "SALE002";
        public const string RES_SALE003_TRANSACTION_CANCELED_DUE_TO_AVS_MISMATCH = "SALE003";
        public const string RES_SALE004_TRANSACTION_CANCELED_DUE_TO_INVALID_BASE_AMOUNT = "SALE004";
        public const string RES_SALE005_TRANSACTION_CANCELED_DUE_TO_TIP_NOT_ALLOWED_IN_FOOD_STAMP_SALE = "SALE005";
        public const string RES_SALE006_TRANSACTION_CANCELED_DUE_TO_MANUAL_NOT_SUPPORTED = "SALE006";
        public const string RES_SALE007_TRANSACTION_CANCELED_DUE_TO_PARTIAL_CARD_READ = "SALE007";
        public const string RES_SALE008_CONFLICTING_TAX_EXEMPT_FLAG_AND_TAX_AMOUNT = "SALE008";
        public const string RES_SALE009_TRANSACTION_CANCELED_DUE_TO_INVOICE_NO_ALREADY_EXISTS = "SALE009";
        public const string RES_SALE013_SALE_FAILED_ON_CONFIRM_AMOUNT = "SALE013";
        public const string RES_TIP001_UNABLE_TO_ADJUST_TIP = "TIP001";
        public const string RES_TIP002_TRANSACTION_CANCELED_TIP_NOT_SUPPORTED = "TIP002";
        public const string RES_TIP003_TIP_AMOUNT_MUST_BE_DIFFERENT_FROM_PREVIOUS = "TIP003";
        public const string RES_TRAN001_TRANSACTION_NOT_FOUND = "TRAN001";
        public const string RES_TRAN002_DECLINED_BY_CARD = "TRAN002";
        public const string RES_TRAN003_TRANSACTION_CANNOT_BE_CANCELED = "TRAN003";
        public const string RES_TRAN004_TRANSACTION_CANCELED_DUE_TO_CARD_NOT_ALLOWED = "TRAN004";
        public const string RES_TRAN005_INVALID_PAYMENT_TYPE = "TRAN005";
        public const string RES_TZ001_INVALID_TIMEZONE_ID = "TZ001";
        public const string RES_UD001_INVALID_SLOT_NUMBER = "UD001";
        public const string RES_UD002_SLOT_FULL = "UD002";
        public const string RES_UD003_INVALID_FILE_TYPE = "UD003";
        public const string RES_UD004_CANNOT_EXECUTE_USER_DEFINED_FILE = "UD004";
        public const string RES_UD005_CANNOT_DELETE_USER_DEFINED_FILE = "UD005";
        public const string RES_UD006_CANNOT_LOAD_USER_DEFINED_FILE = "UD006";
        public const string RES_UD007_FILE_NOT_SUPPORTED = "UD007";
        public const string RES_VOID001_UNABLE_TO_VOID = "VOID001";
        public const string RES_VOID002_TRANSACTION_ALREADY_VOIDED = "VOID002";
        public const string RES_VOID003_NO_TRANNO_OR_REFERENCENUMBER_SUPPLIED = "VOID003";
        public const string RES_VOID004_ENTER_TRANNO_OR_REFERENCENUMBER_NOT_BOTH = "VOID004";

        #endregion


        #region Request Commands constants

        /// <summary>
        /// These are command names as they are written into requestCommandData.command. The batch
        /// constant's text is EODProcessing, not the word BATCH used in its name.
        /// </summary>
        public const string REQ_COMMAND_SALE = "Sale";
        public const string REQ_COMMAND_VOID = "Void";
        public const string REQ_COMMAND_REFUND = "Refund";
        public const string REQ_COMMAND_PING = "Ping";
        public const string REQ_COMMAND_BATCH = "EODProcessing";

        #endregion

        #region Result Type constants

        /// <summary>
        /// Result words are plain English words rather than coded values like those in the Response
        /// Code region.
        /// </summary>
        public const string RES_CMDRESULT_SUCCESS = "Success";
        public const string RES_CMDRESULT_FAILED = "Failed";

        #endregion
        #region Message Parameter that is returned in the message should be

        /// <summary>
        /// MSG is the same text that GlobalUPARequest.message starts with.
        /// </summary>
        public const string RES_MESSAGE_ACK = "ACK";
        public const string RES_MESSAGE_MSG = "MSG";
        public const string RES_MESSAGE_READY = "READY";

        #endregion
    }
}
