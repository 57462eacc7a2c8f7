/*
 * Keeps a bindable list of payment processors. Its XML holds only their ids, and it loads them
 * back as placeholders that carry nothing but an id. LoadPlaceholderItems then swaps each
 * placeholder for the full processor found by id in another collection. The InsertItem override
 * ignores nulls. An incoming processor whose non-empty id is already listed is not inserted; its
 * CompanyName is copied onto the existing entry instead.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using ca.renvolia.EvriBex.interfaces;

namespace ca.renvolia.SynoRex
{
    [Serializable]
    public class PaymentProcessors : BindingList<PaymentProcessor>, ICollectionLastUpdatedOn
	{
		public const string __XMLROOTNODENAME = "PaymentProcessors";

        public PaymentProcessor this[Guid guid] { get { return this.FirstOrDefault(x => x.PaymentProcessorId.Equals(guid)); } }

        public PaymentProcessor this[string companyName] { get { return this.FirstOrDefault(x => x.CompanyName.Equals(companyName)); } }

        public DateTime CollectionLastUpdatedOn { get; internal set; }

        /// <summary>
        /// Names are sorted with the default string comparer, so processors Beta and Alpha give
        /// "Alpha, Beta".
        /// </summary>
        public string SelectedItemsDisplayText { get { return string.Join(", ", this.OrderBy(x => x.CompanyName).Select(x => x.CompanyName).ToList()); } }

        public string XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }


        ~PaymentProcessors()
        {
            Clear();
        }

        public void AddRange(IList<PaymentProcessor> list)
        {
            foreach (var p in list)
            {
                Add(p);
            }
        }


        public void LoadPlaceholderItems(PaymentProcessors processors)
        {
            // The placeholders are copied to a separate list first because the loop removes items
            // from this collection.
            var placeholders = new List<PaymentProcessor>(this.Where(x => x.IsPlaceholder).ToList());
            foreach (var placeholder in placeholders)
            {
                // The placeholder must be removed first; otherwise Add would take InsertItem's
                // merge branch and only copy the name. If processors lacks the id, InsertItem
                // ignores the null and the placeholder is simply dropped. Replacements are
                // appended at the end.
                Remove(placeholder);
                Add(processors[placeholder.PaymentProcessorId]);
            }
            placeholders.Clear();
        }

        public bool ProcessorExists(string companyName, string country)
        {
            return this.FirstOrDefault(x => x.CompanyName.Equals(companyName) && x.Country.Equals(country)) != null;
        }


        /// <summary>
        ///     Converts the current instance to xml
        /// </summary>
        private string GetXmlData()
        {
            // Load Xml document into memory
            var xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

            // append attributes to the root node.
            foreach (var p in this)
            {
                // Only the id is written, as in <PaymentProcessors><PaymentProcessor id="..."
                // /></PaymentProcessors>. Names, countries and terminals must be restored through
                // LoadPlaceholderItems.
                var node = xml[__XMLROOTNODENAME].AppendChild(xml.CreateElement("PaymentProcessor"));
                node.Attributes.Append(xml.CreateAttribute("id"));
                node.Attributes["id"].Value = p.PaymentProcessorId.ToString();
            }

            return xml.InnerXml;
        }

        /// <summary>
        /// Custom Insert. Removes duplicates before inserting
        /// </summary>
        /// <param name="index"></param>
        /// <param name="item"></param>
        protected override void InsertItem(int index, PaymentProcessor item)
        {
            if(item == null)
                return;

            // A processor with an empty id is always inserted, so several unsaved processors can
            // coexist.
            if (item.PaymentProcessorId != Guid.Empty && this[item.PaymentProcessorId] != null)
            {
                this[item.PaymentProcessorId].CompanyName = item.CompanyName;
            }
            else
            {
                base.InsertItem(index, item);
            }

            // The timestamp is updated after a merge as well as after an insert, but not when a
            // null is skipped.
            CollectionLastUpdatedOn = DateTime.Now;
        }

        /// <summary>
        ///     Re-loads current class from specified xml data
        /// </summary>
        private void LoadXmlData(string xmlData)
        {
            // Existing items are not cleared, so loading adds to the current list.
            if (string.IsNullOrWhiteSpace(xmlData))
            {
                return;
            }

            try
            {
                var xml = new XmlDocument { XmlResolver = null, InnerXml = xmlData };

                if(xml[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                foreach (XmlNode node in xml[__XMLROOTNODENAME].ChildNodes)
                {
                    if(node.Attributes["id"] != null)
                    {
                        try
                        {
                            // This inner catch means a bad id skips only its own node. Unparsable
                            // XML is left to the outer catch.
                            Add(new PaymentProcessor { IsPlaceholder = true, PaymentProcessorId = new Guid(node.Attributes["id"].Value)});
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
}
