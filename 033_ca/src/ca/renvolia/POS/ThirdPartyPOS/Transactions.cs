/*
 * Plain list of Transaction objects that PixelResponse fills from its Transactions element.
 */
using System.Collections.Generic;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class Transactions : List<Transaction>
    {
        internal const string __XMLROOTNODENAME = @"Transactions";


        public Transactions()
        {
        }
    }
}
