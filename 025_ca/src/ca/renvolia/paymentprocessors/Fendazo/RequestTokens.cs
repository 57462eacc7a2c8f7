/*
 * Dictionary of request state tokens keyed by request ID, used to tell new cloud requests from
 * repeats.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.paymentprocessors.Fendazo
{
    class RequestTokens : Dictionary<string, RequestStateToken>
    {
        public bool IsNewRequest(string requestId)
        {
            return !this.ContainsKey(requestId);
        }
        public void UpdateToken(string requestId, RequestStateToken.STATES state)
        {
            if (!this.ContainsKey(requestId))
            {
                this.Add(requestId, new RequestStateToken() { RequestId = requestId });
            }
            this[requestId].State = state;
            CleanUp();
        }
        /// <summary>
        /// Removes every token created more than a minute ago, judged by the Timestamp set at
        /// creation; it runs on each UpdateToken call.
        /// </summary>
        private void CleanUp()
        {
            var ocTokens = this.Values.Where(x => x.Timestamp.AddMinutes(1) < DateTime.Now).ToList();
            foreach (var ocToken in ocTokens)
            {
                this.Remove(ocToken.RequestId);
            }
        }

    }
}
