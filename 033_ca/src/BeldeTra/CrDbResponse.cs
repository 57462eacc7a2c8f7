/*
 * Carries the values of a card transaction response as settable properties and turns them into an
 * XML string. Reading the XML property calls GetXml, which builds a new XmlDocument on every read,
 * so the text matches the property values at that moment. Assigning the XML property passes the
 * string to LoadXml. Numbers and dates are formatted only when the XML is built.
 */
using System;
using System.Xml;

namespace BeldeTra
{
    public class CrDbResponse
    {
        /// <summary>
        /// GetXml uses this name both to create the root element and to find that root again
        /// through the document indexer before every append.
        /// </summary>
        public const string __XMLROOTNODENAME = "RespInfo";

        public string Account { get; set; }
        public double Amount { get; set; }
        public double CardBalance { get; set; }
        public string CardCode { get; set; }
        public string CardEntryMode { get; set; }
        public DateTime CardExpirationDate { get; set; }
        public string CardNumber { get; set; }
        public string CustomerEndorsement { get; set; }
        public string CustomerLanguage { get; set; }
        public string EmvName { get; set; }
        public string EmvTvr { get; set; }
        public string EmvTsi { get; set; }
        public string Footer { get; set; }
        public string Header { get; set; }
        public string InvoiceNumber { get; set; }
        public string MenuChoice { get; set; }
        public string MerchantEndorsement { get; set; }
        public string MessageIdentifier { get; set; }
        public string MimeType { get; set; }
        public string ProviderTransactionId { get; set; }
        public string ResponseCode { get; set; }
        public string Signature { get; set; }
        public string TerminalReceipt { get; set; }
        public double TipAmount { get; set; }
        public string Token { get; set; }
        public string TokenExp { get; set; }
        public string Trace { get; set; }
        public DateTime TransactionDate { get; set; }
        public string Verbiage { get; set; }

        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        internal string GetXml()
        {
            var xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            // The helper closes over xmlDoc so each element is created by the same document it is
            // appended to; AppendChild rejects nodes created by a different XmlDocument.
            Func<string, string, XmlNode> getNewXmlNode = (nodeName, value) =>
            {
                XmlNode n = xmlDoc.CreateElement(nodeName);
                n.InnerText = value;
                return n;
            };

            // Children are appended in this fixed order, which is the order they have in the
            // output; XmlDocument escapes characters such as & and < in InnerText when it writes
            // the text.
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Account", Account));
            // double.ToString() uses the current culture, so an Amount of 12.5 is written as 12.5
            // or as 12,5 depending on the thread's culture.
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Amount", Amount.ToString())); 
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CardBalance", CardBalance.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CardCode", CardCode));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CardEntryMode", CardEntryMode));
            // Only the date part is written and the time of day is dropped; the '/' in a custom
            // format is the current culture's date separator, not a fixed slash.
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CardExpirationDate", CardExpirationDate.ToString("MM/dd/yyyy")));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CardNumber", CardNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CustomerEndorsement", CustomerEndorsement));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("CustomerLanguage", CustomerLanguage));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("EmvName", EmvName));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("EmvTvr", EmvTvr));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("EmvTsi", EmvTsi)); 
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Footer", Footer)); 
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Header", Header)); 
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("InvoiceNumber", InvoiceNumber));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("MenuChoice", MenuChoice));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("MerchantEndorsement", MerchantEndorsement));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("MessageIdentifier", MessageIdentifier));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("MimeType", MimeType));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("ProviderTransactionId", ProviderTransactionId));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("ResponseCode", ResponseCode));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Signature", Signature));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("TerminalReceipt", TerminalReceipt));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("TipAmount", TipAmount.ToString()));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Token", Token));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("TokenExp", TokenExp));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Trace", Trace));
            // Same date-only format as CardExpirationDate, so the time of the transaction does not
            // appear in the XML.
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("TransactionDate", TransactionDate.ToString("MM/dd/yyyy")));
            xmlDoc[__XMLROOTNODENAME].AppendChild(getNewXmlNode("Verbiage", Verbiage));

            // InnerXml returns the root element and its children with no XML declaration in front.
            return xmlDoc.InnerXml;
        }

        internal void LoadXml(string xml)
        {
            try
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xml;
            }
            catch (Exception)
            {
            }
        }

    }
}
