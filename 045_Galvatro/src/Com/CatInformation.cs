using System;
using System.Collections;
using System.Runtime.InteropServices;
using ComCat;

namespace Com
{
    /// <summary>
    /// Wraps the standard component categories manager for read-only queries of categories and the
    /// classes registered against them. Call Dispose when finished to release the COM reference.
    /// </summary>
    public class CatInformation
    {
        protected ICatInformation _CatInformation;

        public CatInformation()

        {
            UInt32 result = 0;
            IntPtr ptrInstance = System.IntPtr.Zero;
            object obj = null;

            // Creates the manager in-process and asks for ICatInformation directly. A nonzero
            // HRESULT means there is no usable pointer, so the constructor throws instead of
            // building an object with no interface.
            result = Com.Ole32.CoCreateInstance(ref Com.Ole32.CLSID_StdComponentCategoriesMgr, System.IntPtr.Zero, CLSCTX.CLSCTX_INPROC_SERVER, ref Com.Ole32.IID_ICatInformation, ref ptrInstance);

            if (result != 0)

            {
                throw new System.Runtime.InteropServices.COMException("Error creating instance of ICatInformation", (int)result);
            }

            // Converts the raw IUnknown pointer into a runtime callable wrapper so the interface
            // methods can be called through the managed cast below.
            obj = Marshal.GetObjectForIUnknown(ptrInstance);

            _CatInformation = (ICatInformation)obj;
        }

        public void Dispose()

        {
            // GetIUnknownForObject adds a reference of its own. This Release balances that
            // reference only, and the wrapper's reference stays in place.
            Marshal.Release(Marshal.GetIUnknownForObject(_CatInformation));

        }

        /// <summary>
        /// Gets a list of CLSIDs that implement the given categories.
        /// </summary>
        /// <param name="inImplemented">GUIDs of categories that the component should
        /// implement.  If no GUIDs are supplied, the component will be evaluated on the
        /// basis of required categories only.</param>
        /// <param name="inRequired">GUIDs of categories that the component should
        /// register as required. If no GUIDs are supplied, the component will be evaluated
        /// on the basis of implemented categories only.</param>
        public Guid[] GetClassesofCategories(Guid[] inImplemented, Guid[] inRequired)
        {
            UInt32 reqlistsize = 0;
            UInt32 implistsize = 0;

            ArrayList clsidlist = new ArrayList();

            IEnumGUID enumGUID = null;

            UInt32 cFetch = 0;

            // A null array becomes a count of -1 (all bits set), which tells the manager to ignore
            // that list, so callers can pass null for whichever list they do not want to filter on.
            if (inImplemented == null)

            {
                implistsize = UInt32.MaxValue;
            }
            else
            {
                implistsize = (UInt32)inImplemented.Length;
            }

            if (inRequired == null)
            {
                reqlistsize = UInt32.MaxValue;
            }

            else

            {
                reqlistsize = (UInt32)inRequired.Length;

            }

            // The count passed with each array must match its length. A mismatch would make the
            // native side read past the managed array.
            enumGUID = _CatInformation.RemoteEnumClassesOfCategories(implistsize, inImplemented, reqlistsize, inRequired);

            // Reset rewinds the enumerator so the loop always starts from the first entry.
            enumGUID.Reset();

            // Fetches one GUID per call. The loop stops as soon as Next returns fewer than one
            // item, so an empty enumeration gives an empty array.
            do
            {
                Guid clsid = new Guid();

                cFetch = enumGUID.Next(1, out clsid);

                if (cFetch == 1)

                {
                    clsidlist.Add(clsid);

                }
            }

            while (cFetch == 1);

            // ToArray needs the element type to produce a typed Guid[] from the untyped ArrayList.
            return (Guid[])clsidlist.ToArray(System.Type.GetType("System.Guid"));
        }

        public Guid[] GetClassesofImplCategories(Guid[] inImplemented)
        {
            return (GetClassesofCategories(inImplemented, null));
        }


        public Guid[] GetClassesofReqCategories(Guid[] inRequired)
        {
            return (GetClassesofCategories(null, inRequired));

        }


        /// <summary>
        /// Gets a list of all available categories.
        /// </summary>
        /// <param name="inLcId">Locale ID</param>
        public CATEGORYINFO[] GetCategories(uint inLcId)
        {
            CATEGORYINFO catinfo;

            ArrayList catinfolist = new ArrayList();

            UInt32 cFetch = 0;

            // Category descriptions are returned in the locale given by inLcId.
            IEnumCATEGORYINFO enumCATEGORYINFO = _CatInformation.EnumCategories(inLcId);

            enumCATEGORYINFO.Reset();

            do
            {
                catinfo = new CATEGORYINFO();

                cFetch = enumCATEGORYINFO.Next(1, out catinfo);

                if (cFetch == 1)
                {

                    catinfolist.Add(catinfo);

                }
            }

            while (cFetch == 1);

            // catinfo still holds a CATEGORYINFO after the loop, even when nothing was fetched, so
            // GetType is always valid here.
            return (CATEGORYINFO[])catinfolist.ToArray(catinfo.GetType());
        }


        /// <summary>
        /// Returns the GUIDs of the implemented categories of certain class.
        /// </summary>
        public Guid[] GetImplementedCategoriesOfClass(Guid inClassId)
        {
            ArrayList implcatsarray = new ArrayList();

            UInt32 cFetch = 0;

            // The class id is passed by reference because the native signature takes a pointer to
            // the GUID.
            IEnumGUID enumGUID = _CatInformation.EnumImplCategoriesOfClass(ref inClassId);

            enumGUID.Reset();

            do
            {
                Guid implcatid = new Guid();

                cFetch = enumGUID.Next(1, out implcatid);

                if (cFetch == 1)

                {
                    implcatsarray.Add(implcatid);
                }
            }

            while (cFetch == 1);

            return ((Guid[])implcatsarray.ToArray(System.Type.GetType("System.Guid")));
        }




        /// <summary>
        /// Returns the GUIDs of the required categories of a certain class.
        /// </summary>
        public Guid[] GetRequiredCategoriesOfClass(Guid inClassId)

        {
            ArrayList reqcatsarray = new ArrayList();

            UInt32 cFetch = 0;

            // This uses the same one-at-a-time enumeration as the other queries, but over the
            // categories the class requires rather than those it implements.
            IEnumGUID enumGUID = _CatInformation.EnumReqCategoriesOfClass(ref inClassId);

            enumGUID.Reset();

            do
            {
                Guid reqcatid = new Guid();

                cFetch = enumGUID.Next(1, out reqcatid);

                if (cFetch == 1)
                {
                    reqcatsarray.Add(reqcatid);

                }
            }

            while (cFetch == 1);

            return ((Guid[])reqcatsarray.ToArray(System.Type.GetType("System.Guid")));
        }



        /// <summary>
        /// Returns the descrption of a category, in the specified locale (LCID).
        /// </summary>
        /// <param name="inCatId">GUID of the category whose description is being requested.</param>
        /// <param name="inLcId">Locale ID</param>
        public string GetCategoryDescription(Guid inCatId, uint inLcId)
        {
            return (_CatInformation.GetCategoryDesc(ref inCatId, inLcId));
        }
    }
}
