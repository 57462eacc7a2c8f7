using System;
using System.Linq;
using System.Collections.Generic;

namespace ca.renvolia.paymentprocessors.PAXUSA
{
    /// <summary>
    /// Used to create and parse Extdata elements.
    /// </summary>
    class ExtData : Dictionary<string, string>
    {
        /// <summary>
        /// Get Value from Extdata
        /// </summary>
        /// <param name="value">Key</param>
        /// <returns>Value of Key</returns>
        internal string GetValue(string value)
        {
            // The key is trimmed and upper-cased before lookup, so an entry is found only if it
            // was stored under its upper-case, untrimmed form. A missing key returns String.Empty
            // instead of throwing. A null key throws NullReferenceException from Trim before the
            // dictionary is consulted.
            if (ContainsKey(value.Trim().ToUpper()))
                return this[value.Trim().ToUpper()];
            else
                return String.Empty;
        }
    }
}
