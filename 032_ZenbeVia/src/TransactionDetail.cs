/*
 * Holds the fields of one transaction and turns them into an XML string and back through the
 * XmlData property. Reading XmlData builds a TransactionDetail root element with one child element
 * per field, in a fixed order. Assigning XmlData parses such a string and copies the text of each
 * child element back into the matching field.
 */
namespace ZenbeVia
{
    using System;
    using System.Xml;

    public class TransactionDetail
    {
        public int Amount = 0;
        public string AuthCode = string.Empty;
        public string CardNumber = string.Empty;
        public string CardType = string.Empty;
        public string Location = string.Empty;
        public string Register = string.Empty;
        public string Result = string.Empty;
        public string TransDate = string.Empty;
        public string TransTime = string.Empty;
        public string TransType = string.Empty;

        /// <summary>
        /// The getter builds a new string from the current fields on every read. The setter changes
        /// only the fields whose element text is not blank, so any other field keeps its earlier
        /// value.
        /// </summary>
        public string XmlData
        {
            get { return this.GetXmlData(); }
            set { this.LoadXmlData(value); }
        }

        private string GetXmlData()
        {
            // root node
            XmlDocument xmlDoc = new XmlDocument();
            XmlElement rootNode = xmlDoc.CreateElement("TransactionDetail");
            xmlDoc.AppendChild(rootNode);

            // corresponding amount node
            XmlElement TransDetNode = xmlDoc["TransactionDetail"];
            TransDetNode.AppendChild(xmlDoc.CreateElement("Amount"));
            // Amount is written in decimal form; for example, 1250 becomes "1250".
            TransDetNode["Amount"].InnerText = this.Amount.ToString();

            TransDetNode.AppendChild(xmlDoc.CreateElement("AuthCode"));
            TransDetNode["AuthCode"].InnerText = this.AuthCode;

            TransDetNode.AppendChild(xmlDoc.CreateElement("CardNumber"));
            TransDetNode["CardNumber"].InnerText = this.CardNumber;

            TransDetNode.AppendChild(xmlDoc.CreateElement("CardType"));
            TransDetNode["CardType"].InnerText = this.CardType;

            TransDetNode.AppendChild(xmlDoc.CreateElement("Location"));
            TransDetNode["Location"].InnerText = this.Location; 

            TransDetNode.AppendChild(xmlDoc.CreateElement("Register"));
            TransDetNode["Register"].InnerText = this.Register;

            TransDetNode.AppendChild(xmlDoc.CreateElement("Result"));
            TransDetNode["Result"].InnerText = this.Result;

            TransDetNode.AppendChild(xmlDoc.CreateElement("TransDate"));
            TransDetNode["TransDate"].InnerText = this.TransDate;

            TransDetNode.AppendChild(xmlDoc.CreateElement("TransTime"));
            TransDetNode["TransTime"].InnerText = this.TransTime;

            TransDetNode.AppendChild(xmlDoc.CreateElement("TransType"));
            TransDetNode["TransType"].InnerText = this.TransType;

            // InnerXml holds the markup with no XML declaration, e.g.
            // "<TransactionDetail><Amount>0</Amount>...</TransactionDetail>".
            return xmlDoc.InnerXml;
        }

        private void LoadXmlData(string xmlData)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver set, XmlDocument does not fetch external DTDs or entities while
                // it parses.
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xmlData;

                // If the root or any of the ten child elements is missing, the indexer returns
                // null and reading InnerText throws. Fields copied before that point keep their
                // new values, so a failure can leave the object only partly updated.
                XmlNode TransDetNode = xmlDoc["TransactionDetail"];

                if (!string.IsNullOrWhiteSpace(TransDetNode["Amount"].InnerText))
                    this.Amount = Convert.ToInt32(TransDetNode["Amount"].InnerText);

                if (!string.IsNullOrWhiteSpace(TransDetNode["AuthCode"].InnerText))
                    this.AuthCode = TransDetNode["AuthCode"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["CardNumber"].InnerText))
                    this.CardNumber = TransDetNode["CardNumber"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["CardType"].InnerText))
                    this.CardType = TransDetNode["CardType"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["Location"].InnerText))
                    this.Location = TransDetNode["Location"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["Register"].InnerText))
                    this.Register = TransDetNode["Register"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["Result"].InnerText))
                    this.Result = TransDetNode["Result"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["TransDate"].InnerText))
                    this.TransDate = TransDetNode["TransDate"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["TransTime"].InnerText))
                    this.TransTime = TransDetNode["TransTime"].InnerText;

                if (!string.IsNullOrWhiteSpace(TransDetNode["TransType"].InnerText))
                    this.TransType = TransDetNode["TransType"].InnerText;

            }
            catch
            {
                // The exception is rethrown unchanged, so it reaches whoever assigned XmlData.
                throw;
            }
        }
    }
}
