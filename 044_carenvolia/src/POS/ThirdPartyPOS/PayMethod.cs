/*
 * Reads a payment method's settings from an XML document whose root element is named PayMethod,
 * copying each recognised child element into a public field. Loading happens through the string
 * constructor or the write-only Xml setter, and both run the same parser on the existing instance.
 * When an element is absent, its field keeps its default or its earlier value. PayMethods is a
 * plain list that collects these objects.
 */
using System;
using System.Xml;
using System.Globalization;
using System.Collections.Generic;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    #region  PayMethod Class  
    ///<summary>Store the payment method information read from XML</summary>
    public class PayMethod
    {
        /// <summary>
        /// Reloads onto the same instance, so a field whose element is absent from the new XML
        /// keeps its value from the previous load.
        /// </summary>
        internal string Xml
        {
            set { LoadXml(value); }
        }

        /// <summary>
        /// Malformed XML makes the InnerXml assignment throw. A document with any other root name
        /// returns before anything changes, including XmlData. Each child element is found by its
        /// exact, case-sensitive name, and the first match wins.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            // A null resolver stops external DTDs and entities from being fetched while parsing.
            var xDoc = new XmlDocument() { XmlResolver = null, InnerXml = xmlData };
            if (xDoc[__XMLROOTNODENAME] == null) return;
            // The text is stored only once the root name has matched.
            XmlData = xmlData;

            // TryParse writes false or 0 into its out field when parsing fails, so unreadable text
            // clears that setting rather than keeping it. For example, <AuthType>abc</AuthType>
            // sets AuthType to 0.
            if (xDoc[__XMLROOTNODENAME]["AuthRequired"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["AuthRequired"].InnerText, out AuthRequired);

            if (xDoc[__XMLROOTNODENAME]["AuthType"] != null)
                int.TryParse(xDoc[__XMLROOTNODENAME]["AuthType"].InnerText, out AuthType);

            if (xDoc[__XMLROOTNODENAME]["CanRetip"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["CanRetip"].InnerText, out CanRetip);

            // The raw text is taken as is, so an empty element yields an empty string.
            if (xDoc[__XMLROOTNODENAME]["Descript"] != null)
                Descript = xDoc[__XMLROOTNODENAME]["Descript"].InnerText;

            if (xDoc[__XMLROOTNODENAME]["DisableCashDrawer"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["DisableCashDrawer"].InnerText, out DisableCashDrawer);

            if (xDoc[__XMLROOTNODENAME]["DisableExpiry"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["DisableExpiry"].InnerText, out DisableExpiry);

            // A malformed rate keeps the current value; parsing uses the invariant culture,
            // so a dot decimal separator is read the same on every locale.
            if (xDoc[__XMLROOTNODENAME]["ExchangeRate"] != null)
            {
                double rate;
                if (double.TryParse(xDoc[__XMLROOTNODENAME]["ExchangeRate"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out rate))
                    ExchangeRate = rate;
            }

            if (xDoc[__XMLROOTNODENAME]["ForbitOnWeb"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["ForbitOnWeb"].InnerText, out ForbitOnWeb);

            if (xDoc[__XMLROOTNODENAME]["IsCurrency"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["IsCurrency"].InnerText, out IsCurrency);

            if (xDoc[__XMLROOTNODENAME]["MethodIndex"] != null)
                MethodIndex = xDoc[__XMLROOTNODENAME]["MethodIndex"].InnerText;

            if (xDoc[__XMLROOTNODENAME]["NoPreAuth"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["NoPreAuth"].InnerText, out NoPreAuth);

            if (xDoc[__XMLROOTNODENAME]["NoSwipe"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["NoSwipe"].InnerText, out NoSwipe);

            // The default of 2 survives only when the element is missing, because text such as
            // "two" sets the field to 0.
            if (xDoc[__XMLROOTNODENAME]["NumDecimals"] != null)
                int.TryParse(xDoc[__XMLROOTNODENAME]["NumDecimals"].InnerText, out NumDecimals);

            if (xDoc[__XMLROOTNODENAME]["PrintOnRec"] != null)
                bool.TryParse(xDoc[__XMLROOTNODENAME]["PrintOnRec"].InnerText, out PrintOnRec);

            if (xDoc[__XMLROOTNODENAME]["SecLevel"] != null)
                int.TryParse(xDoc[__XMLROOTNODENAME]["SecLevel"].InnerText, out SecLevel);

            // Unlike ExchangeRate, a failed parse here writes 0 directly into the field.
            if (xDoc[__XMLROOTNODENAME]["TipSurCharge"] != null)
                double.TryParse(xDoc[__XMLROOTNODENAME]["TipSurCharge"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out TipSurCharge);
        }

        #region XML Container

        /// <summary>
        /// These initial values are the result for any element the XML omits.
        /// </summary>
        public string Descript = String.Empty;
        /// <summary>
        /// A default of 1 leaves amounts unchanged when no rate is supplied.
        /// </summary>
        public double ExchangeRate = 1;
        public int NumDecimals = 2;
        public string MethodIndex = String.Empty;
        public bool IsCurrency;
        public int SecLevel;
        public bool PrintOnRec;
        public bool NoSwipe;
        public bool AuthRequired;
        public bool NoPreAuth;
        public int AuthType;
        public bool DisableCashDrawer;
        public double TipSurCharge;
        public bool DisableExpiry;
        public bool CanRetip;
        public bool ForbitOnWeb;
        /// <summary>
        /// Holds the last document whose root matched, and is empty until one loads.
        /// </summary>
        public string XmlData = String.Empty;

        #endregion XML Container

        #region __  Constructors  __

        public PayMethod()
        {
        }

        /// <summary>
        /// Parses immediately, so invalid XML throws from the constructor.
        /// </summary>
        public PayMethod(string xmlData)
            : this() { LoadXml(xmlData); }

        #endregion __  Constructors  __

        #region XML Generation


        /// <summary>
        /// Must equal the document's root element name exactly for anything to load.
        /// </summary>
        public const string __XMLROOTNODENAME = "PayMethod";

        #endregion XML Generation
    }
    #endregion PayMethod Class

    #region PayMethods Class

    /// <summary>
    /// An ordinary list of parsed payment methods that adds no behaviour of its own.
    /// </summary>
    public class PayMethods : List<PayMethod>
    {
        #region XML Generation


        internal const string __XMLROOTNODENAME = "PayMethods";

        #endregion XML Generation
        #region __ Constructors __
        public PayMethods()
        {
        }

        #endregion __ Constructors __
    }
    #endregion
}
