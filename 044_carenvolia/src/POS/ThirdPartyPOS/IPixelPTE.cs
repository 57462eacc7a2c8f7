/*
 * Declares a dual COM interface, identified by its GUID, with one call that takes and returns a
 * string.
 */
using System.Runtime.InteropServices;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    [Guid("B44C777F-4203-4C87-B05C-0108A8051E91")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    internal interface IPixelPTE
    {
        string ProcessRequest(string paramString);
    }
}
