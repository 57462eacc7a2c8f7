using System;
using System.Net.Sockets;


namespace ZenbeVia
{
    /// <summary>
    /// Carries one event from the message channel to its listeners; only the event type and message
    /// are always set, the other members depend on which constructor was used.
    /// </summary>
    public class MsgDataEvent : EventArgs
    {
        public enum MsgType {
            /// <summary>
            /// Error - According the communication stream eg. message start and end indicator can't find
            /// </summary>
            Error,
            /// <summary>
            /// Data - Read data successfully
            /// </summary>
            Data,
            /// <summary>
            /// Status - change status
            /// </summary> 
            Status,
            /// <summary>
            /// Client Disconnect
            /// </summary> 
            ClientDisconnect,
            /// <summary>
            /// Unknown
            /// </summary> 
            Unknown
        };

        /// <summary>
        /// Tells listeners how to read MsgValue: a parsed message for Data, a description for Error
        /// or Status.
        /// </summary>
        public MsgType EventType { get; set; }
        public string MsgValue { get; set; }
        /// <summary>
        /// No constructor sets this, so it stays null until a handler fills it in.
        /// </summary>
        public string ResponseValue { get; set; }
        /// <summary>
        /// Client Identify ID 
        /// </summary>
        public string ClientToken { get; set; }
        /// <summary>
        /// Client IP Address 
        /// </summary>
        public string SourceIP { get; set; }
        /// <summary>
        /// Client Socket connection instance
        /// </summary>
        public TcpClient ClnHandler { get; set; }

        /// <summary>
        /// Used when the source address is known but there is no socket to hand back; ClnHandler
        /// stays null.
        /// </summary>
        public MsgDataEvent(MsgType EventType, string msgValue, string sourceIP)
        {
            this.EventType = EventType;
            this.MsgValue = msgValue;
            this.SourceIP = sourceIP;
        }

        /// <summary>
        /// SourceIP and ClnHandler both stay null here, so handlers must not assume a client is
        /// attached.
        /// </summary>
        public MsgDataEvent(MsgType EventType, string msgValue)
        {
            this.EventType = EventType;
            this.MsgValue = msgValue;
        }

        /// <summary>
        /// The only constructor that keeps the socket, so a handler can reply on the same
        /// connection.
        /// </summary>
        public MsgDataEvent(MsgType EventType, string msgValue, string sourceIP, TcpClient clientCnn)
        {
            this.EventType = EventType;
            this.MsgValue = msgValue;
            this.SourceIP = sourceIP;
            this.ClnHandler = clientCnn;
        }
    } 
}
