/*
 * Converts a location to and from a one-element XML string in which every setting is an attribute
 * of the RenvoliaClientLocation root. GetXmlData reads the public properties and writes each value
 * with its default ToString, leaving out the deactivation fields and seasonal dates when they are
 * null or blank and PromoCardModuleEnabled when it is false. LoadXmlData parses such a string and
 * assigns each attribute it finds through the matching property setter, so trimming, date
 * truncation and change tracking all apply. Absent attributes keep the object's current values,
 * and any exception ends the load quietly, keeping the values assigned so far.
 */
using System;
using System.Xml;

namespace ca.renvolia.SynoRex
{
    public partial class RenvoliaClientLocation
    {
        /// <summary>
        /// Each attribute is created and appended, then looked up by name to set its value; the
        /// result is returned as InnerXml, which carries no XML declaration, and LoadXmlData does
        /// not depend on attribute order.
        /// </summary>
        private String GetXmlData()
        {
            XmlDocument xmlDoc = new XmlDocument();
            // The root element is the document's only node, so every xmlDoc[__XMLROOTNODENAME]
            // lookup below finds it.
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));


            // Build XML Document
            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ApplicationVersionReleaseDate"));
            // Dates and numbers use ToString with the current culture; LoadXmlData reads them back
            // with DateTime.Parse and Convert, which also use the current culture, so a string
            // reads back as written when the same culture is in effect.
            xmlDoc[__XMLROOTNODENAME].Attributes["ApplicationVersionReleaseDate"].Value = ApplicationVersionReleaseDate.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientId"));
            // Strings are written as stored, already trimmed by their setters; XmlDocument escapes
            // quotes, ampersands and angle brackets in attribute values when producing the markup.
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"].Value = ClientId.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Contact"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Contact"].Value = Contact.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CouponModuleEnabled"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CouponModuleEnabled"].Value = CouponModuleEnabled.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CreditDebitPriceOverride"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CreditDebitPriceOverride"].Value = CreditDebitPriceOverride.ToString();

            // A null date produces no attribute at all, so loading such a string leaves the
            // target's current date in place rather than clearing it.
            if (DeactivationDate != null)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DeactivationDate"));
                xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationDate"].Value = DeactivationDate.Value.ToString();
            }

            // NOTE - Save Deactivation Notes only if we have anything to set
            if (!String.IsNullOrWhiteSpace(DeactivationNotes))
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DeactivationNotes"));
                xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationNotes"].Value = DeactivationNotes.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Description"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Description"].Value = Description.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("GiftCardModuleEnabled"));
            xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardModuleEnabled"].Value = GiftCardModuleEnabled.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("GiftCardPremiumEnabled"));
            xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardPremiumEnabled"].Value = GiftCardPremiumEnabled.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("IsActive"));
            xmlDoc[__XMLROOTNODENAME].Attributes["IsActive"].Value = IsActive.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("IsSeasonalLocation"));
            xmlDoc[__XMLROOTNODENAME].Attributes["IsSeasonalLocation"].Value = IsSeasonalLocation.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LocationId"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LocationId"].Value = LocationId.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LoyaltyCardModuleEnabled"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyCardModuleEnabled"].Value = LoyaltyCardModuleEnabled.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("RenvoliaGiftCardModuleEnabled"));
            xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardModuleEnabled"].Value = RenvoliaGiftCardModuleEnabled.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Phone"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Phone"].Value = Phone.ToString();

            // Written only when true; an object that already has the module enabled keeps it
            // enabled after loading a string written with it false, because the attribute is then
            // missing.
            if (PromoCardModuleEnabled)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PromoCardModuleEnabled"));
                xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardModuleEnabled"].Value = PromoCardModuleEnabled.ToString();
            }

            if (SeasonalEffectiveDate != null)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SeasonalEffectiveDate"));
                // Seasonal dates hold only the date part, but the default ToString still writes a
                // midnight time, which DateTime.Parse accepts on load.
                xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalEffectiveDate"].Value = SeasonalEffectiveDate.Value.ToString();
            }

            if (SeasonalExpirationDate != null)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SeasonalExpirationDate"));
                xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalExpirationDate"].Value = SeasonalExpirationDate.Value.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SeasonalMonthlyPrice"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalMonthlyPrice"].Value = SeasonalMonthlyPrice.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SeasonalNumberOfMonths"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalNumberOfMonths"].Value = SeasonalNumberOfMonths.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersion"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"].Value = SoftwareVersion.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersionBuild"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value = SoftwareVersionBuild.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersionRelease"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value = SoftwareVersionRelease.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("TerminalLicenses"));
            xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value = TerminalLicenses.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("TerminalLicensesUsed"));
            xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value = TerminalLicensesUsed.ToString();


            // Return Formatted XML
            return xmlDoc.InnerXml;
        }

        /// <summary>
        /// Assigns each attribute of the root element found in xmlData to the matching property in
        /// a fixed order; fields whose attribute is missing are left as they are.
        /// </summary>
        private void LoadXmlData(String xmlData)
        {
            // Any exception, from malformed XML or from an unparseable number, date or Boolean, is
            // swallowed; properties assigned before the failure keep their new values and the rest
            // keep their old ones, so a bad CouponModuleEnabled leaves ClientId and Contact loaded
            // but nothing from CreditDebitPriceOverride onward.
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // A null XmlResolver stops the parser from fetching external DTDs or entities
                // named in the input.
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xmlData;

                // A root with another name, e.g. <Location .../>, returns here with the object
                // unchanged.
                if (xmlDoc[__XMLROOTNODENAME] == null) 
                {
                    return; // Incorrect XML Format
                }


                #region "      XML Parsing      "

                // Typed values are converted only when the attribute exists and is not blank, so
                // an empty attribute keeps the current value; string values such as ClientId are
                // assigned even when empty.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["ApplicationVersionReleaseDate"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ApplicationVersionReleaseDate"].Value))
                {
                    ApplicationVersionReleaseDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["ApplicationVersionReleaseDate"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"] != null)
                {
                    // Goes through the ClientId setter, which trims the text and may set
                    // HasChanges.
                    ClientId = xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Contact"] != null)
                {
                    Contact = xmlDoc[__XMLROOTNODENAME].Attributes["Contact"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["CouponModuleEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["CouponModuleEnabled"].Value))
                {
                    // Convert.ToBoolean accepts "True" and "False" in any letter case, matching
                    // what Boolean.ToString writes; any other text throws and ends the load.
                    CouponModuleEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["CouponModuleEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["CreditDebitPriceOverride"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["CreditDebitPriceOverride"].Value))
                {
                    CreditDebitPriceOverride = Convert.ToDouble(xmlDoc[__XMLROOTNODENAME].Attributes["CreditDebitPriceOverride"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationDate"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationDate"].Value))
                {
                    // DeactivationDate keeps whatever time of day was written, whereas the
                    // seasonal date setters drop it.
                    DeactivationDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationDate"].Value);
                }

                // Reads a child element as well as the attribute that GetXmlData writes; the
                // attribute wins when both are present.
                if (xmlDoc[__XMLROOTNODENAME]["DeactivationNotes"] != null)
                {
                    DeactivationNotes = xmlDoc[__XMLROOTNODENAME]["DeactivationNotes"].InnerText;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationNotes"] != null)
                {
                    DeactivationNotes = xmlDoc[__XMLROOTNODENAME].Attributes["DeactivationNotes"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Description"] != null)
                {
                    Description = xmlDoc[__XMLROOTNODENAME].Attributes["Description"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardModuleEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardModuleEnabled"].Value))
                {
                    GiftCardModuleEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardModuleEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardPremiumEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardPremiumEnabled"].Value))
                {
                    GiftCardPremiumEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardPremiumEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["IsActive"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["IsActive"].Value))
                {
                    IsActive = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["IsActive"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["IsSeasonalLocation"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["IsSeasonalLocation"].Value))
                {
                    // The seasonal dates, price and month count below are loaded even when this is
                    // false; Validate checks them only when it is true.
                    IsSeasonalLocation = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["IsSeasonalLocation"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["LocationId"] != null)
                {
                    LocationId = xmlDoc[__XMLROOTNODENAME].Attributes["LocationId"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyCardModuleEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyCardModuleEnabled"].Value))
                {
                    LoyaltyCardModuleEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyCardModuleEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardModuleEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardModuleEnabled"].Value))
                {
                    RenvoliaGiftCardModuleEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardModuleEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Phone"] != null)
                {
                    Phone = xmlDoc[__XMLROOTNODENAME].Attributes["Phone"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardModuleEnabled"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardModuleEnabled"].Value))
                {
                    PromoCardModuleEnabled = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardModuleEnabled"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalEffectiveDate"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalEffectiveDate"].Value))
                {
                    // The setter truncates the parsed value to its date, so any time in the string
                    // is dropped.
                    SeasonalEffectiveDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalEffectiveDate"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalExpirationDate"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalExpirationDate"].Value))
                {
                    SeasonalExpirationDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalExpirationDate"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalMonthlyPrice"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalMonthlyPrice"].Value))
                {
                    // Convert.ToDecimal also follows the current culture; a loaded price of zero
                    // gives only a warning from Validate for seasonal locations, not an error.
                    SeasonalMonthlyPrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalMonthlyPrice"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalNumberOfMonths"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalNumberOfMonths"].Value))
                {
                    // Convert.ToInt32 throws on text outside the Int32 range or with a fraction,
                    // e.g. "2.5", which ends the load.
                    SeasonalNumberOfMonths = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["SeasonalNumberOfMonths"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"] != null)
                {
                    // Stored as read with no trimming; a blank value loads as blank, which
                    // Validate reports as an error.
                    SoftwareVersion = xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"].Value;
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value))
                {
                    SoftwareVersionBuild = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value))
                {
                    SoftwareVersionRelease = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value))
                {
                    // Validate requires TerminalLicenses above zero unless either gift card module
                    // is on, e.g. 0 licenses with GiftCardModuleEnabled true passes.
                    TerminalLicenses = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value);
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"] != null && !String.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value))
                {
                    // Last attribute read; reaching this point means every attribute present in
                    // the string was applied.
                    TerminalLicensesUsed = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value);
                }

                #endregion
            }
            catch (Exception)
            {
            }
        }
    }
}
