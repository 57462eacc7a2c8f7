/*
 * Carries one terminal utility request or response and converts it to and from XML under a fixed
 * root element. The XML property ties the two directions together: reading it builds a fresh
 * document from the current field values, and assigning it parses text and copies any recognised
 * child elements back into the fields. Defaults such as UNDEFINED, zero and blank strings are
 * never written, and absent elements are never read, so loading into an existing object only
 * overwrites the fields present in the text. ResponseFromRequest starts a reply by copying the
 * identifying fields of a request.
 */
using System;

using System.Xml;




namespace ca.renvolia {
    public class TerminalUtilityTransaction {

        // Constants ///////////////////////////////////////////////////////////////
        // Enums ///////////////////////////////////////////////////////////////////
        public enum RESULTTYPES : int { UNDEFINED=0, SUCCESS=1, FAIL=2, INTERNALERROR=98, UNSUPPORTED=99 }

        /// <summary>
        /// Both enums travel as their integer values (for example FAIL is written as 2), so
        /// renumbering a member changes what other parties read.
        /// </summary>
        public enum TRANSTYPES : int { UNDEFINED=0, VERIFYTERMINALBYIP=1, VERIFYTERMINALBYSERIAL=2 }
        /// <summary>
        /// Name of the root element; GetXml always creates it, and LoadXml ignores any text whose
        /// document element has another name.
        /// </summary>
        public const string __XMLROOTNODENAME = "TERMINALUTILITYTRANSACTION";

        // Private Data ////////////////////////////////////////////////////////////
        private string _clientId = string.Empty;
        private RESULTTYPES _result = RESULTTYPES.UNDEFINED;
        private string _resultMessage = string.Empty;
        private string _terminalIp = string.Empty;
        /// <summary>
        /// Zero means no port: GetXml leaves the TERMINALPORT element out for it.
        /// </summary>
        private int _terminalPort = 0;
        private string _terminalSerialNumber = string.Empty;
        private TRANSTYPES _transType = TRANSTYPES.UNDEFINED;


        ///////////////////////////////////////////////////////////////////////////////
        //                                                                 PROPERTIES    /
        ///////////////////////////////////////////////////////////////////////////////




        public string ClientId {
            get { return _clientId; }
            // Unlike the other string setters, ClientId is stored without trimming.
            set { _clientId = value; }
        }
        public RESULTTYPES Result                                    {
            get { return _result; }
            set { _result = value; }
        }
        
        public string ResultMessage                                    {
            get { return _resultMessage; }
            // Leading and trailing whitespace is removed on every assignment, including values
            // loaded from XML.
            set { _resultMessage = value.Trim(); }
        }




        public string TerminalIp {
            get { return _terminalIp; }
            set { _terminalIp = value.Trim(); }
        }

        public int TerminalPort {
            get { return _terminalPort; }
            set { _terminalPort = value; }
        }
        
        public string TerminalSerialNumber {
            get { return _terminalSerialNumber; }
            set { _terminalSerialNumber = value.Trim(); }
        }
        
        public TRANSTYPES TransType                                    {
            get { return _transType; }
            set { _transType = value; }
        }

        /// <summary>
        /// Not stored: each get serializes the fields again, and each set merges parsed values into
        /// this instance rather than replacing it.
        /// </summary>
        public string XML { 
            get {return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Copies only ClientId, TerminalIp, TerminalPort and TerminalSerialNumber; TransType,
        /// Result and ResultMessage stay at their defaults for the caller to fill in. The strings
        /// pass through the setters again, so the IP and serial are trimmed once more.
        /// </summary>
        public static TerminalUtilityTransaction ResponseFromRequest(TerminalUtilityTransaction request) {
            //Create response transaction
            TerminalUtilityTransaction response = new TerminalUtilityTransaction() {
                ClientId = request.ClientId,
                TerminalIp = request.TerminalIp,
                TerminalPort = request.TerminalPort,
                TerminalSerialNumber = request.TerminalSerialNumber
            };

            //Send back response transaction
            return response;
        }
        #region Private Functions
        private string GetXml() {
                #region helper vars
                XmlDocument inXML = new XmlDocument();

                //create root node
                inXML.AppendChild(inXML.CreateElement(__XMLROOTNODENAME));
                #endregion helper vars

                #region optionals
                //Client ID
                if (!string.IsNullOrWhiteSpace(ClientId)) {
                    // The indexer returns the first child element with the given name, which is
                    // the one just appended since each name is added at most once.
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("CLIENTID"));
                    inXML[__XMLROOTNODENAME]["CLIENTID"].InnerText = _clientId;
                }
                
                //RESULT
                if (Result != RESULTTYPES.UNDEFINED) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("RESULT"));
                    // Written as the enum's integer, for example SUCCESS becomes "1".
                    inXML[__XMLROOTNODENAME]["RESULT"].InnerText = ((int)Result).ToString();
                }

                //RESULTMESSAGE
                if (!string.IsNullOrWhiteSpace(ResultMessage)) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("RESULTMESSAGE"));
                    inXML[__XMLROOTNODENAME]["RESULTMESSAGE"].InnerText = ResultMessage;
                }

                //TransType
                if (TransType != TRANSTYPES.UNDEFINED) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("TRANSTYPE"));
                    inXML[__XMLROOTNODENAME]["TRANSTYPE"].InnerText = ((int)TransType).ToString();
                }

                //Terminal IP
                if (!string.IsNullOrWhiteSpace(TerminalIp)) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("TERMINALIP"));
                    inXML[__XMLROOTNODENAME]["TERMINALIP"].InnerText = TerminalIp.ToString();
                }

                //Terminal Port
                if (TerminalPort != 0) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("TERMINALPORT"));
                    inXML[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = TerminalPort.ToString();
                }

                //Terminal Serial Number
                if (!string.IsNullOrWhiteSpace(TerminalSerialNumber)) {
                    inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("TERMINALSERIAL"));
                    inXML[__XMLROOTNODENAME]["TERMINALSERIAL"].InnerText = TerminalSerialNumber.ToString();
                }
                #endregion optionals

                // InnerXml yields only the root element markup, with no XML declaration.
                return inXML.InnerXml;
        }
        private void LoadXml(string xmlData) {
            try {
                XmlDocument inXML = new XmlDocument();
                // With no resolver, external entities or DTDs referenced by the input are not
                // fetched while parsing.
                inXML.XmlResolver = null;

                // Malformed text throws here and is caught below, so the fields keep their
                // previous values.
                inXML.InnerXml = xmlData;

                // Text with a different root element is ignored without any change.
                if (inXML[__XMLROOTNODENAME] == null) {
                    return;
                }

                #region Optionals
                //Client ID
                if (inXML[__XMLROOTNODENAME]["CLIENTID"] != null) {
                    ClientId = inXML[__XMLROOTNODENAME]["CLIENTID"].InnerText;
                }

                //RESULT
                if (inXML[__XMLROOTNODENAME]["RESULT"] != null) {
                    int r = 0;
                    // If the text is not an integer, TryParse leaves r at 0 and Result becomes
                    // UNDEFINED; any integer, named in the enum or not, is cast through unchanged.
                    int.TryParse(inXML[__XMLROOTNODENAME]["RESULT"].InnerText, out r);
                    Result = (RESULTTYPES)r;
                }

                //RESULTMESSAGE
                if (inXML[__XMLROOTNODENAME]["RESULTMESSAGE"] != null) {
                    ResultMessage = inXML[__XMLROOTNODENAME]["RESULTMESSAGE"].InnerText;
                }

                //TransType
                if (inXML[__XMLROOTNODENAME]["TRANSTYPE"] != null) {
                    int t = 0;
                    int.TryParse(inXML[__XMLROOTNODENAME]["TRANSTYPE"].InnerText, out t);
                    TransType = (TRANSTYPES)t;
                }
                
                //Terminal IP
                if (inXML[__XMLROOTNODENAME]["TERMINALIP"] != null) {
                    TerminalIp = inXML[__XMLROOTNODENAME]["TERMINALIP"].InnerText;
                }

                //Terminal Port
                if (inXML[__XMLROOTNODENAME]["TERMINALPORT"] != null) {
                    int p = 0;
                    // A non-numeric port parses to 0, the same value GetXml treats as absent.
                    int.TryParse(inXML[__XMLROOTNODENAME]["TERMINALPORT"].InnerText, out p);
                    TerminalPort = p;
                }

                //Terminal Serial Number
                if (inXML[__XMLROOTNODENAME]["TERMINALSERIAL"] != null) {
                    TerminalSerialNumber = inXML[__XMLROOTNODENAME]["TERMINALSERIAL"].InnerText;
                }
                #endregion Optionals
            }
            catch (Exception) {

            }

        }
        #endregion Private Functions

    }
}
