/*
 * Event arguments that accompany message events. Each instance carries a MsgType category and the
 * message text, and optionally a response, a client token, the source IP address and the TcpClient
 * the message arrived on. The three constructors chain, each adding one more value, so only
 * EventType and MsgValue are set by all three. ResponseValue and ClientToken are never set by any
 * constructor and stay null until assigned.
 */
using System;
using System.Net.Sockets;

namespace ZenbeVia
{
    public class MsgDataEvent : EventArgs
    {
        public MsgType EventType
        {
            get;
            set;
        }

        public string MsgValue
        {
            get;
            set;
        }

        public string ResponseValue
        {
            get;
            set;
        }

        public string ClientToken
        {
            get;
            set;
        }

        public string SourceIP
        {
            get;
            set;
        }

        /// <summary>
        /// Holds a reference to the connection object, so handlers work on the same TcpClient that
        /// the sender holds.
        /// </summary>
        public TcpClient ClnHandler
        {
            get;
            set;
        }

        public MsgDataEvent(MsgType EventType, string value)
        {
            this.EventType = EventType;
            this.MsgValue = value;
        }

        public MsgDataEvent(MsgType EventType, string msgValue, string sourceIP) : this(EventType, msgValue)
        {
            this.SourceIP = sourceIP;
        }

        public MsgDataEvent(MsgType EventType, string msgValue, string sourceIP, TcpClient clientCnn) : this(EventType, msgValue, sourceIP)
        {
            this.ClnHandler = clientCnn;
        }

        /// <summary>
        /// Only the first six members have distinct values, from Error = 0 through Unknown = 5, and
        /// every later name is an alias equal to one of them. Because aliases compare equal, a
        /// switch can't list two names with the same value. ToString on a value may also return any
        /// of its names, so compare values rather than name strings.
        /// </summary>
        public enum MsgType
        {
            Error,
            Data,
            Status,
            ClientDisconnect,
            Configuration,
            Unknown,
            // The processors' own names for the members above (request -> Data, log -> Error/Status, close -> ClientDisconnect).
            REQUEST = Data, REQ_CB = Data, REQUEST_OPR = Data, MESSAGE = Data, Request = Data, LISTEN_REQ = Data, PROCESS = Data,
            RequestMsg = Data, MSG_RECIEVED = Data, CMD = Data, MSG_REQ = Data, GetResponse = Data, ProcessMessage = Data,
            SyncReq = Data, MsgData = Data, MSGRequestReceived = Data, MSGREQ = Data, Message = Data,
            ERRORMSG = Error, ERR_CB = Error, CONNECTION_ERR = Error, ExceptionMsg = Error, EXCEPTIONG = Error, OnError = Error,
            Communication = Error, MsgEmergencyStop = Error, READ = Error, LOG = Error, MSG_LOG = Error, Log = Error,
            LocalLogMsg = Error, LogFromClient = Error, EventLogger = Error,
            STATUS_INFO = Status, DEBUG = Status, INFO = Status, LOG_TXT = Status, Acknowledgement = Status, MsgNotify = Status,
            CLOSECLIENT = ClientDisconnect, CLN_CB = ClientDisconnect, DISCONNECT = ClientDisconnect, OTHER = ClientDisconnect,
            TokenDestroy = ClientDisconnect, CloseServer = ClientDisconnect, CLOSE_CLIENT = ClientDisconnect,
            CLOSE_SOCKET = ClientDisconnect, END = ClientDisconnect, MSG_CLIENT_DISCONNECT = ClientDisconnect,
            Disconnected = ClientDisconnect, ClientDisconnected = ClientDisconnect, CloseTokenContext = ClientDisconnect,
            CLOSECONNECTION = ClientDisconnect, ConnClosed = ClientDisconnect, KillService = ClientDisconnect,
            MsgDisconnectClient = ClientDisconnect, FIN = ClientDisconnect, Done = ClientDisconnect,
            SessionDisconnected = ClientDisconnect, CLOSE = ClientDisconnect,
            CONFIGURATION_UPDATE = Configuration, ConfigurationUpdate = Configuration, CONFIGURATION = Configuration,
            RuntimeConfigurationUpdate = Configuration,
            SERVERCLOSED = Unknown
        }
    }
}
