/*
 * Maps a table-pay request message between JSON text and public fields. Setting JSONData parses
 * the text through LoadJSONData, which fills the header fields, splits the combined data.tableId
 * into TableId and CheckId, and copies server, track and payment details into the fields and into
 * the nested Check and Payment objects. Reading JSONData runs GetJSONData, which builds a fresh
 * JSON object from the current field values. The two directions differ: the writer emits only the
 * header, the session, data.tableId and data.server, while the reader also takes check and payment
 * data.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;

namespace Move5000
{
    class FendazoTablePayRequest
    {
        /// <summary>
        /// Of this object, only CheckId and TableId are set here, and only when the incoming data
        /// contains a check element.
        /// </summary>
        public Move5000.MessageElements.Check              Check = new MessageElements.Check();
        /// <summary>
        /// Each read serializes anew and each write re-parses, so the value read back is rebuilt
        /// from the fields rather than being the text that was set.
        /// </summary>
        public string                                      JSONData    { get { return GetJSONData(); } set { LoadJSONData(value); } }

        public string                                      TerminalId  = string.Empty;
        public string                                      MerchantId  = string.Empty;
        public string                                      ApiVersion = string.Empty;
        public string                                      Password = string.Empty;
        public string                                      RequestId = string.Empty;
        public string                                      RequestTimestamp = string.Empty;
        public string                                      Action = string.Empty;
        public string                                      Server = string.Empty;
        public string                                      ServerId = string.Empty;

        /// <summary>
        /// Holds the part of the incoming tableId before the first hyphen, or the whole value when
        /// there is no hyphen.
        /// </summary>
        public string                                      TableId = string.Empty;
        public string                                      CheckId = string.Empty;

        public string                                      Session = string.Empty;
        public string                                      Track1 = string.Empty;
        public string                                      Track2 = string.Empty;
        public string                                      Track3 = string.Empty;

        public MessageElements.Payment                     Payment = new MessageElements.Payment();

        public FendazoTablePayRequest()
        {}

        /// <summary>
        /// A null or whitespace jsonData leaves every field at its default because LoadJSONData
        /// returns early.
        /// </summary>
        public FendazoTablePayRequest(string jsonData) 
            : this()
        {
            JSONData = jsonData;
        }

        private string GetJSONData()
        {
            JObject tpRequest = new JObject();
            tpRequest.Add(new JProperty("terminalId"        , TerminalId));
            tpRequest.Add(new JProperty("merchantId"        , MerchantId));
            tpRequest.Add(new JProperty("apiVersion"        , ApiVersion));
            tpRequest.Add(new JProperty("password"          , Password));
            tpRequest.Add(new JProperty("requestId"         , RequestId));
            tpRequest.Add(new JProperty("requestTimestamp"  , RequestTimestamp));
            tpRequest.Add(new JProperty("action"            , Action));
            
            // The session property is written only when Session has non-whitespace text, so a
            // blank session is omitted rather than sent empty.
            if(!string.IsNullOrWhiteSpace(Session))
                tpRequest.Add(new JProperty("session"           , Session));

            // Builds data as a server object holding serverId and trackData with track1 to track3,
            // plus tableId; TableId is written as stored, without CheckId joined back onto it.
            tpRequest.Add(new JProperty("data", new JObject()));

            ((JObject)(tpRequest["data"])).Add(new JProperty("server", new JObject()));
            ((JObject)(tpRequest["data"])).Add(new JProperty("tableId", this.TableId));

            ((JObject)(tpRequest["data"]["server"])).Add(new JProperty("serverId", this.ServerId));

            ((JObject)(tpRequest["data"]["server"])).Add(new JProperty("trackData",
                new JObject(new JProperty("track1", Track1), new JProperty("track2", Track2), new JProperty("track3", Track3))));

            // JObject.ToString produces indented JSON text.
            return tpRequest.ToString();
        }

        private void LoadJSONData(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
                return;

            // The cast requires the top-level JSON value to be an object. Every header field is
            // overwritten, with missing properties becoming empty strings, so values from an
            // earlier load do not survive.
            JObject tpRequest = (JObject)JsonConvert.DeserializeObject(json);
            Action = (string)(tpRequest.GetValue("action") ?? string.Empty);
            TerminalId = (string)(tpRequest.GetValue("terminalId") ?? string.Empty);
            MerchantId = (string)(tpRequest.GetValue("merchantId") ?? string.Empty);
            ApiVersion = (string)(tpRequest.GetValue("apiVersion") ?? string.Empty);
            Password = (string)(tpRequest.GetValue("password") ?? string.Empty);
            RequestId = (string)(tpRequest.GetValue("requestId") ?? string.Empty);
            RequestTimestamp = (string)(tpRequest.GetValue("requestTimestamp") ?? string.Empty);
            Session = (string)(tpRequest.GetValue("session") ?? string.Empty);

            if (tpRequest.ContainsKey("data"))
            {
                JObject tpData = (JObject)(tpRequest["data"]);

                // Server and ServerId both end up holding data.server.serverId; ServerId is
                // assigned again below when server has child values.
                if (tpData.ContainsKey("server"))
                    Server = (string)(((JObject)tpData["server"]).GetValue("serverId") ?? string.Empty);

                if (tpData.ContainsKey("tableId"))
                {
                    // Any exception during the split is swallowed, leaving TableId and CheckId at
                    // whatever they held when it was thrown.
                    try
                    {
                        TableId = ExtractTableId((string)(tpData.GetValue("tableId") ?? string.Empty));
                        CheckId = ExtractCheckId((string)(tpData.GetValue("tableId") ?? string.Empty));
                    }
                    catch(Exception)
                    {}
                }

                // Runs after the tableId block, so data.check.tableId takes precedence and
                // overwrites both identifiers, which are then mirrored into Check.
                if (tpData.ContainsKey("check"))
                {
                    CheckId = ExtractCheckId((string)(((JObject)tpData["check"]).GetValue("tableId") ?? string.Empty));
                    TableId = ExtractTableId((string)(((JObject)tpData["check"]).GetValue("tableId") ?? string.Empty));

                    Check.CheckId = CheckId;
                    Check.TableId = TableId;
                }

                if (tpData.ContainsKey("server") && tpData["server"].HasValues)
                {
                    ServerId = (string)(tpData["server"]["serverId"] ?? string.Empty);

                    if (tpData["server"]["trackData"] != null)
                    {
                        Track1 = (string)(tpData["server"]["trackData"]["track1"] ?? string.Empty);
                        Track2 = (string)(tpData["server"]["trackData"]["track2"] ?? string.Empty);
                        Track3 = (string)(tpData["server"]["trackData"]["track3"] ?? string.Empty);
                    }
                }

                if (tpData.ContainsKey("payment"))
                {
                    // The int casts read integer JSON values, and a missing property falls back to
                    // 0 or an empty string. Card fields are touched only when payment.card exists;
                    // otherwise they keep their prior values.
                    Payment.PaidAmount = (int)(((JObject)tpData["payment"]).GetValue("paidAmount") ?? 0);
                    Payment.TenderType = (string)(((JObject)tpData["payment"]).GetValue("tenderType") ?? string.Empty);
                    Payment.TipAmount  = (int)(((JObject)tpData["payment"]).GetValue("tipAmount") ?? 0);

                    if(((JObject)tpData["payment"]).ContainsKey("card"))
                    {
                        Payment.Card.AuthNumber = (string)(((JObject)tpData["payment"]["card"]).GetValue("authNumber") ?? string.Empty);
                        Payment.Card.CardType   = (string)(((JObject)tpData["payment"]["card"]).GetValue("cardType") ?? string.Empty);
                        Payment.Card.LastDigits = (string)(((JObject)tpData["payment"]["card"]).GetValue("lastDigits") ?? string.Empty);
                        Payment.Card.ReferenceNumber = (string)(((JObject)tpData["payment"]["card"]).GetValue("referenceNumber") ?? string.Empty);
                    }
                }            
            }
        }

        /// <summary>
        /// If CheckId - we only have a CheckID & TableID combined JSON elements for tableId & checkId
        /// </summary>
        /// <param name="checkId"></param>
        /// <returns></returns>
        private string ExtractCheckId(string checkId)
        {
            // Returns the text after the first hyphen: "12-34" gives "34", "1-2-3" gives "2-3",
            // and "12" with no hyphen is returned unchanged.
            if (checkId.Contains("-"))
                return checkId.Substring(checkId.IndexOf("-") + 1);

            return checkId;
        }

        /// <summary>
        /// If CheckId - we only have a CheckID & TableID combined JSON elements for tableId & checkId
        /// </summary>
        /// <param name="tableId"></param>
        /// <returns></returns>
        private string ExtractTableId(string tableId)
        {
            // Returns the text before the first hyphen: "12-34" gives "12", "-34" gives an empty
            // string, and a value without a hyphen is returned whole.
            if (tableId.Contains("-"))
                return tableId.Substring(0, tableId.IndexOf("-"));

            return tableId;
        }
    }
}
