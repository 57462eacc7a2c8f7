/*
 * Carries a plate id to and from a CONFIGURATIONUPDATEREQUEST XML document with a single PLATEID
 * element. Reading XML builds the document, and setting it parses one, silently ignoring any
 * error.
 */
using System;
using System.Xml;
using PayLTool;

namespace ca.renvolia.taxipay
{
    public class ConfigurationUpdateRequest
    {
        private string _plateId = string.Empty;

        public const string __XMLROOTNODENAME = "CONFIGURATIONUPDATEREQUEST";
        public string PlateId
        {
            get { return _plateId; }
            // Values are trimmed, so " AB12 " is stored as "AB12".
            set { _plateId = value.Trim(); }
        }

        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        private string GetXml()
        {
            XmlDocument XmlDoc = new XmlDocument();

            XmlDoc.AppendChild(XmlDoc.CreateElement(__XMLROOTNODENAME));    // /CONFIGURATIONUPDATEREQUEST
            XmlNode root = XmlDoc[__XMLROOTNODENAME];

            root.AppendChild(XmlDoc.CreateElement("PLATEID"));
            root["PLATEID"].InnerText = PlateId;

            return XmlDoc.InnerXml;
        }
        private void LoadXml(string xmlData)
        {
            try
            {
                XmlDocument XmlDoc = new XmlDocument();
                // With no resolver, the parser does not fetch external DTDs or entities named in
                // the input.
                XmlDoc.XmlResolver = null;
                XmlDoc.InnerXml = xmlData;
                // If the root has another name, root is null and the next line throws. The empty
                // catch then leaves PlateId unchanged.
                XmlNode root = XmlDoc[__XMLROOTNODENAME];

                if (root["PLATEID"] != null)
                {
                    PlateId = root["PLATEID"].InnerText;
                }
            }
            catch
            {
            }

        }

    }
}
