/*
 * Models a transaction result as nested plain property bags, with Result holding the top-level
 * fields and linking to card, EMV, signature parameters and receipt data. Amounts, dates and codes
 * are all kept as strings, so nothing here parses or checks their format. Every nested object or
 * list is null until assigned.
 */
using System.Collections.Generic;

namespace IngenicoNUA.classes
{
    public class EntryMode
    {
        public string code { get; set; }
        public string text { get; set; }
    }

    /// <summary>
    /// Inside IngenicoNUA.classes this class hides System.Type, so an unqualified Type in that
    /// namespace means this code-and-text pair, and reflection code there must write System.Type.
    /// </summary>
    public class Type
    {
        public string code { get; set; }
        public string text { get; set; }
    }

    /// <summary>
    /// Combines the account number with two code-and-text pairs of the same shape, EntryMode and
    /// Type.
    /// </summary>
    public class Card
    {
        public string account_no { get; set; }
        public EntryMode entry_mode { get; set; }
        public Type type { get; set; }
    }

    public class Result
    {
        public string authorization_no { get; set; }
        public string batch_no { get; set; }
        public Card card { get; set; }
        public string customer_card_description { get; set; }
        public string customer_language { get; set; }
        public string customer_name { get; set; }
        public string cvm_result { get; set; }
        public Emv emv { get; set; }
        public string host_response_code { get; set; }
        public string host_response_isocode { get; set; }
        public string host_response_text { get; set; }
        public string merchant_id { get; set; }
        public Parameters parameters { get; set; }
        public ReceiptInformation receipt_information { get; set; }
        public string reference_no { get; set; }
        public string retrieval_reference_no { get; set; }
        public string status { get; set; }
        public string surcharge_amount { get; set; }
        public string terminal_id { get; set; }
        /// <summary>
        /// total_amount, transaction_amount and surcharge_amount are text, so arithmetic on them
        /// needs parsing first, unlike the long values in Resource's Amount.
        /// </summary>
        public string total_amount { get; set; }
        public string transaction_amount { get; set; }
        public string transaction_date { get; set; }
        public string transaction_time { get; set; }
        public string type { get; set; }
    }

    public class ReceiptInformation
    {
        /// <summary>
        /// This list is null until set, so code that reads it must check before iterating.
        /// </summary>
        public List<string> header { get; set; }
    }

    public class Emv
    {
        public string aid { get; set; }
        public string application_label { get; set; }
        public Data data { get; set; }
        public string tsi { get; set; }
        public string tvr { get; set; }
    }

    public class Data
    {
        /// <summary>
        /// The underscores let these tag names, which start with a digit, be legal C# identifiers.
        /// </summary>
        public string _5F2A { get; set; }
        public string _5F34 { get; set; }
        public string _82 { get; set; }
        public string _8A { get; set; }
        public string _9A { get; set; }
        public string _9F02 { get; set; }
        public string _9F03 { get; set; }
        public string _9F07 { get; set; }
        public string _9F0D { get; set; }
        public string _9F0E { get; set; }
        public string _9F0F { get; set; }
        public string _9F10 { get; set; }
        public string _9F12 { get; set; }
        public string _9F1A { get; set; }
        public string _9F21 { get; set; }
        public string _9F26 { get; set; }
        public string _9F27 { get; set; }
        public string _9F34 { get; set; }
        public string _9F36 { get; set; }
        public string _9F37 { get; set; }
    }

    public class Parameters
    {
        public string SignatureData { get; set; }
        public string SignatureFormat { get; set; }
    }
}
