/*
 * Converts a configuration-update command, made of an action plus an optional terminal IP address
 * and pairing code, to and from a small XML document. The document's root element is named by
 * __XMLROOTNODENAME. Reading the XML property serializes the current fields. Assigning the
 * property parses the string and copies in only the elements that are present.
 */
using System;
using System.Xml;

namespace ZenbeVia
{
    public class RenvoliaConfigurationUpdate
    {
        public static string __XMLROOTNODENAME = "RenvoliaConfigurationUpdate";
        /// <summary>
        /// Actions are serialized as their integer values, so these numbers are what appears in the
        /// XML.
        /// </summary>
        public enum ACTION { UNKNOWN = 0, TerminalPairingCodeUpdate = 1, UpdatePairingCode = 2, ClearPairingCodes = 3 };

        public ACTION Action;
        public string TerminalIpAddress = string.Empty;
        public string TerminalPairingCode = string.Empty;

        #region Serialize / Deserialize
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

        private string GetXml()
        {
            XmlDocument doc = new XmlDocument();

            doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("Action"));
            doc[__XMLROOTNODENAME]["Action"].InnerText = ((int)this.Action).ToString();
            // Blank or whitespace-only values are left out entirely. When such XML is loaded,
            // LoadXml keeps whatever the target object already held for those fields.
            if (!string.IsNullOrWhiteSpace(this.TerminalIpAddress))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TerminalIpAddress"));
                doc[__XMLROOTNODENAME]["TerminalIpAddress"].InnerText = this.TerminalIpAddress;
            }

            if (!string.IsNullOrWhiteSpace(this.TerminalPairingCode))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TerminalPairingCode"));
                doc[__XMLROOTNODENAME]["TerminalPairingCode"].InnerText = this.TerminalPairingCode;
            }

            return doc.InnerXml;
        }

        private void LoadXml(string xml)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver set, DTDs or external entities referenced in the input are not
                // fetched.
                doc.XmlResolver = null;

                doc.InnerXml = xml;

                // If the root is missing or named differently, the method returns with every field
                // unchanged and reports no error.
                if (doc[__XMLROOTNODENAME] == null) { return; }

                if (doc[__XMLROOTNODENAME]["Action"] != null)
                {
                    // Non-numeric text throws here. The catch below swallows the exception, so the
                    // remaining fields are never read. Any integer is accepted, even one that no
                    // ACTION member defines.
                    this.Action = (ACTION)Convert.ToInt32(doc[__XMLROOTNODENAME]["Action"].InnerText);
                }
                if (doc[__XMLROOTNODENAME]["TerminalIpAddress"] != null)
                {
                    this.TerminalIpAddress = doc[__XMLROOTNODENAME]["TerminalIpAddress"].InnerText;
                }
                if (doc[__XMLROOTNODENAME]["TerminalPairingCode"] != null)
                {
                    this.TerminalPairingCode = doc[__XMLROOTNODENAME]["TerminalPairingCode"].InnerText;
                }
            }
            catch { }
        }
        #endregion
    }
}
