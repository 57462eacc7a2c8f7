using System;
using System.Runtime.InteropServices;

namespace Com
{
    /// <summary>
    /// ole32 entry point and the ids of the standard component categories manager. There is no
    /// ole32 (no COM) under Mono on Linux: CoCreateInstance throws DllNotFoundException there.
    /// </summary>
    public static class Ole32
    {
        public static Guid CLSID_StdComponentCategoriesMgr = new Guid("0002E005-0000-0000-C000-000000000046");
        public static Guid IID_ICatInformation = new Guid("0002E013-0000-0000-C000-000000000046");
        public static Guid IID_ICatRegister = new Guid("0002E012-0000-0000-C000-000000000046");

        [DllImport("ole32.dll")]
        public static extern UInt32 CoCreateInstance(ref Guid rclsid, IntPtr pUnkOuter, CLSCTX dwClsContext, ref Guid riid, ref IntPtr ppv);
    }
}
