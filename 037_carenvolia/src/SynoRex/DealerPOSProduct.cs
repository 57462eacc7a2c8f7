/*
 * Holds one dealer's link to a POS product, with an active flag and notes, and converts it to and
 * from a single XML element through XmlData. Reading XmlData builds the element from the current
 * values. Writing it parses a string and overwrites only the values that are present, so the
 * constructor's defaults fill in anything the XML leaves out.
 */
using System;
using System.Xml;

namespace ca.renvolia.SynoRex
{
    public class DealerPOSProduct
    {
        public const string __XMLROOTNODENAME = "DealerPOSProduct";

        /// <summary>
        /// These defaults are what GetXmlData omits: an active item with no notes and no id
        /// serializes to an empty root element.
        /// </summary>
        public DealerPOSProduct()
        {
            IsActive = true;
            Notes = string.Empty;
            POSProductId = Guid.Empty;
        }

        public bool IsActive { get; set; }

        public string Notes { get; set; }

        /// <summary>
        /// References POSProducts class. Cannot be readonly because its re-written by Xml DeSerializer.
        /// </summary>
        public Guid POSProductId { get; set; }

        public string XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }




        /// <summary>
        ///     Converts the current instance to xml
        /// </summary>
        private string GetXmlData()
        {
            // Load Xml document into memory
            var xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

            // Only False is written. When the IsActive attribute is missing, LoadXmlData keeps the
            // current value, which is true on a fresh instance.
            if (!IsActive)
            {
                xml[__XMLROOTNODENAME].Attributes.Append(xml.CreateAttribute("IsActive"));
                xml[__XMLROOTNODENAME].Attributes["IsActive"].Value = IsActive.ToString();
            }
            if (!string.IsNullOrWhiteSpace(Notes))
            {
                xml[__XMLROOTNODENAME].AppendChild(xml.CreateElement("Notes"));
                xml[__XMLROOTNODENAME]["Notes"].InnerText = Notes;
            }

            if (POSProductId.Equals(Guid.Empty) == false)
            {
                xml[__XMLROOTNODENAME].Attributes.Append(xml.CreateAttribute("POSProductId"));
                xml[__XMLROOTNODENAME].Attributes["POSProductId"].Value = POSProductId.ToString();
            }


            // For example, an inactive item with an id and no notes gives <DealerPOSProduct
            // IsActive="False" POSProductId="..." />.
            return xml.InnerXml;
        }

        /// <summary>
        ///     Re-loads current class from specified xml data
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            // With a null XmlResolver, external DTDs or entities named in the input are not
            // fetched.
            var xml = new XmlDocument { XmlResolver = null };

            try
            {
                // Malformed XML, a missing root, or a bad IsActive or POSProductId value throws
                // and is only logged. Fields assigned before the failure keep their new values,
                // and the rest keep their old ones.
                xml.InnerXml = xmlData;

                if (xml[__XMLROOTNODENAME].Attributes["IsActive"] != null)
                {
                    IsActive = Convert.ToBoolean(xml[__XMLROOTNODENAME].Attributes["IsActive"].Value);
                }
                if (xml[__XMLROOTNODENAME]["Notes"] != null)
                {
                    Notes = xml[__XMLROOTNODENAME]["Notes"].InnerText;
                }
                if (xml[__XMLROOTNODENAME].Attributes["POSProductId"] != null)
                {
                    POSProductId = new Guid(xml[__XMLROOTNODENAME].Attributes["POSProductId"].Value);
                }
            }
            catch (Exception ex)
            {
                GlobalUtils.WriteLogEntry(ex);
            }
        }
    }
}
