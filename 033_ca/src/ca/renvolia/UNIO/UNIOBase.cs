/*
 * Base type for classes in this namespace that report log messages through an event instead of
 * writing logs themselves; subclasses call RaiseUnioLogging and whoever subscribes decides where
 * messages go.
 */
namespace ca.renvolia.UNIO {
    public abstract class UNIOBase {
        ///////////////////////////////////////////////////////////////////////////////
        //                                                                  DELEGATES  /
        ///////////////////////////////////////////////////////////////////////////////
        #region Delegates
        public delegate void UnioLogging(string message, bool isCommLog = false, bool isError = false);
        #endregion Delegates
        ///////////////////////////////////////////////////////////////////////////////
        //                                                                     EVENTS  /
        ///////////////////////////////////////////////////////////////////////////////
        #region Events
        public event UnioLogging OnUnioLoggingRequest;
        #endregion

        /// <summary>
        /// Does nothing when no handler is attached; isCommLog and isError are passed through
        /// untouched so the subscriber can route the message.
        /// </summary>
        internal virtual void RaiseUnioLogging(string message, bool isCommLog = false, bool isError = false) {
            //Raise Log In Event
            if (OnUnioLoggingRequest != null) {
                OnUnioLoggingRequest(message, isCommLog, isError);
            }
        }

    }

}
