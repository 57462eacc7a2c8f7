using System;
using System.Linq;
using System.Xml;
using ca.renvolia.taxipay;

namespace ca.renvolia.TaxiPayCore.Messaging
{
    /// <summary>
    /// Envelope returned to a terminal: client id plus one inner response. Success and
    /// ResultMessage are taken from whichever inner response exists.
    /// </summary>
    public class TaxiPayResponse
    {
        #region XML_Root_Node_Name

        // TaxiPayResponse Root Node Name
        public const string __XMLROOTNODENAME = "TAXIPAYRESPONSE";

        #endregion

        #region Class Variables

        /* Class data members */
        private string _clientId                                   = string.Empty;
        /// <summary>
        /// Never read or written by the XML methods, so it is not carried in the message.
        /// </summary>
        private bool _communicationError                           = false;
        private ConfigurationUpdateResponse _configurationUpdate   = null;
        private DriverAuthenticationResponse _driverAuthentication = null;
        private TerminalRegistrationResponse _terminalRegistration = null;
        private TripValidationResponse _tripValidation             = null;
        
        #endregion

        #region Class Properties

        /// <summary>
        /// Gets or sets the client id of the TaxiPay transaction
        /// </summary>
        public string ClientId
        {
            get 
            {
                return _clientId; 
            }
            set 
            { 
                _clientId = value.Trim(); 
            }
        }

        /// <summary>
        /// Gets or sets if the terminal had an error communicating with the server
        /// </summary>
        public bool CommunicationError
        {
            get 
            { 
                return _communicationError; 
            }
            set 
            { 
                _communicationError = value; 
            }
        }

        /// <summary>
        /// Gets or sets the ConfigurationUpdateResponse object
        /// </summary>
        public ConfigurationUpdateResponse ConfigurationUpdate
        {
            // Reading this property creates an empty response, which turns IsConfigurationUpdate
            // on and changes what Success and ResultMessage report.
            get
            {
                if (_configurationUpdate == null)
                    _configurationUpdate = new ConfigurationUpdateResponse();

                return _configurationUpdate;
            }
            set
            {
                _configurationUpdate = value;
            }
        }

        /// <summary>
        /// Gets or sets the DriverAuthenticationResponse object
        /// </summary>
        public DriverAuthenticationResponse DriverAuthentication
        {
            // Reading this property creates an empty response, which turns IsDriverAuthentication
            // on and can change what Success reports.
            get
            {
                if (_driverAuthentication == null )
                    _driverAuthentication = new DriverAuthenticationResponse();

                return _driverAuthentication;
            }
            // Setting null clears the response so it is no longer counted or serialized.
            set
            {
                _driverAuthentication = value;
            }
        }

        /// <summary>
        /// Gets the status of the request
        /// </summary>
        public bool Success
        {
            get
            {
                return GetIsSuccess();
            }
        }

        /// <summary>
        /// Gets if the response is ConfigurationUpdateResponse
        /// </summary>
        public bool IsConfigurationUpdate
        {
            get
            {
                return _configurationUpdate != null;
            }
        }

        /// <summary>
        /// Gets if the response is DriverAuthenticationResponse
        /// </summary>
        public bool IsDriverAuthentication
        {
            get
            {
                return _driverAuthentication != null;
            }
        }

        /// <summary>
        /// Gets if the response is TerminalRegistrationResponse
        /// </summary>
        public bool IsTerminalRegistration
        {
            get
            {
                return _terminalRegistration != null;
            }
        }

        /// <summary>
        /// Gets if the response is TripValidationResponse
        /// </summary>
        public bool IsTripValidation
        {
            get
            {
                return _tripValidation != null;
            }
        }

        /// <summary>
        /// Gets the result message of the request
        /// </summary>
        public string ResultMessage
        {
            get
            {
                return GetResultMessage();
            }
        }

        /// <summary>
        /// Gets or sets the TerminalRegistrationResponse object
        /// </summary>
        public TerminalRegistrationResponse TerminalRegistration
        {
            // Reading this property creates an empty response, which turns IsTerminalRegistration
            // on and can change what Success reports.
            get
            {
                if (_terminalRegistration == null)
                    _terminalRegistration = new TerminalRegistrationResponse();

                return _terminalRegistration;
            }
            set
            {
                _terminalRegistration = value;
            }
        }

        /// <summary>
        /// Gets or sets the TripValidationResponse object
        /// </summary>
        public TripValidationResponse TripValidation
        {
            // Reading this property creates an empty response, which turns IsTripValidation on and
            // can change what Success reports.
            get
            {
                if (_tripValidation == null)
                    _tripValidation = new TripValidationResponse();

                return _tripValidation;
            }
            set
            {
                _tripValidation = value;
            }
        }
        /// <summary>
        /// Gets or sets the xml message
        /// </summary>
        public string Xml
        {
            get
            {
                return GetXmlData();
            }
            set
            {
                LoadXmlData(value);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Gets if the response results to success
        /// </summary>
        /// <returns>true if success, otherwise, false</returns>
        private bool GetIsSuccess()
        {
            // Only the first existing response is checked, in the order configuration, driver,
            // terminal, trip; if two exist, the later ones are ignored.
            if (IsConfigurationUpdate)
            {
                return ConfigurationUpdate.Result == ConfigurationUpdateResponse.RESULTTYPES.SUCCESS;
            }
            else if (IsDriverAuthentication)
            {
                return DriverAuthentication.Result == DriverAuthenticationResponse.RESULTTYPES.SUCCESS;
            }
            else if (IsTerminalRegistration)
            {
                return TerminalRegistration.Result == TerminalRegistrationResponse.RESULTTYPES.SUCCESS;
            }
            else if (IsTripValidation)
            {
                return TripValidation.Result == TripValidationResponse.RESULTTYPES.SUCCESS;
            }

            // An envelope with no inner response counts as failure.
            return false;
        }

        /// <summary>
        /// Gets the result message
        /// </summary>
        /// <returns>a text message representing the result of the request</returns>
        private string GetResultMessage()
        {
            // Uses the same precedence as GetIsSuccess, so the message always matches the response
            // that decided Success.
            if (IsConfigurationUpdate)
            {
                return ConfigurationUpdate.ResultMessage;
            }
            else if (IsDriverAuthentication)
            {
                return DriverAuthentication.ResultMessage;
            }
            else if (IsTerminalRegistration)
            {
                return TerminalRegistration.ResultMessage;
            }
            else if (IsTripValidation)
            {
                return TripValidation.ResultMessage;
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the XML message
        /// </summary>
        /// <returns>string of XML representing the object</returns>
        private string GetXmlData()
        {
            // Create the container for the data
            XmlDocument xmldoc = new XmlDocument();

            // Add the TaxiPayResponse Root Node
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));
            // Set the client id attribute
            XmlNode root = xmldoc[__XMLROOTNODENAME];
            // Unlike the request, the client id travels as an attribute on the root, always
            // present even when empty.
            root.Attributes.Append(xmldoc.CreateAttribute("CLIENTID"));
            root.Attributes["CLIENTID"].Value = ClientId;

            // Translate ConfigurationUpdate object to XML
            if (_configurationUpdate != null)
                root.InnerXml += _configurationUpdate.XML;

            // Translate DriverAuthentication object to XML
            if (_driverAuthentication != null)
                root.InnerXml += _driverAuthentication.XML;

            // Translate TerminalRegistration object to XML
            if (_terminalRegistration != null)
                root.InnerXml += _terminalRegistration.XML;

            // Translate TripValidation object to XML
            if (_tripValidation != null)
                root.InnerXml += _tripValidation.XML;

            // Return the message
            return xmldoc.InnerXml;
        }

        /// <summary>
        /// Loads the XML message to the class objects
        /// </summary>
        /// <param name="xmlData">raw string of XML data</param>
        private void LoadXmlData(string xmlData)
        {
            // Reads only the first inner response found, in the fixed order; exceptions reach the
            // caller.
            try
            {
                // Initialize the XML document
                XmlDocument xmldoc = new XmlDocument();
                // A null resolver stops the parser fetching external entities or DTDs named in the
                // input.
                xmldoc.XmlResolver = null;
                xmldoc.InnerXml = xmlData;

                // Check for the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;

                // Set the root node
                XmlNode root = xmldoc[__XMLROOTNODENAME];

                // Get the attributes of the TaxiPayResponse element
                if (root.Attributes["CLIENTID"] != null)
                    ClientId = root.Attributes["CLIENTID"].Value;

                // ConfigurationUpdateResponse
                if (root["CONFIGURATIONUPDATERESPONSE"] != null)
                    ConfigurationUpdate.XML = root["CONFIGURATIONUPDATERESPONSE"].OuterXml;
                // DriverAuthenticationResponse
                else if (root["DRIVERAUTHENTICATIONRESPONSE"] != null)
                    DriverAuthentication.XML = root["DRIVERAUTHENTICATIONRESPONSE"].OuterXml;
                // TerminalRegistrationResponse
                else if (root["TERMINALREGISTRATIONRESPONSE"] != null)
                    TerminalRegistration.XML = root["TERMINALREGISTRATIONRESPONSE"].OuterXml;
                // TripValidationResponse
                else if (root["TRIPVALIDATIONRESPONSE"] != null)
                    TripValidation.XML = root["TRIPVALIDATIONRESPONSE"].OuterXml;
                
            }
            catch
            {
                throw;
            }
        }

        #endregion
    }
}
