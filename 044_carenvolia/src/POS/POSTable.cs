/*
 * Represents one POS table and its checks, with a computed total, and converts it to and from a
 * "Table" element holding Checks, Server, an optional Label and Number. GetXml first copies the
 * table number onto every check, then appends each check's own XML. LoadXml reads those elements
 * back, adding checks to the existing list and copying each text field only when it is present and
 * non-blank.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace ca.renvolia.POS
    {
    public class POSTable
        {
        public const string __XMLROOTNODENAME = "Table";

        /// <summary>
        /// Scratch total that is reset and refilled on each read of tableTotal; it carries no value
        /// between reads.
        /// </summary>
        private int _balance;

        /// <summary>
        ///     We need public setters for all properties for future compatibility.
        /// </summary>
        public List<POSCheck> checks
            {
            get;
            set;
            }

        /// <summary>
        ///     We need public setters for all properties for future compatibility.
        /// </summary>
        public string server
            {
            get;
            set;
            }
        public string tableName
            {
            get;
            set;
            }

        /// <summary>
        ///     We need public setters for all properties for future compatibility.
        /// </summary>
        public string tableNumber
            {
            get;
            set;
            }

        /// <summary>
        ///     Total calculated from the checks.
        /// </summary>
        public string tableTotal
            {
            get
                {
                // Recomputed from checks on every read; values assigned to this property are
                // discarded.
                return GetTableBalance();
                }
            set
                {

                }
            }

        /// <summary>
        ///     Returns an XML representation of this class, or sets the contents of these
        ///     properties from an XML string.
        /// </summary>
        [XmlIgnore]
        public string XML
            {
            get
                {
                return GetXml();
                }
            set
                {
                LoadXml(value);
                }
            }

        /// <summary>
        /// Default Constructor
        /// </summary>
        public POSTable()
            {
            // Lists and strings start non-null so GetXml, GetTableBalance and the blank tests in
            // POSResponse work on a table with no data.
            checks = new List<POSCheck>();
            server = string.Empty;
            tableName = string.Empty;
            tableNumber = string.Empty;
            }

        /// <summary>
        /// Creates a POSTable object from an XML string.
        /// </summary>
        /// <param name="xml">XML to init from.</param>
        public POSTable(string xml)
            : this()
            {
            // Loading here has no catch, so malformed XML throws to whoever calls this
            // constructor.
            XML = xml;
            }

        ~POSTable()
            {
            if (checks != null)
                {
                checks = null;
                }
            }

        private string GetTableBalance()
            {
            // Amounts are summed as integers and formatted with two decimals, so checks of 1250
            // and 300 give "1550.00", and no checks give "0.00".
            this._balance = 0;
            foreach (POSCheck c in checks)
                {

                this._balance += c.amount;
                }
            return this._balance.ToString("F2");
            }

        private string GetXml()
            {
            // Serializing rewrites each check's tableNumber to this table's number, so reading XML
            // changes the checks themselves and replaces any "*QS-" tags that POSResponse gave
            // them.
            foreach (POSCheck c in this.checks)
                {
                c.tableNumber = this.tableNumber;
                }
            XmlDocument xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(POSTable.__XMLROOTNODENAME));

            // Checks is always written, even when empty, while Label appears only for a non-blank
            // tableName.
            xml[POSTable.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Checks"));

            foreach (POSCheck chk in checks)
                {
                xml[POSTable.__XMLROOTNODENAME]["Checks"].InnerXml +=
                chk.XML;
                }
            xml[POSTable.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Server"));
            xml[POSTable.__XMLROOTNODENAME]["Server"].InnerText = server;
            if (!string.IsNullOrWhiteSpace(tableName))
                {
                xml[POSTable.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Label"));
                xml[POSTable.__XMLROOTNODENAME]["Label"].InnerText = tableName;
                }
            xml[POSTable.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Number"));
            xml[POSTable.__XMLROOTNODENAME]["Number"].InnerText = tableNumber;

            return xml.InnerXml;
            }
        private void LoadXml(string xml)
            {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.InnerXml = xml;

            // With no resolver set, parsing fetches nothing external; a different root element
            // leaves the table unchanged.
            if (doc[POSTable.__XMLROOTNODENAME] == null)
                {
                return;
                }

            if (doc[POSTable.__XMLROOTNODENAME]["Checks"] != null)
                {
                foreach (XmlNode node in doc[POSTable.__XMLROOTNODENAME]["Checks"])
                    {
                    // Every child becomes a check with no test of its number, unlike the filter
                    // applied to checks in POSResponse.
                    checks.Add(new POSCheck(node.OuterXml));
                    }
                }

            if (doc[POSTable.__XMLROOTNODENAME]["Server"] != null && !string.IsNullOrWhiteSpace(doc[POSTable.__XMLROOTNODENAME]["Server"].InnerText))
                {
                this.server = doc[POSTable.__XMLROOTNODENAME]["Server"].InnerText;
                }

            if (doc[POSTable.__XMLROOTNODENAME]["Label"] != null && !string.IsNullOrWhiteSpace(doc[POSTable.__XMLROOTNODENAME]["Label"].InnerText))
                {
                this.tableName = doc[POSTable.__XMLROOTNODENAME]["Label"].InnerText;
                }
            if (doc[POSTable.__XMLROOTNODENAME]["Number"] != null && !string.IsNullOrWhiteSpace(doc[POSTable.__XMLROOTNODENAME]["Number"].InnerText))
                {
                this.tableNumber = doc[POSTable.__XMLROOTNODENAME]["Number"].InnerText;
                }
            }
        }
    }
