/*
 * Serializes a table snapshot into the compact JSON reply. It writes the top-level header fields,
 * then data.table with its totals, a master check, and an array holding one object per entry in
 * Table.Checks. Callers fill the fields, including Table with its MasterCheck and Checks, before
 * reading JSONData, which calls GetJSONData on every read.
 */
using Move5000.MessageElements;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace Move5000
{
    public class GetTableResponse
    {
        public string ConfigCode = "C000107SI";
        public string MerchantId = string.Empty;
        public string RequestId = string.Empty;
        public string ResponseTimestamp = string.Empty;
        public string Session = string.Empty;
        public string Status = string.Empty;
        public string StatusDesc = string.Empty;
        /// <summary>
        /// Table is created here, but GetJSONData also dereferences Table.MasterCheck and iterates
        /// Table.Checks. Both must be non-null when the JSON is built, or a NullReferenceException
        /// results.
        /// </summary>
        public Table Table = new Table();
        public string TerminalId = string.Empty;

        /// <summary>
        /// Return the whole message to the Move5000 as a Json String
        /// </summary>
        [JsonIgnore]
        public string JSONData
        {
            // Every read rebuilds the JSON from the current field values. The [JsonIgnore] above
            // keeps this computed string out when Json.NET serializes the object itself.
            get
            {
                return this.GetJSONData();
            }

            set
            {
                this.LoadJSONData(value);
            }
        }

        public string GetJSONData()
        {
            var jsonMessage = new JObject();
            jsonMessage.Add(new JProperty("terminalId", this.TerminalId));
            jsonMessage.Add(new JProperty("merchantId", this.MerchantId));
            jsonMessage.Add(new JProperty("configCode", "C000107SI"));
            jsonMessage.Add(new JProperty("requestId", this.RequestId));
            jsonMessage.Add(new JProperty("responseTimestamp", this.ResponseTimestamp));

            // session is emitted only for non-blank values; otherwise the key is absent.
            if (!string.IsNullOrWhiteSpace(this.Session))
            {
                jsonMessage.Add(new JProperty("session", this.Session));
            }

            jsonMessage.Add(new JProperty("status", this.Status));
            jsonMessage.Add(new JProperty("statusDesc", this.StatusDesc));

            var data = new JObject();
            data.Add(new JProperty("table", new JObject()));
            // The checks array and the masterCheck object are inserted empty and filled later. The
            // indexer lookups return those same instances, so additions land inside the message.
            var checks = new JArray();
            ((JObject)data["table"]).Add(new JProperty("checks", checks));
            ((JObject)data["table"]).Add(new JProperty("masterCheck", new JObject()));
            ((JObject)data["table"]).Add(new JProperty("splitMethod", this.Table.SplitMethod));
            ((JObject)data["table"]).Add(new JProperty("tableId", this.Table.TableId));
            ((JObject)data["table"]).Add(new JProperty("tableName", this.Table.TableName));
            ((JObject)data["table"]).Add(new JProperty("tableTotalAmount", this.Table.TableTotalAmount));
            ((JObject)data["table"]).Add(new JProperty("tableRemainingAmount", this.Table.TableRemainingAmount));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("checkId", this.Table.MasterCheck.CheckId));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("checkName", this.Table.MasterCheck.CheckName));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("totalAmount", this.Table.MasterCheck.TotalAmount));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("preTaxAmount", this.Table.MasterCheck.PreTaxAmount));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("gratuity", this.Table.MasterCheck.Gratuity));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("remainingAmount", this.Table.MasterCheck.RemainingAmount));
            ((JObject)data["table"]["masterCheck"]).Add(new JProperty("receipt", new JObject()));

            // Each check becomes an object with the same six name and amount keys as masterCheck,
            // plus an empty receipt. An empty Checks collection leaves checks as []. For example,
            // two checks produce a two-element array in the order Table.Checks enumerates them.
            foreach (var tableCheck in this.Table.Checks)
            {
                JArray checkArray = ((JArray)data["table"]["checks"]);
                var jTableCheckMessage = new JObject();
                jTableCheckMessage.Add(new JProperty("checkId", tableCheck.CheckId));
                jTableCheckMessage.Add(new JProperty("checkName", tableCheck.CheckName));
                jTableCheckMessage.Add(new JProperty("totalAmount", tableCheck.TotalAmount));
                jTableCheckMessage.Add(new JProperty("preTaxAmount", tableCheck.PreTaxAmount));
                jTableCheckMessage.Add(new JProperty("gratuity", tableCheck.Gratuity));
                jTableCheckMessage.Add(new JProperty("remainingAmount", tableCheck.RemainingAmount));
                jTableCheckMessage.Add(new JProperty("receipt", new JObject()));
                checkArray.Add(jTableCheckMessage);
            }
            jsonMessage.Add(new JProperty("data", data));

            // Default SerializeObject settings emit the tree without indentation.
            return JsonConvert.SerializeObject(jsonMessage);
        }

        public void LoadJSONData(string json)
        {
        }
    }
}
