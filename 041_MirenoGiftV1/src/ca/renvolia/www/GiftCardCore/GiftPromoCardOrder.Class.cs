/*
 * Holds a gift or promo card order, made up of customer contact fields, an order type and status,
 * campaign ids and a list of line items, and converts it to and from an XML string. Reading an Xml
 * property builds a new document from the current fields. Writing it parses the string and copies
 * back only the elements it finds. LineItems and LineItem follow the same pattern, so the order's
 * XML embeds a LineItems element holding one LineItem element per item. Each loader catches and
 * discards every exception, so bad input leaves the object partly updated rather than failing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.www.GiftCardCore
{
    /// <summary>
    /// The only constructor takes the order type and location. To rebuild an order from XML, first
    /// construct one with those values, then set Xml. Fields absent from the XML keep what the
    /// constructor or initializers gave them.
    /// </summary>
    public class GiftPromoCardOrder
    {
        /// <summary>
        /// Root element name that GetXmlData writes and LoadXmlData requires. A document whose root
        /// has another name changes nothing on load.
        /// </summary>
        public const String __XMLROOTNODENAME = "GiftPromoCardOrder";

        public int CampaignId;
        public int CampaignBlastId;
        public String CreatedBy = String.Empty;
        /// <summary>
        /// Stamped with local time when the object is created. It is written as a tick count and
        /// read back with new DateTime(ticks), which gives Kind Unspecified.
        /// </summary>
        public DateTime CreatedOn = DateTime.Now;
        public String CustomerNumber = String.Empty;
        public String CustomerName = String.Empty;
        public String CustomerCompanyName = String.Empty;
        public String CustomerAddress1 = String.Empty;
        public String CustomerAddress2 = String.Empty;
        public String CustomerAddress3 = String.Empty;
        public String CustomerCity = String.Empty;
        public String CustomerProvince = String.Empty;
        public String CustomerCountry = String.Empty;
        public String CustomerPostalCode = String.Empty;
        public String CustomerEmailAddress = String.Empty;
        public String CustomerPhoneNumber = String.Empty;
        /// <summary>
        /// Serialised as a nested LineItems element only when it holds at least one item.
        /// </summary>
        public LineItems Items = new LineItems();
        public String LocationId = String.Empty;
        public int OrderId;
        public String OrderReference = String.Empty;
        /// <summary>
        /// Written as its integer value unless it is Undefined (0). On load the integer is cast
        /// back without checking it against the enum members.
        /// </summary>
        public OrderTypes OrderType;
        public String RegisterId = String.Empty;
        public String POSTransId = String.Empty;
        /// <summary>
        /// Starts as Created (0), which is never written. XML for a Created order therefore has no
        /// Status element, and loading it keeps whatever Status the target already holds.
        /// </summary>
        public Statuses Status;
        /// <summary>
        /// Each get rebuilds the string from scratch. Each set merges parsed values into this
        /// object instead of replacing it.
        /// </summary>
        public String Xml { // XML Representation Wrapper With The Order As The Root
            get { return this.GetXmlData(); }
            set { this.LoadXmlData(value); }
        }

        /// <summary>
        /// A List of LineItem extended with an XML form and a text summary. Items can be added and
        /// iterated like any list.
        /// </summary>
        public class LineItems : System.Collections.Generic.List<LineItem>
        {
            public const String __XMLROOTNODENAME = "LineItems";

            /// <summary>
            /// One line per item, joined with Environment.NewLine. An empty list gives an empty
            /// string.
            /// </summary>
            public string Summary {
                get { return this.GetSummary(); }
            }

            public String Xml { // XML Representation Wrapper With LinesItems As The Root
                get { return this.GetXmlData(); }
                set { this.LoadXmlData(value); }
            }

            private String GetSummary()
            {
                // Quantity 2 and Amount 2550 give "Qty: 2, Amount: 25.50". N2 uses the current
                // culture's group and decimal separators.
                return String.Join(Environment.NewLine, this.Select(x => String.Format("Qty: {0}, Amount: {1}", x.Quantity, x.AmountAsMoney.ToString("N2"))));
            }

            private String GetXmlData() {
                XmlDocument xmlData = new XmlDocument();
                // The root is created even for an empty list, so an empty list yields just an
                // empty LineItems element.
                xmlData.AppendChild(xmlData.CreateElement(__XMLROOTNODENAME));

                foreach (GiftPromoCardOrder.LineItem lineItemValue in this) {
                    // Appending through InnerXml re-parses the root's content on each pass. Items
                    // end up in list order.
                    xmlData[__XMLROOTNODENAME].InnerXml += lineItemValue.Xml;
                }

                // The document's InnerXml has no XML declaration, so the order serialiser can
                // splice this string straight into its own root.
                return xmlData.InnerXml;
            }

            private void LoadXmlData(String xmlData) {
                try {
                    // Clearing first means a failed or empty load leaves the list empty rather
                    // than holding earlier items.
                    this.Clear();

                    XmlDocument xmlDocument = new System.Xml.XmlDocument();
                    xmlDocument.InnerXml = xmlData;

                    // Without a LineItems root the list stays empty.
                    if (xmlDocument[GiftPromoCardOrder.LineItems.__XMLROOTNODENAME] == null)
                        return;

                    // Every child node becomes an item, whatever its name. A child that is not a
                    // LineItem element produces an item whose three fields are all 0.
                    foreach (System.Xml.XmlNode xmlNode in xmlDocument[GiftPromoCardOrder.LineItems.__XMLROOTNODENAME]) {
                        // Each item parses its own OuterXml through the LineItem.Xml setter.
                        GiftPromoCardOrder.LineItem lineItemData = new GiftPromoCardOrder.LineItem() {
                            Xml = xmlNode.OuterXml
                        };

                        // If an exception is thrown partway, items already added stay in the list.
                        this.Add(lineItemData);
                    }
                }
                catch (Exception) {
                    // Nothing To Do
                }
            }
        }

        /// <summary>
        /// One entry of an order: an amount, a card style and a quantity, each an int.
        /// </summary>
        public class LineItem
        {
            public const String __XMLROOTNODENAME = "LineItem";

            /// <summary>
            /// Amount is held in hundredths; AmountAsMoney divides by 100, so 2550 reads as 25.50.
            /// </summary>
            public int Amount;
            public int CardStyle;
            public int Quantity;

            public double AmountAsMoney {
                // Converting to double before dividing keeps the fraction. Dividing the int by 100
                // would turn 2550 into 25.
                get { return Convert.ToDouble(this.Amount) / 100; }
            }

            public String Xml { // XML Representation Wrapper With LineItem As The Root
                get { return this.GetXmlData(); }
                set { this.LoadXmlData(value); }
            }

            /// <summary>
            /// Always writes all three child elements, even when a value is 0. The order
            /// serialiser, by contrast, skips zero values.
            /// </summary>
            private String GetXmlData() {
                XmlDocument xmlData = new System.Xml.XmlDocument();

                xmlData.AppendChild(xmlData.CreateElement(__XMLROOTNODENAME));

                xmlData[LineItem.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("Amount"));
                xmlData[LineItem.__XMLROOTNODENAME]["Amount"].InnerText = this.Amount.ToString();

                xmlData[LineItem.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CardStyle"));
                xmlData[LineItem.__XMLROOTNODENAME]["CardStyle"].InnerText = this.CardStyle.ToString();

                xmlData[LineItem.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("Quantity"));
                xmlData[LineItem.__XMLROOTNODENAME]["Quantity"].InnerText = this.Quantity.ToString();

                return xmlData.InnerXml;
            }

            /// <summary>
            /// Fields whose elements are missing keep their previous values.
            /// </summary>
            private void LoadXmlData(String xmlData) {
                try {
                    XmlDocument xmlDocument = new System.Xml.XmlDocument();
                    xmlDocument.InnerXml = xmlData;

                    // Any root other than LineItem leaves all three fields unchanged.
                    if (xmlDocument[LineItem.__XMLROOTNODENAME] == null)
                        return;
                    // TryParse writes 0 into the field when the text is not a valid integer, so
                    // bad text resets that field rather than keeping the old value.
                    if (xmlDocument[LineItem.__XMLROOTNODENAME]["Amount"] != null)
                        Int32.TryParse(xmlDocument[LineItem.__XMLROOTNODENAME]["Amount"].InnerText, out this.Amount);
                    if (xmlDocument[LineItem.__XMLROOTNODENAME]["CardStyle"] != null)
                        Int32.TryParse(xmlDocument[LineItem.__XMLROOTNODENAME]["CardStyle"].InnerText, out this.CardStyle);
                    if (xmlDocument[LineItem.__XMLROOTNODENAME]["Quantity"] != null)
                        Int32.TryParse(xmlDocument[LineItem.__XMLROOTNODENAME]["Quantity"].InnerText, out this.Quantity);
                }
                catch (Exception) {
                    // Nothing To Do
                }
            }
        }
        
        /// <summary>
        /// Stored in XML as its integer value. The values are not consecutive: CampaignBlast is 20.
        /// </summary>
        public enum OrderTypes
        {
            Undefined   = 0,
            Corporate   = 1,
            Individual  = 2,
            CardReplacement = 3,
            CampaignBlast = 20
        }

        /// <summary>
        /// Stored as integers with gaps between members, so a value cast from XML can be a number
        /// with no named member.
        /// </summary>
        public enum Statuses
        {
            Created     = 0,
            Confirmed   = 1,
            FulfilmentPrinted = 50,
            Cancelled   = 98,
            Completed   = 99
        }

        /// <summary>
        /// Other fields start from their initializers: empty strings, zero ids, CreatedOn at the
        /// current local time, Status Created and an empty item list.
        /// </summary>
        public GiftPromoCardOrder(OrderTypes orderType, String locationId)
        {
            this.OrderType = orderType;
            this.LocationId = locationId;
        }

        // Manages The Generation Of An Order Reference, Which Is Typically Provided By The Order Creator But May Or May Not Be Present
        public void AssignOrderReference()
        {
            // A non-blank reference is kept, so repeated calls change nothing after the first
            // assignment.
            if (String.IsNullOrWhiteSpace(this.OrderReference))
            {
                // The custom date format copies {0}, {1} and the dashes as literal text, giving a
                // two-digit UTC year, {0}, dash, {1}, dash, then HHmmss and four fraction digits.
                // String.Format then fills {0} with the unpadded day of year and {1} with a random
                // 0 to 998 padded to three digits. Day 45 and random 7 give a middle part of
                // 45-007. Random is seeded from a new Guid's hash code.
                this.OrderReference = String.Format(DateTime.UtcNow.ToString("yy{0}-{1}-HHmmssffff"), DateTime.UtcNow.DayOfYear, (new Random(Guid.NewGuid().GetHashCode())).Next(0, 999).ToString().PadLeft(3, '0'));
            }
        }

        /// <summary>
        /// Writes only fields that carry a value: ints above 0, strings that are not null or white
        /// space, CreatedOn other than MinValue, and enums other than their 0 member. Elements
        /// follow a fixed order, with LineItems placed between CustomerPhoneNumber and LocationId.
        /// </summary>
        private String GetXmlData()
        {
            XmlDocument xmlData = new System.Xml.XmlDocument();

            xmlData.AppendChild(xmlData.CreateElement(GiftPromoCardOrder.__XMLROOTNODENAME));

            // A zero or negative id is left out, so loading this XML into an existing object keeps
            // that object's own value.
            if (this.CampaignId > 0)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CampaignId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CampaignId"].InnerText = this.CampaignId.ToString();
            }

            if (this.CampaignBlastId > 0)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CampaignBlastId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CampaignBlastId"].InnerText = this.CampaignBlastId.ToString();
            }

            if (!String.IsNullOrWhiteSpace(this.CreatedBy))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CreatedBy"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CreatedBy"].InnerText = this.CreatedBy;
            }

            if (this.CreatedOn != DateTime.MinValue)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CreatedOn"));
                // Ticks carry the exact value with no culture-dependent date text.
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CreatedOn"].InnerText = this.CreatedOn.Ticks.ToString();
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerNumber))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerNumber"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerNumber"].InnerText = this.CustomerNumber;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerName))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerName"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerName"].InnerText = this.CustomerName;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerCompanyName))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerCompanyName"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerCompanyName"].InnerText = this.CustomerCompanyName;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerAddress1))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerAddress1"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerAddress1"].InnerText = this.CustomerAddress1;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerAddress2))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerAddress2"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerAddress2"].InnerText = this.CustomerAddress2;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerAddress3))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerAddress3"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerAddress3"].InnerText = this.CustomerAddress3;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerCity))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerCity"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerCity"].InnerText = this.CustomerCity;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerProvince))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerProvince"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerProvince"].InnerText = this.CustomerProvince;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerCountry))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerCountry"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerCountry"].InnerText = this.CustomerCountry;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerPostalCode))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerPostalCode"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerPostalCode"].InnerText = this.CustomerPostalCode;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerEmailAddress))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerEmailAddress"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerEmailAddress"].InnerText = this.CustomerEmailAddress;
            }

            if (!String.IsNullOrWhiteSpace(this.CustomerPhoneNumber))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("CustomerPhoneNumber"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["CustomerPhoneNumber"].InnerText = this.CustomerPhoneNumber;
            }

            if (this.Items.Count > 0)
            {
                // Splices the LineItems markup as raw XML after the preceding elements, re-parsing
                // the root's content.
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].InnerXml += this.Items.Xml;
            }

            if (!String.IsNullOrWhiteSpace(this.LocationId))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("LocationId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["LocationId"].InnerText = this.LocationId;
            }

            if (this.OrderId > 0)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("OrderId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["OrderId"].InnerText = this.OrderId.ToString();
            }

            if (!String.IsNullOrWhiteSpace(this.OrderReference))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("OrderReference"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["OrderReference"].InnerText = this.OrderReference;
            }

            if (this.OrderType != OrderTypes.Undefined)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("OrderType"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["OrderType"].InnerText = ((int)this.OrderType).ToString();
            }

            if (!String.IsNullOrWhiteSpace(this.RegisterId))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("RegisterId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["RegisterId"].InnerText = this.RegisterId;
            }

            if (!String.IsNullOrWhiteSpace(this.POSTransId))
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("POSTransId"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["POSTransId"].InnerText = this.POSTransId;
            }

            if (this.Status != Statuses.Created)
            {
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME].AppendChild(xmlData.CreateElement("Status"));
                xmlData[GiftPromoCardOrder.__XMLROOTNODENAME]["Status"].InnerText = ((int)this.Status).ToString();
            }

            return xmlData.InnerXml;
        }

        /// <summary>
        /// Each element is found as the first child of that name, so later duplicates are ignored.
        /// Missing elements leave their fields untouched.
        /// </summary>
        private void LoadXmlData(String xmlData)
        {
            try
            {
                XmlDocument xmlDocument = new System.Xml.XmlDocument();
                xmlDocument.InnerXml = xmlData;

                // A document with a different root leaves the object unchanged.
                if (xmlDocument[GiftPromoCardOrder.__XMLROOTNODENAME] == null)
                    return;

                System.Xml.XmlNode xmlNode = xmlDocument[GiftPromoCardOrder.__XMLROOTNODENAME];

                // TryParse sets the field to 0 on bad text. The other numeric fields below use
                // Parse, which throws instead.
                if (xmlNode["CampaignBlastId"] != null)
                    Int32.TryParse(xmlNode["CampaignBlastId"].InnerText, out this.CampaignBlastId); 
                if (xmlNode["CampaignId"] != null)
                    Int32.TryParse(xmlNode["CampaignId"].InnerText, out this.CampaignId);
                if (xmlNode["CreatedBy"] != null)
                    this.CreatedBy = xmlNode["CreatedBy"].InnerText;
                // Bad tick text throws here. The catch below then skips every later field, so
                // CustomerNumber onward keep their previous values.
                if (xmlNode["CreatedOn"] != null)
                    this.CreatedOn = new System.DateTime(Int64.Parse(xmlNode["CreatedOn"].InnerText));
                if (xmlNode["CustomerNumber"] != null)
                    this.CustomerNumber = xmlNode["CustomerNumber"].InnerText;
                if (xmlNode["CustomerName"] != null)
                    this.CustomerName = xmlNode["CustomerName"].InnerText;
                if (xmlNode["CustomerCompanyName"] != null)
                    this.CustomerCompanyName = xmlNode["CustomerCompanyName"].InnerText;
                if (xmlNode["CustomerAddress1"] != null)
                    this.CustomerAddress1 = xmlNode["CustomerAddress1"].InnerText;
                if (xmlNode["CustomerAddress2"] != null)
                    this.CustomerAddress2 = xmlNode["CustomerAddress2"].InnerText;
                if (xmlNode["CustomerAddress3"] != null)
                    this.CustomerAddress3 = xmlNode["CustomerAddress3"].InnerText;
                if (xmlNode["CustomerCity"] != null)
                    this.CustomerCity = xmlNode["CustomerCity"].InnerText;
                if (xmlNode["CustomerProvince"] != null)
                    this.CustomerProvince = xmlNode["CustomerProvince"].InnerText;
                if (xmlNode["CustomerCountry"] != null)
                    this.CustomerCountry = xmlNode["CustomerCountry"].InnerText;
                if (xmlNode["CustomerPostalCode"] != null)
                    this.CustomerPostalCode = xmlNode["CustomerPostalCode"].InnerText;
                if (xmlNode["CustomerEmailAddress"] != null)
                    this.CustomerEmailAddress = xmlNode["CustomerEmailAddress"].InnerText;
                if (xmlNode["CustomerPhoneNumber"] != null)
                    this.CustomerPhoneNumber = xmlNode["CustomerPhoneNumber"].InnerText;
                // Passes the whole LineItems element to the list setter, which clears the list and
                // rebuilds it from the element's children.
                if (xmlNode["LineItems"] != null)
                    this.Items.Xml = xmlNode["LineItems"].OuterXml;
                if (xmlNode["LocationId"] != null)
                    this.LocationId = xmlNode["LocationId"].InnerText;
                // Parse throws on bad text, leaving OrderId and every field after it unchanged.
                if (xmlNode["OrderId"] != null)
                    this.OrderId = Int32.Parse(xmlNode["OrderId"].InnerText);
                if (xmlNode["OrderReference"] != null)
                    this.OrderReference = xmlNode["OrderReference"].InnerText;
                // An integer with no matching member is still cast and stored.
                if (xmlNode["OrderType"] != null)
                    this.OrderType = (OrderTypes) Int32.Parse(xmlNode["OrderType"].InnerText);
                if (xmlNode["RegisterId"] != null)
                    this.RegisterId = xmlNode["RegisterId"].InnerText;
                if (xmlNode["POSTransId"] != null)
                    this.POSTransId = xmlNode["POSTransId"].InnerText;
                // Status is read last, so bad text here affects only Status.
                if (xmlNode["Status"] != null)
                    this.Status = (Statuses)Int32.Parse(xmlNode["Status"].InnerText);
            }
            catch (Exception)
            {
                // Nothing To Do
            }
        }
    }
}
