/*
 * Keeps a bindable list of payment gateways in which a gateway with a known id is merged rather
 * than duplicated, and stamps CollectionLastUpdatedOn whenever an insert is handled. Its XML form
 * holds only gateway ids. Setting XmlData records those ids as placeholders without creating
 * items, so LoadPlaceholderItems must be called afterwards with a fuller collection to add the
 * matching gateways.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Xml;
using System.Collections;
using System.Linq;
using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.interfaces;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// Provides a generic container for transaction/payment gateway information.
    /// 
    /// <para>A tranction/payment gateway is the host of the resource, infrastructure, or service that processes payments and money transfers that cannot be done by regular means, i.e. swipe, cash, check, etc.</para>
    /// </summary>
    public class PaymentGateways : BindingList<PaymentGateway>, ICollectionLastUpdatedOn
    {
        public const string __XMLROOTNODENAME = "PaymentGateways";

        /// <summary>
        /// Filled by LoadXmlData and only ever appended to, so ids from several loads accumulate.
        /// </summary>
        private List<Guid> _itemPlaceholderIds = new List<Guid>();

        public PaymentGateway this[Guid guid] { get { return this.FirstOrDefault(x => x.PaymentGatewayId.Equals(guid)); } }

        /// <summary>
        /// Matching is exact and case-sensitive, so "acme" does not find "Acme". Null is returned
        /// when nothing matches, which GatewayExists relies on.
        /// </summary>
        public PaymentGateway this[String companyName] { get { return this.FirstOrDefault(x => x.CompanyName.Equals(companyName)); } }

        public DateTime CollectionLastUpdatedOn { get; internal set; }

        public String SelectedItemsDisplayText
        {
            // Names are sorted before joining, so gateways "Beta" and "Alpha" give "Alpha, Beta".
            get { return String.Join(", ", this.OrderBy(x => x.CompanyName).Select(x => x.CompanyName)); }
        }

        ~PaymentGateways()
        {
            this.Clear();
        }

        #region Public Methods
        public void AddRange(IList<PaymentGateway> list)
        {
            foreach (var item in list)
            {
                this.Add(item);
            }
        }
        public Boolean GatewayExists(String companyName)
        {
            return this[companyName] != null;
        }
        /// <summary>
        /// Items of the given collection whose id was recorded by setting XmlData are added through
        /// InsertItem. An id already present here only updates that item's name.
        /// </summary>
        public void LoadPlaceholderItems(PaymentGateways gateways)
        {
            this.AddRange(gateways.Where(x => _itemPlaceholderIds.Contains(x.PaymentGatewayId)).ToList());
        }
        #endregion

        #region Xml Data
        public string XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }
        private String GetXmlData()
        {
            XmlDocument document = new XmlDocument();
            document.AppendChild(document.CreateElement(__XMLROOTNODENAME));
            foreach (PaymentGateway item in this)
            {
                XmlNode node = document[__XMLROOTNODENAME].AppendChild(document.CreateElement(PaymentGateway.__XMLROOTNODENAME));
                node.Attributes.Append(document.CreateAttribute("id"));
                node.Attributes["id"].Value = item.PaymentGatewayId.ToString();
            }

            return document.InnerXml;
        }
        /// <summary>
        /// A blank string returns before parsing. An id that is not a valid Guid throws; the
        /// exception is logged through GlobalUtils.WriteLogEntry, and ids read before it stay
        /// recorded.
        /// </summary>
        private void LoadXmlData(String xmlData)
        {
            if (String.IsNullOrWhiteSpace(xmlData))
            {
                return;
            }

            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            try
            {
                document.InnerXml = xmlData;

                if (document[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                foreach (XmlNode node in document[__XMLROOTNODENAME].ChildNodes)
                {
                    if (node.Attributes["id"] != null)
                    {
                        this._itemPlaceholderIds.Add(new Guid(node.Attributes["id"].Value));
                    }
                }
            }
            catch (Exception xcp)
            {
                GlobalUtils.WriteLogEntry(xcp);
            }
        }
        #endregion

        #region Insert override
        protected override void InsertItem(int index, PaymentGateway item)
        {
            if (item == null)
            {
                return;
            }

            // A gateway with a non-empty id that is already present is not added a second time. Only its
            // CompanyName is copied onto the item already in the list, and that item keeps its
            // place.
            if (item.PaymentGatewayId != Guid.Empty && this[item.PaymentGatewayId] != null)
            {
                this[item.PaymentGatewayId].CompanyName = item.CompanyName;
            }
            else
            {
                base.InsertItem(index, item);
            }

            // The timestamp is also set when an existing item was only renamed, but not when a
            // null item was skipped.
            this.CollectionLastUpdatedOn = DateTime.Now;
        }
        #endregion
    }
}
