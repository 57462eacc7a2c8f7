using System;
using System.Xml;

namespace ca.renvolia.UNIO
{
    /// <summary>
    /// refine service request to TablePay
    /// </summary>
    public class TablePayTransactionParameters
    {
        #region Public Properties
        /// <summary>
        /// represents the receipt number of the sale
        /// </summary>
        public String Check
        {
            get
            {
                return _check;
            }
            set
            {
                _check = value;
            }
        }

        /// <summary>
        /// represents the server number of the sale
        /// </summary>
        public String Server
        {
            get
            {
                return _server;
            }
            set
            {
                _server = value;
            }
        }

        /// <summary>
        /// represents the table number of the sale
        /// </summary>
        public String Table
        {
            get
            {
                return _table;
            }
            set
            {
                _table = value;
            }
        }

        /// <summary>
        /// returns xml notation for the TablePayTransactionParameters object
        /// </summary>
        public string XML
        {
            get
            {
                return GetXml();
            }
            set
            {
                LoadXml(value);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// serializes this object in XML format
        /// </summary>
        /// <returns></returns>
        private string GetXml()
        {
            var xd = new XmlDocument();

            xd.AppendChild(xd.CreateElement(__XMLROOTNODENAME));

            // Blank values are left out, so a round trip turns whitespace into an empty string.
            if (!string.IsNullOrWhiteSpace(Check))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("CHECK"));
                // Elements are looked up by name, so each one must appear only once.
                xd[__XMLROOTNODENAME]["CHECK"].InnerText = Check.ToString();
            }

            if (!string.IsNullOrWhiteSpace(Server))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("SERVER"));
                xd[__XMLROOTNODENAME]["SERVER"].InnerText = Server.ToString();
            }

            if (!string.IsNullOrWhiteSpace(Table))
            {
                xd[__XMLROOTNODENAME].AppendChild(xd.CreateElement("TABLE"));
                xd[__XMLROOTNODENAME]["TABLE"].InnerText = Table.ToString();
            }

            return xd.InnerXml;
        }

        /// <summary>
        /// deserializes XML stream and instantiates instance of this object
        /// </summary>
        /// <param name="xmlData"></param>
        /// <returns></returns>
        private void LoadXml(String xmlData)
        {
            try
            {
                var xd = new XmlDocument();

                // Disables external resolution before InnerXml is set, which parses the text.
                xd.XmlResolver = null;
                xd.InnerXml = xmlData;
                
                // A missing root leaves every field unchanged.
                if (xd[__XMLROOTNODENAME] == null)
                    return;
                
                // Fields are only overwritten when their element is present, so loading into an
                // existing instance keeps the old values for missing elements.
                if (xd[__XMLROOTNODENAME]["CHECK"] != null)
                {
                    _check = xd[__XMLROOTNODENAME]["CHECK"].InnerText;
                }
                if (xd[__XMLROOTNODENAME]["SERVER"] != null)
                {
                    _server = xd[__XMLROOTNODENAME]["SERVER"].InnerText;
                }
                if (xd[__XMLROOTNODENAME]["TABLE"] != null)
                {
                    _table = xd[__XMLROOTNODENAME]["TABLE"].InnerText;
                }
            }
            catch (Exception) // well lets not bomb if we cant parse the XML - we'll reply with error message instead
            {
            }
        }
        #endregion

        #region Variables and Constants

        /// <summary>
        /// The parent request finds this block by the same name, so the two must match.
        /// </summary>
        public const string __XMLROOTNODENAME = "TABLEPAYTRANSACTIONPARAMETERS";

        private string _check = string.Empty,
                       _server = string.Empty,
                       _table = string.Empty;
        #endregion
    }
}
