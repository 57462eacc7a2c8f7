using System;
using System.Runtime.InteropServices;
using ComCat;

namespace Com
{
    /// <summary>
    /// Wraps ICatRegister from the same categories manager for adding and removing category
    /// registrations. Call Dispose when finished.
    /// </summary>
    public class CatRegister
    {
        protected ICatRegister _CatRegister;

        public CatRegister()
        {
            UInt32 result = 0;
            IntPtr ptrInstance = System.IntPtr.Zero;
            object obj = null;

            // The CLSID is the same as in CatInformation, but this call requests the ICatRegister
            // interface. A nonzero HRESULT aborts construction.
            result = Com.Ole32.CoCreateInstance(ref Com.Ole32.CLSID_StdComponentCategoriesMgr, System.IntPtr.Zero, CLSCTX.CLSCTX_INPROC_SERVER, ref Com.Ole32.IID_ICatRegister, ref ptrInstance);

            if (result != 0)
            {
                // The message names ICatInformation, although this constructor requests
                // ICatRegister, so the text alone does not identify which interface failed.
                throw new System.Runtime.InteropServices.COMException("Error creating instance of ICatInformation", (int)result);
            }

            obj = Marshal.GetObjectForIUnknown(ptrInstance);

            _CatRegister = (ICatRegister)obj;
        }

        public void Dispose()
        {
            // This releases only the extra reference added by GetIUnknownForObject.
            Marshal.Release(Marshal.GetIUnknownForObject(_CatRegister));
        }

        /// <summary>
        /// Adds or updates a category in category database.
        /// </summary>
        /// <param name="inCategories">Array of category information (GUID, LCID, 
        /// display name in UTF16) pairs of registered categories</param>
        public void RegisterCategories(CATEGORYINFO[] inCategories)
        {
            // The array length is sent as the element count. A null array throws before any COM
            // call is made.
            _CatRegister.RegisterCategories((uint)inCategories.Length, inCategories);
        }

        /// <summary>
        /// Registers the categories implemented by the specified class.
        /// </summary>
        /// <param name="inClsId">GUID of an application defined category</param>
        /// <param name="inImplementedCatIds">Categories implemented by the class.</param>
        public void RegisterClassImplCategories(Guid inClsId, Guid[] inImplementedCatIds)
        {
            // The count and array must stay in step, because the native side reads exactly that
            // many GUIDs.
            _CatRegister.RegisterClassImplCategories(ref inClsId, (uint)inImplementedCatIds.Length, inImplementedCatIds);
        }

        /// <summary>
        /// Applications that wish to create an instance of a COM object needs to determine if
        /// an object supports certain categories of interfaces and siable to instantiate them.
        /// Sometimes object may implment a set of interfaces, but be unable to create a specific instance, unless those
        /// other interfaces are present.  Applications register the required interfaces
        /// using this function. If all the required interfaces are not registered object
        /// cannot be instantiated by the application.
        /// </summary>
        /// <param name="inClsId">GUID of an application defined category.</param>
        /// <param name="inRequiredCatIds">Set of interfaces that need to be present for the COM object to be instantiated.</param>
        public void RegisterClassReqCategories(Guid inClsId, Guid[] inRequiredCatIds)
        {
            // A null array throws NullReferenceException when its Length is read, so at least an
            // empty array is required.
            _CatRegister.RegisterClassReqCategories(ref inClsId, (uint)inRequiredCatIds.Length, inRequiredCatIds);
        }

        /// <summary>
        /// Removes categories from the list of global categories in the system.  Use this
        /// function with caution as when a particular category is unregistered, the client
        /// applications may have no way of knowing its semantics.
        /// </summary>
        /// <param name="inCatIds">GUIDs of categories to be unregistered.</param>
        public void UnRegisterCategories(Guid[] inCatIds)
        {
            // The categories are removed globally, not only for one class.
            _CatRegister.UnRegisterCategories((uint)inCatIds.Length, inCatIds);
        }

        /// <summary>
        /// Removes an implemented category from the list of categories
        /// the class is know to implement.  The specified class is not
        /// required to be registered.
        /// </summary>
        /// <param name="inClsId">GUID of an application defined category.</param>
        /// <param name="inImplementedCats">GUIDs of the implemented categories to be removed
        /// from the list of categories that the specified class is known to implement.</param>
        public void UnRegisterClassImplCategories(Guid inClsId, Guid[] inImplementedCats)
        {
            // The class id goes by reference because the native method takes a GUID pointer.
            _CatRegister.UnRegisterClassImplCategories(ref inClsId, (uint)inImplementedCats.Length, inImplementedCats);
        }


        /// <summary>
        /// Removes a required category from the registered list of categories
        /// needed by the specified class to return instances that function correctly.
        /// </summary>
        /// <param name="inClsId">The GUID of an application-defined category.</param>
        /// <param name="inRequiredCatIds">The GUIDs of the categories to be removed from
        /// the set of categories   required by the specified class.</param>
        public void UnRegisterClassReqCategories(Guid inClsId, Guid[] inRequiredCatIds)
        {
            // Length-prefixed like the other calls. A null array throws here.
            _CatRegister.UnRegisterClassReqCategories(ref inClsId, (uint)inRequiredCatIds.Length, inRequiredCatIds);
        }

    }
}
