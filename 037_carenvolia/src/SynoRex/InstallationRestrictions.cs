/*
 * Holds client-level switches that turn the cashier, server and table-pay features on or off, plus
 * a list of platform restriction names, and converts them to and from a small XML document through
 * the Xml property. Reading Xml builds fresh XML from the current values. Setting Xml parses the
 * text and overwrites only the values whose elements are present and valid. A new instance starts
 * with everything enabled and keeps those defaults for anything the XML leaves out.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// Provides a generic container that supports restricting the application, usage, feature, etc.
    /// </summary>
    public class InstallationRestrictions
    {
        public const String __XMLROOTNODENAME = "InstallationRestrictions";

        public String ClientId { get; set; }
        public Boolean EnableCashier { get; set; }
        public Boolean EnableServer { get; set; }
        public Boolean EnableTablePay { get; set; }
        public List<String> PlatformRestrictions { get; set; }

        public String Xml
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// Creates an InstallationRestrictions object that does not restrict anything
        /// </summary>
        public InstallationRestrictions()
        {
            this.ClientId = String.Empty;
            this.EnableCashier = true;
            this.EnableServer = true;
            this.EnableTablePay = true;
            this.PlatformRestrictions = new List<string>();
        }

        /// <summary>
        /// Each flag is written with Boolean.ToString, so it appears as "True" or "False", which
        /// LoadXml reads back with Boolean.TryParse. Any exception while building, for example from
        /// a null PlatformRestrictions list, makes the method return an empty string instead of
        /// throwing.
        /// </summary>
        public String GetXml()
        {
            try
            {
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.AppendChild(xmlDocument.CreateElement(__XMLROOTNODENAME));

                var root = xmlDocument[__XMLROOTNODENAME];
                root.AppendChild(xmlDocument.CreateElement("CLIENTID")).InnerText = this.ClientId;
                root.AppendChild(xmlDocument.CreateElement("ENABLECASHIER")).InnerText = this.EnableCashier.ToString();
                root.AppendChild(xmlDocument.CreateElement("ENABLESERVER")).InnerText = this.EnableServer.ToString();
                root.AppendChild(xmlDocument.CreateElement("ENABLETABLEPAY")).InnerText = this.EnableTablePay.ToString();
                // The element is left out for an empty list, so loading this output leaves the
                // list as it was.
                if (this.PlatformRestrictions.Count > 0)
                {
                    root.AppendChild(xmlDocument.CreateElement("PLATFORMRESTRICTIONS")).InnerText = String.Join(",", this.PlatformRestrictions);
                }

                return xmlDocument.InnerXml;
            }
            catch (Exception xcp)
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// Only elements that are present are applied. A missing root element or malformed XML
        /// changes nothing. An exception part-way leaves the properties already assigned in place,
        /// because the catch swallows it.
        /// </summary>
        private void LoadXml(String xmlData)
        {
            try
            {
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.XmlResolver = null;
                xmlDocument.InnerXml = xmlData;

                if (xmlDocument[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                var root = xmlDocument[__XMLROOTNODENAME];
                if (root["CLIENTID"] != null)
                {
                    this.ClientId = root["CLIENTID"].InnerText;
                }

                if (root["ENABLECASHIER"] != null)
                {
                    // A flag whose text fails to parse, such as "yes", keeps its current value.
                    // Parsing ignores case, so "true" and "TRUE" both give true.
                    Boolean b = true;
                    if (Boolean.TryParse(root["ENABLECASHIER"].InnerText, out b))
                    {
                        this.EnableCashier = b;
                    }
                }

                if (root["ENABLESERVER"] != null)
                {
                    Boolean b = true;
                    if (Boolean.TryParse(root["ENABLESERVER"].InnerText, out b))
                    {
                        this.EnableServer = b;
                    }
                }

                if (root["ENABLETABLEPAY"] != null)
                {
                    Boolean b = true;
                    if (Boolean.TryParse(root["ENABLETABLEPAY"].InnerText, out b))
                    {
                        this.EnableTablePay = b;
                    }
                }

                if (root["PLATFORMRESTRICTIONS"] != null)
                {
                    // Entries are appended to the existing list rather than replacing it, and they
                    // are not trimmed: "A,,B" adds "A" and "B", while "A, B" adds "A" and " B".
                    this.PlatformRestrictions.AddRange(root["PLATFORMRESTRICTIONS"].InnerText.Split(new String[]{ "," }, StringSplitOptions.RemoveEmptyEntries).ToList());
                }

            }
            catch (Exception xcp)
            {
                // DO NOTHING
            }
        }
    }
}
