/*
 * Event data carrying a subsystem message kind and its text value for handlers.
 */
using System;
using System.Net.Sockets;

namespace BeldeTra
{
    public class SubSystemComEvengArg : EventArgs
    {
        public enum MsgEventType { SubSystemHandleComBegin,SubSystemHandleComEnd, ServerMsg };
        public MsgEventType EventType;
        public string MsgValue;
    }
}
