using System;
using System.Xml;

namespace BeldeTra.classes
{
    /// <summary>
    /// The service's reply to a RenvoliaTransRequest: a TRANS element with the response tags
    /// (TCPClientReq's reply). Setting Xml parses it; a tag that is absent leaves its field as it was.
    /// </summary>
    public class RenvoliaTransResponse
    {
        public string PAYLinqTransId { get; set; } = string.Empty;
        public string TransRespCode { get; set; } = string.Empty;
        public string TransRespMsg { get; set; } = string.Empty;
        public string HostResponseMsg { get; set; } = string.Empty;
        public string ProviderTransID { get; set; } = string.Empty;
        public string ProcessedAmount { get; set; } = string.Empty;
        public string TipAmt { get; set; } = string.Empty;
        public string SurCharge { get; set; } = string.Empty;
        public string CustomerName { get; set; } = string.Empty;
        public string CustomerReceipt { get; set; } = string.Empty;
        public string CardEntryMode { get; set; } = string.Empty;
        public string CardNo { get; set; } = string.Empty;
        public string CardCode { get; set; } = string.Empty;

        /// <summary>
        /// Parses the reply; text that is not well-formed XML, or has no TRANS root, throws XmlException.
        /// </summary>
        public string Xml
        {
            set { LoadXml(value); }
        }

        private void LoadXml(string xmlData)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.XmlResolver = null;
            xDoc.LoadXml(xmlData);

            XmlNode node = xDoc[RenvoliaTransRequest.__XMLROOTNODENAME];
            if (node == null)
                throw new XmlException("TRANS root element missing from response");

            Func<string, string, string> read = (tag, current) => node[tag] != null ? node[tag].InnerText : current;
            PAYLinqTransId = read("PAYLinqTransId", PAYLinqTransId);
            TransRespCode = read("TransRespCode", TransRespCode);
            TransRespMsg = read("TransRespMsg", TransRespMsg);
            HostResponseMsg = read("HostResponseMsg", HostResponseMsg);
            ProviderTransID = read("ProviderTransID", ProviderTransID);
            ProcessedAmount = read("ProcessedAmount", ProcessedAmount);
            TipAmt = read("TipAmt", TipAmt);
            SurCharge = read("SurCharge", SurCharge);
            CustomerName = read("CustomerName", CustomerName);
            CustomerReceipt = read("CustomerReceipt", CustomerReceipt);
            CardEntryMode = read("cardentrymode", CardEntryMode);
            CardNo = read("CardNo", CardNo);
            CardCode = read("CardCode", CardCode);
        }
    }
}
