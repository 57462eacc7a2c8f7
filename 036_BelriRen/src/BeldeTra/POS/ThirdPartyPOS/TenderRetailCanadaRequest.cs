/*
 * Parses a fixed-width request string into string properties. The constructor reads the first two
 * characters as a transaction type code. For the credit and debit codes it lists, it passes the
 * whole string to ParseRequestString_Credit, which cuts each field out at a fixed offset and trims
 * its padding. Any other code leaves every property null, including the gift card, SAF, totals and
 * pinpad codes. A string of three characters or fewer does the same.
 */
using System;

namespace BeldeTra.POS.ThirdPartyPOS
{
    public class TenderRetailCanadaRequest
    {
        internal const int MESSAGESIZE_CREDIT = 224;
        internal const int MESSAGESIZE_CREDITSAF = 185;
        internal const int MESSGESIZE_GIFTCARD = 269;

        /// <summary>
        /// Two-character codes that are compared with the first two characters of a request string.
        /// The constructor parses only the credit and debit codes; the others are named here but
        /// not parsed by this class.
        /// </summary>
        public const string TRANSACTION_TYPE_CREDIT_CARD_PURCHASE = "00";
        public const string TRANSACTION_TYPE_CREDIT_CARD_PRE_AUTH = "10";
        public const string TRANSACTION_TYPE_CREDIT_CARD_POST_AUTH = "60";
        public const string TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF_FOR_TA = "F0";
        public const string TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF = "20";
        public const string TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_VOID = "30";
        public const string TRANSACTION_TYPE_CREDIT_CARD_REVERSAL = "R0";
        public const string TRANSACTION_TYPE_CREDIT_CARD_REFUND = "40";
        public const string TRANSACTION_TYPE_CREDIT_CARD_REFUND_VOID = "50";


        public const string TRANSACTION_TYPE_GIFT_CARD_ACTIVATE = "23";
        public const string TRANSACTION_TYPE_GIFT_CARD_REDEMPTION_NO_NSF = "83";
        public const string TRANSACTION_TYPE_GIFT_CARD_BALANCE_INQUIRY = "D3";
        public const string TRANSACTION_TYPE_GIFT_CARD_RELOAD = "Y3";
        public const string TRANSACTION_TYPE_GIFT_CARD_CANCEL_VOID = "B3";
        public const string TRANSACTION_TYPE_GIFT_CARD_DEACTIVATE = "P3";
        public const string TRANSACTION_TYPE_GIFT_CARD_REACTIVATE = "Q3";
        public const string TRANSACTION_TYPE_GIFT_CARD_CASHOUT = "K3";
        public const string TRANSACTION_TYPE_GIFT_CARD_VOID_REDEMPT_CASHOUT = "R3";
        public const string TRANSACTION_TYPE_GIFT_CARD_VOID_RELOAD = "S3";
        public const string TRANSACTION_TYPE_GIFT_CARD_VOID_ACTIVATE = "T3";

        public const string TRANSACTION_TYPE_CLEAR_SAF = "SC";
        public const string TRANSACTION_TYPE_GET_SAF_HEADER = "SH";
        public const string TRANSACTION_TYPE_GET_SAF_DETAIL = "SD";

        public const string TRANSACTION_TYPE_TRANSACTION_TOTAL = "TT";
        public const string TRANSACTION_TYPE_TRANSACTION_SETTLE = "TS";
        public const string TRANSACTION_TYPE_INITIALIZE_PINPAD = "TI";

        public const string TRANSACTION_TYPE_DEBIT_CARD_PURCHASE = "01";
        public const string TRANSACTION_TYPE_DEBIT_CARD_PURCHASE_VOID = "31";
        public const string TRANSACTION_TYPE_DEBIT_CARD_REFUND = "41";
        public const string TRANSACTION_TYPE_DEBIT_CARD_REFUND_VOID = "51";
        public const string TRANSACTION_TYPE_DEBIT_CARD_REVERSAL = "R1";


        /// <summary>
        /// Values for the single character at offset 2, which the parser stores in
        /// TransactionSubtype without checking it against these.
        /// </summary>
        public const string TRANSACTION_SUBTYPE_CURRENT_FORMAT = "1";
        public const string TRANSACTION_SUBTYPE_GIFT_CARD = "4";

        /// <summary>
        /// Each property holds trimmed text cut from the request string, or null when the
        /// constructor did not parse it.
        /// </summary>
        public string Amount { get; set; }
        public string AuthNumber { get; set; }
        public string CardNumber { get; set; }
        public string Cashier { get; set; }
        public string CheckNumber { get; set; }
        public string ECRNumber { get; set; }
        public string ExpirationDate { get; set; }
        public string SecondaryAmount { get; set; }
        public string TerminalId { get; set; }
        public string TransactionSubtype { get; set; }
        public string TransactionType { get; set; }

        /// <summary>
        /// Leaves every property null.
        /// </summary>
        public TenderRetailCanadaRequest()
        {
        }

        /// <summary>
        /// Reads the transaction type from the first two characters and parses the rest only for
        /// the credit and debit codes listed in the switch.
        /// </summary>
        public TenderRetailCanadaRequest(string requestString)
            : this()
        {
            // Strings of three characters or fewer skip parsing entirely, so every property stays
            // null.
            if (requestString.Length > 3)
            {
                string transactionType = requestString.Substring(0, 2);
                // Debit codes share the credit layout. "01" (debit purchase) and "00" (credit
                // purchase) both go to ParseRequestString_Credit, while a code such as "23" (gift
                // card activation) reaches default and leaves the object unparsed.
                switch (transactionType)
                {
                    case TRANSACTION_TYPE_CREDIT_CARD_PURCHASE:
                    case TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF:
                    case TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF_FOR_TA:
                    case TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_VOID:
                    case TRANSACTION_TYPE_CREDIT_CARD_PRE_AUTH:
                    case TRANSACTION_TYPE_CREDIT_CARD_POST_AUTH:
                    case TRANSACTION_TYPE_CREDIT_CARD_REFUND:
                    case TRANSACTION_TYPE_CREDIT_CARD_REFUND_VOID:
                    case TRANSACTION_TYPE_CREDIT_CARD_REVERSAL:
                    case TRANSACTION_TYPE_DEBIT_CARD_PURCHASE:
                    case TRANSACTION_TYPE_DEBIT_CARD_PURCHASE_VOID:
                    case TRANSACTION_TYPE_DEBIT_CARD_REFUND:
                    case TRANSACTION_TYPE_DEBIT_CARD_REFUND_VOID:
                    case TRANSACTION_TYPE_DEBIT_CARD_REVERSAL:
                            this.ParseRequestString_Credit(requestString);
                        break;
                    default:
                        break;
                }
            }

        }

        /// <summary>
        /// Cuts fields at fixed zero-based offsets: card number 3–42, expiry 43–46, amount 47–56,
        /// check 57–68, ECR number 69–80, auth 81–90, secondary amount 184–193 and cashier 204–219.
        /// The string must reach offset 220, or Substring throws ArgumentOutOfRangeException out of
        /// the constructor.
        /// </summary>
        private void ParseRequestString_Credit(string requestString)
        {
            // Padding is trimmed and a decimal comma becomes a point, so a field "     12,50"
            // yields "12.50".
            this.Amount = requestString.Substring(47, 10).Trim().Replace(",", ".");
            this.AuthNumber = requestString.Substring(81, 10).Trim();
            this.Cashier = requestString.Substring(204, 16).Trim();
            this.CardNumber = requestString.Substring(3, 40).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.ECRNumber = requestString.Substring(69, 12).Trim();
            this.ExpirationDate = requestString.Substring(43, 4).Trim();
            this.SecondaryAmount = requestString.Substring(184, 10).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            // Type and subtype are read without trimming, so a request beginning "001" gives "00"
            // and "1".
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }

        private void ParseRequestString_CreditSAF(string requestString)
        {
            this.Amount = requestString.Substring(47, 13).Trim().Replace(",", ".");
            this.Cashier = requestString.Substring(0, 10).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }

        private void ParseRequestString_GiftCard(string requestString)
        {
            this.Amount = requestString.Substring(47, 13).Trim().Replace(",", ".");
            this.Cashier = requestString.Substring(0, 10).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }
    }
}
