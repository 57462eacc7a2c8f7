/*
 * Holds a get-tables response and converts it to and from JSON. GetJSONData writes the header
 * fields, an optional session and a data.tables array built from the Tables list, giving each
 * table's id, name and two integer amounts. LoadJSONData fills the same fields from a parsed
 * document and appends one Table per array entry.
 */
using Fendazo5000.Properties;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace Move5000
{
    public class GetTablesResponse
    {
        /// <summary>
        /// A nested row type separate from MessageElements.Table; it carries only the identifiers
        /// and the two amounts that appear in the tables array.
        /// </summary>
        public class Table
        {
            public int                          TableRemainingAmount;
            public int                          TableTotalAmount;

            public string                       TableId         = string.Empty;
            public string                       TableName       = string.Empty;

            public Table()
            { }
        }

        /// <summary>
        /// GetJSONData writes the configCode literal directly, so changing this field does not
        /// change the emitted value.
        /// </summary>
        public string                           ConfigCode          = "C000107SI";
        public string                           JSONData            { get { return GetJSONData(); } set { LoadJSONData(value); } }
        public string                           MerchantId          = string.Empty;
        public string                           RequestId           = string.Empty;
        public string                           ResponseTimestamp   = string.Empty;
        public string                           Session             = string.Empty;
        public string                           Status              = string.Empty;
        public string                           StatusDesc          = string.Empty;
        public List<Table>                      Tables              = new List<Table>();
        public string                           TerminalId          = string.Empty;  

        #region Methods        
        public string GetJSONData()
        {
            JObject tpResponse = new JObject();
            tpResponse.Add(new JProperty("terminalId"           , TerminalId));
            tpResponse.Add(new JProperty("merchantId"           , MerchantId));
            tpResponse.Add(new JProperty("configCode"           , "C000107SI"));
            tpResponse.Add(new JProperty("requestId"            , RequestId));
            tpResponse.Add(new JProperty("responseTimestamp"    , ResponseTimestamp));

            // A blank Session is left out of the output entirely.
            if(!string.IsNullOrWhiteSpace(Session))
                tpResponse.Add(new JProperty("session"              , Session));

            tpResponse.Add(new JProperty("status"               , Status));
            tpResponse.Add(new JProperty("statusDesc"           , StatusDesc));            

            tpResponse.Add(new JProperty("data", new JObject()));

            ((JObject)(tpResponse["data"])).Add(new JProperty("tables", new JArray()));

            // Tables are written in list order; an empty list yields an empty tables array rather
            // than no property.
            foreach(Table table in Tables)
            {
                ((JArray)(tpResponse["data"]["tables"])).Add(new JObject
                    (new JProperty("tableId", table.TableId),
                    new JProperty("tableName", table.TableName),
                    new JProperty("tableTotalAmount", table.TableTotalAmount),
                    new JProperty("tableRemainingAmount", table.TableRemainingAmount)));
            }

            // SerializeObject on a JObject gives compact, unindented JSON.
            return JsonConvert.SerializeObject(tpResponse);
        }

        public void LoadJSONData(string json)
        {
            // The document parsed is the embedded getTablesResponse resource, not the json
            // argument, so every load yields the same content whatever is passed in.
            JObject tpResponse = (JObject)JsonConvert.DeserializeObject (Resources.getTablesResponse);

            TerminalId          = (string)(tpResponse.GetValue("terminalId") ?? string.Empty);
            MerchantId          = (string)(tpResponse.GetValue("merchantId") ?? string.Empty);
            RequestId           = (string)(tpResponse.GetValue("requestId") ?? string.Empty);
            // ResponseTimestamp is taken from the requestTimestamp property; Session and
            // configCode are not read.
            ResponseTimestamp   = (string)(tpResponse.GetValue("requestTimestamp") ?? string.Empty);
            Status              = (string)(tpResponse.GetValue("status") ?? string.Empty);
            StatusDesc          = (string)(tpResponse.GetValue("statusDesc") ?? string.Empty);

            // Tables is appended to and never cleared here, so loading twice into the same
            // instance repeats every row.
            if (tpResponse.ContainsKey("data") && tpResponse["data"].HasValues && tpResponse["data"]["tables"].HasValues)
            {
                foreach (JObject jobj in (JArray)tpResponse["data"]["tables"])
                {
                    Table                   table = new Table();
                    table.TableId           = jobj["tableId"].ToString();
                    table.TableName         = jobj["tableName"].ToString();
                    int                     val = 0;
                    
                    // Amounts are parsed from the token text; a fractional or non-numeric value
                    // fails TryParse and leaves the amount at 0, so "12.50" stays 0 while "1250"
                    // becomes 1250.
                    if(int.TryParse(jobj["tableRemainingAmount"].ToString(), out val))
                        table.TableRemainingAmount = val;

                    if(int.TryParse(jobj["tableTotalAmount"].ToString(), out val))
                        table.TableTotalAmount = val;

                    Tables.Add(table);
                }              
            }
        }
        #endregion
    }
}
