/*
 * Carries the result code and message of a trip validation and converts them to and from a
 * TRIPVALIDATIONRESPONSE element through the XML property. An UNDEFINED result and a blank message
 * are omitted when writing, and reading changes only the values whose element is present.
 */
using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    public class TripValidationResponse
    {
        #region Enums

        /// <summary>
        /// Unlike the other response enums, code 2 here means FAIL_INVALID and 3 means FAIL_EXISTS,
        /// so a RESULT of 2 must be read with this enum. TaxiPayResponse counts only SUCCESS as
        /// success.
        /// </summary>
        public enum RESULTTYPES
        {
            UNDEFINED = 0,
            SUCCESS = 1,
            FAIL_INVALID = 2,
            FAIL_EXISTS = 3,
            COMMUNICATIONERROR = 99
        }

        #endregion

        #region XML_Root_Node_Name

        public const String __XMLROOTNODENAME = "TRIPVALIDATIONRESPONSE";

        #endregion

        #region Class Variables

        private RESULTTYPES _result    = RESULTTYPES.UNDEFINED;
        private string _resultMessage  = string.Empty;
        
        #endregion

        #region Class Properties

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

        public string ResultMessage
        {
            get { return _resultMessage; }
            // Trim requires a non-null value; a null message throws NullReferenceException.
            set { _resultMessage = value.Trim(); }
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

        private string GetXml()
        {
            
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];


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
                
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Every exception is swallowed, leaving the current values in place on malformed input.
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


                // Result
                if (root["RESULT"] != null)
                {
                    int tempInt = 0;
                    // On unparsable text TryParse leaves 0, so the result becomes UNDEFINED; "3"
                    // maps to FAIL_EXISTS and "99" to COMMUNICATIONERROR.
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
