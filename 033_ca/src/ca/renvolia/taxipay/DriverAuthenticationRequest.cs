/*
 * Holds a driver number and PIN and converts them to and from a DRIVERAUTHENTICATIONREQUEST
 * element through the XML property, which TaxiPayRequest splices into or lifts out of its
 * envelope. Both values are trimmed on assignment, blank values are left out of the XML, and
 * parsing overwrites only values whose element is present.
 */
using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    public class DriverAuthenticationRequest
    {
        #region XML_Root_Node_Name

        public const String __XMLROOTNODENAME = "DRIVERAUTHENTICATIONREQUEST";

        #endregion

        #region Class Variables

        private string _driverNumber = string.Empty; 
        /// <summary>
        /// Both fields start empty rather than null, so GetXml can test them without a null check.
        /// </summary>
        private string _driverPin    = string.Empty;

        
        #endregion

        #region Class Properties

        public string DriverNumber
        {
            get 
            { 
                return _driverNumber; 
            }
            set 
            { 
                _driverNumber = value.Trim(); 
            }
        }

        public string DriverPin
        {
            get
            {
                return _driverPin;
            }
            set
            {
                _driverPin = value.Trim();
            }
        }

        /// <summary>
        /// Each read builds a new string; each write merges parsed values into the current ones
        /// instead of resetting them.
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

        #region Methods

        /// <summary>
        /// When both values are blank this produces only the bare root element.
        /// </summary>
        private string GetXml()
        {
            
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];

            // DriverNumber
            if (!string.IsNullOrWhiteSpace(DriverNumber))
            {
                root.AppendChild(xmldoc.CreateElement("DRIVERNUMBER"));
                root["DRIVERNUMBER"].InnerText = DriverNumber.ToString();
            }
            // DriverPin
            if (!string.IsNullOrWhiteSpace(DriverPin))
            {
                root.AppendChild(xmldoc.CreateElement("DRIVERPIN"));
                root["DRIVERPIN"].InnerText = DriverPin.ToString();
            }
                
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Any exception, including malformed XML, is swallowed, and the object stays unchanged
        /// because parsing finishes before any property is set. The caller gets no signal that
        /// nothing was loaded.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            try
            {
                // Load the XML Data
                XmlDocument xmldoc = new XmlDocument();
                // Stops the parser from fetching external resources named in the message.
                xmldoc.XmlResolver = null;
                xmldoc.InnerXml = xmlData;


                // Reference to the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xmldoc[__XMLROOTNODENAME];

                // DriverNumber
                if (root["DRIVERNUMBER"] != null)
                    DriverNumber = root["DRIVERNUMBER"].InnerText;

                // DriverPin
                if (root["DRIVERPIN"] != null)
                    DriverPin = root["DRIVERPIN"].InnerText;
                
            }
            catch (Exception)
            {
            }
        }
        
        #endregion
    }
}
