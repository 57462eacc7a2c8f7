/*
 * Holds an authenticate reply and converts it to and from JSON by hand. It follows the matching
 * request type, with status and statusDesc added. Reading JSONData writes all eight keys in a
 * fixed order. Assigning JSONData parses a JSON object and copies each key back, using an empty
 * string for any missing key. IsAuthorized is derived from Status rather than stored.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace Fendazo5000.classes
{
    internal class CloudAuthenticationResponse
    {
        public string Action { get; set; }
        public string ApiToken { get; set; }
        public string CloudApiVersion { get; set; }
        /// <summary>
        /// True only when Status is exactly "200". Status must not be null, because Equals is
        /// called on it. The constructor sets it to empty, but LoadJSONData sets it to null when
        /// the JSON holds an explicit null.
        /// </summary>
        public bool IsAuthorized { get { return this.Status.Equals("200"); } }
        public string MerchantId { get; set; }
        public string RequestId { get; set; }
        public string RequestTimestamp { get; set; }
        public string Status { get; set; }
        public string StatusDesc { get; set; }

        public string JSONData
        {
            get
            { return GetJSONData(); }
            set
            { LoadJSONData(value); }
        }

        /// <summary>
        /// Defaults match the request type: version 1.0, a fresh GUID, the local time, and empty
        /// status fields.
        /// </summary>
        public CloudAuthenticationResponse()
        {
            Action = string.Empty;
            ApiToken = string.Empty;
            CloudApiVersion = "1.0";
            MerchantId = string.Empty;
            RequestId = Guid.NewGuid().ToString();
            RequestTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            Status = string.Empty;
            StatusDesc = string.Empty;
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

            jsonDataProperties.Add(new JProperty("status", this.Status));
            jsonDataProperties.Add(new JProperty("statusDesc", this.StatusDesc));

            return JsonConvert.SerializeObject(jsonDataProperties);
        }

        private void LoadJSONData(string json)
        {
            // The input must be a JSON object, or the cast throws. Missing keys fall back to an
            // empty string.
            var settings = (JObject)JsonConvert.DeserializeObject(json);

            this.Action = (string)(settings.GetValue("action") ?? string.Empty);
            this.ApiToken = (string)(settings.GetValue("apiToken") ?? string.Empty);
            this.CloudApiVersion = (string)(settings.GetValue("cloudApiVersion") ?? string.Empty);
            this.MerchantId = (string)(settings.GetValue("merchantId") ?? string.Empty);
            this.RequestId = (string)(settings.GetValue("requestId") ?? string.Empty);
            this.RequestTimestamp = (string)(settings.GetValue("requestTimestamp") ?? string.Empty);

            this.Status = (string)(settings.GetValue("status") ?? string.Empty);
            this.StatusDesc = (string)(settings.GetValue("statusDesc") ?? string.Empty);
        }
    }
}
