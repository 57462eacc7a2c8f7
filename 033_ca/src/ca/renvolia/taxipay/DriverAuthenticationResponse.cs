using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    /// <summary>
    /// Response to a driver sign-in, carrying the driver's identity plus a result code and message.
    /// </summary>
    public class DriverAuthenticationResponse
    {
        #region Enums

        /// <summary>
        /// Values go on the wire as their integers, so renumbering breaks messages already
        /// exchanged with the other side.
        /// </summary>
        public enum RESULTTYPES
        {
            UNDEFINED = 0,
            SUCCESS = 1,
            FAIL = 2,
            COMMUNICATIONERROR = 99
        }

        #endregion

        // DriverAuthenticationResponse Root Node Name
        public const string __XMLROOTNODENAME = "DRIVERAUTHENTICATIONRESPONSE";

        #region Class Variables

        private string _driverName                    = string.Empty;
        private string _driverNumber                  = string.Empty;

        /// <summary>
        /// UNDEFINED means no result was set; it is never written to XML, so it also stands for a
        /// missing RESULT element.
        /// </summary>
        private RESULTTYPES _result                   = RESULTTYPES.UNDEFINED;
        private string _resultMessage                 = string.Empty;
        #endregion

        #region Class Properties

        /// <summary>
        /// Gets or sets the driver's name
        /// </summary>
        public string DriverName
        {
            get
            {
                return _driverName;
            }
            set
            {
                _driverName = value.Trim();
            }
        }

        /// <summary>
        /// Gets or sets the driver number
        /// </summary>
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

        /// <summary>
        /// Gets or sets the result of the request
        /// </summary>
        public RESULTTYPES Result
        {
            get
            {
                return _result;
            }
            set
            {
                _result = value;
            }
        }

        /// <summary>
        /// Gets or sets the result message of the request
        /// </summary>
        public string ResultMessage
        {
            get { return _resultMessage; }
            set 
            {
                _resultMessage = value.Trim(); 
            }
        }

        /// <summary>
        /// Gets or sets the XML that defines the class properties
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
        /// Gets the class properties into an XML string
        /// </summary>
        /// <returns>an XML string representing the object's class properties</returns>
        private string GetXml()
        {
            // Create the container for the data
            XmlDocument xmldoc = new XmlDocument();

            // Add the DriverAuthenticationResponse Root Node
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];

            // DriverName
            if (!string.IsNullOrWhiteSpace(DriverName))
            {
                root.AppendChild(xmldoc.CreateElement("DRIVERNAME"));
                root["DRIVERNAME"].InnerText = DriverName;
            }

            // DriverNumber
            if (!string.IsNullOrWhiteSpace(DriverNumber))
            {
                root.AppendChild(xmldoc.CreateElement("DRIVERNUMBER"));
                root["DRIVERNUMBER"].InnerText = DriverNumber;
            }
            // Result
            if (Result != RESULTTYPES.UNDEFINED)
            {
                // The result is written as its number, e.g. FAIL becomes "2", not the enum name.
                root.AppendChild(xmldoc.CreateElement("RESULT"));
                root["RESULT"].InnerText = ((int)Result).ToString();
            }
            // ResultMessage
            if (!string.IsNullOrWhiteSpace(ResultMessage))
            {
                root.AppendChild(xmldoc.CreateElement("RESULTMESSAGE"));
                root["RESULTMESSAGE"].InnerText = ResultMessage;
            }
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Loads the XML into object's class properties
        /// </summary>
        /// <param name="xmlData">the XML Data that represents the object's class properties</param>
        private void LoadXml(string xmlData)
        {
            // Any parse failure is swallowed; the caller cannot tell a bad message from an empty
            // one except by checking the fields.
            try
            {
                // Load the XML Data
                XmlDocument xmldoc = new XmlDocument();
                // A null resolver stops the parser fetching external entities or DTDs named in the
                // input.
                xmldoc.XmlResolver = null;
                xmldoc.InnerXml = xmlData;

                // Reference to the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;
                
                XmlNode root = xmldoc[__XMLROOTNODENAME];

                // DriverName
                if (root["DRIVERNAME"] != null)
                    DriverName = root["DRIVERNAME"].InnerText;

                // DriverNumber
                if (root["DRIVERNUMBER"] != null)
                    DriverNumber = root["DRIVERNUMBER"].InnerText;
                // Result
                if (root["RESULT"] != null)
                {
                    // A RESULT that is not a number leaves 0, so it loads as UNDEFINED; a number
                    // with no enum member, e.g. 7, is cast through unchanged.
                    int tempInt = 0;
                    int.TryParse(root["RESULT"].InnerText, out tempInt);
                    Result = (RESULTTYPES)tempInt;

                }
                // ResultMessage
                if (root["RESULTMESSAGE"] != null)
                    ResultMessage = root["RESULTMESSAGE"].InnerText;
            }
            catch (Exception)
            {
            }
        }

        #endregion

    }
}
