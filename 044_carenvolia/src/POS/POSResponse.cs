/*
 * Holds a point-of-sale reply and converts it to and from a flat XML document under one root
 * element. The reply carries result and error fields, identifiers, and either a flat list of
 * checks or a list of tables that each hold checks. GetXml writes every scalar field as a child
 * element and appends each table's and check's own XML fragment. LoadXml reads the same element
 * names back and keeps the current value for anything absent or blank. The XML property routes to
 * these two methods, and the string constructor runs the blank constructor first so the lists
 * exist before loading appends to them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml;
using System.Xml.Serialization;

namespace ca.renvolia.POS
    {
    /// <summary>
    /// Element names written by GetXml and read by LoadXml must stay identical, or a response will
    /// not round-trip.
    /// </summary>
    [Serializable]
    internal class POSResponse
        {
        #region Public Enums

        /// <summary>
        /// A response from a POS can result in a bunch of things.
        /// -# ChecksByTable
        /// -# ChecksByCheckNumber
        /// -# TablesByCashier
        /// </summary>
        public enum TransactionCodes
            {
            /// <summary>
            /// Members travel in XML by name (ToString on write, Enum.Parse on read), so renaming a
            /// member stops replies that use the old name from loading that field; Undefined is
            /// what a new response starts with.
            /// </summary>
            Undefined,
            ChecksByTable,
            ChecksByCheckNo,
            TablesByCashier
            }
        #endregion Public Enums

        /// <summary>
        /// Root element name shared by GetXml, LoadXml and Encapsulate; a document whose top
        /// element has any other name loads as a blank response.
        /// </summary>
        public const string __XMLROOTNODENAME = "POSResponse";

        #region Public Properties
        /// <summary>
        ///     A list of Checks.
        /// </summary>
        public List<POSCheck> Checks
            {
            get;
            set;
            }

        /// <summary>
        ///     The check number for a single Check.
        /// </summary>
        public string CheckNumber
            {
            get;
            set;
            }

        /// <summary>
        /// The device id corresponds to the requesting c/s.
        /// </summary>
        public string DeviceId
            {
            get;
            set;
            }

        /// <summary>
        /// The result code of the request.
        /// </summary>
        public ResultCodes ErrorCode
            {
            get;
            set;
            }

        /// <summary>
        ///     Error Message
        /// </summary>
        public string ErrorMessage
            {
            get;
            set;
            }

        /// <summary>
        /// Each read builds a new instance through GetFailMessage, so a caller may change the
        /// returned object without affecting later reads.
        /// </summary>
        public static POSResponse FAIL
            {
            get
                {
                return GetFailMessage();
                }
            }

        /// <summary>
        ///     Native error code
        /// </summary>
        public string NativeErrorCode
            {
            get;
            set;
            }

        /// <summary>
        ///     Success or Failure
        /// </summary>
        public string Result
            {
            get;
            set;
            }

        /// <summary>
        /// The Server number associated with a Check.
        /// </summary>
        public string ServerNumber
            {
            get;
            set;
            }

        /// <summary>
        /// Like FAIL, each read returns a new instance, here with the success code and the
        /// "SUCCESS" result.
        /// </summary>
        public static POSResponse SUCCESS
            {
            get
                {
                return GetSuccessMessage();
                }
            }
        /// <summary>
        /// Written as "True" or "False"; on load it is set only when the text parses as a boolean,
        /// otherwise it keeps its current value.
        /// </summary>
        public bool SupportsTipOnlyPayments { get; set; }

        public List<POSTable> Tables
            {
            get;
            set;
            }

        /// <summary>
        /// Table number.
        /// </summary>
        public string TableNumber { get; set; }

        /// <summary>
        /// Gets the type of the transaction that was requested.
        /// </summary>
        public TransactionCodes TransactionCode { get; set; }

        /// <summary>
        ///     Returns an XML representation of this class, or sets the contents of these properties from
        ///     an XML string.
        /// </summary>
        public string XML
            {
            get
                {
                return GetXml();
                }
            set
                {
                // Loading appends to Checks and Tables rather than replacing them, so assigning
                // XML to an instance that already holds entries adds to them.
                LoadXml(value);
                }
            }

        #endregion Public Properties
        /// <summary>
        /// Returns an initialized (blanks) version of POSResponse
        /// </summary>
        public POSResponse()
            {
            // Every string starts empty and both lists start non-null, so GetXml can read counts
            // and write empty elements without null checks; ErrorCode keeps the zero value of its
            // enum.
            Checks = new List<POSCheck>();
            CheckNumber = string.Empty;
            DeviceId = string.Empty;
            ErrorMessage = string.Empty;
            NativeErrorCode = string.Empty;
            Result = string.Empty;
            ServerNumber = string.Empty;
            Tables = new List<POSTable>();
            TableNumber = string.Empty;
            TransactionCode = TransactionCodes.Undefined;
            }
        /// <summary>
        /// Response from POS
        /// </summary>
        /// <param name="xml">XML String</param>
        public POSResponse(string xml)
            : this()
            {
            // this() has already run here, so the lists that LoadXml appends to exist, and
            // malformed input leaves the blank defaults in place.
            XML = xml;
            }

        /// <summary>
        /// Only drops its references to the two lists, which callers may still hold; it holds no
        /// unmanaged resources.
        /// </summary>
        ~POSResponse()
            {
            if (Checks != null)
                {
                Checks = null;
                }
            if (Tables != null)
                {
                Tables = null;
                }
            }
        #region internal Methods

        /// <summary>
        /// Wraps message in the root element without escaping it, so message must already be markup
        /// or escaped text; "&lt;Result&gt;OK&lt;/Result&gt;" becomes
        /// "&lt;POSResponse&gt;&lt;Result&gt;OK&lt;/Result&gt;&lt;/POSResponse&gt;".
        /// </summary>
        internal static string Encapsulate(string message)
            {
            return string.Format("<{0}>{1}</{0}>", __XMLROOTNODENAME, message);
            }

        internal static POSResponse GetFailMessage()
            {
            return new POSResponse()
                {
                ErrorCode = ResultCodes.ERROR_UNSPECIFIED,
                ErrorMessage = "Unknown Error",
                Result = "FAIL",
                };
            }

        /// <summary>
        /// Differs from GetFailMessage only in its error code and message text.
        /// </summary>
        internal static POSResponse GetCorruptMessageResponse()
            {
            return new POSResponse()
                {
                ErrorCode = ResultCodes.ERROR_FORMATTING,
                ErrorMessage = "Message Corrupted",
                Result = "FAIL"
                };
            }

        internal static POSResponse GetSuccessMessage()
            {
            return new POSResponse()
                {
                ErrorCode = ResultCodes.SUCCESS,
                ErrorMessage = "Success",
                Result = "SUCCESS"
                };
            }

        internal string GetXml()
            {
            // xml[root] looks up the single root element each time, so every child lands directly
            // under it in the order written.
            XmlDocument xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(POSResponse.__XMLROOTNODENAME));

            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("CheckNumber")).InnerText = this.CheckNumber;
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("DeviceID")).InnerText = this.DeviceId;
            // The error code goes out as its integer value, which LoadXml reads back with
            // Convert.ToInt32 and casts, so enum member values, not names, must match on both
            // ends.
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("ErrorCode")).InnerText = ((int)this.ErrorCode).ToString();
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("ErrorMessage")).InnerText = this.ErrorMessage;
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("NativeErrorCode")).InnerText = this.NativeErrorCode;
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Result")).InnerText = this.Result;
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("ServerNumber")).InnerText = this.ServerNumber;
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("SupportsTipOnlyPayments")).InnerText = this.SupportsTipOnlyPayments.ToString();
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("TableNumber")).InnerText = this.TableNumber;
            // Written by member name, for example "ChecksByTable", which is what Enum.Parse in
            // LoadXml expects.
            xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("TransactionCode")).InnerText = this.TransactionCode.ToString();

            // The Tables and Checks wrappers are emitted only when their list has entries, so an
            // empty list leaves no element and LoadXml skips it.
            if (this.Tables.Count > 0)
                {
                xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Tables"));
                foreach (POSTable tab in this.Tables)
                    {
                    // Appending to InnerXml reparses the whole Tables element with the next
                    // fragment added, so each tab.XML must be well-formed markup or the call
                    // throws.
                    xml[POSResponse.__XMLROOTNODENAME]["Tables"].InnerXml +=
                    tab.XML;
                    }
                }
            if (this.Checks.Count > 0)
                {
                xml[POSResponse.__XMLROOTNODENAME].AppendChild(xml.CreateElement("Checks"));
                foreach (POSCheck chk in this.Checks)
                    {
                    xml[POSResponse.__XMLROOTNODENAME]["Checks"].InnerXml +=
                    chk.XML;
                    }
                }

            // Returns only element markup, with no XML declaration.
            return xml.InnerXml;
            }

        internal void LoadXml(string xml)
            {
            try
                {
                XmlDocument doc = new XmlDocument();
                // Clearing the resolver keeps parsing from fetching external DTDs or entities
                // referenced by the input.
                doc.XmlResolver = null;
                // Setting InnerXml parses the whole string; malformed text throws here, and the
                // catch at the end leaves every property at its current value.
                doc.InnerXml = xml;

                // A document with a different root changes nothing.
                if (doc[POSResponse.__XMLROOTNODENAME] == null)
                    {
                    return;
                    }

                // in a single table transaction, the response object will contain the checks as part of its root level set of elements
                if (doc[POSResponse.__XMLROOTNODENAME]["Checks"] != null)
                    {
                    // Each child of Checks is handed whole to POSCheck, and a check whose number
                    // comes back blank is dropped, so entries without a number never reach Checks.
                    foreach (XmlNode node in doc[POSResponse.__XMLROOTNODENAME]["Checks"])
                        {
                        POSCheck check = new ca.renvolia.POS.POSCheck(node.OuterXml);
                        //only if valid (has a Number)
                        if (!string.IsNullOrWhiteSpace(check.number))
                            {
                            this.Checks.Add(check);
                            }
                        }
                    }
                // Each scalar below is copied only when its element exists and has non-blank text;
                // a missing or blank element keeps the current value, which is an empty string
                // after construction.
                if (doc[POSResponse.__XMLROOTNODENAME]["CheckNumber"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["CheckNumber"].InnerText))
                    {
                    this.CheckNumber = doc[POSResponse.__XMLROOTNODENAME]["CheckNumber"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["DeviceID"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["DeviceID"].InnerText))
                    {
                    this.DeviceId = doc[POSResponse.__XMLROOTNODENAME]["DeviceID"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["ErrorCode"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["ErrorCode"].InnerText))
                    {
                    // Non-numeric text makes Convert.ToInt32 throw, and because the steps run in
                    // order, every field after this one is then left unread.
                    this.ErrorCode = (ResultCodes)Convert.ToInt32(doc[POSResponse.__XMLROOTNODENAME]["ErrorCode"].InnerText);
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["ErrorMessage"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["ErrorMessage"].InnerText))
                    {
                    this.ErrorMessage = doc[POSResponse.__XMLROOTNODENAME]["ErrorMessage"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["NativeErrorCode"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["NativeErrorCode"].InnerText))
                    {
                    this.NativeErrorCode = doc[POSResponse.__XMLROOTNODENAME]["NativeErrorCode"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["Result"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["Result"].InnerText))
                    {
                    this.Result = doc[POSResponse.__XMLROOTNODENAME]["Result"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["ServerNumber"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["ServerNumber"].InnerText))
                    {
                    this.ServerNumber = doc[POSResponse.__XMLROOTNODENAME]["ServerNumber"].InnerText;
                    }                
                    bool tips;
                // All three tests must pass; text such as "yes" fails TryParse, and the flag keeps
                // its value.
                if (doc[POSResponse.__XMLROOTNODENAME]["SupportsTipOnlyPayments"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["SupportsTipOnlyPayments"].InnerText) && bool.TryParse(doc[POSResponse.__XMLROOTNODENAME]["SupportsTipOnlyPayments"].InnerText, out tips))
                    {
                    this.SupportsTipOnlyPayments = tips;
                    }                
                // In a multi-table transaction the response object will contain a list of tables, where each table has a list of checks.
                if (doc[POSResponse.__XMLROOTNODENAME]["Tables"] != null)
                    {
                    // Tables are kept whether or not they carry checks; only a blank table number
                    // is filled in.
                    foreach (XmlNode node in doc[POSResponse.__XMLROOTNODENAME]["Tables"])
                        {
                        POSTable table = new POSTable(node.OuterXml);
                        // standardize empty (offline) fields for common access
                        if (string.IsNullOrWhiteSpace(table.tableNumber))
                            {
                            if (!string.IsNullOrWhiteSpace(table.tableName))
                                {
                                table.tableNumber = table.tableName;
                                }
                            else if (table.checks.Count == 1)
                                {
                                if (!string.IsNullOrWhiteSpace(table.checks[0].label))
                                    {
                                    table.tableNumber = string.Format("*QS-{0}", table.checks[0].label);
                                    }
                                else
                                    {
                                    table.tableNumber = string.Format("*QS-{0}", table.checks[0].number);
                                    }
                                }
                            else
                                {
                                // Also reached with zero checks, which leaves the table as plain
                                // "*QS".
                                table.tableNumber = "*QS";
                                table.checks.ForEach(c =>
                                {
                                    c.tableNumber = string.Format("*QS-{0}", c.number);
                                });
                                }
                            }
                        this.Tables.Add(table);
                        }
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["TableNumber"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["TableNumber"].InnerText))
                    {
                    this.TableNumber = doc[POSResponse.__XMLROOTNODENAME]["TableNumber"].InnerText;
                    }
                if (doc[POSResponse.__XMLROOTNODENAME]["TransactionCode"] != null && !string.IsNullOrWhiteSpace(doc[POSResponse.__XMLROOTNODENAME]["TransactionCode"].InnerText))
                    {
                    // Enum.Parse matches member names case-sensitively and also accepts numeric
                    // text; an unknown name throws, but because this is the last step, only this
                    // field is lost.
                    this.TransactionCode = (TransactionCodes)Enum.Parse(typeof(TransactionCodes), doc[POSResponse.__XMLROOTNODENAME]["TransactionCode"].InnerText);
                    }
                }
            catch (Exception)
                {

                }
            }
        #endregion Internal Methods
        }
    }
