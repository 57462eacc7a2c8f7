/*
 * Loads payment-method settings from a PayMethod XML fragment into public fields; each field keeps
 * its default when its element is absent. Loading goes through the string constructor or the
 * write-only Xml property, and both call LoadXml. PayMethods is a plain list of these objects, and
 * POS_JalsaLixPOS_Utils holds one shared static PayMethods instance for the assembly.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    #region PAYMETHOD

    /// <summary>
    /// this object will be converted a string representation of pay methods to combo box (Name=property, value=key) options
    /// </summary>
    public class PayMethod
    {
        /// <summary>
        /// Write-only. Assigning parses over the current values, so fields whose elements are
        /// missing from the new XML keep what they had.
        /// </summary>
        internal string Xml
        {
            set
            {
                LoadXml(value);
            }
        }

        /// <summary>
        /// Holds the last XML whose root was PayMethod; XML with any other root leaves it
        /// unchanged.
        /// </summary>
        public string XmlData = string.Empty;
        public bool AuthRequired = false;
        public int AuthType = 0;
        public bool CanRetip = false;
        public string Descript = string.Empty;
        public bool DisableCashDrawer = false;
        public bool DisableExpiry = false;
        /// <summary>
        /// Stays 1.0 only when the element is absent; a present but unparseable value is set to 0
        /// by TryParse.
        /// </summary>
        public double ExchangeRate = 1.0;
        public bool ForbitOnWeb = false;
        public bool IsCurrency = false;
        public string MethodIndex = string.Empty;
        public bool NoPreAuth = false;
        public bool NoSwipe = false;
        public int NumDecimals = 2;
        public bool PrintOnRec = false;
        public int SecLevel = 0;
        public double TipSurCharge = 0.0;

        public const string __XMLROOTNODENAME = "PayMethod";
        
        #region CONSTRUCTOR
        
        /// <summary>
        /// default constructor
        /// </summary>
        public PayMethod()
        {
        }

        /// <summary>
        /// constructor with XMl
        /// </summary>
        public PayMethod(string xmlData)
            : this()
        {
            LoadXml(xmlData);
        }

        #endregion CONSTRUCTOR

        #region FUNCTION

        /// <summary>
        /// load from xml
        /// </summary>
        private void LoadXml(string xmlData)
        {
            System.Xml.XmlDocument objXmlDocument = new System.Xml.XmlDocument();
            // With no resolver, external DTDs and entities are not fetched during parsing.
            objXmlDocument.XmlResolver = null;
            // Malformed XML throws here, before any field is touched, and the exception reaches
            // the caller.
            objXmlDocument.InnerXml = xmlData;

            // Element lookup is case-sensitive and takes the first child with that name, so a root
            // named "paymethod" loads nothing.
            if (objXmlDocument[__XMLROOTNODENAME] == null) return;

            this.XmlData = xmlData;


            // Each TryParse writes straight into its field and, on failure, sets it to false, 0 or
            // 0.0 rather than keeping the default; e.g. <NumDecimals>two</NumDecimals> leaves
            // NumDecimals at 0. Boolean.TryParse accepts "true" or "false" in any letter case, but
            // not "1" or "0".
            if (objXmlDocument[__XMLROOTNODENAME]["AuthRequired"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["AuthRequired"].InnerText, out this.AuthRequired);

            if (objXmlDocument[__XMLROOTNODENAME]["AuthType"] != null)
                Int32.TryParse(objXmlDocument[__XMLROOTNODENAME]["AuthType"].InnerText, out this.AuthType);

            if (objXmlDocument[__XMLROOTNODENAME]["CanRetip"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["CanRetip"].InnerText, out this.CanRetip);

            if (objXmlDocument[__XMLROOTNODENAME]["Descript"] != null)
                this.Descript = objXmlDocument[__XMLROOTNODENAME]["Descript"].InnerText;

            if (objXmlDocument[__XMLROOTNODENAME]["DisableCashDrawer"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["DisableCashDrawer"].InnerText, out this.DisableCashDrawer);

            if (objXmlDocument[__XMLROOTNODENAME]["DisableExpiry"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["DisableExpiry"].InnerText, out this.DisableExpiry);

            // Double.TryParse uses the current culture, so under a culture with a comma decimal
            // separator "1.25" can fail and yield 0.
            if (objXmlDocument[__XMLROOTNODENAME]["ExchangeRate"] != null)
                Double.TryParse(objXmlDocument[__XMLROOTNODENAME]["ExchangeRate"].InnerText, out this.ExchangeRate);

            if (objXmlDocument[__XMLROOTNODENAME]["ForbitOnWeb"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["ForbitOnWeb"].InnerText, out this.ForbitOnWeb);

            if (objXmlDocument[__XMLROOTNODENAME]["IsCurrency"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["IsCurrency"].InnerText, out this.IsCurrency);

            if (objXmlDocument[__XMLROOTNODENAME]["MethodIndex"] != null)
                this.MethodIndex = objXmlDocument[__XMLROOTNODENAME]["MethodIndex"].InnerText;

            if (objXmlDocument[__XMLROOTNODENAME]["NoPreAuth"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["NoPreAuth"].InnerText, out this.NoPreAuth);

            if (objXmlDocument[__XMLROOTNODENAME]["NoSwipe"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["NoSwipe"].InnerText, out this.NoSwipe);

            if (objXmlDocument[__XMLROOTNODENAME]["NumDecimals"] != null)
                Int32.TryParse(objXmlDocument[__XMLROOTNODENAME]["NumDecimals"].InnerText, out this.NumDecimals);

            if (objXmlDocument[__XMLROOTNODENAME]["PrintOnRec"] != null)
                Boolean.TryParse(objXmlDocument[__XMLROOTNODENAME]["PrintOnRec"].InnerText, out this.PrintOnRec);

            if (objXmlDocument[__XMLROOTNODENAME]["SecLevel"] != null)
                Int32.TryParse(objXmlDocument[__XMLROOTNODENAME]["SecLevel"].InnerText, out this.SecLevel);

            if (objXmlDocument[__XMLROOTNODENAME]["TipSurCharge"] != null)
                Double.TryParse(objXmlDocument[__XMLROOTNODENAME]["TipSurCharge"].InnerText, out this.TipSurCharge);

        }

        #endregion FUNCTION
    }

    /// <summary>
    /// Collection of PayMethod for Pay On POS
    /// </summary>
    public class PayMethods : List<PayMethod>
    {
        /// <summary>
        /// Root element name for a list of pay methods; nothing here reads it.
        /// </summary>
        internal const string __XMLROOTNODENAME = "PayMethods";
        
        public PayMethods()
            : base()
        {

        }
    }

    #endregion PAYMETHOD

    #region Utils Class
    /// <summary>
    /// private variable holder for pos object
    /// </summary>
    public static class POS_JalsaLixPOS_Utils
    {
        /// <summary>
        /// One list shared by the whole assembly; every reader and writer sees the same instance.
        /// </summary>
        internal static PayMethods PAY_METHODS = new PayMethods();
    }
    #endregion
}
