using System;
using Newtonsoft.Json;    
using Newtonsoft.Json.Linq;

namespace Fendazo5000.classes
{
    /// <summary>
    /// EchoRequest Class contains methods to build the Json message to echo with the PaymentServer
    /// </summary>
    class CloudEchoRequest
    {
        /// <summary>
        /// Action message for echo
        /// </summary>
        public const string Action = "echo";

        /// <summary>
        /// Cloud Api Token is ignored for echo messages and can be empty
        /// </summary>
        public string ApiToken { get; set; }

        /// <summary>
        /// Cloud Api Version indicates which Api version was used to create the message' by the ECR
        /// </summary>
        public string CloudApiVersion { get; set; }

        /// <summary>
        /// The MerchatId is ignored on Echo messages, themessage can be empty or the merchatId can be provide
        /// </summary>
        public string MerchantId { get; set; }

        /// <summary>
        /// Request Id provided by the ECR for each request message
        /// </summary> 
        public string RequestId { get; set; }

        /// <summary>
        /// Request Timestamp the ECR can be validated
        /// </summary>
        public string RequestTimestamp { get; set; }

        /// <summary>
        /// Base class constructor
        /// </summary>
        public CloudEchoRequest()
        {
            // Empty strings here rather than null keep GetJSONData from writing JSON nulls for an
            // echo that was never filled in.
            this.ApiToken = "";
            this.CloudApiVersion = "1.0";
            this.MerchantId = "";
            // Each new request gets its own Guid, so two echoes built in a row never share a
            // RequestId.
            this.RequestId = System.Guid.NewGuid().ToString();
            // Local time in a fixed 24-hour layout with no zone offset, e.g. "2024-03-05
            // 14:07:09".
            this.RequestTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }

        /// <summary>
        /// Return the whole message to the PaymentServer as a Json String
        /// </summary>
        [JsonIgnore]
        public string JSONData
        {
            get
            {
                // Builds a fresh string on every read, so later property changes show up in the
                // next read.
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
            // The action always comes from the constant. The caller cannot change it, and loading
            // a message never reads it back.
            jsonMessage.Add(new JProperty("action", CloudEchoRequest.Action));
            jsonMessage.Add(new JProperty("apiToken", this.ApiToken));
            jsonMessage.Add(new JProperty("cloudApiVersion", this.CloudApiVersion));
            jsonMessage.Add(new JProperty("merchantId", this.MerchantId));
            jsonMessage.Add(new JProperty("requestId", this.RequestId));
            jsonMessage.Add(new JProperty("requestTimestamp", this.RequestTimestamp));

            return jsonMessage.ToString();
        }

        /// <summary>
        /// Populates the Public Properties from the Json String
        /// </summary>
        /// <param name="json"></param>
        private void LoadJSONData(string json)
        {
            // The cast expects a JSON object at the top level; a JSON array or bare value makes it
            // throw.
            var dataMessage = (JObject)JsonConvert.DeserializeObject(json);

            // A missing key falls back to an empty string instead of null. A key present with a
            // JSON null still gives null.
            this.ApiToken = (string)(dataMessage.GetValue("apiToken") ?? string.Empty);
            this.CloudApiVersion = (string)(dataMessage.GetValue("cloudApiVersion") ?? string.Empty);
            this.MerchantId = (string)(dataMessage.GetValue("merchantId") ?? string.Empty);
            this.RequestId = (string)(dataMessage.GetValue("requestId") ?? string.Empty);
            this.RequestTimestamp = (string)(dataMessage.GetValue("requestTimestamp") ?? string.Empty);

        }

    }
}
