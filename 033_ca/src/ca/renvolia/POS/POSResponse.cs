/*
 * Represents a POSResponse XML message. Static factories build canned fail, corrupt-message and
 * success replies. The XML getter serializes scalar fields plus nested Table and Check fragments
 * produced by POSTable and POSCheck, and the setter parses a document back. While loading, a table
 * with no number is given a synthesized "*QS" number derived from its label or its checks.
 * Constructor defaults persist for every missing or blank element, and any exception is swallowed,
 * so a partly read document yields a partly filled object.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

using ca.renvolia.POS;

namespace ca.renvolia.POS {
    [Serializable]
    internal class POSResponse {
       /// <summary>
       /// Encapsulate uses the same root, so the messages it wraps carry the root that LoadXml
       /// looks for.
       /// </summary>
       public const string __XMLROOTNODENAME = "POSResponse";

        public List<POSCheck>   Checks              { get; set; }
        public string           CheckNumber         { get; set; }
        public string           DeviceId            { get; set; }
        public ResultCodes      ErrorCode           { get; set; }
        public string           ErrorMessage        { get; set; }
        /// <summary>
        /// Each read builds a new instance, so callers may modify the returned object without
        /// affecting later reads.
        /// </summary>
        public static POSResponse FAIL { 
            get { 
                return GetFailMessage(); 
            } 
        }
        public string           NativeErrorCode     { get; set; }
        public string           Result              { get; set; }
        public string           ServerNumber        { get; set; }
        /// <summary>
        /// Like FAIL, this returns a new object on every read.
        /// </summary>
        public static POSResponse SUCCESS { 
            get { 
                return GetSuccessMessage(); 
            } 
        }
        public string           TableNumber         { get; set; }
        public List<POSTable>   Tables              { get; set; }
        public TransactionCodes TransactionCode     { get; set; }
        public bool             SupportsTipOnlyPayments { get; set; }
	
        public string XML {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        public POSResponse() {
            this.Checks = new List<POSCheck>();
            this.CheckNumber = string.Empty;
            this.DeviceId = string.Empty;
            this.ErrorMessage = string.Empty;
            this.NativeErrorCode = string.Empty;
            this.Result = string.Empty;
            this.ServerNumber = string.Empty;
            this.Tables = new List<POSTable>();
            this.TableNumber = string.Empty;
            this.TransactionCode = TransactionCodes.Undefined;
        }

        public POSResponse(string xml)
            : this() {
            this.XML = xml;
        }

        ~POSResponse() {
            if (this.Checks != null) {
                this.Checks = null;
            }

            if (this.Tables != null) {
                this.Tables = null;
            }
        }

        /// <summary>
        /// The message is inserted as raw markup without escaping.
        /// Encapsulate("&lt;Result&gt;OK&lt;/Result&gt;") gives
        /// "&lt;POSResponse&gt;&lt;Result&gt;OK&lt;/Result&gt;&lt;/POSResponse&gt;", which LoadXml
        /// can parse, but plain text containing &lt; or &amp; would not be well-formed.
        /// </summary>
        internal static string Encapsulate(string message) {
            return string.Format("<{0}>{1}</{0}>", __XMLROOTNODENAME, message);
        }

        internal static POSResponse GetFailMessage() {
            return new POSResponse() {
                ErrorCode = ResultCodes.ERROR_UNSPECIFIED,
                ErrorMessage = "Unknown Error",
                Result = "FAIL",

            };
        }

        /// <summary>
        /// The shape matches the fail reply but uses ERROR_FORMATTING, so receivers can tell an
        /// unreadable message from an unspecified failure.
        /// </summary>
        internal static POSResponse GetCorruptMessageResponse() {
            return new POSResponse() {
                ErrorCode = ResultCodes.ERROR_FORMATTING,
                ErrorMessage = "Message Corrupted",
                Result = "FAIL",
            };
        }

        internal static POSResponse GetSuccessMessage() {
            return new POSResponse() {
                ErrorCode = ResultCodes.SUCCESS,
                ErrorMessage = "Success",
                Result = "SUCCESS"
            };
        }

        /// <summary>
        /// ErrorCode is written as its integer value and TransactionCode as its name, matching the
        /// Convert.ToInt32 and Enum.Parse calls in LoadXml. SupportsTipOnlyPayments is written as
        /// "True" or "False", which bool.TryParse reads back.
        /// </summary>
        internal string GetXml() {
            XmlDocument xl = new XmlDocument();
            
            xl.AppendChild(xl.CreateElement(__XMLROOTNODENAME));

            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("DeviceID")).InnerText = this.DeviceId;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("ErrorCode")).InnerText = ((int)this.ErrorCode).ToString();
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("ErrorMessage")).InnerText = this.ErrorMessage;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("NativeErrorCode")).InnerText = this.NativeErrorCode;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Result")).InnerText = this.Result;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("ServerNumber")).InnerText = this.ServerNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("SupportsTipOnlyPayments")).InnerText = this.SupportsTipOnlyPayments.ToString();
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("TableNumber")).InnerText = this.TableNumber;
            xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("TransactionCode")).InnerText = this.TransactionCode.ToString();

            // Tables and Checks are emitted only when non-empty. Each += re-parses the accumulated
            // inner XML, so each appended fragment must be well-formed content. Reading t.XML also
            // sets every check in that table to the table's number.
            if (this.Tables.Count > 0) {
                xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Tables"));
                foreach (POSTable t in this.Tables) {
                    xl[__XMLROOTNODENAME]["Tables"].InnerXml += t.XML;
                }
            }

            if (this.Checks.Count > 0) {
                xl[__XMLROOTNODENAME].AppendChild(xl.CreateElement("Checks"));
                foreach (POSCheck c in this.Checks) {
                    xl[__XMLROOTNODENAME]["Checks"].InnerXml += c.XML;
                }
            }

           return xl.InnerXml;
        }

        /// <summary>
        /// Fields are read in a fixed order, and an exception stops the rest. A non-numeric
        /// ErrorCode makes Convert.ToInt32 throw, so ErrorMessage, Result and every field after
        /// them keep their defaults.
        /// </summary>
        internal void LoadXml(string xml) {
            try {
                XmlDocument xl = new XmlDocument();
                xl.XmlResolver = null;
                xl.InnerXml = xml;

                if (xl[__XMLROOTNODENAME.ToString()] == null)
                    return;

                // Enumerating the element walks its child nodes. Each node's own markup is handed
                // to POSCheck, and entries whose parsed number is blank are dropped.
                if (xl[__XMLROOTNODENAME]["Checks"] != null) {
                    foreach (XmlNode xn in xl[__XMLROOTNODENAME]["Checks"]) {
                        POSCheck check = new POSCheck(xn.OuterXml);
                        if (string.IsNullOrWhiteSpace(check.number)) continue;
                        this.Checks.Add(check);
                    }
                }
                if (xl[__XMLROOTNODENAME]["CheckNumber"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["CheckNumber"].InnerText)) {
                    this.CheckNumber = xl[__XMLROOTNODENAME]["CheckNumber"].InnerText;
                }
                if (xl[__XMLROOTNODENAME]["DeviceID"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["DeviceID"].InnerText)) { this.DeviceId = xl[__XMLROOTNODENAME]["DeviceID"].InnerText; }
                if (xl[__XMLROOTNODENAME]["ErrorCode"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["ErrorCode"].InnerText)) {
                    this.ErrorCode = (ResultCodes)(Convert.ToInt32(xl[__XMLROOTNODENAME]["ErrorCode"].InnerText));
                }
                if (xl[__XMLROOTNODENAME]["ErrorMessage"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["ErrorMessage"].InnerText)) { this.ErrorMessage = xl[__XMLROOTNODENAME]["ErrorMessage"].InnerText; }
                if (xl[__XMLROOTNODENAME]["NativeErrorCode"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["NativeErrorCode"].InnerText)) { this.NativeErrorCode = xl[__XMLROOTNODENAME]["NativeErrorCode"].InnerText; }
                if (xl[__XMLROOTNODENAME]["Result"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["Result"].InnerText)) { this.Result = xl[__XMLROOTNODENAME]["Result"].InnerText; }
                if (xl[__XMLROOTNODENAME]["ServerNumber"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["ServerNumber"].InnerText)) { this.ServerNumber = xl[__XMLROOTNODENAME]["ServerNumber"].InnerText; }
                // A value that bool.TryParse rejects, such as "yes", leaves the flag false instead
                // of throwing.
                if (xl[__XMLROOTNODENAME]["SupportsTipOnlyPayments"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["SupportsTipOnlyPayments"].InnerText)) { 
                    bool result;
                    if (bool.TryParse(xl[__XMLROOTNODENAME]["SupportsTipOnlyPayments"].InnerText, out result)) { this.SupportsTipOnlyPayments = result; }
                }
                
                if (xl[__XMLROOTNODENAME]["Tables"] != null) {
                    foreach (XmlNode xn in xl[__XMLROOTNODENAME]["Tables"]) {
                        // POSTable's loader has no exception handling of its own. A fragment it
                        // cannot parse ends this method at the shared catch, so later tables and
                        // the TableNumber and TransactionCode elements are lost.
                        POSTable table = new POSTable(xn.OuterXml);

                        // A blank table number is synthesized. The table label is used if present.
                        // With exactly one check, the number is "*QS-" plus that check's label or
                        // else its number, so check 42 gives "*QS-42". Otherwise, including the
                        // case of zero checks, it is "*QS", and each check is tagged "*QS-" plus
                        // its own number, so checks 7 and 9 become "*QS-7" and "*QS-9".
                        if (String.IsNullOrWhiteSpace(table.tableNumber)) {
                            if (!String.IsNullOrWhiteSpace(table.tableName)) {
                                table.tableNumber = table.tableName;
                            }
                            else if (table.checks.Count == 1) {
                                if (!String.IsNullOrWhiteSpace(table.checks[0].label)) {
                                    table.tableNumber = String.Format("*QS-{0}", table.checks[0].label);
                                } else {
                                    table.tableNumber = String.Format("*QS-{0}", table.checks[0].number);
                                }
                            } else {
                                table.tableNumber = "*QS";
                                // These per-check values do not survive serialization, because
                                // POSTable's GetXml overwrites every check's tableNumber with the
                                // table's own "*QS".
                                table.checks.ForEach(c => c.tableNumber = String.Format("*QS-{0}", c.number));
                            }
                        }
                        
                        this.Tables.Add(table);
                    }
                }
                if (xl[__XMLROOTNODENAME]["TableNumber"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["TableNumber"].InnerText)) {
                    this.TableNumber = xl[__XMLROOTNODENAME]["TableNumber"].InnerText;
                }
                 
                if (xl[__XMLROOTNODENAME]["TransactionCode"] != null && !string.IsNullOrWhiteSpace(xl[__XMLROOTNODENAME]["TransactionCode"].InnerText)) {
                    // Names such as ChecksByServerNo exist in the request's enum of the same name
                    // but not here, so Enum.Parse throws on them and the catch leaves
                    // TransactionCode Undefined.
                    this.TransactionCode = (TransactionCodes)Enum.Parse(typeof(TransactionCodes), xl[__XMLROOTNODENAME]["TransactionCode"].InnerText);
                }
            } catch (Exception) {
            }
        }

        /// <summary>
        /// Numbering differs from the request's TransactionCodes: ChecksByTable is 1 here and 3
        /// there. Values therefore pass between the two only by name.
        /// </summary>
        public enum TransactionCodes {
           Undefined = 0,
	        ChecksByTable,
            ChecksByCheckNo,
            TablesByCashier,
        }
    }
}
