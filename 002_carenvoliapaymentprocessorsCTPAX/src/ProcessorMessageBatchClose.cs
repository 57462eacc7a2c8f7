/*
 * Builds the request body for closing a batch from five values inherited from ProcessorMessage,
 * and offers the same text as Base64 of its UTF-8 bytes. The base class's __JSON_KVPREQUESTFORMAT
 * controls the text of each key/value pair.
 */
using System;
using System.Text;

namespace ca.renvolia.paymentprocessors.CT.PAX
{
    public class ProcessorMessageBatchClose : ProcessorMessage
    {
        public string GetRequestMessage()
        {
            // The pairs are joined in a fixed order with no separator added here; any separator
            // must come from __JSON_KVPREQUESTFORMAT itself.
            string strData =
               string.Format(__JSON_KVPREQUESTFORMAT, "BatchNumber", this.BatchNumber) +
               string.Format(__JSON_KVPREQUESTFORMAT, "CompanyNumber", this.CompanyNumber) +
               string.Format(__JSON_KVPREQUESTFORMAT, "MerchantNumber", this.MerchantNumber) +
               string.Format(__JSON_KVPREQUESTFORMAT, "MerchantTerminalNumber", this.MerchantTerminalNumber) +
               string.Format(__JSON_KVPREQUESTFORMAT, "OperatorID", this.OperatorID);

            // TrimStart removes every leading '&', so if the format starts each pair with '&',
            // only the first pair loses it.
            strData = strData.TrimStart('&');

            return strData;
        }

        public string GetRequestMessageBase64()
        {
            // Calls GetRequestMessage again and returns the Base64 of its UTF-8 bytes, so it
            // always reflects the current field values.
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(GetRequestMessage()));
        }
    }
}
