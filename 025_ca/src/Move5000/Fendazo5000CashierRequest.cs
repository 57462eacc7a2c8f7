/*
 * Assembles the outgoing cashier request as compact JSON. The caller sets the public fields, and
 * reading JSONData then runs GetJSONData. That method writes fixed top-level keys plus a data
 * object whose extra keys depend on Action and SAFAllowed.
 */
using Move5000.MessageElements;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Move5000
{
    internal class Fendazo5000CashierRequest
    {
        public const string __CONFIGCODE = "C000119SI";
        public string ECRId = "YOUR_ECR_ID";
        public string MerchantId = string.Empty;
        public string TerminalId = string.Empty;
        public string ApiToken = string.Empty;
        public string ApiVersion = "1.0";
        public bool SAFAllowed = false;
        public string ClerkId = string.Empty;
        public string RequestId = string.Empty;
        public string IdempotencyKey = string.Empty;
        /// <summary>
        /// Defaults to UNDEFINED, which adds no action-specific keys. The member's name, not its
        /// number, is what goes into the message.
        /// </summary>
        public REQUESTTYPES Action = REQUESTTYPES.UNDEFINED;
        public string TransactionId = string.Empty;
        public string ReferenceNumber = string.Empty;
        public string RequestTimestamp = string.Empty;
        public int TotalAmount = 0;
        public int preTaxAmount = 0;
        public string OrderId = string.Empty;
        public Payment Payment = new Payment();

        /// <summary>
        /// Return the whole message to the Move5000 as a Json String
        /// </summary>

        public string JSONData
        {
            get
            {
                return this.GetJSONData();
            }
        }

        private string GetJSONData()
        {
            // The data object is attached before it is filled. Later lookups through
            // jsonMessage["data"] reach that same instance, so the order object and the
            // conditional keys end up inside it.
            JObject jsonMessage = new JObject();
            jsonMessage.Add(new JProperty("ecrId", ECRId));
            jsonMessage.Add(new JProperty("apiVersion", ApiVersion));
            jsonMessage.Add(new JProperty("requestId", RequestId));
            jsonMessage.Add(new JProperty("requestTimestamp", RequestTimestamp));
            jsonMessage.Add(new JProperty("idempotencyKey", IdempotencyKey));
            jsonMessage.Add(new JProperty("action", Action.ToString()));
            jsonMessage.Add(new JProperty("data", new JObject()));
            jsonMessage.Add(new JProperty("transactionId", TransactionId));
            jsonMessage.Add(new JProperty("configCode", __CONFIGCODE));
            ((JObject)jsonMessage["data"]).Add(new JProperty("order", new JObject()));
            
            // Example: Action = REFUND with TotalAmount = 1500 gives data.amount = 1500 alongside
            // data.order.totalAmount = 1500.
            if (Action == REQUESTTYPES.REFUND)
            {
                ((JObject)jsonMessage["data"]).Add(new JProperty("amount", TotalAmount));
            }

            if (Action == REQUESTTYPES.CORRECTION)
            {
                ((JObject)jsonMessage["data"]).Add(new JProperty("referenceNumber", ReferenceNumber));
            }
            // safAllowed appears only when it is true; a false value omits the key instead of
            // sending false.
            if (SAFAllowed)
            {
                ((JObject)jsonMessage["data"]).Add(new JProperty("safAllowed", SAFAllowed));
            }
            ((JObject)jsonMessage["data"]["order"]).Add(new JProperty("orderId", OrderId));
            ((JObject)jsonMessage["data"]["order"]).Add(new JProperty("totalAmount", TotalAmount));
            ((JObject)jsonMessage["data"]["order"]).Add(new JProperty("preTaxAmount", preTaxAmount.ToString()));
            // preTaxAmount is written as a string ("0" by default) while totalAmount is written as
            // a number. The serialized output has no indentation.
            return JsonConvert.SerializeObject(jsonMessage);
        }

        /// <summary>
        /// Members carry explicit values, but the message uses Action.ToString(), so renaming a
        /// member changes the action text sent on the wire.
        /// </summary>
        public enum REQUESTTYPES
        {
            UNDEFINED = 0,
            PURCHASE = 1,
            REFUND = 2,
            CORRECTION = 3,
            PREAUTHORIZATION = 4,
            COMPLETION = 5,
            CANCEL = 6,
            INQUIRY = 7,
            ACTIVATION = 8,
            DEACTIVATION = 9
        }
    }
}
