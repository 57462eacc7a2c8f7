/*
 * Exposes one shared, initially empty payment-method list to internal code.
 */
using ca.renvolia.POS.ThirdPartyPOS;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    public static class POS_JalsaLixPOS_Utils
    {
        internal static PayMethods PAY_METHODS = new PayMethods();
    }
}
