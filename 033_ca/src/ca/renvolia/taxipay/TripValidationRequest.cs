/*
 * Wraps the single trip id sent for trip validation and converts it to and from a
 * TRIPVALIDATIONREQUEST element through the XML property. The id is trimmed on assignment and left
 * out of the XML when blank.
 */
using System;
using System.Xml;

namespace ca.renvolia.taxipay
{
    public class TripValidationRequest
    {
        #region XML_Root_Node_Name

        public const String __XMLROOTNODENAME = "TRIPVALIDATIONREQUEST";

        #endregion

        #region Class Variables

        private string _tripId = string.Empty;

        #endregion

        #region Class Properties

        public string TripId
        {
            get { return _tripId; }
            // A null value throws NullReferenceException from Trim.
            set { _tripId = value.Trim(); }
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
        /// With TripId "T9" this yields
        /// &lt;TRIPVALIDATIONREQUEST&gt;&lt;TRIPID&gt;T9&lt;/TRIPID&gt;&lt;/TRIPVALIDATIONREQUEST&gt;;
        /// with a blank id, only the root element.
        /// </summary>
        private string GetXml()
        {
            XmlDocument xmldoc = new XmlDocument();
            xmldoc.AppendChild(xmldoc.CreateElement(__XMLROOTNODENAME));

            // Reference to the root node
            XmlNode root = xmldoc[__XMLROOTNODENAME];

            // TripId
            if (!string.IsNullOrWhiteSpace( this.TripId) )
            {
                root.AppendChild(xmldoc.CreateElement("TRIPID"));
                root["TRIPID"].InnerText = _tripId.ToString();
            }
                
            
            // Return the XML Data
            return (xmldoc.InnerXml);
        }

        /// <summary>
        /// Swallows all exceptions, so malformed input or a missing root keeps the current TripId;
        /// an empty TRIPID element sets it to empty.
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
                // TripId
                if (root["TRIPID"] != null)
                    TripId = root["TRIPID"].InnerText;
                
            }
            catch (Exception)
            {
            }
        }

        #endregion
    }
}
