/*
 * Managed declarations of the COM component-category manager's interfaces and its CATEGORYINFO
 * struct, for use through COM interop with objects created via Ole32. The interfaces derive from
 * IUnknown, and their methods map to vtable slots in declaration order, so the order of members
 * must not change. Methods do not preserve signatures: a failing HRESULT is thrown as an
 * exception, and a declared return value is the native call's final out parameter.
 */
using System;
using System.Runtime.InteropServices;

namespace ComCat
{
    /// <summary>
    /// Component category description (comcat.h CATEGORYINFO): category id, locale and a
    /// zero-terminated UTF-16 description of at most 128 characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct CATEGORYINFO
    {
        public Guid catid;
        public uint lcid;
        /// <summary>
        /// The array is marshaled as exactly 128 UTF-16 units inline in the struct, including the
        /// terminating zero.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public UInt16[] szDescription;
    }

    /// <summary>Enumerator of GUIDs; Next returns how many were fetched.</summary>
    [ComImport, Guid("0002E000-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnumGUID
    {
        /// <summary>
        /// The single out Guid has room for one element, so call this with celt = 1. A returned
        /// count of 0 means the enumeration is exhausted.
        /// </summary>
        uint Next(uint celt, out Guid rgelt);
        void Skip(uint celt);
        void Reset();
        IEnumGUID Clone();
    }

    /// <summary>Enumerator of category descriptions; Next returns how many were fetched.</summary>
    [ComImport, Guid("0002E011-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnumCATEGORYINFO
    {
        /// <summary>
        /// As with IEnumGUID, pass celt = 1, because only one CATEGORYINFO can be received per
        /// call.
        /// </summary>
        uint Next(uint celt, out CATEGORYINFO rgelt);
        void Skip(uint celt);
        void Reset();
        IEnumCATEGORYINFO Clone();
    }

    /// <summary>Queries of the component categories manager.</summary>
    [ComImport, Guid("0002E013-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ICatInformation
    {
        /// <summary>
        /// lcid selects the locale of the descriptions that are returned.
        /// </summary>
        IEnumCATEGORYINFO EnumCategories(uint lcid);
        [return: MarshalAs(UnmanagedType.LPWStr)]
        string GetCategoryDesc(ref Guid rcatid, uint lcid);
        /// <summary>
        /// Each count must equal the length of the array that follows it, because the native side
        /// reads that many GUIDs.
        /// </summary>
        IEnumGUID RemoteEnumClassesOfCategories(uint cImplemented, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatidImpl,
                                                uint cRequired, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatidReq);
        void RemoteIsClassOfCategories(ref Guid rclsid, uint cImplemented, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatidImpl,
                                       uint cRequired, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatidReq);
        IEnumGUID EnumImplCategoriesOfClass(ref Guid rclsid);
        IEnumGUID EnumReqCategoriesOfClass(ref Guid rclsid);
    }

    /// <summary>Registration side of the component categories manager.</summary>
    [ComImport, Guid("0002E012-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ICatRegister
    {
        /// <summary>
        /// cCategories must equal the length of rgCategoryInfo. The same rule ties every count to
        /// its array in the methods below.
        /// </summary>
        void RegisterCategories(uint cCategories, [MarshalAs(UnmanagedType.LPArray)] CATEGORYINFO[] rgCategoryInfo);
        void UnRegisterCategories(uint cCategories, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void RegisterClassImplCategories(ref Guid rclsid, uint cCategories, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void UnRegisterClassImplCategories(ref Guid rclsid, uint cCategories, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void RegisterClassReqCategories(ref Guid rclsid, uint cCategories, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void UnRegisterClassReqCategories(ref Guid rclsid, uint cCategories, [MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
    }
}
