using System;
using Newtonsoft.Json;    
using Newtonsoft.Json.Linq;

namespace Fendazo5000.classes
{
    class CloudEchoResponse
    {
        /// <summary>
        /// Action requested
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// Cloud Api Version indicates which Api version was used to create the message
        /// </summary>
        public string CloudApiVersion { get; set; }

        /// <summary>
        /// The merchantId can be provide
        /// </summary>
        public string MerchantId { get; set; }

        /// <summary>
        /// Request Id provided by the PaymentSever
        /// </summary> 
        public string RequestId { get; set; }

        /// <summary>
        /// Request Timestamp
        /// </summary>
        public string RequestTimestamp { get; set; }

        /// <summary>
        /// Status code for Request
        /// </summary>
        public string Status { get; set; }

        /// <summary>
        /// Status description
        /// </summary>
        public string StatusDesc { get; set; }

        /// <summary>
        /// Base class constructor
        /// </summary>
        public CloudEchoResponse()
        {
            // Action, Status and StatusDesc start empty until LoadJSONData fills them from the
            // terminal's reply.
            this.Action = String.Empty;
            this.CloudApiVersion = "1.0";
            this.MerchantId = String.Empty;
            // These defaults are overwritten whenever JSONData is set, so they matter only for a
            // response built by hand.
            this.RequestId = System.Guid.NewGuid().ToString();
            this.RequestTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            this.Status = String.Empty;
            this.StatusDesc = String.Empty;
        }

        /// <summary>
        /// Return the whole message to the PaymentServer as a Json String
        /// </summary>
        public string JSONData
        {
            get
            {
                return this.GetJSONData();
            }

            set
            {
                this.LoadJSONData(value);
            }
        }
        /// <summary>
        /// Creates the Json message from the public properties
        /// </summary>
        private string GetJSONData()
        {
            var jsonMessage = new JObject();
            // Field order here sets the key order in the output text; receivers that parse JSON by
            // key are not affected.
            jsonMessage.Add(new JProperty("action", this.Action));
            jsonMessage.Add(new JProperty("cloudApiVersion", this.CloudApiVersion));
            jsonMessage.Add(new JProperty("merchantId", this.MerchantId));
            jsonMessage.Add(new JProperty("requestId", this.RequestId));
            jsonMessage.Add(new JProperty("requestTimestamp", this.RequestTimestamp));
            jsonMessage.Add(new JProperty("status", this.Status));
            jsonMessage.Add(new JProperty("statusDesc", this.StatusDesc));

            return jsonMessage.ToString();
        }

        /// <summary>
        /// Populates the Public Properties from the Json String
        /// </summary>
        /// <param name="json"></param>
        private void LoadJSONData(string json)
        {
            // This cast throws InvalidCastException when the reply is not a JSON object, and a
            // null or empty string makes it throw as well.
            var dataMessage = (JObject)JsonConvert.DeserializeObject(json);

            // Every field tolerates a missing key by using an empty string, so callers can compare
            // Status without checking for null first.
            this.Action = (string)(dataMessage.GetValue("action") ?? string.Empty);
            this.CloudApiVersion = (string)(dataMessage.GetValue("cloudApiVersion") ?? string.Empty);
            this.MerchantId = (string)(dataMessage.GetValue("merchantId") ?? string.Empty);
            this.RequestId = (string)(dataMessage.GetValue("requestId") ?? string.Empty);
            this.RequestTimestamp = (string)(dataMessage.GetValue("requestTimestamp") ?? string.Empty);
            // The status stays a string. Any number check is up to the caller.
            this.Status = (string)(dataMessage.GetValue("status") ?? string.Empty);
            this.StatusDesc = (string)(dataMessage.GetValue("statusDesc") ?? string.Empty);
        }
    }
}
