using System;

namespace ca.renvolia.UNIO
{
    /// <summary>
    /// base class for both request and response messages
    /// </summary>
    public abstract class UNIOMessageBase : UNIOBase
    {
        #region Public Properties

        /// <summary>
        /// Always written into the request XML, so it must not be null.
        /// </summary>
        public string AppId {
            get
            {
                return _appId;
            }
            set
            {
                _appId = value;
            }
        }

        /// <summary>
        /// the optional Terminal IP Address to which the request will be made.
        /// For use in cases where client/merchant doesnt know terminal IP but only the appId
        /// </summary>
        public string TerminalIPAddress
        {
            get
            {
                return _terminalIpAddress;
            }
            set
            {
                _terminalIpAddress = value;
            }
        }

        /// <summary>
        /// optional Terminal IP Port to which the request will be made.
        /// For use in cases where client/merchant doesnt know terminal IP but only the appId
        /// </summary>
        public int TerminalIPPort
        {
            get
            {
                return _terminalIpPort;
            }
            set
            {
                _terminalIpPort = value;
            }
        }

        public string TerminalSerialNumber
        {
            get
            {
                return _terminalSerialNumber;
            }
            set
            {
                _terminalSerialNumber = value;
            }
        }

        /// <summary>
        /// for internal logging, if this property value is not empty, internal
        /// logging will be sent to this application whose IP Address is 
        /// represented by this property
        /// </summary>
        public string UNIOLoggingIP
        {
            get
            {
                return _unioLoggingIP;
            }
            set
            {
                _unioLoggingIP = value;
            }
        }

        /// <summary>
        /// Port to which UNIOLoggingIP will accept incoming TCP/IP connections
        /// </summary>
        public int UNIOLoggingPort
        {
            get
            {
                return _unioLoggingPort;
            }
            set
            {
                _unioLoggingPort = value;
            }
        }

        /// <summary>
        /// messaging version of the request/response
        /// </summary>
        public int Version
        {
            get
            {
                return _version;
            }
            set
            {
                _version = value;
            }
        }

        /// <summary>
        /// To be implemented by sub class that serializes the message into XML format
        /// </summary>
        public abstract string XML
        {
            get;
            set;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// To be implemented by sub class
        /// this method checks whether the message is wrapped in the document root node of the message type
        /// </summary>
        public static bool IsMessageType(string message)
        {
            // A static member cannot be overridden. A call through this type always throws, and
            // only the derived static method does the real check.
            throw new NotImplementedException("IsMessageType must be implemented in sub-class");
        }
        #endregion

        #region Constructor
        protected UNIOMessageBase()
        {
        }
        #endregion
        #region Variables and constants

        /// <summary>
        /// Private and empty. Members of this class use this value; only derived types see their
        /// own root name.
        /// </summary>
        private const string __XMLROOTNODENAME = "";

        string _appId = string.Empty,
               _terminalIpAddress = string.Empty,
               _terminalSerialNumber = string.Empty,
               _unioLoggingIP = "";

        /// <summary>
        /// Ports default to 0, which the request treats as unset. Version starts at 1.
        /// </summary>
        int _terminalIpPort, 
            _unioLoggingPort, 
            _version = 1;
        #endregion
    }
}
