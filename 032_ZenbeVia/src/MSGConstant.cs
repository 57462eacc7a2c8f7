/*
 * Holds the fixed values of a message protocol: start and end marker characters, two-character
 * request type and action codes, integer acknowledgement states, and single-character codes for
 * cardholder verification results and EBT types. All of them are compile-time constants, so their
 * values are copied into every assembly that uses them. A changed value only reaches such an
 * assembly after that assembly is rebuilt. Several action codes share the same string, so the
 * value alone can't tell those actions apart.
 */
namespace ZenbeVia
{
    public class MSGConstant
    {
        /// <summary>
        /// These are the ASCII control characters 2 (STX) and 3 (ETX). As chars, they can be
        /// concatenated into message strings or searched for directly.
        /// </summary>
        public const char MSG_START_INDICATOR = (char)2;
        public const char MSG_END_INDICATOR = (char)3;

        /// <summary>
        /// Request types are two-digit strings, not numbers, so they compare as text: "00" and "0"
        /// are different values.
        /// </summary>
        public const string REQ_TYPE_CRDB = "00";
        public const string REQ_TYPE_GIFT = "10";
        public const string REQ_TYPE_GIFT_VIR = "11";
        public const string REQ_TYPE_EBT = "15";
        public const string REQ_TYPE_EBT_FOOD = "16";
        public const string REQ_TYPE_EBT_CASH = "17";
        public const string REQ_TYPE_LOYALTY = "20";
        public const string REQ_TYPE_VIPREWARDS = "25";
        public const string REQ_TYPE_TABLEPAY = "30";
        public const string REQ_TYPE_PROMO = "40";
        public const string REQ_TYPE_TERMINAL = "97";
        public const string REQ_TYPE_OTHER = "98";
        public const string REQ_TYPE_SETTING = "99";

        /// <summary>
        /// Action values repeat across groups. A switch on the value alone cannot have a separate
        /// case for each name that shares a value, because duplicate case labels don't compile.
        /// </summary>
        public const string ACTION_PURCHASE = "00";
        public const string ACTION_INCREMENT = "01";
        public const string ACTION_FORCEAUTH = "04";
        public const string ACTION_TIP_ADJUST = "05";
        public const string ACTION_TOKENIZE = "09";
        public const string ACTION_REFUND = "10";
        public const string ACTION_REFUND_FORCE = "11";
        public const string ACTION_CASH = "15";
        public const string ACTION_PURCHASE_PREAUTH = "17";
        public const string ACTION_PURCHASE_PREAUTHCOMMIT = "18";
        public const string ACTION_PURCHASE_PREAUTHCANCEL = "19";
        /// <summary>
        /// Declared after "19" but valued "12"; the order of declarations carries no meaning.
        /// </summary>
        public const string ACTION_REFUND_CASHBACK = "12";


        public const string ACTION_BALANCE_INQ = "20";
        public const string ACTION_HISTORY_INQ = "21";
        public const string ACTION_TRANS_INQ = "22";
        public const string ACTION_TRANS_UPDATE_POS_TRNNO = "23";

        public const string ACTION_TERM_INIT = "24";
        public const string ACTION_CRDB_GET_TERM_CLOSE_LIST = "28";
        public const string ACTION_TERM_PING = "29";
        public const string ACTION_VOID = "30";
        public const string ACTION_TERM_GETTERMINALLOG = "31";
        public const string ACTION_VOID_LAST_TERMINAL_TRANS = "32";
        public const string ACTION_ACTIVATE = "33";
        public const string ACTION_ACTIVATE_MULTI = "34";
        public const string ACTION_ACK = "40";


        public const string ACTION_REVERSAL = "50";
        public const string ACTION_CLOSE_TERM = "51";
        public const string ACTION_CLOSE_PROC = "52";
        public const string ACTION_CLOSE_BATCHCLOSE = "53";
        public const string ACTION_CLOSE_BATCHCLOSEALL = "54";
        public const string ACTION_TERM_GET_BATCH_TOTALS = "55";
        public const string ACTION_GET_LAST_TRANS = "56";
        public const string ACTION_GET_LAST_RENVOLIA_TRANS = "57";
        public const string ACTION_CLOSE_BATCH_AUTO = "58";

        public const string ACTION_TABLEPAY_PREPAY = "60";
        public const string ACTION_TABLEPAY_CHECKOUT = "61";
        /// <summary>
        /// The TABLEPAY group reuses "20", "21" and "22", which are also the balance, history and
        /// transaction inquiry actions, and "31", which is also ACTION_TERM_GETTERMINALLOG.
        /// </summary>
        public const string ACTION_TABLEPAY_GET_TABLES = "20";
        public const string ACTION_TABLEPAY_GET_TERMINALS = "21";
        public const string ACTION_TABLEPAY_GET_USE_TERMINALS = "22";
        public const string ACTION_TABLEPAY_CASHIER_TERMINAL = "31";
        public const string ACTION_TABLEPAY_MENU = "41";
        public const string ACTION_TABLEPAY_USER_INPUT = "42";
        public const string ACTION_TABLEPAY_RECEIPT = "43";

        public const string ACTION_GIFTCARD_QUEUE_PURCHASE = "70";
        public const string ACTION_GIFTCARD_QUEUE_REDEEM = "71";
        public const string ACTION_GIFTCARD_QUEUE_CANCELTRANSACTIONS = "72";
        public const string ACTION_GIFTCARD_QUEUE_REMOVETRANSACTION = "73";
        public const string ACTION_GIFTCARD_QUEUE_MODIFYTRANSACTION = "74";
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGREDEMPTION = "75";
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGPURCHASE = "76";
        public const string ACTION_GIFTCARD_QUEUE_CANCELREDEMPTION = "77";

        public const string ACTION_VIPCARD_ADDREWARD = "80";
        public const string ACTION_VIPCARD_SUBTRACTREWARD = "81";


        public const string ACTION_GIFTCARD_PARSECARD = "85";

        /// <summary>
        /// These promotional card codes are three characters long while every other action code is
        /// two. Any fixed-width handling of action codes has to allow for them.
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_REDEEM = "100";
        public const string ACTION_PROMOCARD_QUEUE_CANCELTRANSACTIONS = "101";
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGREDEMPTION = "102";
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGPURCHASE = "103";
        public const string ACTION_PROMOCARD_QUEUE_CANCELREDEMPTION = "104";

        public const string ACTION_GIFTCARD_ORDER = "90";
        public const string ACTION_GIFTCARD_ORDERCOMMIT = "91";


        /// <summary>
        /// Setting actions restart at "00" and overlap "00", "01" and "04" with the purchase,
        /// increment and force-auth actions.
        /// </summary>
        public const string ACTION_SETTING_GET_PROVIDER_LIST = "00";
        public const string ACTION_SETTING_GET_POSTING_MODE = "01";
        public const string ACTION_SETTING_DLL_REGISTER = "02";
        public const string ACTION_SETTING_DEDICATE_TERM_CSHIER = "03";
        public const string ACTION_SETTING_GET_TRANS_TO = "04";

        /// <summary>
        /// Acknowledgement states are ints from 0 to 6, unlike the string codes above. An unset int
        /// field defaults to 0, so an unset state reads as ACK_NOT_DONE.
        /// </summary>
        public const int ACK_NOT_DONE = 0;
        public const int ACK_DONE = 1;
        public const int ACK_USER_VOIDED = 2;
        public const int ACK_AUTO_VOID_DONE = 3;
        public const int ACK_VOID_TO_BE_REVERSE = 4;
        public const int ACK_VOID_REVERSAL_DONE = 5;
        public const int ACK_CANCELLED = 6;

        /// <summary>
        /// These are strings, not flags, so "3" (PIN plus signature) cannot be formed by combining
        /// "1" and "2".
        /// </summary>
        public const string CVMRESULT_NOCVMREQUIRED = "0";
        public const string CVMRESULT_PIN = "1";
        public const string CVMRESULT_SIGNATURE = "2";
        public const string CVMRESULT_PINSIGNATURE = "3";

        /// <summary>
        /// The EBT types run from "1" to "3", with "0" for none. They are separate from the request
        /// type codes "15" to "17" that name the same card kinds.
        /// </summary>
        public const string EBT_TYPE_NONE = "0";
        public const string EBT_TYPE_EBT = "1";
        public const string EBT_TYPE_EBT_FOOD = "2";
        public const string EBT_TYPE_EBT_CASH = "3";
    }
}
