/*
 * Describes a transaction record as a tree of plain property bags, with Resource holding the flat
 * fields and pointing to nested amount, token, error and EMV objects. Nothing here has logic, and
 * every nested object stays null until assigned. Property names are lower case with underscores,
 * so any name-based mapping must use that spelling.
 */
using System.ComponentModel;

namespace IngenicoNUA.classes
{
    public class Resource
    {
        public string invoice { get; set; }
        public string txn_type { get; set; }
        public string status { get; set; }
        public string event_type { get; set; }
        public string txn_status { get; set; }
        public string ref_num { get; set; }
        public Amount amount { get; set; }
        public string transaction_time { get; set; }
        public string exp { get; set; }
        public string pan { get; set; }
        public string cust_card_type { get; set; }
        public string cust_card_brand { get; set; }
        public string entry_mode { get; set; }
        public Token token { get; set; }
        public string host_approval_code { get; set; }
        public string host_response_code { get; set; }
        public string host_response_text { get; set; }
        public HostAuthorizedAmt host_authorized_amt { get; set; }
        public string stan { get; set; }
        public string term_id { get; set; }
        public string merchant_id { get; set; }
        public string emv_aid { get; set; }
        public string emv_tvr { get; set; }
        public string cvm_type { get; set; }
        public ErrorInfo error_info { get; set; }
        public EmvTags emv_tags { get; set; }

        /// <summary>
        /// DefaultValue only records metadata for tools such as serializers. The property starts
        /// false because that is the bool default, not because of the attribute.
        /// </summary>
        [DefaultValue(false)]
        public bool reversed { get; set; }

        [DefaultValue(false)]
        public bool print_receipt { get; set; }
    }

    public class ErrorInfo
    {
        public string code { get; set; }
        public string text { get; set; }
    }

    public class EmvTags
    {
        /// <summary>
        /// The leading underscores exist because a C# identifier cannot begin with a digit, while
        /// C4 starts with a letter and so needs none.
        /// </summary>
        public string _9F26 { get; set; }
        public string _5F24 { get; set; }
        public string _9F06 { get; set; }
        public string _9F07 { get; set; }
        public string _9F36 { get; set; }
        public string _9F08 { get; set; }
        public string _89 { get; set; }
        public string _8A { get; set; }
        public string C4 { get; set; }
        public string _9F10 { get; set; }
        public string _5F34 { get; set; }
        public string _95 { get; set; }
    }

    public class Amount
    {
        public TransactionAmount transaction_amount { get; set; }
        public TransactionAmount tip { get; set; }
        public TransactionAmount final_amt { get; set; }
    }

    public class Token
    {
        public string value { get; set; }
        public string exp_date { get; set; }
    }

    public class TransactionAmount
    {
        /// <summary>
        /// The amount is a long with no scale stored beside it, unlike HostAuthorizedAmt, which
        /// keeps an int value next to a separate decimal_shift.
        /// </summary>
        public long value { get; set; }
        public int currency { get; set; }
    }

    public class HostAuthorizedAmt
    {
        public int value { get; set; }
        public int decimal_shift { get; set; }
        public int currency { get; set; }
    }
}
