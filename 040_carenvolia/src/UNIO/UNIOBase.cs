namespace ca.renvolia.UNIO
{
    /// <summary>
    /// Base class for both UNIOMessageBase and UNIOMessageResponse
    /// Contains references to event delegates (events)
    /// </summary>
    public abstract class UNIOBase
    {
        #region Public Delegates and Methods
        /// <summary>
        /// A UNIO logging delegate
        /// </summary>
        public delegate void UnioLogging(string message, bool isCommLog = false, bool isError = false);
        /// <summary>
        /// An event executed when unio wishes to record a log entry
        /// </summary>
        public event UnioLogging OnUnioLoggingRequest;
        #endregion

        #region Internal Methods
        /// <summary>
        /// In the implementing class when log files have to be written, this method should be called to either raise
        /// the UnioLoggingRequest event, which the client assembly can subscribe to, and log messages wherever it chooses
        /// </summary>
        internal virtual void RaiseUnioLogging(string message, bool RAISE_LOGS = false, bool LOG_IS_ERROR = false)
        {
            // The handler is read twice, so a subscriber removed between the check and the call
            // could leave it null.
            if (OnUnioLoggingRequest != null) OnUnioLoggingRequest(message, RAISE_LOGS, LOG_IS_ERROR);
        }
        #endregion
    }
}
