/*
 * Holds one request ID's state, session ID and creation time; RequestTokens prunes entries by that
 * Timestamp.
 */
using System;

namespace ca.renvolia.paymentprocessors.Fendazo
{
    class RequestStateToken
    {
        public enum STATES { RECEIVED, PROCESSED, RESPONDED, RESPPONSEREJECTED };
        public STATES State;
        public DateTime Timestamp = DateTime.Now;
        public string RequestId = string.Empty;
        public string SessionId = string.Empty;
    }
}
