/*
 * Holds product records and a data-bound product collection that keeps at most one entry per
 * non-empty ProductId. Every insert into POSProducts goes through InsertItem, which merges an item
 * into an existing entry with the same id and stamps CollectionLastUpdatedOn. XMLData round-trips
 * the collection as a list of ids only, so loading XML yields placeholder items that carry nothing
 * but an id. UpdatePlaceholders must then be called with a fully loaded collection to swap each
 * placeholder for its real item.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.interfaces;

namespace ca.renvolia.SynoRex
{
    #region class POSProduct

    [Serializable]
    public class POSProduct
    {
        private string _createdBy = string.Empty;
        private DateTime _createdOn = DateTime.Now;
        private string _developerClientId = string.Empty;
        private bool _isActive = true;
        private bool _isPlaceholder = false;
        private string _notes = string.Empty;
        private Guid _productId = Guid.Empty;
        private string _productName = string.Empty;
        private string _supportPhoneNumber = string.Empty;
        private string _supportWebUrl = string.Empty;
        private string _webUrl = string.Empty;

        public string CreatedBy
        {
            get { return this._createdBy; }
            set { this._createdBy = value; }
        }

        public DateTime CreatedOn
        {
            get { return this._createdOn; }
            set { this._createdOn = value; }
        }

        public string DeveloperClientID
        {
            get { return this._developerClientId; }
            // Setters on string fields trim surrounding whitespace, so "  abc " is stored as
            // "abc".
            set { this._developerClientId = value.Trim(); }
        }

        public bool IsActive
        {
            get { return this._isActive; }
            set { this._isActive = value; }
        }

        public bool IsNew
        {
            // InsertItem in POSProducts drops items whose ProductId is Guid.Empty, so a product
            // must have an id before it can join a collection.
            get { return (this._productId.Equals(Guid.Empty)); }
        }

        /// <summary>
        /// Placeholders are used for export and transfer to other Databases.
        /// Implemented as read/write.
        /// </summary>
        public bool IsPlaceholder
        {
            get { return this._isPlaceholder; }
            set { this._isPlaceholder = value; }
        }

        public string Notes
        {
            get { return this._notes; }
            set { this._notes = value.Trim(); }
        }

        public Guid ProductId
        {
            get { return this._productId; }
            set { this._productId = value; }
        }

        public string ProductName
        {
            get { return this._productName; }
            set { this._productName = value.Trim(); }
        }

        public string SupportPhoneNumber
        {
            get { return this._supportPhoneNumber; }
            set { this._supportPhoneNumber = value.Trim(); }
        }

        public string SupportWebUrl
        {
            get { return this._supportWebUrl; }
            set { this._supportWebUrl = value.Trim(); }
        }

        public string WebUrl
        {
            get { return this._webUrl; }
            set { this._webUrl = value.Trim(); }
        }
    }

    #endregion class POSProduct

    #region class POSProducts

    [Serializable]
    public class POSProducts : BindingList<POSProduct>, ICollectionLastUpdatedOn
    {
        public const string __XMLROOTNODENAME = "POSProducts";

        /// <summary>
        /// The display property that stores a readable list of the Product Names
        /// for items in the collection.
        /// </summary>
        public string SelectedItemsDisplayText
        {
            get
            {
                // Sorts by name and joins with ", ", so items named "Beta" and "Alpha" give
                // "Alpha, Beta"; an empty collection gives an empty string.
                return string.Join(
                    ", ",
                    this.OrderBy(x => x.ProductName).Select(x => x.ProductName));
            }
        }

        /// <summary>
        /// Used for serialization and also importing from XML
        /// </summary>
        public string XMLData
        {
            get { return this.GetXmlData(); }
            set { this.LoadXmlData(value); }
        }

        /// <summary>
        /// Gets specific item. 
        /// </summary>
        public POSProduct this[Guid productId]
        {
            // Returns the first item with that id, or null if none matches.
            get { return this.FirstOrDefault(x => x.ProductId == productId); }
        }

        /// <summary>
        /// Returns DateTime when collection items were last updated
        /// So that user interface can be aware of whether to reload from database instead of from cache.
        /// </summary>
        public DateTime CollectionLastUpdatedOn { get; internal set; }

        /// <summary>
        /// Destructor
        /// </summary>
        ~POSProducts()
        {
            this.Clear();
        }

        public void AddRange(System.Collections.IList list)
        {
            foreach (object item in list)
            {
                // Items that are not POSProduct are skipped; each accepted item goes through
                // InsertItem, so an item whose id is already present is merged rather than
                // duplicated.
                if (item is POSProduct)
                    this.Add((POSProduct)item);
            }
        }

        /// <summary>
        /// After Deserialization, the child items need to be hydrated.
        /// </summary>
        public void UpdatePlaceholders(POSProducts products)
        {
            // Copies the placeholders into a separate list first, because removing from the live
            // collection while enumerating it would throw.
            var placeholders = new List<POSProduct>(this.Where(x => x.IsPlaceholder).ToList());
            foreach (var poss in placeholders)
            {
                this.Remove(poss);
                // If products has no item with this id, the lookup returns null and InsertItem
                // ignores it, so that placeholder is simply dropped. Replacements are appended at
                // the end, so the item order can change.
                this.Add(products[poss.ProductId]);
            }

            placeholders.Clear();
        }

        /// <summary>
        /// Serialize to XML form
        /// </summary>
        private string GetXmlData()
        {
            // An empty collection serializes to an empty string rather than an empty root element;
            // LoadXmlData treats that as nothing to load.
            if (this.Count == 0)
                return string.Empty;

            XmlDocument xmlData = new XmlDocument();

            xmlData.AppendChild(xmlData.CreateElement(__XMLROOTNODENAME));
            foreach (POSProduct item in this)
            {
                // Only ProductId is written, producing for example <POSProducts><POSProduct
                // ProductId="…"/></POSProducts>, which is why reloading produces placeholders.
                XmlNode childNode = xmlData.CreateElement("POSProduct");
                childNode.Attributes.Append(xmlData.CreateAttribute("ProductId"));
                childNode.Attributes["ProductId"].Value = item.ProductId.ToString();
                xmlData[__XMLROOTNODENAME].AppendChild(childNode);
            }

            return xmlData.InnerXml;
        }

        /// <summary>
        /// Insert new item into underlying List<> and update the LastUpdatedOn indicator.
        /// </summary>
        protected override void InsertItem(int index, POSProduct item)
        {
            // Null items and items without an id are silently ignored, and the timestamp is left
            // unchanged.
            if (item == null || item.ProductId.Equals(Guid.Empty))
                return;

            // When an item with the same id exists, only CreatedBy, CreatedOn, IsActive, Notes and
            // ProductName are copied onto it. The existing DeveloperClientID, support fields,
            // WebUrl and IsPlaceholder stay as they were, and the requested index is ignored.
            POSProduct product = this.FirstOrDefault(x => x.ProductId == item.ProductId);
            if (product != null)
            {
                product.CreatedBy = item.CreatedBy;
                product.CreatedOn = item.CreatedOn;
                product.IsActive = item.IsActive;
                product.Notes = item.Notes;
                product.ProductName = item.ProductName;
            }
            else
            {
                base.InsertItem(index, item);
            }

            // Set for both the merge and the insert path, so any accepted item marks the
            // collection as changed.
            this.CollectionLastUpdatedOn = DateTime.Now;
        }

        /// <summary>
        /// Populate placeholder child items into a collection from a valid XML document form.
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            if (string.IsNullOrWhiteSpace(xmlData))
                return;

            try
            {
                // Setting XmlResolver to null keeps external resources from being resolved.
                // Malformed XML throws here, before any item is added, and is logged by the outer
                // catch.
                XmlDocument xmlDocument = new XmlDocument() { XmlResolver = null, InnerXml = xmlData };
                if (xmlDocument[__XMLROOTNODENAME] == null)
                    return;

                foreach (XmlNode xmlNode in xmlDocument[__XMLROOTNODENAME].ChildNodes)
                {
                    // Child nodes without a ProductId attribute are skipped; the element name
                    // itself is not checked.
                    if (xmlNode.Attributes["ProductId"] != null)
                    {
                        try
                        {
                            // A value that is not a valid Guid throws here. The inner catch logs
                            // it and moves on to the next node, so one bad id does not stop the
                            // rest from loading.
                            this.Add(new POSProduct() { IsPlaceholder = true, ProductId = new Guid(xmlNode.Attributes["ProductId"].Value) });
                        }
                        catch (Exception ex)
                        {
                            GlobalUtils.WriteLogEntry(ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                GlobalUtils.WriteLogEntry(ex);
            }
        }
    }

    #endregion class POSProducts
}
