/*
 * Holds the answer to a configuration update request: sign-in flag, integration type, plate id,
 * result and message. Reading XML writes all five as CONFIGURATIONUPDATERESPONSE child elements,
 * with enums as integers. Setting XML updates only the elements present and swallows any parse
 * error. The terminal serial number field is kept on the object but is not part of the XML.
 */
using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    public class ConfigurationUpdateResponse
    {
        /// <summary>
        /// The defaults stand until a loaded document supplies a value: no sign-in, STANDALONE and
        /// UNDEFINED.
        /// </summary>
        private bool _driverSignInRequired = false;
        private GlobalConstants.INTEGRATIONTYPES _integrationType = GlobalConstants.INTEGRATIONTYPES.STANDALONE;
        private string _plateId = string.Empty;
        private RESULTTYPES _result = RESULTTYPES.UNDEFINED;
        private string _resultMessage = string.Empty;
        private string _terminalSerialNumber = string.Empty;

        public const string __XMLROOTNODENAME = "CONFIGURATIONUPDATERESPONSE";

        public bool DriverSignInRequired
        {
            get { return _driverSignInRequired; }
            set { _driverSignInRequired = value; }
        }

        public GlobalConstants.INTEGRATIONTYPES IntegrationType 
        {
            get { return _integrationType; }
            set { _integrationType = value; }
        }

        public string PlateId 
        {
            get { return _plateId; }
            // Plate id and message are trimmed on every assignment, including values loaded from
            // XML.
            set { _plateId = value.Trim(); }
        }

        public RESULTTYPES Result
        {
            get { return _result; }
            set { _result = value; }
        }

        public string ResultMessage
        {
            get { return _resultMessage; }
            set { _resultMessage = value.Trim(); }
        }

        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Always writes all five elements in a fixed order, even when their values are still the
        /// defaults.
        /// </summary>
        private string GetXml()
        {
            XmlDocument xmlDoc = new XmlDocument();

            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));    // /CONFIGURATIONUPDATERESPONSE
            XmlNode root = xmlDoc[__XMLROOTNODENAME];

            root.AppendChild(xmlDoc.CreateElement("DRIVERSIGNINREQUIRED"));
            // bool.ToString writes "True" or "False", which Boolean.TryParse reads back without
            // regard to case.
            root["DRIVERSIGNINREQUIRED"].InnerText = _driverSignInRequired.ToString();

            root.AppendChild(xmlDoc.CreateElement("INTEGRATIONTYPE"));
            // The enum is written as its number, so DISPATCH is stored as "2".
            root["INTEGRATIONTYPE"].InnerText = ((int)IntegrationType).ToString();

            root.AppendChild(xmlDoc.CreateElement("PLATEID"));
            root["PLATEID"].InnerText = PlateId;

            root.AppendChild(xmlDoc.CreateElement("RESULT"));
            root["RESULT"].InnerText = ((int)Result).ToString();

            root.AppendChild(xmlDoc.CreateElement("RESULTMESSAGE"));
            root["RESULTMESSAGE"].InnerText = ResultMessage;

            return xmlDoc.InnerXml;
        }

        /// <summary>
        /// A missing element leaves its property unchanged. A wrong root name or malformed text is
        /// caught and ignored, so the object simply keeps its earlier values.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.InnerXml = xmlData;
                XmlNode root = xmlDoc[__XMLROOTNODENAME];

                if (root["DRIVERSIGNINREQUIRED"] != null)
                {
                    bool driverSignInRequired = false;
                    // Text that does not parse as a boolean leaves the flag as it was.
                    if (Boolean.TryParse(root["DRIVERSIGNINREQUIRED"].InnerText, out driverSignInRequired))
                    {
                        DriverSignInRequired = driverSignInRequired;
                    }
                }

                if (root["INTEGRATIONTYPE"] != null)
                {
                    Int32 integrationType = 0;
                    if (Int32.TryParse(root["INTEGRATIONTYPE"].InnerText, out integrationType))
                    {
                        // The cast is unchecked, so "7" is stored even though no INTEGRATIONTYPES
                        // member has that value.
                        IntegrationType = (GlobalConstants.INTEGRATIONTYPES)integrationType;
                    }
                }

                if (root["PLATEID"] != null)
                {
                    PlateId = root["PLATEID"].InnerText;
                }

                if (root["RESULT"] != null)
                {
                    Int32 result = 0;
                    // Unlike the other fields, a RESULT that fails to parse still overwrites the
                    // result, with 0, which is UNDEFINED.
                    Int32.TryParse(root["RESULT"].InnerText, out result);
                    Result = (RESULTTYPES)result;
                }

                if (root["RESULTMESSAGE"] != null)
                {
                    ResultMessage = root["RESULTMESSAGE"].InnerText;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Values travel as integers, so these numbers must match the other side of the exchange.
        /// </summary>
        public enum RESULTTYPES
        {
            UNDEFINED = 0
            , SUCCESS = 1
            , FAIL = 2
            , DEACTIVATE = 10
            , COMMUNICATIONERROR = 99
        }
    }
}
