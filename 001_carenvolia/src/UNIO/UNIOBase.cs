/*
 * Gives derived UNIO classes one logging event whose handlers get a message plus two flags, one
 * marking communication traffic and one marking an error.
 */
namespace ca.renvolia.UNIO
{
    public abstract class UNIOBase {

        #region Members

        #endregion Members

        #region Delegates

        #region UNIOLogging

        public delegate void UnioLogging(string message, bool isCommLog = false, bool isError = false);

        public event UnioLogging OnUnioLoggingRequest;

        /// <summary>
        /// Does nothing when no handler is subscribed, so derived classes can log at any point
        /// without checking for listeners first.
        /// </summary>
        internal virtual void RaiseUnioLogging(string message, bool isCommLog = false, bool isError = false)
        {
            if (OnUnioLoggingRequest != null)
            {
                OnUnioLoggingRequest(message, isCommLog, isError);
            }
        }

        #endregion UNIOLogging

        #endregion Delegates

        #region Properties

        #endregion Properties

        #region Constructors

        #endregion Constructors

        #region Methods

        #endregion Methods
    }
}
