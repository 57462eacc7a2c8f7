namespace Galvatro.POS.Plugin.Renvolia.Properties
{
    /// <summary>
    /// The plug-in's message texts (Resources.resx), looked up in Culture (set from the cashier's language at Login).
    /// </summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new global::System.Resources.ResourceManager("Galvatro.POS.Plugin.Renvolia.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string MESSAGE_CANCEL_TRANS_FROM_PINPAD => ResourceManager.GetString("MESSAGE_CANCEL_TRANS_FROM_PINPAD", resourceCulture);
        internal static string MESSAGE_PLEASE_WAIT => ResourceManager.GetString("MESSAGE_PLEASE_WAIT", resourceCulture);
        internal static string MESSAGE_RENVOLIA_COMMUNICATION_ERROR => ResourceManager.GetString("MESSAGE_RENVOLIA_COMMUNICATION_ERROR", resourceCulture);
        internal static string MESSAGE_TRANSACTION_FAILED => ResourceManager.GetString("MESSAGE_TRANSACTION_FAILED", resourceCulture);
        internal static string MESSAGE_TRANSACTION_TIMED_OUT => ResourceManager.GetString("MESSAGE_TRANSACTION_TIMED_OUT", resourceCulture);
    }
}
