/*
 * Maps an XML payment-terminal reply onto plain objects for System.Xml.Serialization's
 * XmlSerializer. Response is the root element and PosInput is an optional child element inside it.
 * Every value is held as the raw text of its element or attribute, so amounts, dates and codes are
 * neither parsed nor validated here. Elements absent from the XML leave their property null.
 * RefNumber and AppStatusCode can take several values.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace TD_Noire
{ 
    /// <summary>
    /// PosInput is the root name only when this type is serialized on its own; nested in Response,
    /// the name comes from the property's XmlElement attribute, which is the same here.
    /// </summary>
    [XmlRoot(ElementName = "PosInput")]
    public class PosInput
    {
        /// <summary>
        /// Kept as text, so a timeout value is never converted to a number here and callers must
        /// parse it.
        /// </summary>
        [XmlElement(ElementName = "InputTimeout")]
        public string InputTimeout { get; set; }
        [XmlElement(ElementName = "PhoneNumber")]
        public string PhoneNumber { get; set; }
        /// <summary>
        /// Read from an attribute of the PosInput element itself, e.g. &lt;PosInput
        /// Reason="..."&gt;, not from a child element; null when the attribute is absent.
        /// </summary>
        [XmlAttribute(AttributeName = "Reason")]
        public string Reason { get; set; }
    }

    /// <summary>
    /// Root type of the reply; the serializer fills properties by element or attribute name, and
    /// elements with no matching property are skipped.
    /// </summary>
    [XmlRoot(ElementName = "Response")]
    public class Response
    {
        /// <summary>
        /// Null when the reply has no PosInput child, so callers must check it before reading its
        /// fields.
        /// </summary>
        [XmlElement(ElementName = "PosInput")]
        public PosInput PosInput { get; set; }

        /// <summary>
        /// All amounts, codes and dates from here on pass through as strings exactly as received,
        /// including any leading zeros or decimal formatting.
        /// </summary>
        [XmlElement(ElementName = "ResponseCode")]
        public string ResponseCode { get; set; }

        [XmlElement(ElementName = "Date")]
        public string Date { get; set; }

        [XmlElement(ElementName = "Time")]
        public string Time { get; set; }

        [XmlElement(ElementName = "Amount")]
        public string Amount { get; set; }

        [XmlElement(ElementName = "CashbackAmount")]
        public string CashbackAmount { get; set; }

        [XmlElement(ElementName = "TipAmount")]
        public string TipAmount { get; set; }

        [XmlElement(ElementName = "TotalAmount")]
        public string TotalAmount { get; set; }

        [XmlElement(ElementName = "AuthCode")]
        public string AuthCode { get; set; }

        [XmlElement(ElementName = "AccountNumber")]
        public string AccountNumber { get; set; }

        [XmlElement(ElementName = "CardholderName")]
        public string CardholderName { get; set; }

        [XmlElement(ElementName = "CardEntryMethod")]
        public string CardEntryMethod { get; set; }

        [XmlElement(ElementName = "CardBrand")]
        public string CardBrand { get; set; }

        [XmlElement(ElementName = "CardExpDate")]
        public string CardExpDate { get; set; }

        [XmlElement(ElementName = "CardLanguageCode")]
        public string CardLanguageCode { get; set; }

        [XmlElement(ElementName = "Invoice")]
        public string Invoice { get; set; }

        [XmlElement(ElementName = "EmvAID")]
        public string EmvAID { get; set; }

        [XmlElement(ElementName = "EmvAppLabel")]
        public string EmvAppLabel { get; set; }

        [XmlElement(ElementName = "EmvAppName")]
        public string EmvAppName { get; set; }

        [XmlElement(ElementName = "EmvTVR")]
        public string EmvTVR { get; set; }

        [XmlElement(ElementName = "EmvTSI")]
        public string EmvTSI { get; set; }

        [XmlElement(ElementName = "EmvAC")]
        public string EmvAC { get; set; }

        [XmlElement(ElementName = "Trace")]
        public string Trace { get; set; }

        [XmlElement(ElementName = "RRN")]
        public string RRN { get; set; }

        [XmlElement(ElementName = "PinVerified")]
        public string PinVerified { get; set; }

        [XmlElement(ElementName = "MerchantNumber")]
        public string MerchantNumber { get; set; }

        /// <summary>
        /// No XmlArray wrapper is declared, so each repeated &lt;RefNumber&gt; sibling element adds
        /// one entry; two such elements give a two-entry list.
        /// </summary>
        [XmlElement(ElementName = "RefNumber")]
        public List<string> RefNumber { get; set; }

        /// <summary>
        /// Same inline repetition as RefNumber: every &lt;AppStatusCode&gt; element becomes one
        /// list entry, in document order.
        /// </summary>
        [XmlElement(ElementName = "AppStatusCode")]
        public List<string> AppStatusCode { get; set; }

        [XmlElement(ElementName = "SignatureRequired")]
        public string SignatureRequired { get; set; }

		/// <summary>
		/// Type, TranId and Version are attributes of the &lt;Response&gt; element itself; their
		/// position among the element properties has no effect on how they are read.
		/// </summary>
		[XmlAttribute(AttributeName = "Type")]
		public string Type { get; set; }

		[XmlAttribute(AttributeName = "TranId")]
		public string TranId { get; set; }

		[XmlAttribute(AttributeName = "Version")]
		public string Version { get; set; }

		[XmlElement(ElementName = "HostResponseCode")]
		public string HostResponseCode { get; set; }

		[XmlElement(ElementName = "TerminalID")]
		public string TerminalID { get; set; }

		[XmlElement(ElementName = "Last4DigitsOfPan")]
		public string Last4DigitsOfPan { get; set; }

		[XmlElement(ElementName = "EmvAcType")]
		public string EmvAcType { get; set; }

		[XmlElement(ElementName = "EmvAIP")]
		public string EmvAIP { get; set; }

		[XmlElement(ElementName = "EmvATC")]
		public string EmvATC { get; set; }

		[XmlElement(ElementName = "EmvCVMR")]
		public string EmvCVMR { get; set; }

		[XmlElement(ElementName = "EmvIACDF")]
		public string EmvIACDF { get; set; }

		[XmlElement(ElementName = "EmvIACDN")]
		public string EmvIACDN { get; set; }

		[XmlElement(ElementName = "EmvIACOL")]
		public string EmvIACOL { get; set; }

		[XmlElement(ElementName = "EmvIAD")]
		public string EmvIAD { get; set; }

		[XmlElement(ElementName = "EmvPS")]
		public string EmvPS { get; set; }

		[XmlElement(ElementName = "EmvRFIDTTQ")]
		public string EmvRFIDTTQ { get; set; }

		[XmlElement(ElementName = "EmvRFIDCTQ")]
		public string EmvRFIDCTQ { get; set; }

		[XmlElement(ElementName = "EmvUPD")]
		public string EmvUPD { get; set; }

		[XmlElement(ElementName = "AccountType")]
		public string AccountType { get; set; }

		[XmlElement(ElementName = "TranStatusMerch")]
		public string TranStatusMerch { get; set; }

		[XmlElement(ElementName = "TranStatusCust")]
		public string TranStatusCust { get; set; }
	}
}
