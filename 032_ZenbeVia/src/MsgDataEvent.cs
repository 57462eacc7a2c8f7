using System;

namespace ZenbeVia
{
    /// <summary>
    /// Event payload passed between the client and the service. ResponseValue and ClientToken are
    /// not set by the constructor and stay null until they are assigned.
    /// </summary>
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

        public MsgDataEvent(MsgType EventType, string value)
        {
            this.EventType = EventType;
            this.MsgValue = value;
        }

        public enum MsgType
        {
            Error,
            Data,
            Status,
            ClientDisconnect,
            Configuration,
            Unknown
        }
    }
}
