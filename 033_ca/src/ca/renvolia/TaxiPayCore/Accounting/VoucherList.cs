/*
 * Keeps a list of vouchers and converts the whole list to and from a VOUCHERS element whose
 * children are each voucher's own Xml.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace ca.renvolia.TaxiPayCore.Accounting {
	public class VoucherList : List<Voucher> {


        public const string __XMLROOTNODENAME = "VOUCHERS";


		/// <summary>
		/// Voucher list as Xml
		/// </summary>
		public string Xml {
			get {
				return GetXmlData();
			}
			set {
				LoadXmlData(value);
			}
		}



        private string GetXmlData() {

            XmlDocument xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));
            XmlNode root = xml[__XMLROOTNODENAME];

            foreach (Voucher v in this) {
                // Appending to InnerXml reparses the root's existing content plus the new markup
                // on each pass, so the work grows with the list.
                root.InnerXml += v.Xml;
            }

            return xml.InnerXml;
        }

        /// <summary>
        /// Adds to the existing items without clearing them. Every child node becomes one Voucher,
        /// and a child not named VOUCHER yields a voucher left at its defaults.
        /// </summary>
        private void LoadXmlData(string xmlData) {
            try {
                XmlDocument xml = new XmlDocument();
                xml.InnerXml = xmlData;

                if (xml[__XMLROOTNODENAME] == null)
                    return;

                XmlNode root = xml[__XMLROOTNODENAME];

                foreach (XmlNode node in root.ChildNodes) {
                    Voucher voucher = new Voucher() {
                        Xml = node.OuterXml
                    };
                    this.Add(voucher);
                }
            } catch (Exception) {

            }
		}
	}
}
