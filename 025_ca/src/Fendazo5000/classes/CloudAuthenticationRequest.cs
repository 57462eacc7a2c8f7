/*
 * Holds the fields of an authenticate request and converts them to and from JSON by hand. Reading
 * JSONData builds a JObject with camel-case keys in a fixed order and serializes it. Assigning
 * JSONData parses a JSON object and copies each key back.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace Fendazo5000.classes
{
    class CloudAuthenticationRequest
    {
        public string Action = "authenticate";
        public string ApiToken { get; set; }
        public string CloudApiVersion { get; set; }
        public string MerchantId { get; set; }
        public string RequestId { get; set; }
        public string RequestTimestamp { get; set; }
        public string JSONData
        {
            get
            { return GetJSONData(); }
            set
            { LoadJSONData(value); }
        }

        /// <summary>
        /// The constructor body runs after the field initializer, so a new instance starts with an
        /// empty Action rather than "authenticate". It gets a fresh GUID as RequestId, version 1.0,
        /// and the local time in year-month-day 24-hour form.
        /// </summary>
        public CloudAuthenticationRequest()
        {
            Action = string.Empty;
            ApiToken = string.Empty;
            CloudApiVersion = "1.0";
            MerchantId = string.Empty;
            RequestId = Guid.NewGuid().ToString();
            RequestTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }

        private string GetJSONData()
        {
            var jsonDataProperties = new JObject();

            jsonDataProperties.Add(new JProperty("action", this.Action));
            jsonDataProperties.Add(new JProperty("apiToken", this.ApiToken));
            jsonDataProperties.Add(new JProperty("cloudApiVersion", this.CloudApiVersion));
            jsonDataProperties.Add(new JProperty("merchantId", this.MerchantId));
            jsonDataProperties.Add(new JProperty("requestId", this.RequestId));
            jsonDataProperties.Add(new JProperty("requestTimestamp", this.RequestTimestamp));

            return JsonConvert.SerializeObject(jsonDataProperties);
        }

        private void LoadJSONData(string json)
        {
            // The input must be a JSON object, or the cast throws. A missing key becomes an empty
            // string, but a key whose value is JSON null still yields null.
            var settings = (JObject)JsonConvert.DeserializeObject(json);

            this.Action = (string)(settings.GetValue("action") ?? string.Empty);
            this.ApiToken = (string)(settings.GetValue("apiToken") ?? string.Empty);
            this.CloudApiVersion = (string)(settings.GetValue("cloudApiVersion") ?? string.Empty);
            this.MerchantId = (string)(settings.GetValue("merchantId") ?? string.Empty);
            this.RequestId = (string)(settings.GetValue("requestId") ?? string.Empty);
            this.RequestTimestamp = (string)(settings.GetValue("requestTimestamp") ?? string.Empty);
        }
    }
}
