/*
 * Holds the Renvolia plugin's settings and converts them to and from a RENVOLIASETTINGS XML string
 * through the Xml property. Reading Xml serializes five of the settings. Assigning it parses a
 * document and overwrites only those settings whose elements are present and valid. The host
 * address, port, location and register ids and timeout are not part of the XML, so they keep
 * whatever values they already had.
 */
using System;
using System.Xml;

namespace Galvatro.POS.Plugin.Renvolia
{
    internal class RenvoliaSettings
    {
        public bool DonationAsTip { get; set; }
        public string HostIpAddress { get; set; }
        public int HostPort { get; set; }
        public string LocationId { get; set; }
        public string RegisterId { get; set; }
        public int Timeout { get; set; }
        public bool TipAsOvertender { get; set; }
        public string TipFunctionNumber { get; set; }
        public string TipPLUNumber { get; set; }
        public int MinimumCreditAmount { get; set; }

        public string Xml
        {
            get { return GetXml(); }
            set
            {
                LoadXml(value);
            }
        }

        /// <summary>
        /// These defaults stay in place until Xml is assigned; LoadXml leaves any setting missing
        /// from the XML at its current value, except MinimumCreditAmount.
        /// </summary>
        public RenvoliaSettings()
        {
            HostIpAddress = string.Empty;
            HostPort = 0;
            Timeout = 180;
            DonationAsTip = true;
            LocationId = string.Empty;
            RegisterId = string.Empty;
            TipAsOvertender = true;
            TipFunctionNumber = string.Empty;
            TipPLUNumber = string.Empty;
            MinimumCreditAmount = 0;
        }

        private string GetXml()
        {
            XmlDocument xDoc = new XmlDocument();
            // The root is the document's only child, which is why ChildNodes[0] finds it below.
            xDoc.AppendChild(xDoc.CreateElement("RENVOLIASETTINGS"));

            XmlNode xRoot = xDoc.ChildNodes[0];

            // Booleans are written with bool.ToString, giving "True" or "False", which
            // bool.TryParse reads back.
            xRoot.AppendChild(xDoc.CreateElement("DONATIONASTIP")).InnerText = DonationAsTip.ToString();
            xRoot.AppendChild(xDoc.CreateElement("TIPASOVERTENDER")).InnerText = TipAsOvertender.ToString();
            xRoot.AppendChild(xDoc.CreateElement("TIPFUNCTIONNUMBER")).InnerText = TipFunctionNumber;
            xRoot.AppendChild(xDoc.CreateElement("TIPPLUNUMBER")).InnerText = TipPLUNumber;
            xRoot.AppendChild(xDoc.CreateElement("MINIMUMCREDITAMOUNT")).InnerText = MinimumCreditAmount.ToString();

            return xDoc.InnerXml;

        }

        private void LoadXml(string xmlData)
        {
            XmlDocument xDoc = new XmlDocument();

            try
            {
                // Malformed XML passes the XmlException on to whoever assigned Xml, and no setting
                // changes.
                xDoc.LoadXml(xmlData);
            }
            catch (XmlException)
            {
                throw;
            }

            // Without a RENVOLIASETTINGS root, the call changes nothing.
            if (xDoc["RENVOLIASETTINGS"] != null)
            {
                XmlNode xRoot = xDoc["RENVOLIASETTINGS"];

                bool boolResult;

                // A missing or unparsable boolean leaves the current value in place.
                if ((xRoot["DONATIONASTIP"] != null) && (bool.TryParse(xRoot["DONATIONASTIP"].InnerText, out boolResult)))
                    DonationAsTip = boolResult;

                if ((xRoot["TIPASOVERTENDER"] != null) && (bool.TryParse(xRoot["TIPASOVERTENDER"].InnerText, out boolResult)))
                    TipAsOvertender = boolResult;

                if (xRoot["TIPFUNCTIONNUMBER"] != null)
                    TipFunctionNumber = xRoot["TIPFUNCTIONNUMBER"].InnerText;

                if (xRoot["TIPPLUNUMBER"] != null)
                    TipPLUNumber = xRoot["TIPPLUNUMBER"].InnerText;

                // Unlike the other settings, a missing or non-integer MINIMUMCREDITAMOUNT resets
                // the value to 500 rather than keeping the current one.
                if (xRoot["MINIMUMCREDITAMOUNT"] != null)
                {
                    int intResult;
                    if (Int32.TryParse(xRoot["MINIMUMCREDITAMOUNT"].InnerText, out intResult))
                    {
                        MinimumCreditAmount = intResult;
                    }
                    else
                    {
                        MinimumCreditAmount = 500;
                    }
                }
                else
                {
                    MinimumCreditAmount = 500;
                }
            }
        }

    }
}
