/*
 * Base class for third-party POS integrations. It keeps per-instance connection and behaviour
 * settings, static settings shared by every instance, and a logging event. Request conversion,
 * sending and reply parsing are left to subclasses through three abstract methods. IsCompleteXml
 * lets a subclass tell when the bytes read from a POS add up to a whole XML reply.
 */
using System;

namespace ca.renvolia.POS.ThirdPartyPOS
    {
    internal abstract class AbstractPOS
        {
        /// <summary>
        /// Bundles a log category, its text and its creation time; the constructor replaces the
        /// type and text defaults, while EventTime comes from its initializer when the entry is
        /// built.
        /// </summary>
        internal class LogQueueEntry
            {
            #region Public Fields

            public LogType LogType = LogType.CommLog;
            public string LogText = string.Empty;
            public DateTime EventTime = DateTime.Now;

            #endregion Public Fields

            #region Public Constructors

            public LogQueueEntry(LogType logType, string logText)
                {
                LogType = logType;
                LogText = logText;
                }

            #endregion Public Constructors
            }

        #region Delegates and Events  

        /// <summary>
        /// Handlers receive each message passed to RaiseAnnounceLogging, together with its
        /// category.
        /// </summary>
        public delegate void AnnounceLogging(LogType logType, string message);

        public event AnnounceLogging OnAnnounceLogging;

        #endregion Delegates and Events

        #region Internal Fields

        internal enum LogType
            {
            DebugLog,
            ErrorLog,
            CommLog
            }

        /// <summary>
        /// Per-instance defaults: auto-closing of completed checks and SSL are on until changed
        /// through the properties below.
        /// </summary>
        internal bool _autoCloseCompletedChecks = true;
        internal bool _enableSSL = true;
        internal bool _processingComplete;
        internal int _receiveTimeout = 8000;
        internal int _sendTimeout = 3000;
        internal int _TablePayLog = 1;
        /// <summary>
        /// Static, so one setting covers every POS instance in the process;
        /// PosAmountsInDecimalFormat reads and writes it.
        /// </summary>
        internal static bool _posAmountsInDecimalFormat = false;

        #endregion Internal Fields

        #region Public Constructors

        protected AbstractPOS()
            {

            }
        #endregion Public Constructors

        #region Public Properties

        public bool AutoCloseCompletedChecks
            {
            get
                {
                return this._autoCloseCompletedChecks;
                }
            set
                {
                this._autoCloseCompletedChecks = value;
                }
            }

        public bool EnableSSL
            {
            get
                {
                return this._enableSSL;
                }
            set
                {
                this._enableSSL = value;
                }
            }
        /// <summary>
        /// True = Pos sends amounts in Decimal format ("1.00")
        /// False = Pos sends amounts in Integer format ("100")
        /// </summary>
        public static bool PosAmountsInDecimalFormat
            {
            get
                {
                return _posAmountsInDecimalFormat;
                }
            set
                {
                _posAmountsInDecimalFormat = value;
                }
            }
        public bool ProcessingComplete
            {
            get
                {
                return this._processingComplete;
                }
            set
                {
                this._processingComplete = value;
                }
            }

        public int TablePayLog
            {
            get
                {
                return this._TablePayLog;
                }
            set
                {
                this._TablePayLog = value;
                }
            }

        #endregion Public Properties

        #region Abstract Declarations
        /// <summary>
        /// Subclasses turn a POSRequest into their native payload, send it, and map a native reply
        /// back to a POSResponse.
        /// </summary>
        protected abstract POSResponse ParseResponse(POSRequest request, object posResponseData);
        protected abstract object POSRequestToNativeFormat(POSRequest request);
        protected abstract POSResponse SendRequestToPOS(POSRequest request);
        #endregion Abstract Declarations

        #region Static Fields

        /// <summary>
        /// Static paths shared by all instances; each starts empty until set.
        /// </summary>
        public static string OpenChecksRequestPath = string.Empty;
        public static string OpenChecksResponsePath = string.Empty;
        public static string OrderRequestPath = string.Empty;
        public static string OrderResponsePath = string.Empty;

        #endregion Static Fields
        internal virtual void RaiseAnnounceLogging(LogType logType, string message)
            {
            // With no subscriber, the message is dropped and nothing is thrown.
            if (OnAnnounceLogging != null)
                {
                OnAnnounceLogging(logType, message);
                }
            }

        /// <summary>
        /// True once the bytes read so far (UTF-8, a leading byte-order mark ignored) form a
        /// whole XML document, so a reply that arrives in several reads is not cut short.
        /// </summary>
        protected static bool IsCompleteXml(byte[] data)
            {
            try
                {
                // Any XmlException, whether from a truncated or a malformed document, yields
                // false, so a reply that never becomes well-formed keeps reporting incomplete; a
                // null array throws from GetString instead.
                var doc = new System.Xml.XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(System.Text.Encoding.UTF8.GetString(data).TrimStart('\uFEFF'));
                return true;
                }
            catch (System.Xml.XmlException)
                {
                return false;
                }
            }
        }
    }
