using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.interfaces;

namespace ca.renvolia.SynoRex
{
    #region class PaymentTerminalType

    [Serializable]
    public class PaymentTerminalType
    {
        private bool _isPlaceholder = false;
        private Guid _paymentTerminalTypeId = Guid.Empty;
        private string _manufacturer = string.Empty;
        private string _terminalName = string.Empty;

        /// <summary>
        /// Read-only property to format manufacturer + terminal name
        /// </summary>
        public string DisplayName { get { return string.Join(" ", new[] { this.Manufacturer, this.TerminalName }); } }

        /// <summary>
        /// True if PaymentTerminalTypeId = Guid.Empty
        /// </summary>
        public bool IsNew { get { return this._paymentTerminalTypeId.Equals(Guid.Empty); } }

        /// <summary>
        /// Placeholders are used for export and transfer to other Databases.
        /// Implemented as read/write.
        /// </summary>
        public bool IsPlaceholder
        {
            get { return this._isPlaceholder; }
            set { this._isPlaceholder = value; }
        }

        public string Manufacturer
        {
            get { return this._manufacturer; }
            set { this._manufacturer = value.Trim(); }
        }

        public Guid PaymentTerminalTypeId
        {
            get { return this._paymentTerminalTypeId; }
            set { this._paymentTerminalTypeId = value; }
        }

        public string TerminalName
        {
            get { return this._terminalName; }
            set { this._terminalName = value.Trim(); }
        }

        /// <summary>
        /// Validates the class instance and returns a ValidationResult consisting
        /// of zero or more Errors detailing all of the reasons why the instance would be consider invalid.
        /// If ValidationResult.Value evaluates to False then the instance must not be stored to database.
        /// </summary>
        public ValidationResult Validate()
        {
            ValidationResult result = new ValidationResult();
            // The 50-character limit is checked after the setter's trim, so surrounding whitespace
            // does not count toward it.
            if (string.IsNullOrWhiteSpace(this.Manufacturer) || this.Manufacturer.Length > 50)
                result.AddError(__StandardErrors.PC101_0002);

            if (string.IsNullOrWhiteSpace(this.TerminalName) || this.TerminalName.Length > 50)
                result.AddError(__StandardErrors.PC101_0001);

            return result;
        }
    }

    #endregion class PaymentTerminalType

    #region class PaymentTerminalTypes

    /// <summary>
    /// The collection class for PaymentTerminalType that derives from BindingList<> to support 2-way databinding.
    /// </summary>
    [Serializable]
    public class PaymentTerminalTypes : BindingList<PaymentTerminalType>, ICollectionLastUpdatedOn
    {
        public const string __XMLROOTNODENAME = "PaymentTerminalTypes";

        /// <summary>
        /// Returns the Display Name for the instance (Manufacturer + TerminalName)
        /// </summary>
        public string SelectedItemsDisplayText
        {
            get { return string.Join(", ", this.OrderBy(x => x.DisplayName).Select(x => x.DisplayName)); }
        }

        /// <summary>
        /// Used for serialization and also for exporting to serialized form
        /// </summary>
        public string XmlData
        {
            get { return this.GetXmlData(); }
            set { this.LoadXmlData(value); }
        }
        
        /// <summary>
        /// Gets specific item. 
        /// </summary>
        public PaymentTerminalType this[Guid guid]
        {
            get { return this.FirstOrDefault(x => x.PaymentTerminalTypeId.Equals(guid)); }
        }

        /// <summary>
        /// Gets specific item. 
        /// </summary>
        public PaymentTerminalType this[string manufacturerAndTerminalName]
        {
            // An exact, case-sensitive match on DisplayName (manufacturer, one space, terminal
            // name), returning the first match.
            get { return this.FirstOrDefault(x => x.DisplayName.Equals(manufacturerAndTerminalName)); }
        }

        /// <summary>
        /// Returns DateTime when collection items were last updated
        /// So that user interface can be aware of whether to reload from database instead of from cache.
        /// </summary>
        public DateTime CollectionLastUpdatedOn { get; internal set; }

        /// <summary>
        /// Destructor
        /// </summary>
        ~PaymentTerminalTypes()
        {
            this.Clear();
        }

        /// <summary>
        /// Utility method to handle AddRange on the underlying List<PaymentTerminalType>().
        /// </summary>
        public void AddRange(IList<PaymentTerminalType> list)
        {
            foreach (object item in list)
            {
                // The cast throws InvalidCastException only for a non-PaymentTerminalType object.
                // A null item reaches InsertItem, which ignores it.
                this.Add((PaymentTerminalType)item);
            }
        }

        /// <summary>
        /// After Deserialization, the child items need to be hydrated.
        /// </summary>
        public void LoadPlaceholderItems(PaymentTerminalTypes terminalTypes)
        {
            // The snapshot lets placeholders be removed while the collection itself is being
            // changed.
            var placeholders = new List<PaymentTerminalType>(this.Where(x => x.IsPlaceholder).ToList());
            foreach (var poss in placeholders)
            {
                this.Remove(poss);
                // An id missing from terminalTypes yields null, which InsertItem discards, so the
                // placeholder is lost.
                this.Add(terminalTypes[poss.PaymentTerminalTypeId]);
            }

            placeholders.Clear();
        }

        /// <summary>
        /// Returns True if the specified manufacturer name and terminal name already exists in the collection.
        /// </summary>
        public bool TerminalTypeExists(string manufacturerAndTerminalName)
        {
            // Case-sensitive, and depends on the "Manufacturer TerminalName" format that
            // DisplayName produces.
            return (this[manufacturerAndTerminalName] != null);
        }

        /// <summary>
        /// Serialize to XML form
        /// </summary>
        private string GetXmlData()
        {
            // Unlike POSProducts, an empty collection still emits an empty root element rather
            // than an empty string.
            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.AppendChild(xmlDocument.CreateElement(__XMLROOTNODENAME));

            foreach (PaymentTerminalType type in this)
            {
                XmlNode childNode = xmlDocument[__XMLROOTNODENAME].AppendChild(xmlDocument.CreateElement("PaymentTerminalType"));
                // The attribute here is "id", not "ProductId"; LoadXmlData must read the same
                // name.
                childNode.Attributes.Append(xmlDocument.CreateAttribute("id"));
                childNode.Attributes["id"].Value = type.PaymentTerminalTypeId.ToString();
            }

            return xmlDocument.InnerXml;
        }

        /// <summary>
        /// Insert new item into underlying List<> and update the LastUpdatedOn indicator.
        /// </summary>
        protected override void InsertItem(int index, PaymentTerminalType item)
        {
            // Unsaved types all share the empty id, so they are always added rather than merged
            // into one another.
            if (item == null)
                return;

            // A duplicate id overwrites only Manufacturer and TerminalName on the existing item;
            // IsPlaceholder keeps its old value.
            if (!item.IsNew && this[item.PaymentTerminalTypeId] != null)
            {
                PaymentTerminalType paymentTerminalType = this[item.PaymentTerminalTypeId];
                paymentTerminalType.Manufacturer = item.Manufacturer;
                paymentTerminalType.TerminalName = item.TerminalName;
            }
            else
            {
                base.InsertItem(index, item);
            }

            // Updated on both the insert and the merge paths.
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
                // External entity resolution is disabled by setting XmlResolver to null.
                XmlDocument xmlDocument = new XmlDocument() { XmlResolver = null, InnerXml = xmlData };
                if (xmlDocument[__XMLROOTNODENAME] == null)
                    return;

                foreach (XmlNode xmlNode in xmlDocument[__XMLROOTNODENAME].ChildNodes)
                {
                    if (xmlNode.Attributes["id"] != null)
                    {
                        // A per-node try means one bad Guid only skips that node.
                        try
                        {
                            this.Add(new PaymentTerminalType() { IsPlaceholder = true, PaymentTerminalTypeId = new Guid(xmlNode.Attributes["id"].Value) });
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

    #endregion class PaymentTerminalTypes
}
