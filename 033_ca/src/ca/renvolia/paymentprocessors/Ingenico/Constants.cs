namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>Control characters of the Ingenico PAT messages.</summary>
    internal static class Constants
    {
        internal static class ASCIIText
        {
            /// <summary>Field separator (0x1C) between the values of a table or check entry.</summary>
            public const string FS = "\x1C";
        }
    }
}
