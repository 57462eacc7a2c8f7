/*
 * Builds the compact JSON reply for an applied payment. The caller fills the public fields, then
 * GetJSONData (or the JSONData getter) writes them as top-level keys, followed by a nested data
 * object that holds one check and its table. The fields are read only when the JSON is built, so
 * they can be set in any order beforehand.
 */
using Move5000.MessageElements;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace Move5000
{
    public class ApplyPaymentResponse
    {
        /// <summary>
        /// Check and Table start as fresh instances, so GetJSONData can read their members without
        /// a null check unless a caller replaces them with null.
        /// </summary>
        public Check Check = new Check();
        public string ConfigCode = "C000107SI";
        public string TerminalId = string.Empty;
        public string MerchantId = string.Empty;
        public string RequestId = string.Empty;
        public string ResponseTimestamp = string.Empty;
        public string Session = string.Empty;
        public string Status = string.Empty;
        public string StatusDesc = string.Empty;
        public Table Table = new Table();

        /// <summary>
        /// Return the whole message to the Move5000 as a Json String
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
        public string GetJSONData()
        {
            // Keys go out in the order they are added: configCode, terminalId, merchantId,
            // requestId, responseTimestamp, the optional session, status, statusDesc, then data.
            var jsonMessage = new JObject();
            jsonMessage.Add(new JProperty("configCode", "C000107SI"));
            jsonMessage.Add(new JProperty("terminalId", this.TerminalId));
            jsonMessage.Add(new JProperty("merchantId", this.MerchantId));
            jsonMessage.Add(new JProperty("requestId", this.RequestId));
            jsonMessage.Add(new JProperty("responseTimestamp", this.ResponseTimestamp));

            // Session is written only when it holds visible text. A null, empty or whitespace-only
            // value drops the key entirely instead of sending an empty string.
            if (!string.IsNullOrWhiteSpace(this.Session))
            {
                jsonMessage.Add(new JProperty("session", this.Session));
            }

            jsonMessage.Add(new JProperty("status", this.Status));
            jsonMessage.Add(new JProperty("statusDesc", this.StatusDesc));

            var data = new JObject();
            // Each nested object is attached empty first and then filled through the indexer,
            // which returns the same instance that now sits inside data.
            data.Add(new JProperty("check", new JObject()));
            ((JObject)data["check"]).Add(new JProperty("checkId", this.Check.CheckId));
            ((JObject)data["check"]).Add(new JProperty("checkName", this.Check.CheckName));
            ((JObject)data["check"]).Add(new JProperty("totalAmount", Check.TotalAmount));
            ((JObject)data["check"]).Add(new JProperty("preTaxAmount", this.Check.PreTaxAmount));
            ((JObject)data["check"]).Add(new JProperty("gratuity", this.Check.Gratuity));
            ((JObject)data["check"]).Add(new JProperty("remainingAmount", this.Check.RemainingAmount));
            data.Add(new JProperty("table", new JObject()));
            ((JObject)data["table"]).Add(new JProperty("tableId", this.Table.TableId));
            ((JObject)data["table"]).Add(new JProperty("tableName", this.Table.TableName));
            ((JObject)data["table"]).Add(new JProperty("tableRemainingAmount", this.Check.RemainingAmount));
            ((JObject)data["table"]).Add(new JProperty("tableTotalAmount", this.Table.TableTotalAmount));
            jsonMessage.Add(new JProperty("data", data));

            // SerializeObject with default settings produces unindented JSON, whereas
            // JObject.ToString indents.
            return JsonConvert.SerializeObject(jsonMessage);
        }

        /// <summary>
        /// Populates the Public Properties from the Json String
        /// </summary>
        /// <param name="json"></param>
        public void LoadJSONData(string json)
        {

        }
    }
}
