// Stand-in for the card-terminal vendor's remote-pay SDK (payment model, namespace com.clover.sdk.v3.payments), which
// processor 001 (Clover) uses. Only what the processor and its listener read, written from their calls; the device
// that fills these objects is in Device.cs.
using System.Collections.Generic;

namespace com.clover.sdk.v3.payments
{
    public enum CardType { UNKNOWN, VISA, MC, AMEX, DISCOVER, DINERS_CLUB, JCB, CHINA_UNION_PAY, EBT, INTERAC, CARTE_BLANCHE, LASER, GIFT_CARD, MAESTRO }

    public enum CardEntryType { UNKNOWN, SWIPED, OFFLINE_SWIPED, EMV_CONTACT, EMV_CONTACTLESS, MSD_CONTACTLESS, KEYED, OFFLINE_KEYED, PINPAD_MANUAL_ENTRY, VOICE }

    public enum AccountType { NONE, CREDIT, CHEQUING, SAVINGS }

    /// <summary>PENDING: an auth still open for a tip adjust; CLOSED: captured.</summary>
    public enum CardTransactionState { PENDING, CLOSED }

    public enum Result { SUCCESS, FAIL, VOIDED }

    public class CardTransaction
    {
        public CardType CardType { get; set; }
        public CardEntryType EntryType { get; set; }
        public AccountType AccountType { get; set; }
        public CardTransactionState State { get; set; }
        public string First6 { get; set; }
        public string Last4 { get; set; }
        public string CardholderName { get; set; }
        public string AuthCode { get; set; }
        public string ReferenceId { get; set; }
        public string TransactionNo { get; set; }
        /// <summary>Device extras: cvmResult, applicationIdentifier, applicationLabel, authorizingNetworkName, languageIndicator.</summary>
        public Dictionary<string, string> Extra { get; set; } = new Dictionary<string, string>();
    }

    public class Payment
    {
        public string Id { get; set; }
        public string OrderId { get; set; }
        public string ExternalPaymentId { get; set; }
        public long Amount { get; set; }
        public long TipAmount { get; set; }
        public long ServiceCharge { get; set; }
        public Result Result { get; set; }
        /// <summary>Tender label: "Credit Card" or "Debit Card".</summary>
        public string TenderLabel { get; set; }
        public CardTransaction CardTransaction { get; set; }
    }
}
