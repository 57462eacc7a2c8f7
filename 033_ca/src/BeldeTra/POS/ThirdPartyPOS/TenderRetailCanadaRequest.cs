/*
 * Holds the fields of a fixed-width request message from a point-of-sale terminal and fills them
 * by cutting the message at fixed character offsets. The string constructor reads the first two
 * characters as the transaction type code. For a credit or debit code it passes the whole string
 * to the credit parser, which slices each field, trims padding and turns a comma in the amount
 * into a period. For any other code, or a string of three characters or fewer, every property
 * stays null.
 */
using System;

namespace BeldeTra.POS.ThirdPartyPOS {
    public class TenderRetailCanadaRequest {

        #region Transaction type values

        /// <summary>
        /// Two-character type codes; the string constructor compares the first two characters of a
        /// message against these.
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
        /// Subtype codes are a single character, read from offset 2.
        /// </summary>
        public const string TRANSACTION_SUBTYPE_CURRENT_FORMAT = "1";
        public const string TRANSACTION_SUBTYPE_GIFT_CARD = "4";

        #endregion

        #region Message sizes

        /// <summary>
        /// Lengths in characters for the credit, credit store-and-forward and gift card layouts.
        /// </summary>
        internal const int MESSAGESIZE_CREDIT = 224;
        internal const int MESSAGESIZE_CREDITSAF = 185;
        internal const int MESSGESIZE_GIFTCARD = 269; 

        #endregion

        #region Public properties

        /// <summary>
        /// Each value is the trimmed text of its field, kept as a string; amounts and dates are not
        /// converted to numbers.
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

        #endregion

        /// <summary>
        /// Leaves every property null so a caller can set the fields one by one.
        /// </summary>
        public TenderRetailCanadaRequest() { }
        /// <summary>
        /// A null string throws at the Length check. A credit-type string shorter than 220
        /// characters makes Substring throw ArgumentOutOfRangeException, because the credit parser
        /// reads up to offset 219.
        /// </summary>
        public TenderRetailCanadaRequest(string requestString)
            : this() {
            // Strings of length 0 to 3 skip parsing, so the object matches one built with the
            // default constructor.
            if (requestString.Length > 3) {
                // Gift card, store-and-forward, totals and settle codes have no case here, so
                // those messages leave every property null.
                switch (requestString.Substring(0, 2)) {
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_POST_AUTH:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_PRE_AUTH:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_PURCHASE:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_SAF_FOR_TA:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_PURCHASE_VOID:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_REFUND:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_REFUND_VOID:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_CREDIT_CARD_REVERSAL:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_DEBIT_CARD_PURCHASE:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_DEBIT_CARD_PURCHASE_VOID:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_DEBIT_CARD_REFUND:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_DEBIT_CARD_REFUND_VOID:
                    case TenderRetailCanadaRequest.TRANSACTION_TYPE_DEBIT_CARD_REVERSAL:
                        this.ParseRequestString_Credit(requestString);
                        break;
                }
            }
        }

        /// <summary>
        /// Credit layout by offset and width: type 0 (2), subtype 2 (1), card 3 (40), expiry 43
        /// (4), amount 47 (10), check 57 (12), ECR 69 (12), auth 81 (10), secondary amount 184
        /// (10), cashier 204 (16).
        /// </summary>
        private void ParseRequestString_Credit(string requestString) {
            // Converts a comma decimal separator, so a field of "  12,50   " becomes "12.50".
            this.Amount = requestString.Substring(47, 10).Trim().Replace(",", ".");
            this.AuthNumber = requestString.Substring(81, 10).Trim();
            this.Cashier = requestString.Substring(204, 16).Trim();
            this.CardNumber = requestString.Substring(3, 40).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.ECRNumber = requestString.Substring(69, 12).Trim();
            this.ExpirationDate = requestString.Substring(43, 4).Trim();
            // Receives the same trim and no comma conversion, so "5,00" stays "5,00".
            this.SecondaryAmount = requestString.Substring(184, 10).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            // Type and subtype are fixed width and are not trimmed, so they can be compared
            // directly with the constants.
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }

        /// <summary>
        /// Store-and-forward layout: amount is 13 characters from offset 47, check number 12 from
        /// 57, terminal 10 from 69, and cashier is taken from the first 10 characters.
        /// </summary>
        private void ParseRequestString_CreditSAF(string requestString) {
            this.Amount = requestString.Substring(47, 13).Trim().Replace(",", ".");
            this.Cashier = requestString.Substring(0, 10).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }

        /// <summary>
        /// Reads the same offsets and widths as the store-and-forward layout, so both produce the
        /// same properties from a given string.
        /// </summary>
        private void ParseRequestString_GiftCard(string requestString) {
            this.Amount = requestString.Substring(47, 13).Trim().Replace(",", ".");
            this.Cashier = requestString.Substring(0, 10).Trim();
            this.CheckNumber = requestString.Substring(57, 12).Trim();
            this.TerminalId = requestString.Substring(69, 10).Trim();
            this.TransactionType = requestString.Substring(0, 2);
            this.TransactionSubtype = requestString.Substring(2, 1);
        }
    }
}
