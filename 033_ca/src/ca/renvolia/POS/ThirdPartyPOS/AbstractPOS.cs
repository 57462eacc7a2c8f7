/*
 * Base for third-party POS connectors. It holds the shared connection settings (SSL flag, send and
 * receive timeouts, auto-close, log number) and exposes them as properties. It declares the three
 * steps each connector implements: converting a request to the POS's native form, sending it, and
 * parsing the native reply into a POSResponse. Logging goes out through the OnAnnounceLogging
 * event via RaiseAnnounceLogging. The four request/response paths and the decimal-amount flag are
 * static, so every connector instance sees one shared value.
 */
using System;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    abstract class AbstractPOS
    {
        #region Variables
        public static string OpenChecksRequestPath = string.Empty;
        public static string OpenChecksResponsePath = string.Empty;
        public static string OrderRequestPath = string.Empty;
        public static string OrderResponsePath = string.Empty;
        internal bool _autoCloseCompletedChecks = true;
        internal bool _enableSSL = true;
        internal static bool _posAmountsInDecimalFormat = false;
        internal bool _processingComplete = false;
        /// <summary>
        /// Milliseconds. The Maitre'D connector adds this to the current time to get the deadline
        /// for polling its answer file, so by default it waits up to 8 seconds.
        /// </summary>
        internal int _receiveTimeout = 8000;
        internal int _sendTimeout = 3000;
        internal int _TablePayLog = 1;
        #endregion

        #region Properties

        public bool AutoCloseCompletedChecks
        {
            get { return _autoCloseCompletedChecks; }
            set { _autoCloseCompletedChecks = value; }
        }

        public bool EnableSSL
        {
            get { return _enableSSL; }
            set { _enableSSL = value; }
        }

        /// <summary>
        /// Static, so a value set here applies to all connectors at once, not to one instance.
        /// </summary>
        public static bool PosAmountsInDecimalFormat
        {
            get { return _posAmountsInDecimalFormat; }
            set { _posAmountsInDecimalFormat = value; }
        }

        public bool ProcessingComplete
        {
            get { return _processingComplete; }
            set { _processingComplete = value; }
        }

        /// <summary>
        /// Set log to what file number
        /// </summary>
        public int TablePayLog
        {
            get { return _TablePayLog; }
            set { _TablePayLog = value; }
        }

        #endregion

        #region Event Delegates
        public delegate void AnnounceLogging(LogType logType, string message);
        #endregion

        #region Event Handler
        public event AnnounceLogging OnAnnounceLogging;
        #endregion

        #region Internal Class
        internal class LogQueueEntry
        {
            /// <summary>
            /// Stamped when the entry is constructed, not when it is written out.
            /// </summary>
            public DateTime EventTime = DateTime.Now;

            public string LogText = String.Empty;
            public LogType LogType = LogType.CommLog;

            public LogQueueEntry(LogType logType, string logText)
            {
                this.LogType = logType;
                this.LogText = logText;
            }
        }
        #endregion

        #region Enums
        internal enum LogType
        {
            DebugLog,
            ErrorLog,
            CommLog
        }
        #endregion

        #region Protected Methods
        protected abstract POSResponse ParseResponse(POSRequest request, object posResponseData);

        protected abstract object POSRequestToNativeFormat(POSRequest request);

        protected abstract POSResponse SendRequestToPOS(POSRequest request);
        #endregion

        #region Internal Events
        /// <summary>
        /// The null check is needed because an event with no subscribers is null and invoking it
        /// would throw; with no listener the message is simply dropped.
        /// </summary>
        internal virtual void RaiseAnnounceLogging(LogType logType, string message)
        {
            // Send actual logging event
            if (OnAnnounceLogging != null)
            {
                OnAnnounceLogging(logType, message);
            }
        }
        #endregion

    }
}
