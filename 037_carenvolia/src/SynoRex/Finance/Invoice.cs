/*
 * Models an invoice as header fields, QuickBooks-side fields and a list of line items, and gives
 * each line item and the list an XML string form. Total returns the QuickBooks total when it is
 * positive; otherwise it returns the stored total, which CalculateTotal fills from the rounded
 * line item totals. The list's XML is one root element holding each item's own XML. Each item
 * writes only the attributes whose values are not defaults, and reads back whichever attributes
 * are present. Malformed XML or an unparsable value ends a load silently, and whatever was already
 * set stays set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.SynoRex.Finance
{
    [Serializable]
    public class Invoice
    {
        #region Enums
        public enum InvoicePurposes
        {
            Undefined = 0,
            NewLicense = 1,
            Renewal = 2,
            LicenseChange = 3
        };

        /// <summary>
        /// The values are separate bits, so several can be combined. For example Invoiced |
        /// PartialPaid is 10 and Paid | Merged is 132, so code should test bits with HasFlag or a
        /// mask rather than compare for equality.
        /// </summary>
        [Flags]
        public enum InvoiceStatuses
        {
            Undefined = 0,
            Pending = 1,
            Invoiced = 2,
            Paid = 4,
            PartialPaid = 8,
            Cancelled = 16,
            Deleted = 32,
            Merged = 128
        }
        #endregion

        #region Consts
        /// <summary>
        /// Colon-separated QuickBooks account paths, with Canadian and US variants for receivables
        /// and payables.
        /// </summary>
        public const string QB_GL_ACCOUNT_CA = "1200 · Accounts Receivable:1201 · Canadian AR";
        public const string QB_GL_ACCOUNT_US = "1200 · Accounts Receivable:1205 · US AR";
        public const string QB_AP_ACCOUNT_CA = "2000 · Accounts Payable & Accured Liab:2005 · Canadian Accounts Payable";
        public const string QB_AP_ACCOUNT_US = "2000 · Accounts Payable & Accured Liab:2010 · US Accounts Payable";
        #endregion

        #region Variables
        private string _affectedLocationIds = string.Empty;
        private string _billToClientId = string.Empty;
        private string _billToCompanyName = string.Empty;
        private string _clientCompanyName = string.Empty;
        private string _clientId = string.Empty;
        private string _createdBy = string.Empty;
        /// <summary>
        /// Stamped with local time when the object is constructed, and overwritten when the record
        /// is loaded.
        /// </summary>
        private DateTime _createdOn = DateTime.Now;
        /// <summary>
        /// Left at Guid.Empty, this marks the invoice as not yet stored; see IsNew.
        /// </summary>
        private Guid _guid = Guid.Empty;
        private string issuedTo = string.Empty;
        private DateTime _invoiceDate = DateTime.Now;
        private string _invoiceNumber = string.Empty;
        private InvoiceLineItems _lineItems = new InvoiceLineItems();
        private string _memo = string.Empty;
        private string _poNumber = string.Empty;
        private string _terms = string.Empty;
        private string _quickBooksBillTo = string.Empty;
        private string _quickBooksGLAccount = string.Empty;
        private string _quickBooksId = string.Empty;
        private string _quickBooksShipTo = string.Empty;
        private bool _sendOnCreate = true;
        /// <summary>
        /// A new invoice starts as Pending rather than Undefined.
        /// </summary>
        private InvoiceStatuses _status = InvoiceStatuses.Pending;
        private string _updatedBy = string.Empty;
        private DateTime _updatedOn = DateTime.Now;

        private double _directBillingMerchantBillAmount = 0;
        private bool _generateDirectBillingMerchantBill = false;
        private InvoicePurposes _invoicePurpose = InvoicePurposes.Undefined;
        private DateTime? _quickBooksLastUpdatedOn = null;
        private double _quickBooksSubtotal = 0;
        private double _quickBooksTaxTotal = 0;
        /// <summary>
        /// At zero or below, this makes Total fall back to _total.
        /// </summary>
        private double _quickBooksTotal = 0;
        private double _total = 0;
        #endregion

        #region Properties
        public string AffectedLocationIds
        {
            get { return _affectedLocationIds; }
            set { _affectedLocationIds = value; }
        }

        public string BillToClientId
        {
            get { return _billToClientId; }
            set { _billToClientId = value; }
        }

        public string BillToCompanyName
        {
            get { return _billToCompanyName; }
            set { _billToCompanyName = value; }
        }

        public string ClientCompanyName
        {
            get { return _clientCompanyName; }
            set { _clientCompanyName = value; }
        }

        public string ClientId
        {
            get { return _clientId; }
            set { _clientId = value; }
        }
        /// <summary>
        /// User account that created the object
        /// </summary>
        public string CreatedBy
        {
            get { return _createdBy; }
            set { _createdBy = value; }
        }

        /// <summary>
        /// The date/time of when the record was created
        /// </summary>
        public DateTime CreatedOn
        {
            get { return _createdOn; }
            set { _createdOn = value; }
        }

        public double DirectBillingMerchantBillAmount
        {
            get { return _directBillingMerchantBillAmount; }
            set { _directBillingMerchantBillAmount = value; }
        }

        public bool GenerateDirectBillingMerchantBill
        {
            get { return _generateDirectBillingMerchantBill; }
            set { _generateDirectBillingMerchantBill = value; }
        }

        /// <summary>
        /// The Guid associated to the stored object
        /// </summary>
        public Guid Guid
        {
            get { return _guid; }
            set { _guid = value; }
        }

        /// <summary>
        /// True only while Guid equals Guid.Empty. Assigning any other Guid makes it false.
        /// </summary>
        public bool IsNew
        {
            get { return this.Guid.Equals(Guid.Empty); }
        }

        public string IssuedTo
        {
            get { return issuedTo; }
            set { issuedTo = value; }
        }

        public DateTime InvoiceDate
        {
            get { return _invoiceDate; }
            set { _invoiceDate = value; }
        }

        public string InvoiceNumber
        {
            get { return _invoiceNumber; }
            set { _invoiceNumber = value; }
        }

        public InvoicePurposes InvoicePurpose
        {
            get { return _invoicePurpose; }
            set { _invoicePurpose = value; }
        }

        /// <summary>
        /// Get-only, so the list instance never changes. Callers add and remove items on it, and
        /// CalculateTotal sums whatever it holds at the time of the call.
        /// </summary>
        public InvoiceLineItems LineItems
        {
            get { return _lineItems; }
        }

        public string Memo
        {
            get { return _memo; }
            // Trim is called on the incoming value, so assigning null throws a
            // NullReferenceException. The same holds for every other setter here that trims.
            set { _memo = value.Trim(); }
        }

        public string PONumber
        {
            get { return _poNumber; }
            set { _poNumber = value.Trim(); }
        }

        public string QuickBooksBillTo
        {
            get { return _quickBooksBillTo; }
            set { _quickBooksBillTo = value.Trim(); }
        }

        /// <summary>
        /// Stored as given, without trimming, unlike the bill-to and ship-to fields.
        /// </summary>
        public string QuickBooksGLAccount
        {
            get { return _quickBooksGLAccount; }
            set { _quickBooksGLAccount = value; }
        }

        public string QuickBooksId
        {
            get { return _quickBooksId; }
            set { _quickBooksId = value; }
        }

        public DateTime? QuickBooksLastUpdatedOn
        {
            get { return _quickBooksLastUpdatedOn; }
            set { _quickBooksLastUpdatedOn = value; }
        }

        public string QuickBooksShipTo
        {
            get { return _quickBooksShipTo; }
            set { _quickBooksShipTo = value.Trim(); }
        }

        public double QuickBooksSubtotal
        {
            get { return _quickBooksSubtotal; }
            set { _quickBooksSubtotal = value; }
        }

        public double QuickBooksTaxTotal
        {
            get { return _quickBooksTaxTotal; }
            set { _quickBooksTaxTotal = value; }
        }

        public double QuickBooksTotal
        {
            get { return _quickBooksTotal; }
            set { _quickBooksTotal = value; }
        }

        public bool SendOnCreate
        {
            get { return _sendOnCreate; }
            set { _sendOnCreate = value; }
        }

        public InvoiceStatuses Status
        {
            get { return _status; }
            set { _status = value; }
        }

        public string Terms
        {
            get { return _terms; }
            set { _terms = value.Trim(); }
        }

        /// <summary>
        /// When the QuickBooks total is positive it wins. For example, QuickBooksTotal 115.00 with
        /// _total 100.00 returns 115.00. With QuickBooksTotal 0, or a negative value, it returns
        /// 100.00.
        /// </summary>
        public double Total
        {
            get
            {
                if (_quickBooksTotal > 0)
                    return _quickBooksTotal;
                return _total;
            }
            // Writes only _total. While QuickBooksTotal is positive, a value set here does not
            // show until that total drops to zero or below.
            set { _total = value; }
        }
        /// <summary>
        /// User that last modified the object
        /// </summary>
        public string UpdatedBy
        {
            get { return _updatedBy; }
            set { _updatedBy = value; }
        }
        /// <summary>
        /// The date/time of the last time the record was updated
        /// </summary>
        public DateTime UpdatedOn
        {
            get { return _updatedOn; }
            set { _updatedOn = value; }
        }

        /// <summary>
        /// Get/Set an XML string representation of the object
        /// </summary>
        public string XmlData
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Calculates the total for the invoice from the totals of its line items
        /// </summary>
        public void CalculateTotal()
        {
            // Adds up each line item's Total, each already rounded to two decimals. For example, 3
            // × 4.125 gives 12.38, and 1 × 5 gives 5.00, so the sum is 17.38. An empty list gives
            // 0. The result goes into _total only, so a positive QuickBooksTotal still decides
            // what Total returns.
            Total = LineItems.Sum(x => x.Total);
        }

        private string GetXmlData()
        {
            return string.Empty;
        }

        private void LoadXmlData(string xmlData)
        {

        }
        #endregion
    }

    /// <summary>
    /// Collection of Invoice Line Items
    /// </summary>
    [Serializable]
    public class InvoiceLineItems : List<InvoiceLineItem>
    {
        public const string __XMLROOTNODENAME = "InvoiceLineItems";

        #region Properties
        /// <summary>
        /// Gets/Sets an XML representation of the object values
        /// </summary>
        public string XmlData
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Builds an InvoiceLineItems root and appends each item's XML inside it, in list order. An
        /// empty list yields just the empty root element.
        /// </summary>
        private string GetXmlData()
        {
            XmlDocument oDocument = new XmlDocument();
            oDocument.AppendChild(oDocument.CreateElement(__XMLROOTNODENAME));
            foreach (InvoiceLineItem item in this)
            {
                // Each append reparses the root's whole inner XML. An item's XML carries no
                // declaration, so it parses as a child fragment, and the cost grows with the item
                // count.
                oDocument[__XMLROOTNODENAME].InnerXml += item.XmlData;
            }
            return oDocument.InnerXml;
        }

        /// <summary>
        /// Adds to the items already in the list and never clears it, so loading the same XML twice
        /// doubles the items. If the root is not named InvoiceLineItems, nothing is added.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                XmlDocument oDocument = new XmlDocument();
                oDocument.InnerXml = xmlData;
                if (oDocument[__XMLROOTNODENAME] != null)
                {
                    foreach (XmlNode nodeLineItem in oDocument[__XMLROOTNODENAME].ChildNodes)
                    {
                        // Every child element produces an item, whatever its name. A child whose
                        // name is not InvoiceLineItem is still added, but as an item with zero
                        // cost and quantity and empty text, because the item loader ignores it. If
                        // an exception is thrown partway, the items added before it stay in the
                        // list.
                        Add(new InvoiceLineItem(nodeLineItem.OuterXml));
                    }
                }
            }
            catch (Exception) { }
        }
        #endregion
    }

    /// <summary>
    /// Represents an Invoice Line Item
    /// </summary>
    [Serializable]
    public class InvoiceLineItem
    {
        #region Consts
        /// <summary>
        /// Coupons and Canadian debit/credit map to the same text, so the description alone cannot
        /// tell them apart.
        /// </summary>
        public const string __LINEITEM_COUPON_CA = "Debit/Credit";
        public const string __LINEITEM_DEBITCREDIT_CA = "Debit/Credit";
        public const string __LINEITEM_DEBITCREDIT_US = "US Renvolia:US Debit/Credit";
        public const string __LINEITEM_GIFTCARD_RENVOLIA_CA = "Gift Card Service:Renvolia";
        public const string __LINEITEM_GIFTCARD_RENVOLIA_US = "US Renvolia:US Renvolia Gift Cards";
        public const string __LINEITEM_GIFTCARD_GIVEX = "Gift Card Service:Gift Card";
        public const string __LINEITEM_LOYALTYCARD_CA = "";
        public const string __XMLROOTNODENAME = "InvoiceLineItem";
        #endregion

        #region Enums
        /// <summary>
        /// The numbers are grouped by tens per kind of line item. They are only used as switch
        /// cases in GetLineItemStandardDescription.
        /// </summary>
        public enum Items
        {
            DebitCredit_CA = 1,
            DebitCredit_US = 2,
            GiftCard_RenvoliaCA = 10,
            GiftCard_RenvoliaUS = 11,
            GiftCard_Givex = 12,
            Coupons = 20,
            LoyaltyCard = 30
        };
        #endregion

        #region Variables
        private double _cost;
        private string _description = string.Empty;
        private string _item = string.Empty;
        private double _quantity;
        private bool _taxable;
        #endregion

        #region Properties
        public double Cost
        {
            get { return _cost; }
            set { _cost = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value.Trim(); }
        }

        public string Item
        {
            get { return _item; }
            set { _item = value; }
        }

        public double Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        public bool Taxable
        {
            get { return _taxable; }
            set { _taxable = value; }
        }

        /// <summary>
        /// Cost times quantity, rounded to two decimals with midpoints moving away from zero. For
        /// example, 3 × 4.125 = 12.375 becomes 12.38, and -12.375 becomes -12.38. This value is
        /// computed on each call and never stored.
        /// </summary>
        public double Total
        {
            get { return Math.Round(Cost * _quantity, 2, MidpointRounding.AwayFromZero); }
        }

        /// <summary>
        /// Keeps XmlSerializer from emitting this string alongside the public properties it already
        /// writes.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public string XmlData
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }
        #endregion

        #region Methods
        public InvoiceLineItem()
        {
        }

        /// <summary>
        /// Loads through the XmlData setter. Input that does not parse, or has the wrong root,
        /// leaves the item at its defaults instead of throwing.
        /// </summary>
        public InvoiceLineItem(string xmlData)
        {
            XmlData = xmlData;
        }

        /// <summary>
        /// Any value not listed, such as (Items)0, returns "Unknown Line Item".
        /// </summary>
        public static string GetLineItemStandardDescription(Items item)
        {
            switch (item)
            {
                case Items.Coupons:
                    return __LINEITEM_COUPON_CA;
                case Items.DebitCredit_CA:
                    return __LINEITEM_DEBITCREDIT_CA;
                case Items.DebitCredit_US:
                    return __LINEITEM_DEBITCREDIT_US;
                case Items.GiftCard_Givex:
                    return __LINEITEM_GIFTCARD_GIVEX;
                case Items.GiftCard_RenvoliaCA:
                    return __LINEITEM_GIFTCARD_RENVOLIA_CA;
                case Items.GiftCard_RenvoliaUS:
                    return __LINEITEM_GIFTCARD_RENVOLIA_US;
                case Items.LoyaltyCard:
                    return __LINEITEM_LOYALTYCARD_CA;
                default:
                    return "Unknown Line Item";
            }
        }

        /// <summary>
        /// Writes only the values that differ from a fresh item's defaults: nonzero cost and
        /// quantity, non-blank description and item, and a true taxable flag. For example, Cost
        /// 4.125, Item "X", Quantity 3 and Taxable true give an element with Cost="4.125" Item="X"
        /// Quantity="3" Taxable="True". An omitted attribute reads back as the default only when it
        /// is loaded into a fresh item.
        /// </summary>
        private string GetXmlData()
        {
            XmlDocument oDocument = new XmlDocument();
            oDocument.AppendChild(oDocument.CreateElement(__XMLROOTNODENAME));

            if (Cost != 0)
            {
                oDocument[__XMLROOTNODENAME].Attributes.Append(oDocument.CreateAttribute("Cost"));
                oDocument[__XMLROOTNODENAME].Attributes["Cost"].Value = Cost.ToString();
            }
            if (!string.IsNullOrWhiteSpace(Description))
            {
                oDocument[__XMLROOTNODENAME].Attributes.Append(oDocument.CreateAttribute("Description"));
                oDocument[__XMLROOTNODENAME].Attributes["Description"].Value = Description;
            }
            if (!string.IsNullOrWhiteSpace(Item))
            {
                oDocument[__XMLROOTNODENAME].Attributes.Append(oDocument.CreateAttribute("Item"));
                oDocument[__XMLROOTNODENAME].Attributes["Item"].Value = Item;
            }
            if (Quantity != 0)
            {
                oDocument[__XMLROOTNODENAME].Attributes.Append(oDocument.CreateAttribute("Quantity"));
                oDocument[__XMLROOTNODENAME].Attributes["Quantity"].Value = Quantity.ToString();
            }
            if (Taxable)
            {
                oDocument[__XMLROOTNODENAME].Attributes.Append(oDocument.CreateAttribute("Taxable"));
                // Writes "True". Convert.ToBoolean accepts it back without regard to case.
                oDocument[__XMLROOTNODENAME].Attributes["Taxable"].Value = Taxable.ToString();
            }
            return oDocument.InnerXml;
        }

        /// <summary>
        /// Sets only the attributes that are present and leaves the other fields unchanged. If the
        /// root is not InvoiceLineItem, nothing is set.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            try
            {
                XmlDocument oDocument = new XmlDocument();
                oDocument.InnerXml = xmlData;
                if (oDocument[__XMLROOTNODENAME] != null)
                {
                    // Attributes are read in a fixed order, and the first failure stops the rest.
                    // For example, Quantity="abc" throws after Cost, Description and Item are set,
                    // so Taxable is never read.
                    if (oDocument[__XMLROOTNODENAME].Attributes["Cost"] != null)
                    {
                        Cost = Convert.ToDouble(oDocument[__XMLROOTNODENAME].Attributes["Cost"].Value);
                    }
                    if (oDocument[__XMLROOTNODENAME].Attributes["Description"] != null)
                    {
                        // Goes through the Description setter, so surrounding whitespace is
                        // trimmed on load.
                        Description = oDocument[__XMLROOTNODENAME].Attributes["Description"].Value;
                    }
                    if (oDocument[__XMLROOTNODENAME].Attributes["Item"] != null)
                    {
                        Item = oDocument[__XMLROOTNODENAME].Attributes["Item"].Value;
                    }
                    if (oDocument[__XMLROOTNODENAME].Attributes["Quantity"] != null)
                    {
                        Quantity = Convert.ToDouble(oDocument[__XMLROOTNODENAME].Attributes["Quantity"].Value);
                    }
                    if (oDocument[__XMLROOTNODENAME].Attributes["Taxable"] != null)
                    {
                        Taxable = Convert.ToBoolean(oDocument[__XMLROOTNODENAME].Attributes["Taxable"].Value);
                    }
                }
            }
            catch (Exception) { }
        }
        #endregion
    }
}
