/*
 * Groups the checks of one POS table and converts the group to and from XML rooted at Table.
 * GetXml nests each check's own XML inside a Checks element, and LoadXml rebuilds a POSCheck from
 * each child of that element, so POSCheck owns the check format.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace ca.renvolia.POS {
    public class POSTable {
        public const string __XMLROOTNODENAME = "Table"; private int _balance;
        /// <summary>
        /// Computed fresh on each read; assigning it has no effect because the setter discards the
        /// value.
        /// </summary>
        public string tableTotal {
            get {
                return GetTableBalance();
            }

            set {
            }
        }

        public List<POSCheck> checks { get; set; }

        public string server { get; set; }

        public string tableName { get; set; }

        public string tableNumber { get; set; }

        /// <summary>
        /// XmlIgnore keeps XmlSerializer from handling this property, while the other public
        /// read-write properties, tableTotal included, are still handled.
        /// </summary>
        [XmlIgnore]
        public string XML {
            get {
                return GetXml();
            }
            set {
                LoadXml(value);
            }
        }

        public POSTable() {
            checks = new List<POSCheck>();
            server = string.Empty;
            tableName = string.Empty;
            tableNumber = string.Empty;
        }

        public POSTable(string xml) : this() {
            XML = xml;
        }

        /// <summary>
        /// Drops its reference to the check list, which callers may still hold. Any other reference to
        /// the list keeps the checks alive.
        /// </summary>
        ~POSTable() {
            if (checks != null) {
                checks = null;
            }
        }

        /// <summary>
        /// Sums each check's amount, not its remaining balance, and formats the int with two
        /// decimals in the current culture: checks of 1500 and 2500 give "4000.00". With no checks
        /// the result is "0.00".
        /// </summary>
        private string GetTableBalance() {
            _balance = 0;
            foreach (POSCheck check in checks) {
                _balance += check.amount;
            }
            return _balance.ToString("F2");
        }

        private string GetXml() {
            XmlDocument x;

            // Reading XML overwrites every check's tableNumber with the table's, so the checks
            // change as a side effect.
            foreach (POSCheck c in checks) {
                c.tableNumber = tableNumber;
            }

            x = new XmlDocument();

            x.AppendChild(x.CreateElement(__XMLROOTNODENAME));

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Checks"));

            foreach (POSCheck c in checks) {
                // Each append reparses the whole Checks content, so every check string must be a
                // well-formed fragment, which POSCheck.GetXml produces.
                x[__XMLROOTNODENAME]["Checks"].InnerXml += c.XML;
            }

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Server"));
            x[__XMLROOTNODENAME]["Server"].InnerText = server;

            if (!string.IsNullOrWhiteSpace(tableName)) {
                x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Label"));
                x[__XMLROOTNODENAME]["Label"].InnerText = tableName;
            }

            x[__XMLROOTNODENAME].AppendChild(x.CreateElement("Number"));
            x[__XMLROOTNODENAME]["Number"].InnerText = tableNumber;

            return x.InnerXml;
        }

        private void LoadXml(string xml) {
            XmlDocument x = new XmlDocument();
            x.XmlResolver = null;
            x.InnerXml = xml;

            if (x[__XMLROOTNODENAME] == null) {
                return;
            }

            if (x[__XMLROOTNODENAME]["Checks"] != null) {
                // Each child becomes a new check appended to the list. A child element not named
                // Check yields an all-default check, and loading twice duplicates the checks.
                foreach (XmlNode n in x[__XMLROOTNODENAME]["Checks"]) {
                    checks.Add(new POSCheck(n.OuterXml));
                }
            }

            if ((x[__XMLROOTNODENAME]["Server"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Server"].InnerText)) {
                server = x[__XMLROOTNODENAME]["Server"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["Label"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Label"].InnerText)) {
                tableName = x[__XMLROOTNODENAME]["Label"].InnerText;
            }

            if ((x[__XMLROOTNODENAME]["Number"] != null) && !string.IsNullOrWhiteSpace(x[__XMLROOTNODENAME]["Number"].InnerText)) {
                tableNumber = x[__XMLROOTNODENAME]["Number"].InnerText;
            }
        }
    }
}
