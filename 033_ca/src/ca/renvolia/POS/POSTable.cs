/*
 * Models one table that holds a list of checks, serialized to and from a Table XML element through
 * the XML property. The table total is recomputed from the checks on every read. Serializing first
 * stamps the table's number into every check, then writes the checks.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace ca.renvolia.POS {
    public class POSTable {
        public const string __XMLROOTNODENAME = "Table";

        public List<POSCheck> checks { get; set; }
        public string server { get; set; }
        public string tableName { get; set; }
        public string tableNumber { get; set; }
        /// <summary>
        /// The setter discards its value; every read recomputes the total from checks.
        /// </summary>
        public string tableTotal { get { return GetTableBalance(); } set {} }
        [XmlIgnore]
        public string XML {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        private int _balance = 0;

        public POSTable() {
            this.checks = new List<POSCheck>();
            this.server = String.Empty;
            this.tableName = String.Empty;
            this.tableNumber = String.Empty;
        }

        public POSTable(string xml)
            :this() {
            this.XML = xml;    
        }

        /// <summary>
        /// Drops its reference to the check list, which callers may still hold, when the object is
        /// finalized.
        /// </summary>
        ~POSTable() {
            if (checks != null) {
                checks = null;
            }
        }

        /// <summary>
        /// _balance is an int reset to 0 on each call, so totals are whole numbers: amounts 12 and
        /// 30 give "42.00".
        /// </summary>
        private string GetTableBalance() {
            _balance = 0;
            foreach (POSCheck check in checks) {
                _balance += check.amount;
            }

            return _balance.ToString("F2");
        }

        /// <summary>
        /// The Checks element is written even when the list is empty, and Label is written only for
        /// a non-blank tableName. tableTotal is not written.
        /// </summary>
        private string GetXml() {
            foreach (POSCheck check in checks) {
                check.tableNumber = this.tableNumber;
            }

            XmlDocument xl = new XmlDocument();
            xl.AppendChild(xl.CreateElement(__XMLROOTNODENAME));

            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Checks"));
            foreach(POSCheck check in checks) {
                xl[__XMLROOTNODENAME]["Checks"].InnerXml += check.XML;
            }
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Server"));
            xl[__XMLROOTNODENAME]["Server"].InnerText = this.server;

            if (!String.IsNullOrWhiteSpace(this.tableName)) {
                xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Label"));
                xl[__XMLROOTNODENAME]["Label"].InnerText = this.tableName;
            }
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Number"));
            xl[__XMLROOTNODENAME]["Number"].InnerText = this.tableNumber;

            return xl.InnerXml;
        }

        /// <summary>
        /// Unlike POSResponse.LoadXml, this method has no catch, so malformed input throws to the
        /// caller. Checks are appended unfiltered, including those with blank numbers. Blank
        /// Server, Label or Number elements leave the constructor's empty defaults in place.
        /// </summary>
        private void LoadXml(string xml) {
            XmlDocument xl = new XmlDocument();
            xl.XmlResolver = null;
            xl.InnerXml = xml;

            if (xl[__XMLROOTNODENAME] == null) return;
            if (xl[__XMLROOTNODENAME]["Checks"] != null) {
                foreach (XmlNode xn in xl[__XMLROOTNODENAME]["Checks"]) {
                    checks.Add(new POSCheck(xn.OuterXml));
                }
            }
            if (xl[__XMLROOTNODENAME]["Server"] != null && !String.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["Server"].InnerText)) { this.server = xl[__XMLROOTNODENAME]["Server"].InnerText; }
            if (xl[__XMLROOTNODENAME]["Label"] != null && !String.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["Label"].InnerText)) { this.tableName = xl[__XMLROOTNODENAME]["Label"].InnerText; }
            if (xl[__XMLROOTNODENAME]["Number"] != null && !String.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["Number"].InnerText)) { this.tableNumber = xl[__XMLROOTNODENAME]["Number"].InnerText; }
         }
    }
}
