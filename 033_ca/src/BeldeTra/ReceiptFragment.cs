namespace BeldeTra
{
    /// <summary>
    /// One value of a receipt template: the label printed before it (from tblReceiptText) and the
    /// value of the transaction. With one argument only the value is given.
    /// </summary>
    internal class ReceiptFragment
    {
        public string Label { get; set; }
        public string Value { get; set; }

        public ReceiptFragment() : this(string.Empty, string.Empty) { }

        public ReceiptFragment(string value) : this(string.Empty, value) { }

        public ReceiptFragment(string label, string value)
        {
            Label = label;
            Value = value;
        }
    }
}
