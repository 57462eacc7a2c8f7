/*
 * Holds the identity and addressing fields shared by the UNIO request and response messages:
 * application id, terminal IP address, port and serial number, a logging endpoint, and a version.
 * Each concrete message must supply its own XML property. The logging event comes from UNIOBase.
 */
namespace ca.renvolia.UNIO
{
    using System;
    using System.Xml.Schema;

    /// <summary>
    /// The Message Base object that is inherited by the requests/responses.
    /// </summary>
    public abstract class UNIOMessageBase : UNIOBase {

        #region Members

        private const string __XMLROOTNODENAME = "";

        /// <summary>
        /// Starts empty. UNIOSemiIntegratedController sets it to its fixed GUID on every request it
        /// builds.
        /// </summary>
        private string _appId = string.Empty;

        private string _terminalIpAddress = string.Empty;
        /// <summary>
        /// Zero until set. The controller fills it by converting the request's SerialPort to an
        /// integer.
        /// </summary>
        private int _terminalIpPort = 0;
        private string _terminalSerialNumber = string.Empty;
        private string _unioLoggingIP = "";
        private int _unioLoggingPort = 0;
        /// <summary>
        /// New messages start at version 1 unless a caller changes it.
        /// </summary>
        private int _version = 1;

        #endregion Members

        #region Properties

        public string AppId { get { return _appId; } set { _appId = value; } }
        public string TerminalIPAddress { get { return _terminalIpAddress; } set { _terminalIpAddress = value; } }
        public int TerminalIPPort { get { return _terminalIpPort; } set { _terminalIpPort = value; } }
        public string TerminalSerialNumber { get { return _terminalSerialNumber; } set { _terminalSerialNumber = value; } }
        public string UNIOLoggingIP { get { return _unioLoggingIP; } set { _unioLoggingIP = value; } }
        public int UNIOLoggingPort { get { return _unioLoggingPort; } set { _unioLoggingPort = value; } }
        public int Version { get { return _version; } set { _version = value; } }

        /// <summary>
        /// Abstract, so each concrete message type defines its own getter and setter for its XML
        /// text.
        /// </summary>
        public abstract string XML { get; set; }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Default constructor used by child objects.
        /// </summary>
        protected UNIOMessageBase()
        {
        }

        #endregion Constructors

        #region Methods


        /// <summary>
        /// Static members cannot be overridden, so a call made through UNIOMessageBase always
        /// throws NotImplementedException. A subclass can only declare its own static IsMessageType
        /// with the same name, and callers must reach it through that subclass.
        /// </summary>
        public static bool IsMessageType(string message)
        {
            // only the appropriate child can return true for this
            throw new System.NotImplementedException("IsMessageType must be implemented in sub-class");
        }

        #endregion Methods
    }
}
