/*
 * Builds and parses the outer TAXIPAYREQUEST XML envelope. The envelope carries the terminal's
 * identity (client id, terminal IP, terminal serial) plus typed sub-requests. Each sub-request
 * object is created lazily the first time its property is read. The Is* flags only test whether
 * that object exists, so reading a sub-request property is what marks the envelope as that kind of
 * request. Serializing writes the identity elements and then splices in the XML of each existing
 * sub-request. Parsing fills the identity fields and hands one sub-request element to the matching
 * object's XML setter.
 */
using System;
using System.Xml;
using ca.renvolia.taxipay;

namespace ca.renvolia.TaxiPayCore.Messaging
{
    public class TaxiPayRequest
    {
        #region XML_Root_Node_Name

        /// <summary>
        /// Root element name that GetXmlData writes and LoadXmlData requires; input whose document
        /// element has any other name is ignored.
        /// </summary>
        public const String __XMLROOTNODENAME = "TAXIPAYREQUEST";

        #endregion

        #region Fields

        private string _clientId                                   = string.Empty;
        /// <summary>
        /// The four sub-request fields stay null until their getter is read; null means that part
        /// is neither serialized nor reported by its Is* flag.
        /// </summary>
        private ConfigurationUpdateRequest _configurationUpdate    = null;
        private DriverAuthenticationRequest _driverAuthentication  = null;
        private string _terminalIp                                 = string.Empty;
        private TerminalRegistrationRequest _terminalRegistration  = null;
        private string _terminalSerialNumber                       = string.Empty;
        private TripValidationRequest _tripValidation              = null;

        #endregion

        #region Properties

        public string ClientId 
        {
            get 
            { 
                return _clientId; 
            }
            set 
            { 
                // Trim drops surrounding whitespace, so " 42 " is stored as "42"; a null value
                // throws NullReferenceException, as in the TerminalIp and TerminalSerialNumber
                // setters.
                _clientId = value.Trim(); 
            }
        }

        /// <summary>
        /// Reading this property, even just to inspect it, creates an empty sub-request, which
        /// makes IsConfigurationUpdate true and adds its element to Xml; the other three
        /// sub-request getters work the same way.
        /// </summary>
        public ConfigurationUpdateRequest ConfigurationUpdate
        {
            get
            {
                if (_configurationUpdate == null)
                    _configurationUpdate = new ConfigurationUpdateRequest();

                return _configurationUpdate;
            }
        }

        public DriverAuthenticationRequest DriverAuthentication
        {
            get
            {
                if (_driverAuthentication == null)
                    _driverAuthentication = new DriverAuthenticationRequest();

                return _driverAuthentication;
            }
        }

        /// <summary>
        /// Tests the field, not the getter, so checking a flag never creates the sub-request;
        /// several flags can be true at once.
        /// </summary>
        public bool IsConfigurationUpdate
        {
            get
            {
                return _configurationUpdate != null;
            }
        }

        public bool IsDriverAuthentication
        {
            get
            {
                return _driverAuthentication != null;
            }
        }

        public bool IsTerminalRegistration
        {
            get 
            { 
                return _terminalRegistration != null; 
            }
        }

        public bool IsTripValidation
        {
            get
            {
                return _tripValidation != null;
            }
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

        public TerminalRegistrationRequest TerminalRegistration
        {
            get
            {
                if (_terminalRegistration == null)
                    _terminalRegistration = new TerminalRegistrationRequest();

                return _terminalRegistration;
            }
        }

        public string TerminalSerialNumber
        {
            get 
            { 
                return _terminalSerialNumber; 
            }
            set 
            { 
                _terminalSerialNumber = value.Trim(); 
            }
        }

        public TripValidationRequest TripValidation
        {
            get
            {
                if (_tripValidation == null)
                    _tripValidation = new TripValidationRequest();

                return _tripValidation;
            }
        }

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
        /// Appends the XML of every existing sub-request in a fixed order: configuration update,
        /// driver authentication, terminal registration, then trip validation. It reads the fields
        /// directly so that serializing creates no empty sub-requests. Appending with root.InnerXml
        /// += reparses the root's content, so a sub-request whose XML is not well formed makes this
        /// throw. Example: ClientId 42, serial S1 and trip id T9 give CLIENTID, TERMINALIP,
        /// TERMINALSERIAL, then
        /// &lt;TRIPVALIDATIONREQUEST&gt;&lt;TRIPID&gt;T9&lt;/TRIPID&gt;&lt;/TRIPVALIDATIONREQUEST&gt;.
        /// </summary>
        private string GetXmlData()
        {
            // Create the container for the data
            XmlDocument xmldoc = new XmlDocument();

            // Add the TaxiPay Root Node
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];


            // ClientId
            root.AppendChild(xmldoc.CreateElement("CLIENTID"));
            // The identity elements are written even when empty, unlike the sub-request classes,
            // which omit blank fields.
            root["CLIENTID"].InnerText = ClientId;
            // TerminalIp
            root.AppendChild(xmldoc.CreateElement("TERMINALIP"));
            root["TERMINALIP"].InnerText = TerminalIp;
            // TerminalSerial
            root.AppendChild(xmldoc.CreateElement("TERMINALSERIAL"));
            root["TERMINALSERIAL"].InnerText = TerminalSerialNumber;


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
        /// Merges the message into this object: a missing root changes nothing, and each identity
        /// element overwrites its property only when present. Only one sub-request is loaded, the
        /// first found in the order configuration update, driver authentication, terminal
        /// registration, trip validation. So a message holding both driver authentication and trip
        /// validation elements loads only the driver part.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                // Initialize the XML document
                XmlDocument xmldoc = new XmlDocument();
                // With no resolver, DTDs and external entities referenced by the message are not
                // fetched.
                xmldoc.XmlResolver = null;
                // Malformed XML throws here, before any property has changed.
                xmldoc.InnerXml = xmlData;

                // Reference to the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xmldoc[__XMLROOTNODENAME];

                // ClientId
                if (root["CLIENTID"] != null)
                    ClientId = root["CLIENTID"].InnerText;
                // TerminalIp
                if (root["TERMINALIP"] != null)
                    TerminalIp = root["TERMINALIP"].InnerText;
                // TerminalSerialNumber
                if (root["TERMINALSERIAL"] != null)
                    TerminalSerialNumber = root["TERMINALSERIAL"].InnerText;
                

                // ConfigurationUpdateRequest
                if (root["CONFIGURATIONUPDATEREQUEST"] != null)
                    ConfigurationUpdate.XML = root["CONFIGURATIONUPDATEREQUEST"].OuterXml;
                // DriverAuthenticationRequest
                else if (root["DRIVERAUTHENTICATIONREQUEST"] != null)
                    DriverAuthentication.XML = root["DRIVERAUTHENTICATIONREQUEST"].OuterXml;
                // TerminalRegistrationRequest
                else if (root["TERMINALREGISTRATIONREQUEST"] != null)
                    TerminalRegistration.XML = root["TERMINALREGISTRATIONREQUEST"].OuterXml;
                // TripValidationRequest
                else if (root["TRIPVALIDATIONREQUEST"] != null)
                    TripValidation.XML = root["TRIPVALIDATIONREQUEST"].OuterXml;

                
            }
            catch
            {
                // Errors reach the caller, unlike the LoadXml of DriverAuthenticationRequest,
                // TerminalRegistrationRequest and TripValidationRequest, which swallow them.
                throw;
            }
        }

        #endregion
    }
}
