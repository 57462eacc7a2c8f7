/*
 * Builds the JSON text for a cashier transaction: a "request" envelope whose resource fields
 * depend on the request type, and an "event_ack" envelope that answers with status "ok". Each
 * instance takes its flow id from a shared static counter when it is constructed, and both
 * envelopes carry that id. The JSON properties rebuild the text from the current field values on
 * every read, so fields set after construction still appear.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace TetraV2
{
    internal class TetraWSTSICashierTransRequest
    {
        #region Enums
        public enum REQUESTTYPES
        {
            UNDEFINED,
            PRE_AUTH,
            PRE_AUTH_COMPLETION,
            REFUND,
            SALE,
            SETTLEMENT,
            VOID,
            RECALL_LAST_TRANSACTION
        }
        public enum TENDERTYPES
        {
            UNDEFINED,
            CREDIT,
            DEBIT
        }
        #endregion Enums

        #region Public members
        public int Amount;
        public bool IsEBT;
        public bool TokenRequest;
        public REQUESTTYPES RequestType;
        public TENDERTYPES TenderType;
        #endregion Public members

        #region Internal members
        /// <summary>
        /// The constructor pre-increments this, so the first instance gets flow id 2, the next gets
        /// 3, and so on across all instances in the process.
        /// </summary>
        internal static int FLOW_ID_COUNTER = 1;
        #endregion Internal members

        #region Properties
        public int FlowId { get; set; }

        public string JSONRequest
        {
            get
            {
                return this.GetJSONData();
            }
        }
        public string JSONAck
        {
            get
            {
                return this.GetJSONAck();
            }
        }
        #endregion Properties

        #region Variables Exposed
        public string ClerkId = string.Empty;
        public string InvoiceNo = string.Empty;
        public string MerchantId = string.Empty;
        public string OrderNumber = string.Empty;
        public string ReferenceNo = string.Empty;
        public string Token = string.Empty;
        #endregion Variables Exposed

        #region Constructor
        public TetraWSTSICashierTransRequest()
        {
            this.FlowId = ++FLOW_ID_COUNTER;
        }
        #endregion Constructor

        #region Methods
        /// <summary>
        /// Produces {"event_ack":{"flow_id":7,"resource":{"status":"ok"}}} for flow id 7. Here
        /// flow_id is a JSON number, whereas the request writes it as a string.
        /// </summary>
        private string GetJSONAck()
        {
            JObject oEvent = new JObject();
            oEvent.Add(new JProperty("event_ack", new JObject()));

            JObject oEventAck = (JObject)oEvent["event_ack"];
            oEventAck.Add(new JProperty("flow_id", this.FlowId));
            oEventAck.Add(new JProperty("resource", new JObject()));
            ((JObject)oEventAck["resource"]).Add(new JProperty("status", "ok"));

            return JsonConvert.SerializeObject(oEvent);
        }

        private string GetJSONData()
        {
            JObject oEvent = new JObject();
            oEvent.Add(new JProperty("request", new JObject()));
            ((JObject)oEvent["request"]).Add(new JProperty("flow_id", this.FlowId.ToString()));
            ((JObject)oEvent["request"]).Add(new JProperty("resource", new JObject()));

            JObject oResource = (JObject)oEvent["request"]["resource"];

            // The type is the enum name lowercased, so PRE_AUTH_COMPLETION is sent as
            // "pre_auth_completion".
            oResource.Add(new JProperty("type", this.RequestType.ToString().ToLower()));

            // Amount and the optional identifiers are sent only for sales and refunds, and each
            // string is skipped when null or whitespace. A SALE with Amount 1250, ReferenceNo "R1"
            // and flow id 3 serializes as
            // {"request":{"flow_id":"3","resource":{"type":"sale","amount":1250,"reference_no":"R1"}}}.
            if (this.RequestType == REQUESTTYPES.SALE || this.RequestType == REQUESTTYPES.REFUND)
            {
                oResource.Add(new JProperty("amount", this.Amount));

                if (!string.IsNullOrWhiteSpace(this.ClerkId))
                {
                    oResource.Add(new JProperty("clerk_id", this.ClerkId));
                }
                if (!string.IsNullOrWhiteSpace(this.InvoiceNo))
                {
                    oResource.Add(new JProperty("invoice_no", this.InvoiceNo));
                }
                if (!string.IsNullOrWhiteSpace(this.MerchantId))
                {
                    oResource.Add(new JProperty("merchant_id", this.MerchantId));
                }
                if (!string.IsNullOrWhiteSpace(this.Token))
                {
                    oResource.Add(new JProperty("token", this.Token));
                }

                // EBT is signalled only by adding tender_type "ebt", and without it no tender_type
                // property is written.
                if (this.IsEBT)
                {
                    oResource.Add(new JProperty("tender_type", "ebt"));
                }
            }

            // Every type except SETTLEMENT carries reference_no when one is set, including VOID
            // and RECALL_LAST_TRANSACTION.
            if (this.RequestType != REQUESTTYPES.SETTLEMENT)
            {
                if (!string.IsNullOrWhiteSpace(this.ReferenceNo))
                {
                    oResource.Add(new JProperty("reference_no", this.ReferenceNo));
                }
            }

            return JsonConvert.SerializeObject(oEvent);
        }
        #endregion Methods
    }
}
