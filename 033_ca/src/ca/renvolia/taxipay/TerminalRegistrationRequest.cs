/*
 * Holds the activation code, IMEI and terminal IP sent when a terminal registers, and converts
 * them to and from a TERMINALREGISTRATIONREQUEST element through the XML property. Values are
 * trimmed on assignment, blank ones are omitted when writing, and reading fills only the values
 * whose element is present.
 */
using System;
using System.Xml;


namespace ca.renvolia.taxipay
{
    public class TerminalRegistrationRequest
    {
        #region XML_Root_Node_Name

        public const String __XMLROOTNODENAME = "TERMINALREGISTRATIONREQUEST";

        #endregion

        #region Fields

        /// <summary>
        /// All three start empty rather than null, so GetXml can test them safely and omits them
        /// until they are set.
        /// </summary>
        private string _activationCode  = string.Empty;
        private string _imei            = string.Empty;
        private string _terminalIp      = string.Empty;
        #endregion

        #region Properties

        public string ActivationCode
        {
            get 
            { 
                return _activationCode; 
            }
            set 
            {
                _activationCode = value.Trim(); 
            }
        }

        public string IMEI
        {
            get { return _imei; }
            // Trim needs a non-null value; assigning null throws NullReferenceException.
            set { _imei = value.Trim(); }
        }

        public string TerminalIp
        {
            get
            {
                return _terminalIp;
            }
            set
            {
                _terminalIp = value.Trim();
            }
        }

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

        #region Methods

        /// <summary>
        /// Writes IMEI, ACTIVATIONCODE and TERMINALIP in that order. LoadXml looks each element up
        /// by name, so order does not matter when reading back. With IMEI "123" and a blank
        /// activation code, the result holds IMEI and, if set, TERMINALIP.
        /// </summary>
        private string GetXml()
        {
            
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];

            // IMEI
            if (!string.IsNullOrWhiteSpace(IMEI))
            {
                root.AppendChild(xmldoc.CreateElement("IMEI"));
                root["IMEI"].InnerText = IMEI;
            }
            // ActivationCode
            if (!string.IsNullOrWhiteSpace(ActivationCode))
            {
                root.AppendChild(xmldoc.CreateElement("ACTIVATIONCODE"));
                root["ACTIVATIONCODE"].InnerText = ActivationCode;
            }
            // TerminalIp
            if (!string.IsNullOrWhiteSpace(TerminalIp))
            {
                root.AppendChild(xmldoc.CreateElement("TERMINALIP"));
                root["TERMINALIP"].InnerText = TerminalIp.ToString();
            }
                
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Swallows every exception, so malformed input leaves all three values unchanged without
        /// telling the caller. If an element name repeats, only its first occurrence is read.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            try
            {
                // Load the XML Data
                XmlDocument xmldoc = new XmlDocument();
                // Disables resolution of external resources referenced by the message.
                xmldoc.XmlResolver = null;
                xmldoc.InnerXml = xmlData;


                // Reference to the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xmldoc[__XMLROOTNODENAME];


                // ActivationCode
                if (root["ACTIVATIONCODE"] != null)
                    ActivationCode = root["ACTIVATIONCODE"].InnerText;

                // IMEI
                if (root["IMEI"] != null)
                    IMEI = root["IMEI"].InnerText;

                // TerminalIp
                if (root["TERMINALIP"] != null)
                    TerminalIp = root["TERMINALIP"].InnerText;
            }
            catch (Exception)
            {
            }
        }

        #endregion
    }
}
