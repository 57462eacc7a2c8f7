namespace DalveMex
{
    using System.Collections;
    using System.ComponentModel.Composition;
    using System.Reflection;
    using Microsoft.Dynamics.Retail.Diagnostics;
    using Microsoft.Dynamics.Retail.PaymentSDK;

    /// <summary>
    /// MIRENO MS AX Connector payment processor.
    /// </summary>
    [Export(typeof(IProcessorIdentifier))]
    public class PmAxConnectorIdentifier : IProcessorIdentifier
    {
        /// <summary>
        /// Gets an identifier to distinguish the processor.
        /// </summary>
        public string Name
        {
            get { return "Renvolia Ax Connector"; }
        }

        /// <summary>
        /// Gets the copyright info of the processor.
        /// </summary>
        public string Copyright
        {
            get
            {
                string copyrightString = "Copyright © 2017 Renvolia Inc.";

                //Fetch the "Copyright" attribute, if any, and assume that is the intended copyright string
                try
                {
                    object[] copyrightAttributes = typeof(PmAxConnectorIdentifier).Assembly.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), true);

                    // With several attributes only the first is used; an empty array keeps the
                    // fallback.
                    if (copyrightAttributes.Length > 0)
                    {
                        copyrightString = ((AssemblyCopyrightAttribute)copyrightAttributes[0]).Copyright;
                    }
                }

                catch
                {
                }

                // Never throws: any reflection failure is swallowed above and the fallback
                // returned.
                return copyrightString;
            }
        }

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        public bool PrimaryProcessor
        {
            set;
            get;
        }

        /// <summary>
        /// Gets the value.
        /// </summary>
        public ArrayList SupportedCountries
        {
            get
            {
                // Returns a new list on each call, so callers may change it without affecting
                // later calls.
                return new ArrayList { "CA", "US" };
            }
        }
    }
}
