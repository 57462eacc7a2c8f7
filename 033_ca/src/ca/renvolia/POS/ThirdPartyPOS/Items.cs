/*
 * Plain list of Item objects that Transaction fills from its Items element.
 */
using System.Collections.Generic;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class Items : List<Item>
    {
        public Items()
        {
        }
    }
}
