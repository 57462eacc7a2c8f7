/*
 * Carries three optional images as base64 text and converts them to and from XML under a fixed
 * root element: reading XML serializes the current values and assigning it merges recognised
 * elements into this instance. IsMessageType lets a caller test raw text cheaply before assigning
 * it to XML.
 */
using System;
using System.Xml;

namespace ca.renvolia.UNIO {
    public class UNIOConfigurationAssetUpdate : UNIOMessageBase {

        public const string __XMLROOTNODENAME = "UNIOCONFIGURATIONASSETUPDATE";

        /// <summary>
        /// The content is copied as text only; nothing here checks that it is valid base64.
        /// </summary>
        public string ReceiptHeaderImageBASE64 { get; set; }
        public string ReceiptFooterImageBASE64 { get; set; }
        public string SplashscreenImageBASE64 { get; set; }
        #region Properties
        /// <summary>
        /// Overrides the base XML member so this message converts through the same property as its
        /// base type.
        /// </summary>
        public override string XML {
            get { return GetXml(); }
            set { LoadXml(value); }
        }
        public static bool IsMessageType(string message) {
            // Only a literal string comparison, not a parse: the text must start with the opening
            // root tag exactly, with no attributes, XML declaration or leading whitespace, and end
            // with the closing tag. An instance with no images serializes as a self-closing root,
            // which does not match.
            return !string.IsNullOrEmpty(message) && message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) && message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME));
        }
        #endregion Properties

        #region Private Functions
        private string GetXml() {
            #region helper vars
            XmlDocument inXML = new XmlDocument();

            //create root node
            inXML.AppendChild(inXML.CreateElement(__XMLROOTNODENAME));
            #endregion helper vars
            
            #region optionals
            if (!string.IsNullOrWhiteSpace(ReceiptHeaderImageBASE64)) {
                // Element names here are mixed case and matched case-sensitively by LoadXml, so
                // both sides must spell them identically.
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("ReceiptHeaderImageBASE64"));
                inXML[__XMLROOTNODENAME]["ReceiptHeaderImageBASE64"].InnerText = ReceiptHeaderImageBASE64;
            }

            if (!string.IsNullOrWhiteSpace(ReceiptFooterImageBASE64)) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("ReceiptFooterImageBASE64"));
                inXML[__XMLROOTNODENAME]["ReceiptFooterImageBASE64"].InnerText = ReceiptFooterImageBASE64;
            }

            if (!string.IsNullOrWhiteSpace(SplashscreenImageBASE64)) {
                inXML[__XMLROOTNODENAME].AppendChild(inXML.CreateElement("SplashscreenImageBASE64"));
                inXML[__XMLROOTNODENAME]["SplashscreenImageBASE64"].InnerText = SplashscreenImageBASE64;
            }

            #endregion optionals

            return inXML.InnerXml;
        }
        private void LoadXml(string xmlData) {
            try {
                XmlDocument inXML = new XmlDocument();
                // Keeps the parser from fetching external entities or DTDs named in the input.
                inXML.XmlResolver = null;

                inXML.InnerXml = xmlData;

                if (inXML[__XMLROOTNODENAME] == null) {
                    return;
                }

                #region Optionals
                if (inXML[__XMLROOTNODENAME]["ReceiptHeaderImageBASE64"] != null) {
                    ReceiptHeaderImageBASE64 = inXML[__XMLROOTNODENAME]["ReceiptHeaderImageBASE64"].InnerText;
                }

                if (inXML[__XMLROOTNODENAME]["ReceiptFooterImageBASE64"] != null) {
                    ReceiptFooterImageBASE64 = inXML[__XMLROOTNODENAME]["ReceiptFooterImageBASE64"].InnerText;
                }

                if (inXML[__XMLROOTNODENAME]["SplashscreenImageBASE64"] != null) {
                    SplashscreenImageBASE64 = inXML[__XMLROOTNODENAME]["SplashscreenImageBASE64"].InnerText;
                }

                #endregion Optionals
            }
            catch (Exception) {

            }

        }
        #endregion Private Functions

    }

}
