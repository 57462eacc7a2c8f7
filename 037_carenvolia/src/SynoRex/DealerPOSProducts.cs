/*
 * Keeps a bindable list of DealerPOSProduct items keyed by POSProductId and records when an item
 * was last accepted. Every Add, including those from AddRange and the XML loader, passes through
 * the InsertItem override. That override drops items with an empty id and throws on an id already
 * present. XmlData writes the list by wrapping each item's own XML in a DealerPOSProducts root,
 * and rebuilds it by parsing each child element into a new item.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using ca.renvolia.EvriBex.interfaces;

namespace ca.renvolia.SynoRex
{
    public class DealerPOSProducts : BindingList<DealerPOSProduct>, ICollectionLastUpdatedOn
    {
        public const string __XMLROOTNODENAME = "DealerPOSProducts";


        ~DealerPOSProducts()
        {
            Clear();
        }

        /// <summary>
        /// Returns the first match or null. RemoveProduct relies on null meaning the id is absent.
        /// </summary>
        public DealerPOSProduct this[Guid posProductId] { get { return this.FirstOrDefault(x => x.POSProductId == posProductId); } }

        public DateTime CollectionLastUpdatedOn { get; internal set; }

        public string XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }

        /// <summary>
        /// Failed adds don't stop the loop, so every valid product is still added, and the failures
        /// are then reported together in one exception. Items with an empty id are dropped silently
        /// by InsertItem and are not reported.
        /// </summary>
        public void AddRange(IList<DealerPOSProduct> products)
        {
            var err = string.Empty;
            foreach (var product in products)
            {
                try
                {
                    Add(product);
                }
                catch (Exception ex)
                {
                    GlobalUtils.WriteLogEntry(ex);
                    err += string.Format(", {0}", product.POSProductId);
                }
            }

            if (!string.IsNullOrWhiteSpace(err))
            {
                // For failures a and b, err is ", a, b", and the message ends in " a, b".
                throw new Exception(string.Format("One or more duplicate POSProductIds were detected and not added: {0}", err.TrimStart(',')));
            }
        }

        public void RemoveProduct(Guid productId)
        {
            if (this[productId] != null)
            {
                Remove(this[productId]);
            }
        }

        /// <summary>
        /// Throws an error when something is wrong
        /// </summary>
        /// <param name="index"></param>
        /// <param name="item"></param>
        protected override void InsertItem(int index, DealerPOSProduct item)
        {
            // An empty id is ignored without an error and without updating
            // CollectionLastUpdatedOn.
            if (item.POSProductId.Equals(Guid.Empty))
                return;

            if (this.FirstOrDefault(x => x.POSProductId == item.POSProductId) != null)
            {
                throw new Exception(string.Format("POSProductID {0} already exists in the list", item.POSProductId));
            }

            base.InsertItem(index, item);
            CollectionLastUpdatedOn = DateTime.Now;
        }


        /// <summary>
        ///     Converts the current instance to xml
        /// </summary>
        private string GetXmlData()
        {
            // Load Xml document into memory
            var xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

            foreach (var product in this)
            {
                xml[__XMLROOTNODENAME].InnerXml += product.XmlData;
            }

            return xml.InnerXml;
        }

        /// <summary>
        ///     Re-loads current class from specified xml data
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            var xml = new XmlDocument { XmlResolver = null };

            try
            {
                xml.InnerXml = xmlData;

                if (xml[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                // The list is cleared only after the root is found, so input without a
                // DealerPOSProducts root leaves the current items in place.
                Clear();

                foreach (XmlNode node in xml[__XMLROOTNODENAME].ChildNodes)
                {
                    var ifrBankParameter = new DealerPOSProduct { XmlData = node.OuterXml };
                    // A duplicate id throws into the outer catch, which ends the loop. Children
                    // loaded before it stay in the list, and later ones are not added.
                    Add(ifrBankParameter);
                }

            }
            catch (Exception ex)
            {
                GlobalUtils.WriteLogEntry(ex);
            }
        }
    }
}
