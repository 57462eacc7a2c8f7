/*
 * Holds a bindable list of contacts and converts the whole list to and from one XML root. The
 * root's children are the elements produced by each contact's own XmlData. The InsertItem override
 * ignores an attempt to insert the same contact object twice.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Xml;

namespace ca.renvolia.SynoRex
{
    [Serializable]
    public class RenvoliaContacts : BindingList<RenvoliaContact>
    {
        public const string __XMLROOTNODENAME = "RenvoliaContacts";

        #region Public Methods
        /// <summary>
        /// Items that are not RenvoliaContact are skipped without notice.
        /// </summary>
        public void AddRange(IList source)
        {
            foreach (Object o in source)
            {
                if (o is RenvoliaContact)
                {
                    this.Add((RenvoliaContact)o);
                }
            }
        }
        #endregion

        #region Xml Data
        public String XmlData { get { return GetXmlData(); } set { LoadXmlData(value); } }

        private String GetXmlData()
        {
            XmlDocument document = new XmlDocument();
            document.AppendChild(document.CreateElement(__XMLROOTNODENAME));
            foreach (RenvoliaContact item in this)
            {
                // Each contact's element is appended by reassigning InnerXml, which reparses all
                // content added so far on every pass.
                document[__XMLROOTNODENAME].InnerXml += item.XmlData;
            }

            return document.InnerXml;
        }
        private void LoadXmlData(String xmlData)
        {
            try
            {
                XmlDocument document = new XmlDocument();
                document.XmlResolver = null;
                document.InnerXml = xmlData;

                if (document[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                foreach (XmlNode node in document[__XMLROOTNODENAME].ChildNodes)
                {
                    // Each child becomes a new contact built from its own XML. A child that is not
                    // a RenvoliaContact element still adds a contact with default values, because
                    // the contact's loader returns early without changing it. Errors inside one
                    // contact are caught by its own loader, so that contact is still added with
                    // whatever was read. Contacts are appended to any already in the list.
                    this.Add(new RenvoliaContact() { XmlData = node.OuterXml });
                }
            }
            catch (Exception)
            {
                // DO NOTHING
            }
        }
        #endregion

        #region Insert Override
        protected override void InsertItem(int index, RenvoliaContact item)
        {
            // Contains compares by reference, because RenvoliaContact does not override Equals
            // here, so two objects with equal data are both kept.
            if (this.Contains(item))
            {
                return;
            }
            base.InsertItem(index, item);
        }
        #endregion
    }
}
