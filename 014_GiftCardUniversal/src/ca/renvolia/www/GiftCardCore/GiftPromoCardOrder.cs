using ca.renvolia.platforms.promo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.www.GiftCardCore
{
    /// <summary>
    /// A new model for an order
    /// </summary>
    public class GiftPromoCardOrder
    {
        /// <summary>
        /// The different order types available
        /// </summary>
        public enum OrderTypes : int
        {
            Undefined = 0,                  // Order type has not been defined
            Corporate = 1,                  // Corporate orders are fixed priced with minimal costing as a corporate balk order with a fixed fee
            Individual = 2,                 // Individual orders are cost based on value per card with a shipping cost attached to the individual
            CardReplacement = 3,            // A card replacement order request is there to correct or replace the number that was issued and failed
            CampaignBlast = 20,		        // A group order initiated from a campaign blast
        }

        /// <summary>
        /// Extensions for XML Serialization of the class
        /// </summary>
        public const string __XMLROOTNODENAME = "GiftPromoCardOrder";

        #region Properties

        /// <summary>
        /// The ID of the campaign if any has been assigned to the blast 
        /// </summary>
        public int CampaignId;

        /// <summary>
        /// If the campaign is actually blasted then it can save the campaign blast ID too           
        /// </summary>
        public int CampaignBlastId;

        /// <summary>
        /// ID of the order placed through the normal process
        /// </summary>
        public int OrderId;

        /// <summary>
        /// Type of order for processing being a Corporate, Individual or system
        /// </summary>
        public OrderTypes OrderType;

        /// <summary>
        /// The status of the order as it processes through the system
        /// </summary>
        public Statuses Status;

        /// <summary>
        /// Full Xml data for the order to be processed for accounting purposes
        /// </summary>
        public string Xml
        {
            get
            {
                return GetXmlData();
            }
            set
            {
                LoadXmlData(value);
            }
        }

        #endregion

        #region Order definitions

        /// <summary>
        /// Account to be billed for the transaction
        /// </summary>
        public string CreatedBy = string.Empty;

        /// <summary>
        /// Date of the transaction creation to verify that there are no duplicate transactions
        /// </summary>
        public DateTime CreatedOn = System.DateTime.Now;

        /// <summary>
        /// The billing number of the account being billed
        /// </summary>
        public string CustomerNumber = string.Empty;

        /// <summary>
        /// The name of the customer being invoice
        /// </summary>
        public string CustomerName = string.Empty;

        /// <summary>
        /// The company name of the company being invoiced
        /// </summary>
        public string CustomerCompanyName = string.Empty;

        /// <summary>
        /// Address according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerAddress1 = string.Empty;

        /// <summary>
        /// Address according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerAddress2 = string.Empty;

        /// <summary>
        /// Address according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerAddress3 = string.Empty;

        /// <summary>
        /// The city of the customer according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerCity = string.Empty;

        /// <summary>
        /// The province for the customer according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerProvince = string.Empty;

        /// <summary>
        /// The Country code for the customer according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerCountry = string.Empty;

        /// <summary>
        /// The Postal Code code for the customer according to the CRA as specified in the documentations
        /// </summary>
        public string CustomerPostalCode = string.Empty;

        /// <summary>
        /// Customer email address for contact
        /// </summary>
        public string CustomerEmailAddress = string.Empty;

        /// <summary>
        /// Customer phone number for contact
        /// </summary>
        public string CustomerPhoneNumber = string.Empty;

        /// <summary>
        /// Details of the order that is being placed
        /// </summary>
        public LineItems Items = new LineItems();

        /// <summary>
        /// The LocID that is associated with the band that is in the order when an originator and deliverer band types are different 
        /// and the accrual needs to take place on the Deliverers band for proper accounting
        /// </summary>
        public string LocationId = string.Empty;

        /// <summary>
        /// Order Reference for verification on that regestration
        /// </summary>
        public string OrderReference = string.Empty;

        /// <summary>
        /// Optional registration id for card services
        /// </summary>
        public string RegisterId = String.Empty;

        /// <summary>
        /// Optional POS Transaction ID
        /// </summary>
        public string POSTransId = String.Empty;

        #endregion

        #region Constructors

        /// <summary>
        /// Default initilization for the order including the type of order
        /// </summary>
        /// <param name="orderType">The Corporate, Individual or System order type</param>
        /// <param name="locationId">The LocID that is assigned to the band</param>
        public GiftPromoCardOrder(OrderTypes orderType, string locationId)
        {
            OrderType = orderType;
            LocationId = locationId;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Assigns the order reference number if none has been assigned yet
        /// </summary>
        public void AssignOrderReference()
        {
            if (string.IsNullOrWhiteSpace(this.OrderReference))
            {
                // The format string is built first: "yy{0}-{1}-HHmmssffff" becomes the year digits
                // plus the day of year, a random 000–998 padded to 3 digits, and the time of day.
                // The clock is read twice, so the day and the time can fall on either side of
                // midnight.
                OrderReference = string.Format(DateTime.UtcNow.ToString("yy{0}-{1}-HHmmssffff"), DateTime.UtcNow.DayOfYear, new Random(Guid.NewGuid().GetHashCode()).Next(0, 999).ToString().PadLeft(3, '0'));
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Serializes all of the fields, properties to an XmlDocument and returns the OuterXml to be copied into another object
        /// </summary>
        /// <returns></returns>
        private string GetXmlData()
        {
            var xmlDatabase = new System.Xml.XmlDocument();

            xmlDatabase.AppendChild(xmlDatabase.CreateElement(__XMLROOTNODENAME));

            var xmlRootNode = xmlDatabase[__XMLROOTNODENAME];

            // Zero, empty and default values are not written. Loading such XML keeps the field's
            // existing or default value rather than clearing it.
            if (CampaignId > 0)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CampaignId"));
                xmlRootNode["CampaignId"].InnerText = CampaignId.ToString();
            }

            if (CampaignBlastId > 0)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CampaignBlastId"));
                xmlRootNode["CampaignBlastId"].InnerText = CampaignBlastId.ToString();
            }
            if (!string.IsNullOrWhiteSpace(CreatedBy))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CreatedBy"));
                xmlRootNode["CreatedBy"].InnerText = CreatedBy;
            }
            if (CreatedOn != DateTime.MinValue)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CreatedOn"));
                // CreatedOn is stored as ticks, which keeps full precision and avoids
                // culture-dependent date text; LoadXmlData reads it back with long.Parse.
                xmlRootNode["CreatedOn"].InnerText = CreatedOn.Ticks.ToString();
            }
            if (!string.IsNullOrWhiteSpace(CustomerNumber))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerNumber"));
                xmlRootNode["CustomerNumber"].InnerText = CustomerNumber;
            }
            if (!string.IsNullOrWhiteSpace(CustomerName))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerName"));
                xmlRootNode["CustomerName"].InnerText = CustomerName;
            }
            if (!string.IsNullOrWhiteSpace(CustomerCompanyName))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerCompanyName"));
                xmlRootNode["CustomerCompanyName"].InnerText = CustomerCompanyName;
            }
            if (!string.IsNullOrWhiteSpace(CustomerAddress1))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerAddress1"));
                xmlRootNode["CustomerAddress1"].InnerText = CustomerAddress1;
            }
            if (!string.IsNullOrWhiteSpace(CustomerAddress2))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerAddress2"));
                xmlRootNode["CustomerAddress2"].InnerText = CustomerAddress2;
            }
            if (!string.IsNullOrWhiteSpace(CustomerAddress3))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerAddress3"));
                xmlRootNode["CustomerAddress3"].InnerText = CustomerAddress3;
            }
            if (!string.IsNullOrWhiteSpace(CustomerCity))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerCity"));
                xmlRootNode["CustomerCity"].InnerText = CustomerCity;
            }
            if (!string.IsNullOrWhiteSpace(CustomerProvince))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerProvince"));
                xmlRootNode["CustomerProvince"].InnerText = CustomerProvince;
            }
            if (!string.IsNullOrWhiteSpace(CustomerCountry))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerCountry"));
                xmlRootNode["CustomerCountry"].InnerText = CustomerCountry;
            }
            if (!string.IsNullOrWhiteSpace(CustomerPostalCode))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerPostalCode"));
                xmlRootNode["CustomerPostalCode"].InnerText = CustomerPostalCode;
            }
            if (!string.IsNullOrWhiteSpace(CustomerEmailAddress))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerEmailAddress"));
                xmlRootNode["CustomerEmailAddress"].InnerText = CustomerEmailAddress;
            }
            if (!string.IsNullOrWhiteSpace(CustomerPhoneNumber))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("CustomerPhoneNumber"));
                xmlRootNode["CustomerPhoneNumber"].InnerText = CustomerPhoneNumber;
            }
            if (Items.Count > 0)
            {
                // The line items are appended as raw XML, so they land after the customer fields
                // and before LocationId in the element order.
                xmlRootNode.InnerXml += Items.Xml;
            }
            if (!string.IsNullOrWhiteSpace(LocationId))
                {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("LocationId"));
                xmlRootNode["LocationId"].InnerText = LocationId;
            }
            if (OrderId > 0)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("OrderId"));
                xmlRootNode["OrderId"].InnerText = OrderId.ToString();
            }
            if (!string.IsNullOrWhiteSpace(OrderReference))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("OrderReference"));
                xmlRootNode["OrderReference"].InnerText = OrderReference;
            }
            if (OrderType != OrderTypes.Undefined)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("OrderType"));
                xmlRootNode["OrderType"].InnerText = ((int)OrderType).ToString();
            }
            if (!string.IsNullOrWhiteSpace(RegisterId))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("RegisterId"));
                xmlRootNode["RegisterId"].InnerText = RegisterId;
            }
            if (!string.IsNullOrWhiteSpace(POSTransId))
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("POSTransId"));
                xmlRootNode["POSTransId"].InnerText = POSTransId;
            }
            // Created is the default and is omitted, so an order with no Status element loads as
            // Created.
            if (Status != Statuses.Created)
            {
                xmlRootNode.AppendChild(xmlDatabase.CreateElement("Status"));
                xmlRootNode["Status"].InnerText = ((int)Status).ToString();
            }

            return xmlDatabase.InnerXml;
        }

        /// <summary>
        /// Loads the top level xml data into the class with whatever is defined in the Xml string
        /// </summary>
        /// <param name="xmlData">The full Xml data object</param>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                var xmlDatabase = new System.Xml.XmlDocument();
                // A null XmlResolver stops the document from fetching external DTDs or entities
                // while parsing.
                xmlDatabase.XmlResolver = null;

                xmlDatabase.InnerXml = xmlData;

                // A document whose root is not GiftPromoCardOrder leaves every field unchanged.
                if (xmlDatabase[__XMLROOTNODENAME] == null)
                    return;

                var xmlRootNode = xmlDatabase[__XMLROOTNODENAME];
                if (xmlRootNode["CampaignBlastId"] != null)
                {
                    // Campaign IDs use TryParse, but OrderId, OrderType, Status and CreatedOn use
                    // Parse. Bad text in those throws, and the empty catch stops loading partway,
                    // so fields already read keep their new values.
                    int.TryParse(xmlRootNode["CampaignBlastId"].InnerText, out CampaignBlastId);
                }
                if (xmlRootNode["CampaignId"] != null)
                {
                    int.TryParse(xmlRootNode["CampaignId"].InnerText, out CampaignId);
                }
                if (xmlRootNode["CreatedBy"] != null) CreatedBy = xmlRootNode["CreatedBy"].InnerText;
                if (xmlRootNode["CreatedOn"] != null) CreatedOn = new System.DateTime(long.Parse(xmlRootNode["CreatedOn"].InnerText));
                if (xmlRootNode["CustomerNumber"] != null) CustomerNumber = xmlRootNode["CustomerNumber"].InnerText;
                if (xmlRootNode["CustomerName"] != null) CustomerName = xmlRootNode["CustomerName"].InnerText;
                if (xmlRootNode["CustomerCompanyName"] != null) CustomerCompanyName = xmlRootNode["CustomerCompanyName"].InnerText;
                if (xmlRootNode["CustomerAddress1"] != null) CustomerAddress1 = xmlRootNode["CustomerAddress1"].InnerText;
                if (xmlRootNode["CustomerAddress2"] != null) CustomerAddress2 = xmlRootNode["CustomerAddress2"].InnerText;
                if (xmlRootNode["CustomerAddress3"] != null) CustomerAddress3 = xmlRootNode["CustomerAddress3"].InnerText;
                if (xmlRootNode["CustomerCity"] != null) CustomerCity = xmlRootNode["CustomerCity"].InnerText;
                if (xmlRootNode["CustomerProvince"] != null) CustomerProvince = xmlRootNode["CustomerProvince"].InnerText;
                if (xmlRootNode["CustomerCountry"] != null) CustomerCountry = xmlRootNode["CustomerCountry"].InnerText;
                if (xmlRootNode["CustomerPostalCode"] != null) CustomerPostalCode = xmlRootNode["CustomerPostalCode"].InnerText;
                if (xmlRootNode["CustomerEmailAddress"] != null) CustomerEmailAddress = xmlRootNode["CustomerEmailAddress"].InnerText;
                if (xmlRootNode["CustomerPhoneNumber"] != null) CustomerPhoneNumber = xmlRootNode["CustomerPhoneNumber"].InnerText;
                // OuterXml is passed so that the LineItems loader still finds its own root
                // element.
                if (xmlRootNode["LineItems"] != null) Items.Xml = xmlRootNode["LineItems"].OuterXml;
                if (xmlRootNode["LocationId"] != null) LocationId = xmlRootNode["LocationId"].InnerText;
                if (xmlRootNode["OrderId"] != null) OrderId = int.Parse(xmlRootNode["OrderId"].InnerText);
                if (xmlRootNode["OrderReference"] != null) OrderReference = xmlRootNode["OrderReference"].InnerText;
                // The numeric casts accept any integer, including values that are not defined in
                // the enum.
                if (xmlRootNode["OrderType"] != null) OrderType = (OrderTypes)(int.Parse(xmlRootNode["OrderType"].InnerText));
                if (xmlRootNode["RegisterId"] != null) RegisterId = xmlRootNode["RegisterId"].InnerText;
                if (xmlRootNode["POSTransId"] != null) POSTransId = xmlRootNode["POSTransId"].InnerText;
                if (xmlRootNode["Status"] != null) Status = (Statuses)(int.Parse(xmlRootNode["Status"].InnerText));
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Child class
        /// <summary>
        /// Handles the totals for the order and multiple items can exist within the order
        /// </summary>
        public class LineItems : List<LineItem>
        {
            /// <summary>
            /// Extension for serialization
            /// </summary>
            public const string __XMLROOTNODENAME = "LineItems";

            #region Properties
            /// <summary>
            /// Text summary of the line items in the order 
            /// </summary>
            public string Summary
            {
                get
                {
                    return GetSummary();
                }
            }
            /// <summary>
            /// XML Copy of the items for transmission and saving in the database
            /// </summary>
            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }
            #endregion

            #region Private methods

            /// <summary>
            /// Creates a summary of the line item for logging purposes
            /// </summary>
            /// <returns>a Line item string containing all of the line items in the order</returns>
            private string GetSummary()
            {
                // Produces one line per item. For example, Quantity 3 and Amount 1000 give "Qty:
                // 3, Amount: 10.00", with separators that follow the current culture.
                return string.Join(Environment.NewLine, this.Select(x => string.Format("Qty: {0}, Amount: {1}", x.Quantity, x.AmountAsMoney.ToString("N2"))));
            }

            /// <summary>
            /// Serializes all of the fields, properties to an XmlDocument and returns the OuterXml to be copied into another object
            /// </summary>
            /// <returns></returns>
            private string GetXmlData()
            {
                var xmlDatabase = new System.Xml.XmlDocument();

                xmlDatabase.AppendChild(xmlDatabase.CreateElement(__XMLROOTNODENAME));

                foreach (var item in this)
                {
                    // Each item's XML is appended as a string, so the items keep list order.
                    xmlDatabase[__XMLROOTNODENAME].InnerXml += item.Xml;
                }
                return xmlDatabase.InnerXml;
            }

            /// <summary>
            /// Loads the top level xml data into the class with whatever is defined in the Xml string
            /// </summary>
            /// <param name="xmlData">The full Xml data object</param>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    // The list is cleared before parsing. Bad or non-matching XML leaves it empty,
                    // or holding only the items read before a failure.
                    this.Clear();

                    var xmlDatabase = new System.Xml.XmlDocument();
                    xmlDatabase.XmlResolver = null;

                    xmlDatabase.InnerXml = xmlData;

                    if (xmlDatabase[__XMLROOTNODENAME] == null)
                        return;

                    // Every child node becomes a LineItem. A child that is not a LineItem element
                    // still adds an item with all values at 0.
                    foreach (XmlNode node in xmlDatabase[__XMLROOTNODENAME])
                    {
                        var item = new LineItem { Xml = node.OuterXml };
                        this.Add(item);
                    }
                }
                catch (Exception)
                {
                }

            }

            #endregion
        }

        /// <summary>
        /// Line item and the details required for the order
        /// </summary>
        public class LineItem
        {
            /// <summary>
            /// Extension for serialization
            /// </summary>
            public const string __XMLROOTNODENAME = "LineItem";

            #region Properties

            /// <summary>
            /// Amount as an integer from money * 100 to get 100.00 = 10000 or 10.00 = 1000
            /// </summary>
            public int Amount;

            /// <summary>
            /// Card style type for identification in the system
            /// </summary>
            public int CardStyle;

            /// <summary>
            /// The total quantity on the line item
            /// </summary>
            public int Quantity;

            /// <summary>
            /// Amount expressed in actual money number by / 100 = 1000 / 100 = 10.00
            /// </summary>
            public double AmountAsMoney
            {
                get
                {
                    // Amount is held in cents, so 1050 gives 10.5.
                    return Convert.ToDouble(Amount) / 100;
                }
            }

            /// <summary>
            /// XML Copy of the items for transmission and saving in the database
            /// </summary>
            public string Xml
            {
                get
                {
                    return GetXmlData();
                }
                set
                {
                    LoadXmlData(value);
                }
            }

            #endregion

            #region Private methods

            /// <summary>
            /// Serializes all of the fields, properties to an XmlDocument and returns the OuterXml to be copied into another object
            /// </summary>
            /// <returns></returns>
            private string GetXmlData()
            {
                var xmlDatabase = new System.Xml.XmlDocument();

                xmlDatabase.AppendChild(xmlDatabase.CreateElement(__XMLROOTNODENAME));

                xmlDatabase[__XMLROOTNODENAME].AppendChild(xmlDatabase.CreateElement("Amount"));
                xmlDatabase[__XMLROOTNODENAME]["Amount"].InnerText = Amount.ToString();
                xmlDatabase[__XMLROOTNODENAME].AppendChild(xmlDatabase.CreateElement("CardStyle"));
                xmlDatabase[__XMLROOTNODENAME]["CardStyle"].InnerText = CardStyle.ToString();
                xmlDatabase[__XMLROOTNODENAME].AppendChild(xmlDatabase.CreateElement("Quantity"));
                xmlDatabase[__XMLROOTNODENAME]["Quantity"].InnerText = Quantity.ToString();

                return xmlDatabase.InnerXml;
            }

            /// <summary>
            /// Loads the top level xml data into the class with whatever is defined in the Xml string
            /// </summary>
            /// <param name="xmlData">The full Xml data object</param>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    var xmlDatabase = new System.Xml.XmlDocument();
                    xmlDatabase.XmlResolver = null;

                    xmlDatabase.InnerXml = xmlData;

                    if (xmlDatabase[__XMLROOTNODENAME] == null)
                        return;

                    if (xmlDatabase[__XMLROOTNODENAME]["Amount"] != null)
                    {
                        // A value that is missing or cannot be parsed ends as 0, because TryParse
                        // writes 0 on failure.
                        int.TryParse(xmlDatabase[__XMLROOTNODENAME]["Amount"].InnerText, out Amount);
                    }
                    if (xmlDatabase[__XMLROOTNODENAME]["CardStyle"] != null)
                    {
                        int.TryParse(xmlDatabase[__XMLROOTNODENAME]["CardStyle"].InnerText, out CardStyle);
                    }
                    if (xmlDatabase[__XMLROOTNODENAME]["Quantity"] != null)
                    {
                        int.TryParse(xmlDatabase[__XMLROOTNODENAME]["Quantity"].InnerText, out Quantity);
                    }
                }

                catch (Exception)
                {
                }
            }
            #endregion
        }

        #endregion

        #region Enumerations

        /// <summary>
        /// Enumeration of the statuses with designated ranges
        /// </summary>
        public enum Statuses : int
        {
            Created = 0,		    // New order has been created and is in a new state
            Confirmed = 1,          // The order has been confirmed by either side to be ready processing
            FulfilmentPrinted = 50, // The cards have been created and/or the envelopes have started to be printed
            Cancelled = 98,		    // The order was cancelled outright
            Completed = 99,         // The processing has been completed
        }
        #endregion
    }
}
