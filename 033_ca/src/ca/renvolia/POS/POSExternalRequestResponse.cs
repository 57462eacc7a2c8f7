/*
 * Maps a PTTRequest XML message to and from properties. Reading the XML property serializes scalar
 * fields through GetXml, and assigning it parses a document through LoadXml, which also fills the
 * nested Checks and Tables lists. The constructor sets defaults first, so any element that LoadXml
 * skips or finds blank keeps its default. GetXml writes eight scalar elements and no lists, while
 * LoadXml takes CheckAmount and CheckNumber only from check entries and not from root elements.
 * Parse failures are swallowed, so fields set before the failure keep their new values.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using System.Collections.Concurrent;

namespace ca.renvolia.POS {
    [Serializable]
    class POSExternalRequestResponse {
        /// <summary>
        /// GetXml and LoadXml address every element through this root, so a document whose root has
        /// another name loads nothing.
        /// </summary>
        public const string __XMLROOTNODENAME = "PTTRequest";

        public string   CheckAmount         { get; set; }
        public string   CheckBalance        { get; set; }
        public string   CheckNumber         { get; set; }
        public List<ExternalCheck>  Checks  { get; set; }
        public string   DeviceId            { get; set; }
        public string   ErrorCode           { get; set; }
        public string   Result              { get; set; }
        public bool     ResponseRequired    { get; set; }
        public string   ServerNumber        { get; set; }
        public string   TableNumber         { get; set; }
        public List<ExternalTable> Tables   { get; set; }
        public TransactionCodes TransactionCode { get; set; }

        /// <summary>
        /// Each read builds a fresh string. Each assignment merges into the current state and
        /// appends to Checks and Tables without clearing them, so assigning two documents keeps the
        /// entries of both.
        /// </summary>
        public string XML {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        /// <summary>
        /// CheckAmount starts as "0", while CheckBalance is left null. LoadXml relies on these
        /// defaults for any element it skips.
        /// </summary>
        public POSExternalRequestResponse() {
            this.CheckAmount = "0";
            this.CheckNumber = string.Empty;
            this.Checks = new List<ExternalCheck>();
            this.DeviceId = string.Empty;
            this.ErrorCode = string.Empty;
            this.ResponseRequired = false;
            this.Result = string.Empty;
            this.ServerNumber = string.Empty;
            this.TableNumber = string.Empty;
            this.Tables = new List<ExternalTable>();
            this.TransactionCode = TransactionCodes.Undefined;
        }

        /// <summary>
        /// this() runs first so the lists exist before LoadXml appends to them.
        /// </summary>
        public POSExternalRequestResponse(string xml) :this() {
            this.XML = xml;
        }

        /// <summary>
        /// Elements are written in a fixed order. TransactionCode is written as its enum name, for
        /// example ChecksByTable, which is the form Enum.Parse in LoadXml reads back. Checks,
        /// Tables, CheckBalance and ResponseRequired are not written.
        /// </summary>
        internal string GetXml() {
            XmlDocument xl = new XmlDocument();

            xl.AppendChild(xl.CreateElement(__XMLROOTNODENAME));
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("CheckAmount"));
            xl[__XMLROOTNODENAME]["CheckAmount"].InnerText = this.CheckAmount;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("CheckNumber"));
            xl[__XMLROOTNODENAME]["CheckNumber"].InnerText = this.CheckNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("DeviceID"));
            xl[__XMLROOTNODENAME]["DeviceID"].InnerText = this.DeviceId;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("ErrorCode"));
            xl[__XMLROOTNODENAME]["ErrorCode"].InnerText = this.ErrorCode;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Result"));
            xl[__XMLROOTNODENAME]["Result"].InnerText = this.Result;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("ServerNumber"));
            xl[__XMLROOTNODENAME]["ServerNumber"].InnerText = this.ServerNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("TableNumber"));
            xl[__XMLROOTNODENAME]["TableNumber"].InnerText = this.TableNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("TransactionCode"));
            xl[__XMLROOTNODENAME]["TransactionCode"].InnerText = this.TransactionCode.ToString();

            return xl.InnerXml;
        }

        /// <summary>
        /// Every exception is caught and dropped, whether from malformed XML or an unknown
        /// TransactionCode name. Malformed input changes nothing, and a later failure keeps the
        /// fields already assigned.
        /// </summary>
        internal void LoadXml(string xml) {
            try {
                XmlDocument xl = new XmlDocument();
                // With no resolver, the parser does not fetch external resources that the input
                // refers to.
                xl.XmlResolver = null;
                xl.InnerXml = xml;

                // A missing root is not an error; the object simply keeps its constructor
                // defaults.
                if (xl[__XMLROOTNODENAME.ToString()] == null) 
                    return;

                // Each check entry also overwrites the top-level CheckAmount and CheckNumber, so
                // after the loop they hold the last non-blank values seen. Entries without a
                // non-blank CheckNumber are not listed, but their amount is still copied. For
                // example, entries (10.00, 5) and (3.50, blank) give one listed check, CheckAmount
                // "3.50" and CheckNumber "5".
                if (xl[__XMLROOTNODENAME]["Checks"] != null && xl[__XMLROOTNODENAME]["Checks"].ChildNodes.Count > 0) {
                    foreach (XmlNode xn in xl[__XMLROOTNODENAME]["Checks"].ChildNodes) {
                        ExternalCheck ec = new ExternalCheck();
                        if (xn["CheckAmount"] != null && !string.IsNullOrWhiteSpace(xn["CheckAmount"].InnerText)) {
                            ec.Balance = xn["CheckAmount"].InnerText; this.CheckAmount = xn["CheckAmount"].InnerText;    
                        }
                        if (xn["CheckNumber"] != null && !string.IsNullOrWhiteSpace(xn["CheckNumber"].InnerText)) {
                            ec.CheckNumber = xn["CheckNumber"].InnerText; this.CheckNumber = xn["CheckNumber"].InnerText;   
                        }
                        
                        if (!string.IsNullOrWhiteSpace(ec.CheckNumber)) this.Checks.Add(ec);
                    }
                }
                if (xl[__XMLROOTNODENAME]["DeviceID"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["DeviceID"].InnerText)) { this.DeviceId = xl[__XMLROOTNODENAME]["DeviceID"].InnerText; }
                if (xl[__XMLROOTNODENAME]["ErrorCode"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["ErrorCode"].InnerText)) { this.ErrorCode = xl[__XMLROOTNODENAME]["ErrorCode"].InnerText; }
                if (xl[__XMLROOTNODENAME]["Result"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["Result"].InnerText)) { this.Result = xl[__XMLROOTNODENAME]["Result"].InnerText; }
                if (xl[__XMLROOTNODENAME]["ServerNumber"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["ServerNumber"].InnerText)) { this.ServerNumber = xl[__XMLROOTNODENAME]["ServerNumber"].InnerText; }
                // Tables are read after the root Checks, so checks nested in tables are the last
                // to overwrite CheckAmount and CheckNumber. A table is added even when none of its
                // elements were present.
                if (xl[__XMLROOTNODENAME]["Tables"] != null && xl[__XMLROOTNODENAME]["Tables"].ChildNodes.Count > 0) {
                    foreach (XmlNode xn in xl[__XMLROOTNODENAME]["Tables"].ChildNodes) {
                        ExternalTable et = new ExternalTable();
                        if (xn["TableNumber"] != null && !string.IsNullOrWhiteSpace(xn["TableNumber"].InnerText)) { et.TableNumber = xn["TableNumber"].InnerText; }
                        if (xn["TableAmount"] != null && !string.IsNullOrWhiteSpace(xn["TableAmount"].InnerText)) { et.Balance = xn["TableAmount"].InnerText; }
                        // NumberOfChecks comes from the element and is not counted from Checks.
                        // TryParse stores 0 when the text is not an integer.
                        if (xn["NumberOfChecks"] != null && !string.IsNullOrWhiteSpace(xn["NumberOfChecks"].InnerText)) { int.TryParse(xn["NumberOfChecks"].InnerText, out et.NumberOfChecks);}
                        if (xn["Checks"] != null) {
                            foreach (XmlNode xnChecks in xn["Checks"].ChildNodes) {
                                ExternalCheck ec = new ExternalCheck();
                                if (xnChecks["CheckAmount"] != null && !string.IsNullOrWhiteSpace(xnChecks["CheckAmount"].InnerText)) {
                                    ec.Balance = xnChecks["CheckAmount"].InnerText; this.CheckAmount = xnChecks["CheckAmount"].InnerText;
                                }
                                if (xnChecks["CheckNumber"] != null && !string.IsNullOrWhiteSpace(xnChecks["CheckNumber"].InnerText)) {
                                    ec.CheckNumber = xnChecks["CheckNumber"].InnerText; this.CheckNumber = xnChecks["CheckNumber"].InnerText;
                                }

                                if (!string.IsNullOrWhiteSpace(ec.CheckNumber)) et.Checks.Add(ec);
                            }
                        }
                        
                        this.Tables.Add(et);
                    }
                }
                if (xl[__XMLROOTNODENAME]["TableNumber"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["TableNumber"].InnerText)) {
                    this.TableNumber = xl[__XMLROOTNODENAME]["TableNumber"].InnerText;
                }
                 
                // Enum.Parse matches names case-sensitively and also accepts a number string, such
                // as "5" for TablesByCashier. An unknown name throws, the catch drops the
                // exception, and TransactionCode stays Undefined.
                if (xl[__XMLROOTNODENAME]["TransactionCode"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["TransactionCode"].InnerText)) {
                    this.TransactionCode = (TransactionCodes)Enum.Parse(typeof(TransactionCodes), xl[__XMLROOTNODENAME]["TransactionCode"].InnerText);
                }
            } catch (Exception) {
            }
        }

        public class ExternalCheck {
            public string Balance = string.Empty;
            public string CheckNumber = string.Empty;
            public ExternalCheck() { }
        }

        public class ExternalTable {
            public string Balance = string.Empty;
            public int NumberOfChecks = 0;
            public string TableNumber = string.Empty;
            public List<ExternalCheck> Checks { get; set; }
            public ExternalTable() { this.Checks = new List<ExternalCheck>(); }
        }
        /// <summary>
        /// By their names, check errors sit in the 10s, server errors in the 30s and table errors
        /// in the 40s. ERROR_NOCHECKSFORSERVER and ERROR_NOTABLESFORSERVER share the value 31, so a
        /// received 31 cannot tell them apart.
        /// </summary>
        public enum ResultCodes {
            SUCCESS = 0,
            ERROR_CHECKNOTFOUND = 10,
            ERROR_CHECKSETTLED = 11,
            ERROR_CHECKNOTASSIGNEDTOSERVER = 12,
            ERROR_SERVERNOTFOUND = 30,
            ERROR_NOCHECKSFORSERVER = 31,
            ERROR_NOTABLESFORSERVER = 31,
            ERROR_TABLENOTFOUND = 40,
            ERROR_NOCHECKSFORTABLE = 41,
            ERROR_TABLENOTASSIGNEDTOSERVER = 42,
        }
        
        /// <summary>
        /// Values run from 0 to 3 and then jump to 5. GetXml writes names and LoadXml parses names,
        /// so the names must stay stable across senders.
        /// </summary>
        public enum TransactionCodes {
            Undefined = 0,
            ChecksByCheckNo,
            ChecksByServerNo,
            ChecksByTable,
            TablesByCashier = 5,
        }
    }
}
