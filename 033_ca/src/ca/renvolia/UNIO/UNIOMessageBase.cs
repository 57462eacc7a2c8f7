using System;


namespace ca.renvolia.UNIO
{
    /// <summary>
    ///   Base class for all UNIO Messages - 
    ///   This class implements all generic components.
    ///   Messages which are not based on one of this classes' subclasses, may not be passed for processing to the UNIO-Server.
    /// </summary>
    public abstract class UNIOMessageBase : UNIOBase
    {
        #region Fields ====================================================================
        /// <summary>
        ///   Application identification.
        /// </summary>
        private string _appId = string.Empty;

        /// <summary>
        ///   IP Adress of the SmartTerminalServer (STB), which receives all messages from the UNIO-Server.
        /// </summary>
        private string _terminalIpAddress = string.Empty;

        /// <summary>
        ///   IP Port of the SmartTerminalServer.
        /// </summary>
        private int _terminalIpPort;

        /// <summary>
        ///   SerialNumber of the Terminal.
        /// </summary>
        private string _terminalSerialNumber = string.Empty;

        /// <summary>
        ///   IP Address of the Logging Server, may be empty.
        /// </summary>
        private string _unioLoggingIP = "";

        /// <summary>
        ///   Port of the Logging Server, may be 0.
        /// </summary>
        private int _unioLoggingPort = 0;

        /// <summary>
        ///   Version of the message.
        /// </summary>
        private int _version = 1;

        /// <summary>
        ///   Name of Root Node in XML String.
        /// </summary>
        private const string __XMLROOTNODENAME = "";
        #endregion

        #region Properties ================================================================
        /// <summary>
        ///   XML property of UNIOMessageBase.
        /// </summary>
        public new abstract string XML { get; set; }

        /// <summary>
        ///   AppId property of UNIOMessageBase.
        /// </summary>
        public string AppId
        {
            get { return _appId; }
            // No check is made here, so a null can replace the empty-string default. Callers of
            // the getters should not assume a non-null value.
            set { _appId = value; }
        }

        /// <summary>
        ///   TerminalIPAddress property of UNIOMessageBase.
        /// </summary>
        public string TerminalIPAddress
        {
            get { return _terminalIpAddress; }
            set { _terminalIpAddress = value; }
        }

        /// <summary>
        ///   TerminalIPPort property of UNIOMessageBase.
        /// </summary>
        public int TerminalIPPort
        {
            get { return _terminalIpPort; }
            // The port is stored without a range check and stays 0 until it is set.
            set { _terminalIpPort = value; }
        }

        /// <summary>
        ///   TerminalSerialNumber property of UNIOMessageBase.
        /// </summary>
        public string TerminalSerialNumber
        {
            get { return _terminalSerialNumber; }
            set { _terminalSerialNumber = value; }
        }

        /// <summary>
        ///   UNIOLoggingIP property of UNIOMessageBase.
        /// </summary>
        public string UNIOLoggingIP
        {
            get { return _unioLoggingIP; }
            // An empty address together with UNIOLoggingPort 0 is the default and means no logging
            // endpoint was given.
            set { _unioLoggingIP = value; }
        }

        /// <summary>
        ///   UNIOLoggingPort property of UNIOMessageBase.
        /// </summary>
        public int UNIOLoggingPort
        {
            get { return _unioLoggingPort; }
            set { _unioLoggingPort = value; }
        }

        /// <summary>
        ///   Version property of UNIOMessageBase.
        /// </summary>
        public int Version
        {
            get { return _version; }
            // Starts at 1 for every message. Any other value must be set by the sender.
            set { _version = value; }
        }
        #endregion Properties

        #region Methods ===================================================================
        /// <summary>
        ///     Return whether an input message string is of the appropriate type.
        /// </summary>
        /// <param name="message">The input message string</param>
        /// <returns>Returns bool value for the message</returns>
        public static bool IsMessageType(string message)
        {
            // Static members are not virtual, so any call made through UNIOMessageBase always
            // throws. Each message type has to declare its own static IsMessageType, and callers
            // must name the concrete type to reach it.
            throw new NotImplementedException("IsMessageType must be implemented in sub-class");
        }
        #endregion Methods
    }
}
