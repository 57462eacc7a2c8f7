/*
 * Carries the server's answer to a terminal registration: result code and message, client id,
 * plate id, whether a driver must sign in, and a transaction type. It converts to and from a
 * TERMINALREGISTRATIONRESPONSE element through the XML property. Default values (empty strings,
 * false, UNDEFINED) are left out when writing, and reading overwrites only values whose element is
 * present. TaxiPayResponse counts a registration as successful only when Result is SUCCESS.
 */
using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    public class TerminalRegistrationResponse
    {
        #region Enums

        /// <summary>
        /// Written to RESULT as its integer, so SUCCESS travels as 1 and COMMUNICATIONERROR as 99;
        /// UNDEFINED is never written.
        /// </summary>
        public enum RESULTTYPES
        {
            UNDEFINED = 0,
            SUCCESS = 1,
            FAIL = 2,
            COMMUNICATIONERROR = 99
        }

        #endregion

        #region TransType Enums

        /// <summary>
        /// Serialized as an integer in TRANSTYPE, in the same way as the result code.
        /// </summary>
        public enum TRANSTYPES
        {
            UNDEFINED = 0,
            VERIFYTERMINALBYIP = 1,
            VERIFYTERMINALBYSERIAL = 2
        }

        #endregion

        #region XML_Root_Node_Name

        public const String __XMLROOTNODENAME = "TERMINALREGISTRATIONRESPONSE";

        #endregion

        #region Class Variables

        private string _clientId               = string.Empty;
        private bool _driverSignInRequired     = false;
        private RESULTTYPES _result            = RESULTTYPES.UNDEFINED;
        private string _plateId                = string.Empty;
        private string _resultMessage          = string.Empty;
        private string _terminalSerialNumber   = string.Empty;
        private TRANSTYPES _transType          = TRANSTYPES.UNDEFINED;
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
                // Unlike the other string setters, this one does not trim and accepts null; a null
                // or blank client id is then left out by GetXml.
                _clientId = value;
            }
        }

        public bool DriverSignInRequired
        {
            get
            {
                return _driverSignInRequired;
            }
            set
            {
                _driverSignInRequired = value;
            }
        }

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

        public string PlateId
        {
            get 
            { 
                return _plateId; 
            }
            set 
            { 
                _plateId = value.Trim(); 
            }
        }

        public string ResultMessage
        {
            get
            {
                return _resultMessage;
            }
            set
            {
                _resultMessage = value.Trim();
            }
        }

        public TRANSTYPES TransType 
        {
            get 
            { 
                return _transType; 
            }
            set 
            { 
                _transType = value; 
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
        /// Elements appear in the order CLIENTID, DRIVERSIGNINREQUIRED, PLATEID, RESULT,
        /// RESULTMESSAGE, TRANSTYPE, each only when it differs from its default.
        /// </summary>
        private string GetXml()
        {
            
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];

            // ClientId
            if (!string.IsNullOrWhiteSpace(ClientId))
            {
                root.AppendChild(xmldoc.CreateElement("CLIENTID"));
                root["CLIENTID"].InnerText = _clientId;
            }
            // DriverSignInRequired
            if (DriverSignInRequired)
            {
                root.AppendChild(xmldoc.CreateElement("DRIVERSIGNINREQUIRED"));
                // Only true is written, and bool.ToString gives "True", which bool.TryParse in
                // LoadXml reads back; false is signalled by the element being absent.
                root["DRIVERSIGNINREQUIRED"].InnerText = _driverSignInRequired.ToString();
            }
            // PlateId
            if (!string.IsNullOrWhiteSpace(PlateId))
            {
                root.AppendChild(xmldoc.CreateElement("PLATEID"));
                root["PLATEID"].InnerText = PlateId;
            }
            // Result
            if (Result != RESULTTYPES.UNDEFINED)
            {
                root.AppendChild(xmldoc.CreateElement("RESULT"));
                root["RESULT"].InnerText = ((int)Result).ToString();
            }
            // ResultMessage
            if (!string.IsNullOrWhiteSpace(ResultMessage))
            {
                root.AppendChild(xmldoc.CreateElement("RESULTMESSAGE"));
                root["RESULTMESSAGE"].InnerText = ResultMessage;
            }
            // TransType
            if (TransType != TRANSTYPES.UNDEFINED)
            {
                root.AppendChild(xmldoc.CreateElement("TRANSTYPE"));
                root["TRANSTYPE"].InnerText = ((int)TransType).ToString();
            }
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Any exception is swallowed, so malformed XML leaves every value as it was.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            try
            {
                // Load the XML Data
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.XmlResolver = null;
                xmldoc.InnerXml = xmlData;


                // Reference to the root node
                if (xmldoc[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xmldoc[__XMLROOTNODENAME];
                // ClientId
                if (root["CLIENTID"] != null)
                    ClientId = root["CLIENTID"].InnerText;
                
                // DriverSignInRequired
                if (root["DRIVERSIGNINREQUIRED"] != null)
                {
                    bool tempBool = false;
                    // A value TryParse rejects, such as "yes", keeps the current setting instead
                    // of forcing false.
                    if (bool.TryParse(root["DRIVERSIGNINREQUIRED"].InnerText, out tempBool))
                        DriverSignInRequired = tempBool;
                }
                // PlateId
                if (root["PLATEID"] != null)
                    PlateId = root["PLATEID"].InnerText;
                // Result
                if (root["RESULT"] != null)
                {
                    int tempInt = 0;
                    // TryParse sets tempInt to 0 on failure, so RESULT "abc" becomes UNDEFINED and
                    // then drops out of GetXml output, while "2" becomes FAIL. A number with no
                    // enum member, such as 7, is cast through unchanged and written back as 7.
                    int.TryParse(root["RESULT"].InnerText, out tempInt);
                    Result = (RESULTTYPES)tempInt;
                    
                }
                // ResultMessage
                if (root["RESULTMESSAGE"] != null)
                    ResultMessage = root["RESULTMESSAGE"].InnerText;
                // TransType
                if (root["TRANSTYPE"] != null)
                {
                    int tempInt = 0;
                    // Parsed like RESULT: "2" gives VERIFYTERMINALBYSERIAL and unparsable text
                    // gives UNDEFINED.
                    int.TryParse(root["TRANSTYPE"].InnerText, out tempInt);
                    TransType = (TRANSTYPES)tempInt;
                    
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion
    }
}
