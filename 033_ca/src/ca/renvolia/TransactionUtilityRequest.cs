/*
 * Holds one transaction utility request, an action plus a transaction id, message and success
 * flag, and converts it to and from XML under its own root element. Reading XML builds a new
 * document from the current values, and assigning XML merges any recognised, parseable elements
 * into this instance, leaving absent or invalid ones as they were.
 */
using System;
using System.Xml;

namespace ca.renvolia {
    public class TransactionUtilityRequest {
        /// <summary>
        /// ActionType is written by member name, not number, so renaming a member changes the XML;
        /// Enum.TryParse on load also accepts a numeric string.
        /// </summary>
        public enum ACTIONTYPES { UNDEFINED, POSTTRANSTOPOS }

        public const string __XMLROOTNODENAME = "TRANSACTIONUTILITYREQUEST";

        private ACTIONTYPES _actionType = ACTIONTYPES.UNDEFINED;
        private string _renvoliaTransId = string.Empty;
        private string _responseMessage = string.Empty;
        private bool _success = false;

        public ACTIONTYPES ActionType {
            get { return _actionType; }
            set { _actionType = value; }
        }
        public string RenvoliaTransId {
            get { return _renvoliaTransId; }
            // None of the setters in this class trim their values.
            set { _renvoliaTransId = value; }
        }
        public string ResponseMessage {
            get { return _responseMessage; }
            set { _responseMessage = value; }
        }
        public bool Success {
            get { return _success; }
            set { _success = value; }
        }

        public string XML {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        #region Private Functions
        private string GetXml() {
            #region helper vars
            XmlDocument inXML = new XmlDocument();

            //create root node
            inXML.AppendChild(inXML.CreateElement(__XMLROOTNODENAME));
            #endregion helper vars

            #region optionals
            if (ActionType != ACTIONTYPES.UNDEFINED) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("ACTIONTYPE"));
                inXML[__XMLROOTNODENAME]["ACTIONTYPE"].InnerText = ActionType.ToString();
            }


            if (!string.IsNullOrWhiteSpace(RenvoliaTransId)) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("RENVOLIATRANSID"));
                inXML[__XMLROOTNODENAME]["RENVOLIATRANSID"].InnerText = RenvoliaTransId;
            }

            if (!string.IsNullOrWhiteSpace(ResponseMessage)) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("RESPONSEMESSAGE"));
                inXML[__XMLROOTNODENAME]["RESPONSEMESSAGE"].InnerText = ResponseMessage;
            }

            // False is the default and is never written, so a SUCCESS element, when present, holds
            // "True".
            if (Success) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("SUCCESS"));
                inXML[__XMLROOTNODENAME]["SUCCESS"].InnerText = Success.ToString();
            }
            #endregion optionals
            return inXML.InnerXml;
        }
        private void LoadXml(string xmlData) {
            try {
                XmlDocument inXML = new XmlDocument();
                // Disables resolving external entities or DTDs named in the input.
                inXML.XmlResolver = null;

                // Malformed text throws and is caught at the end, leaving every field untouched.
                inXML.InnerXml = xmlData;

                if (inXML[__XMLROOTNODENAME] == null) {
                    return;
                }

                #region Optionals
                if (inXML[__XMLROOTNODENAME]["ACTIONTYPE"] != null) {
                    ACTIONTYPES at = ACTIONTYPES.UNDEFINED;
                    // An unrecognised action name is skipped, so ActionType keeps its current
                    // value instead of dropping to UNDEFINED.
                    if (Enum.TryParse<ACTIONTYPES>(inXML[__XMLROOTNODENAME]["ACTIONTYPE"].InnerText, out at)) {
                        ActionType = at;
                    }
                }
                
                
                if (inXML[__XMLROOTNODENAME]["RENVOLIATRANSID"] != null) {
                    RenvoliaTransId = inXML[__XMLROOTNODENAME]["RENVOLIATRANSID"].InnerText;
                }

                if (inXML[__XMLROOTNODENAME]["RESPONSEMESSAGE"] != null) {
                    ResponseMessage = inXML[__XMLROOTNODENAME]["RESPONSEMESSAGE"].InnerText;
                }

                if (inXML[__XMLROOTNODENAME]["SUCCESS"] != null) {
                    bool s = false;
                    // Boolean.TryParse ignores case, so "True" and "true" both load; anything else
                    // leaves Success unchanged.
                    if (Boolean.TryParse(inXML[__XMLROOTNODENAME]["SUCCESS"].InnerText, out s)) {
                        Success = s;
                    }
                }


                #endregion Optionals
            }
            catch (Exception) {
            }
        }
        #endregion Private Functions
    }
}
