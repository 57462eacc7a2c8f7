/*
 * Two helpers for hosting plug-ins. CompletionContext carries the synchronization context,
 * callback and identifier of a pending operation together with a timeout that can be restarted.
 * POSIntf finds and registers COM classes under one component category GUID. GetPOSPluginClasses
 * asks the category information object for the classes implementing that category and caches them
 * in a static array. RegisterAsPOSPluginClass adds a class id to the category, registering the
 * category with a locale-specific description first, or removes the class id from it.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading;
using ComCat;
using Com;

namespace POSPlugin
{
    public class CompletionContext
    {
        public SynchronizationContext SyncContext { get; set; }
        public SendOrPostCallback Callback { get; set; }
        public DateTime StartTime { get; set; }
        public String ContextID { get; set; }
        public TimeSpan Timeout { get; set; }
        /// <summary>
        /// True only once more than Timeout has passed since StartTime and Timeout is non-zero;
        /// with 30 seconds, a read 31 seconds after the start gives true. After Reset the timeout
        /// is zero, so it never reports true.
        /// </summary>
        public bool Timedout
        {
            get {
                if ((DateTime.Now - StartTime) > Timeout)
                    return (-Timeout.TotalSeconds != 0);
                return false;
            }
        }

        /// <summary>
        /// Defaults the timeout to 30 seconds.
        /// </summary>
        public CompletionContext(SynchronizationContext inSyncContext, SendOrPostCallback inCallback, string inContextID)
            : this(inSyncContext, 30, inCallback, inContextID)
        {
        }

        public CompletionContext(SynchronizationContext inSyncContext, int inTimeoutInSecond, SendOrPostCallback inCallback, string inContextID)
        {
            this.SyncContext = inSyncContext;            
            this.ResetTo(inTimeoutInSecond);
            this.Callback = inCallback;
            this.ContextID = inContextID;
        }

        /// <summary>
        /// Sets a new duration and restarts the clock from now. ResetSameTimout restarts with the
        /// current duration, and Reset turns the timeout off.
        /// </summary>
        public void ResetTo(double inTimeoutInSecond)
        {
            Timeout = TimeSpan.FromSeconds(inTimeoutInSecond);
            StartTime = DateTime.Now;
        }

        public void ResetSameTimout()
        {
            ResetTo(Timeout.TotalSeconds);
        }

        public void Reset()
        {
            ResetTo(0);
        }        
    }

    class POSIntf
    {
        public const string kPOSPluginCategoryDescription = "Renvolia";

        /// <summary>
        /// Holds 50 empty slots until GetPOSPluginClasses replaces it with the array actually
        /// found, whose length can differ.
        /// </summary>
        public static Guid[] _POSPluginClasses = new Guid[50];
        public static Guid _CatidPOSPlugin = new Guid("{A2C6152B-3F16-40D0-8BA6-F23CF171F97E}");
        
        /// <summary>
        /// The category object is disposed in the finally block even when the query throws; in that
        /// case neither the cache nor inPOSPluginClasses changes. Returns how many classes were
        /// found.
        /// </summary>
        public static int GetPOSPluginClasses(ref Guid[] inPOSPluginClasses)
        {
            CatInformation lCatInfo = new CatInformation();
            Guid[] lcatids = { _CatidPOSPlugin };

            Guid[] lPOSPluginClasses;
            // Find all the types that belong to the POS plugin category by calling GetClassesOfImplCategories
            try
            {
                lPOSPluginClasses = lCatInfo.GetClassesofImplCategories(lcatids);
            }
            finally 
            { 
                lCatInfo.Dispose(); 
            }

            _POSPluginClasses = lPOSPluginClasses;
            inPOSPluginClasses = lPOSPluginClasses;
            
            return lPOSPluginClasses.Length;
        }

        static public void RegisterAsPOSPluginClass(Guid inClsId, bool inRegister)
        {
            CatInformation lCatInfo = new CatInformation();
            CatRegister lCatReg = new CatRegister();            
            // The current thread culture's LCID is used both for the category query and as the
            // locale of the description being registered.
            int lLocaleID = System.Threading.Thread.CurrentThread.CurrentCulture.LCID;

            lCatInfo.GetCategories((uint)lLocaleID);            

            Guid[] lcatids = {_CatidPOSPlugin};

            // When registering, failures are logged and not rethrown. When unregistering,
            // exceptions from UnRegisterClassImplCategories reach the caller.
            if (inRegister)
            {
                CATEGORYINFO lCatInfoStruct = new CATEGORYINFO();
                lCatInfoStruct.catid = _CatidPOSPlugin;
                lCatInfoStruct.lcid = (uint)lLocaleID;

                // Make sure the description is not longer than 128 characters.
                lCatInfoStruct.szDescription = new UInt16[128];
                int i = 0;
                for (; i < kPOSPluginCategoryDescription.Length; i++)
                {
                    // At most 127 characters are copied, leaving index 127 for the terminating
                    // zero. A 200-character description stops at i = 127, and a 5-character one
                    // gets its zero at index 5.
                    if (i >= 127) break;
                    lCatInfoStruct.szDescription[i] = Convert.ToUInt16(kPOSPluginCategoryDescription[i]);
                }
                lCatInfoStruct.szDescription[i] = 0;

                CATEGORYINFO[] lCatInfoArray = new CATEGORYINFO[1] { lCatInfoStruct };
                
                // Register the category
                EventLog.WriteEntry("Application", "test message", EventLogEntryType.Warning);
                                
                // Failures go to the Application event log as warnings, so the class is still
                // added to the category even if registering the category fails.
                try
                {
                    lCatReg.RegisterCategories(lCatInfoArray);
                }
                catch (Exception e)
                {
                    EventLog.WriteEntry("Application", String.Format("RegisterCategories exception: {0}", e.Message), EventLogEntryType.Warning);
                }

                // Register the CLSID as being a member of the component category.
                try
                {
                    lCatReg.RegisterClassImplCategories(inClsId, lcatids);
                }
                catch (Exception e)
                {
                    EventLog.WriteEntry("Application", String.Format("RegisterClassImplCategories exception: {0}", e.Message), EventLogEntryType.Warning);
                }
            }
            else
            {
                // Unregister
                lCatReg.UnRegisterClassImplCategories(inClsId, lcatids);
            }
            
            // Both COM wrappers are released through their IUnknown after either branch.
            if ( lCatInfo != null )
                Marshal.Release(Marshal.GetIUnknownForObject(lCatInfo));
            if ( lCatReg != null )
                Marshal.Release(Marshal.GetIUnknownForObject(lCatReg));
        }
    }
}
