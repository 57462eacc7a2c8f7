/*
 * Models a table-side payment request and converts it to and from a flat XML message whose root
 * element is TablePayRequest. A nested ExtProperties type does the same for an ExtendedProperties
 * block, which is embedded inside that message. Reading the Xml property builds a fresh string
 * through GetXml, and assigning it runs LoadXml. Serialization writes an element only when a value
 * differs from its empty or default state, while loading copies each element that is present onto
 * its member and leaves the rest as they were. Payment responses are handed to
 * ProcessorResponseParam's own serialize and deserialize methods, and SurveyResult is a plain
 * holder of rating values.
 */
namespace ca.renvolia.TablePay
{
    using PayLTool;
    using ZenbeVia;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;

    #region TablePayRequest

#pragma warning disable 1591
    /// <summary>
    /// Request message that round-trips through the Xml property; DeliveryEnabled,
    /// TableToCheckTranslation, SurveyResult and the Has/Is helpers are not written to or read from
    /// that XML.
    /// </summary>
    [Serializable]
    public class TablePayRequest : TablePayBase
    {
        /// <summary>
        /// Root element name used both when writing and when reading, so changing it makes
        /// previously produced messages load as nothing.
        /// </summary>
        public const string __XMLROOTNODENAME = "TablePayRequest";
        /// <summary>
        /// Backing field is also written directly by int.TryParse in LoadXml, so a NumberOfSplits
        /// element that does not parse sets it to 0.
        /// </summary>
        private int _numberOfSplits = 0;

        #region Properties

        public bool AutoSettleToZero { get; set; }

        /// <summary>
        /// The setter calls Trim on the incoming value, so assigning null throws; LoadXml goes
        /// through this setter, so loaded ids are trimmed too.
        /// </summary>
        public string ClientId
        {
            get
            {
                return _clientId;
            }
            set
            {
                _clientId = value.Trim();
            }
        }

        public bool DeliveryEnabled { get; set; }

        public ExtProperties ExtendedProperties
        {
            get
            {
                return _extendedProperties;
            }
            set
            {
                _extendedProperties = value;
            }
        }

        /// <summary>
        /// Whitespace-only text counts as absent here, which is the same test GetXml uses to decide
        /// whether to omit the Check element.
        /// </summary>
        public bool HasCheck
        {
            get
            {
                return (!string.IsNullOrWhiteSpace(Check));
            }
        }

        public bool HasServer
        {
            get
            {
                return (!string.IsNullOrWhiteSpace(Server));
            }
        }

        public bool HasTable
        {
            get
            {
                return (!string.IsNullOrWhiteSpace(Table));
            }
        }

        /// <summary>
        /// True when any non-whitespace PFAVer text is set, even text that PFAMajorVer and
        /// PFAMinorVer cannot parse and report as 0.
        /// </summary>
        public bool IsPFARequest
        {
            get
            {
                return (!string.IsNullOrWhiteSpace(PFAVer));
            }
        }

        /// <summary>
        /// Only values above 0 are serialized, so 0 or a negative count is sent as no element at
        /// all.
        /// </summary>
        public int NumberOfSplits
        {
            get
            {
                return _numberOfSplits;
            }
            set
            {
                _numberOfSplits = value;
            }
        }

        public string PFAVer { get; set; }

        /// <summary>
        /// Recomputed from PFAVer on every read; nothing is cached.
        /// </summary>
        public int PFAMajorVer
        {
            get
            {
                return GetPFAMajorVer();
            }
        }

        public int PFAMinorVer
        {
            get
            {
                return GetPFAMinorVer();
            }
        }

        public string Check
        {
            get
            {
                return _check;
            }
            set
            {
                _check = value;
            }
        }

        public string PathwayId { get; set; }

        /// <summary>
        /// Starts as an empty list so GetXml can test Count without a null check; LoadXml appends
        /// to it rather than replacing it.
        /// </summary>
        public List<ProcessorResponseParam> PaymentResponseCollection { get; set; } = new List<ProcessorResponseParam>();

        public string Server
        {
            get
            {
                return _server;
            }
            set
            {
                _server = value;
            }
        }

        public string Table
        {
            get
            {
                return _table;
            }
            set
            {
                _table = value;
            }
        }

        /// <summary>
        /// Written only when true, so false travels as a missing element and a reader's default
        /// decides its value.
        /// </summary>
        public bool SendTransactionCompleteNotification
        {
            get
            {
                return _sendTransactionCompleteNotification;
            }
            set
            {
                _sendTransactionCompleteNotification = value;
            }
        }

        public bool TableToCheckTranslation { get; set; }

        public string TerminalIPAddress { get; set; }

        public string TerminalSerialNumber { get; set; }

        /// <summary>
        /// Serialized only when above 0; LoadXml keeps the current value if the element does not
        /// parse as an integer.
        /// </summary>
        public int TransactionHistoryStartIndex { get; set; }

        /// <summary>
        /// An unparseable TransactionToken element in LoadXml sets this to Guid.Empty, and GetXml
        /// then leaves the token out.
        /// </summary>
        public Guid TransactionToken
        {
            get
            {
                return _transactionToken;
            }
            set
            {
                _transactionToken = value;
            }
        }

        public RequestTypes RequestType { get; set; }

        public SourceTypes SourceType { get; set; }
        public SurveyResult SurveyResult { get; set; }

        /// <summary>
        /// Created by the constructor so SerializeResponse and DeSerializeXMLResponse can be called
        /// on it without a null check.
        /// </summary>
        public ProcessorResponseParam PaymentResponse { get; set; }

        /// <summary>
        /// Stored and reloaded as InnerXml rather than InnerText, so the string is parsed as markup
        /// when serialized and must form a well-formed XML fragment.
        /// </summary>
        public string PaymentResponseJson { get; set; }

        /// <summary>
        /// Setting this loads into the current object without clearing it, so members missing from
        /// the new XML keep their earlier values.
        /// </summary>
        public string Xml
        {
            get
            {
                return this.GetXml();
            }
            set
            {
                this.LoadXml(value);
            }
        }
        #endregion

        #region Member Variables

        private string _check = string.Empty;
        private string _clientId = string.Empty;
        private ExtProperties _extendedProperties = new ExtProperties();
        /// <summary>
        /// The initializer gives true, but the constructor then assigns false, and constructor code
        /// runs after field initializers, so new requests start at false.
        /// </summary>
        private bool _sendTransactionCompleteNotification = true;
        private string _server = string.Empty;
        private string _table = string.Empty;
        private Guid _transactionToken = Guid.Empty;

        #endregion

        #region Constructors

        /// <summary>
        /// Defaults chosen here decide what GetXml emits for an untouched request: a
        /// SourceInterface element and a TransactionToken element, and nothing else from the scalar
        /// members.
        /// </summary>
        public TablePayRequest()
        {
            AutoSettleToZero = false;
            SendTransactionCompleteNotification = false;

            Check = string.Empty;
            Server = string.Empty;
            Table = string.Empty;
            TerminalIPAddress = string.Empty;
            TerminalSerialNumber = string.Empty;

            // A new Guid per instance, so two requests built separately never share a token unless
            // one is loaded over the other.
            TransactionToken = Guid.NewGuid();
            RequestType = RequestTypes.UNDEFINED;
            PaymentResponse = new ProcessorResponseParam();

            SourceInterface = POS_TERM_INTERFACES.INGENICO_PAT;
        }

        /// <summary>
        /// Chains to the default constructor first so every default is in place before the XML
        /// overwrites only the members it contains.
        /// </summary>
        public TablePayRequest(string xml) : this()
        {
            this.Xml = xml;
        }
        #endregion

        #region Helpers

        /// <summary>
        /// Needs at least two dot-separated parts and an all-digit first part: "3.12" gives 3,
        /// while "3" (one part) and "a.1" (non-digit first part) give 0.
        /// </summary>
        private int GetPFAMajorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
                return 0;

            string[] val = PFAVer.Split('.');
            if (val.Length >= 2)
            {
                if (val[0].ToArray().All(d => Char.IsDigit(d)))
                {
                    return int.Parse(val[0]);
                }
            }

            return 0;
        }

        /// <summary>
        /// Same rules as the major version but checks the second part: "3.12" gives 12 and "3.x"
        /// gives 0.
        /// </summary>
        private int GetPFAMinorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
                return 0;

            string[] val = PFAVer.Split('.');
            if (val.Length >= 2)
            {
                if (val[1].ToArray().All(d => Char.IsDigit(d)))
                {
                    return int.Parse(val[1]);
                }
            }

            return 0;
        }

        /// <summary>
        /// Builds a new document each call, adds one child element per non-default member, then
        /// appends the payment responses and the extended properties block.
        /// </summary>
        private string GetXml()
        {
            XmlDocument doc = new XmlDocument();
            doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
            var rootNode = doc[__XMLROOTNODENAME];

            // Setting InnerText escapes markup characters, so values written through this helper
            // cannot break the document structure.
            Action<string, string> FastAddNode = (nodeName, value) =>
            {
                rootNode.AppendChild(doc.CreateElement(nodeName)).InnerText = value;
            };

            if (SourceInterface != POS_TERM_INTERFACES.UNKNOWN)
            {
                FastAddNode("SourceInterface", ((int)SourceInterface).ToString());
            }

            if (!string.IsNullOrWhiteSpace(SourceResponseCode))
            {
                FastAddNode("SourceResponseCode", SourceResponseCode);
            }

            if (!string.IsNullOrWhiteSpace(SourceResponseText))
            {
                FastAddNode("SourceResponseText", SourceResponseText);
            }

            // Written only when true, as "True" from bool.ToString, which both Convert.ToBoolean
            // and bool.TryParse accept on load.
            if (AutoSettleToZero)
            {
                FastAddNode("AutoSettleToZero", AutoSettleToZero.ToString());
            }

            if (!string.IsNullOrWhiteSpace(ClientId))
            {
                // The element name is all caps here; LoadXml accepts this spelling first and
                // ClientId second.
                FastAddNode("CLIENTID", ClientId);
            }

            if (NumberOfSplits > 0)
            {
                FastAddNode("NumberOfSplits", NumberOfSplits.ToString());
            }

            if (SendTransactionCompleteNotification)
            {
                FastAddNode("SendTransactionCompleteNotification", SendTransactionCompleteNotification.ToString());
            }

            if (!string.IsNullOrWhiteSpace(Check))
            {
                FastAddNode("Check", Check);
            }

            if (!string.IsNullOrWhiteSpace(Server))
            {
                FastAddNode("Server", Server);
            }

            if (!string.IsNullOrWhiteSpace(Table))
            {
                FastAddNode("Table", Table);
            }

            if (!string.IsNullOrWhiteSpace(TerminalIPAddress))
            {
                FastAddNode("TerminalIPAddress", TerminalIPAddress);
            }

            if (!string.IsNullOrWhiteSpace(TerminalSerialNumber))
            {
                FastAddNode("TerminalSerialNumber", TerminalSerialNumber);
            }

            if (!string.IsNullOrWhiteSpace(PFAVer))
            {
                FastAddNode("PFAVer", PFAVer);
            }

            if (TransactionToken != Guid.Empty)
            {
                FastAddNode("TransactionToken", TransactionToken.ToString());
            }

            if (TransactionHistoryStartIndex > 0)
            {
                FastAddNode("TransactionHistoryStartIndex", TransactionHistoryStartIndex.ToString());
            }

            // Enums are written as their integer values and cast back on load, so renumbering
            // RequestTypes or SourceTypes changes what old messages mean.
            if (RequestType != RequestTypes.UNDEFINED)
            {
                FastAddNode("RequestType", ((int)RequestType).ToString());
            }

            if (SourceType != SourceTypes.UNDEFINED)
            {
                FastAddNode("SourceType", ((int)SourceType).ToString());
            }

            // PaymentResponse is written only for these three request types, although LoadXml
            // reads it whenever the element is present.
            if ((RequestType == RequestTypes.postPayment) || (RequestType == RequestTypes.postPaymentSimple) || (RequestType == RequestTypes.suspendPayment))
            {
                // The new element starts empty, so += just sets its InnerXml to the serialized
                // response markup.
                rootNode.AppendChild(doc.CreateElement("PaymentResponse")).InnerXml += PaymentResponse.SerializeResponse();
            }

            if (!string.IsNullOrWhiteSpace(PaymentResponseJson))
            {
                rootNode.AppendChild(doc.CreateElement("PaymentResponseJson")).InnerXml += PaymentResponseJson;
            }

            if (!string.IsNullOrWhiteSpace(PathwayId))
            {
                // The element name is PathwayID, with a capital D, unlike the property name;
                // LoadXml reads the same spelling.
                FastAddNode("PathwayID", PathwayId);
            }

            if (PaymentResponseCollection.Count > 0)
            {
                var prcNode = rootNode.AppendChild(doc.CreateElement("PaymentResponseCollection"));
                foreach (ProcessorResponseParam prc in PaymentResponseCollection)
                {
                    // Each += reserializes and reparses the collection node's contents, appending
                    // one serialized response per entry in list order.
                    prcNode.InnerXml += prc.SerializeResponse();
                }
            }

            // Appended last and always, so an ExtendedProperties element appears even when every
            // extended field is blank.
            rootNode.InnerXml += ExtendedProperties.Xml;

            // The string holds only the root element, with no XML declaration.
            return doc.InnerXml;
        }

        /// <summary>
        /// Copies each child element found under the TablePayRequest root onto its member; only the
        /// first element of each name is read, and anything unrecognised is ignored.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            XmlDocument doc = new XmlDocument();
            // With no resolver, external resources referenced by the input, such as DTDs, are not
            // fetched while parsing.
            doc.XmlResolver = null;
            try
            {
                // Malformed XML throws here and falls to the catch block, leaving the object
                // unchanged.
                doc.InnerXml = xmlData;

                // A document with some other root element is ignored without any error.
                if (doc[__XMLROOTNODENAME] == null)
                    return;

                if (doc[__XMLROOTNODENAME]["SourceInterface"] != null)
                {
                    // Convert.ToInt32 throws on non-numeric text, ending the load at this point;
                    // members set earlier keep their new values and later ones keep their old
                    // values.
                    SourceInterface = (POS_TERM_INTERFACES)Convert.ToInt32(doc[__XMLROOTNODENAME]["SourceInterface"].InnerText);
                }

                if (doc[__XMLROOTNODENAME]["SourceResponseCode"] != null)
                {
                    SourceResponseCode = doc[__XMLROOTNODENAME]["SourceResponseCode"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["SourceResponseText"] != null)
                {
                    SourceResponseText = doc[__XMLROOTNODENAME]["SourceResponseText"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["AutoSettleToZero"] != null)
                {
                    AutoSettleToZero = Convert.ToBoolean(doc[__XMLROOTNODENAME]["AutoSettleToZero"].InnerText);
                }

                // When both spellings are present, CLIENTID wins.
                if (doc[__XMLROOTNODENAME]["CLIENTID"] != null)
                {
                    ClientId = doc[__XMLROOTNODENAME]["CLIENTID"].InnerText;
                }
                else if (doc[__XMLROOTNODENAME]["ClientId"] != null)
                {
                    ClientId = doc[__XMLROOTNODENAME]["ClientId"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["NumberOfSplits"] != null)
                {
                    int.TryParse(doc[__XMLROOTNODENAME]["NumberOfSplits"].InnerText, out _numberOfSplits);
                }

                if (doc[__XMLROOTNODENAME]["SendTransactionCompleteNotification"] != null)
                {
                    // A value that bool.TryParse rejects sets the field to false rather than
                    // keeping the earlier value.
                    bool.TryParse(doc[__XMLROOTNODENAME]["SendTransactionCompleteNotification"].InnerText, out _sendTransactionCompleteNotification);
                }

                if (doc[__XMLROOTNODENAME]["Check"] != null)
                {
                    Check = doc[__XMLROOTNODENAME]["Check"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["Server"] != null)
                {
                    Server = doc[__XMLROOTNODENAME]["Server"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["Table"] != null)
                {
                    Table = doc[__XMLROOTNODENAME]["Table"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["TerminalIPAddress"] != null)
                {
                    TerminalIPAddress = doc[__XMLROOTNODENAME]["TerminalIPAddress"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["TerminalSerialNumber"] != null)
                {
                    TerminalSerialNumber = doc[__XMLROOTNODENAME]["TerminalSerialNumber"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["PFAVer"] != null)
                {
                    PFAVer = doc[__XMLROOTNODENAME]["PFAVer"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["TransactionHistoryStartIndex"] != null)
                {
                    // Parsing into a local means a bad value leaves TransactionHistoryStartIndex
                    // unchanged, unlike NumberOfSplits, which is parsed straight into its field.
                    int i = 0;
                    if (int.TryParse(doc[__XMLROOTNODENAME]["TransactionHistoryStartIndex"].InnerText, out i))
                    {
                        TransactionHistoryStartIndex = i;
                    }
                }

                if (doc[__XMLROOTNODENAME]["TransactionToken"] != null)
                {
                    // Guid.TryParse writes Guid.Empty on failure, replacing the token generated by
                    // the constructor.
                    Guid.TryParse(doc[__XMLROOTNODENAME]["TransactionToken"].InnerText, out _transactionToken);
                }

                if (doc[__XMLROOTNODENAME]["RequestType"] != null)
                {
                    RequestType = (RequestTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["RequestType"].InnerText);
                }

                if (doc[__XMLROOTNODENAME]["SourceType"] != null)
                {
                    SourceType = (SourceTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["SourceType"].InnerText);
                }

                if (doc[__XMLROOTNODENAME]["PaymentResponse"] != null)
                {
                    // Deserialized into the existing PaymentResponse object, passing only the
                    // markup inside the wrapper element.
                    PaymentResponse.DeSerializeXMLResponse(doc[__XMLROOTNODENAME]["PaymentResponse"].InnerXml);
                }

                if (doc[__XMLROOTNODENAME]["PaymentResponseJson"] != null)
                {
                    PaymentResponseJson = doc[__XMLROOTNODENAME]["PaymentResponseJson"].InnerXml;
                }

                if (doc[__XMLROOTNODENAME]["PathwayID"] != null)
                {
                    PathwayId = doc[__XMLROOTNODENAME]["PathwayID"].InnerText;
                }

                if (doc[__XMLROOTNODENAME]["PaymentResponseCollection"] != null)
                {
                    // Every child node of the collection becomes a new ProcessorResponseParam
                    // added after any entries already in the list.
                    foreach (XmlNode prcNode in doc[__XMLROOTNODENAME]["PaymentResponseCollection"].ChildNodes)  //assume always children
                    {
                        ProcessorResponseParam prc = new ProcessorResponseParam();
                        // OuterXml passes each child's own element, unlike PaymentResponse above,
                        // which passes only its inner markup.
                        prc.DeSerializeXMLResponse(prcNode.OuterXml);
                        PaymentResponseCollection.Add(prc);
                    }
                }

                if (doc[__XMLROOTNODENAME]["ExtendedProperties"] != null)
                {
                    // OuterXml keeps the ExtendedProperties element itself, which the nested
                    // LoadXml requires as its root.
                    ExtendedProperties.Xml = doc[__XMLROOTNODENAME]["ExtendedProperties"].OuterXml;
                }
            }
            catch (Exception)
            {
                // Any exception ends the load silently, so callers cannot tell a partial or failed
                // load from a successful one.
                return;
            }
        }
        #endregion

        #region Other Classes
#pragma warning disable 1591
        /// <summary>
        /// Flat set of string fields serialized as a child block of the request; each field maps to
        /// an element with the same name.
        /// </summary>
        public class ExtProperties
        {
            public const string __XMLROOTNODENAME = "ExtendedProperties";

            #region Schema Fields

            /// <summary>
            /// Public fields default to empty strings, and GetXml omits any field that is empty or
            /// whitespace.
            /// </summary>
            public string MID = string.Empty;
            public string POS = string.Empty;
            public string SEQ = string.Empty;
            public string TENAM = string.Empty;
            public string TID = string.Empty;
            public string UTBID = string.Empty;
            public string BATCH = string.Empty;
            public string DATE = string.Empty;
            public string TIME = string.Empty;
            public string PTYPE = string.Empty;
            public string PNUM = string.Empty;
            public string RRN = string.Empty;
            public string TRESP = string.Empty;
            public string HNAME = string.Empty;
            public string ACODE = string.Empty;
            public string BAISO = string.Empty;
            public string BARES = string.Empty;
            public string HOREC = string.Empty;
            public string BAT = string.Empty;
            public string CUSNA = string.Empty;
            #endregion

            #region  Properties

            /// <summary>
            /// Getting builds a new ExtendedProperties fragment; setting overwrites only the fields
            /// whose elements are present.
            /// </summary>
            public string Xml
            {
                get
                {
                    return this.GetXml();
                }
                set
                {
                    this.LoadXml(value);
                }
            }
            #endregion

            /// <summary>
            /// Writes the root element plus one child per non-blank field; the element order
            /// differs from the declaration order, but loading matches by name, so the order does
            /// not matter.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
                var rootNode = doc[__XMLROOTNODENAME];

                Action<string, string> FastAddNode = (nodeName, value) =>
                {
                    rootNode.AppendChild(doc.CreateElement(nodeName)).InnerText = value;
                };

                if (!string.IsNullOrWhiteSpace(POS))
                {
                    FastAddNode("POS", POS);
                }

                if (!string.IsNullOrWhiteSpace(SEQ))
                {
                    FastAddNode("SEQ", SEQ);
                }

                if (!string.IsNullOrWhiteSpace(MID))
                {
                    FastAddNode("MID", MID);
                }

                if (!string.IsNullOrWhiteSpace(TID))
                {
                    FastAddNode("TID", TID);
                }

                if (!string.IsNullOrWhiteSpace(TENAM))
                {
                    FastAddNode("TENAM", TENAM);
                }

                if (!string.IsNullOrWhiteSpace(UTBID))
                {
                    FastAddNode("UTBID", UTBID);
                }

                if (!string.IsNullOrWhiteSpace(BATCH))
                {
                    FastAddNode("BATCH", BATCH);
                }

                if (!string.IsNullOrWhiteSpace(DATE))
                {
                    FastAddNode("DATE", DATE);
                }

                if (!string.IsNullOrWhiteSpace(TIME))
                {
                    FastAddNode("TIME", TIME);
                }

                if (!string.IsNullOrWhiteSpace(PTYPE))
                {
                    FastAddNode("PTYPE", PTYPE);
                }

                if (!string.IsNullOrWhiteSpace(PNUM))
                {
                    FastAddNode("PNUM", PNUM);
                }

                if (!string.IsNullOrWhiteSpace(RRN))
                {
                    FastAddNode("RRN", RRN);
                }

                if (!string.IsNullOrWhiteSpace(TRESP))
                {
                    FastAddNode("TRESP", TRESP);
                }

                if (!string.IsNullOrWhiteSpace(HNAME))
                {
                    FastAddNode("HNAME", HNAME);
                }

                if (!string.IsNullOrWhiteSpace(ACODE))
                {
                    FastAddNode("ACODE", ACODE);
                }

                if (!string.IsNullOrWhiteSpace(BAISO))
                {
                    FastAddNode("BAISO", BAISO);
                }

                if (!string.IsNullOrWhiteSpace(BARES))
                {
                    FastAddNode("BARES", BARES);
                }

                if (!string.IsNullOrWhiteSpace(HOREC))
                {
                    FastAddNode("HOREC", HOREC);
                }

                if (!string.IsNullOrWhiteSpace(BAT))
                {
                    FastAddNode("BAT", BAT);
                }

                if (!string.IsNullOrWhiteSpace(CUSNA))
                {
                    FastAddNode("CUSNA", CUSNA);
                }

                return doc.InnerXml;
            }

            /// <summary>
            /// Same pattern as the request's loader: the first element of each name is copied as
            /// text, and missing elements leave their fields unchanged.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                try
                {
                    doc.InnerXml = xmlData;

                    // Input whose root is not ExtendedProperties, such as the request's inner
                    // markup, loads nothing.
                    if (doc[__XMLROOTNODENAME] == null)
                        return;

                    if (doc[__XMLROOTNODENAME]["POS"] != null)
                    {
                        POS = doc[__XMLROOTNODENAME]["POS"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["SEQ"] != null)
                    {
                        SEQ = doc[__XMLROOTNODENAME]["SEQ"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["MID"] != null)
                    {
                        MID = doc[__XMLROOTNODENAME]["MID"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["TID"] != null)
                    {
                        TID = doc[__XMLROOTNODENAME]["TID"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["TENAM"] != null)
                    {
                        TENAM = doc[__XMLROOTNODENAME]["TENAM"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["UTBID"] != null)
                    {
                        UTBID = doc[__XMLROOTNODENAME]["UTBID"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["BATCH"] != null)
                    {
                        BATCH = doc[__XMLROOTNODENAME]["BATCH"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["DATE"] != null)
                    {
                        DATE = doc[__XMLROOTNODENAME]["DATE"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["TIME"] != null)
                    {
                        TIME = doc[__XMLROOTNODENAME]["TIME"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["PTYPE"] != null)
                    {
                        PTYPE = doc[__XMLROOTNODENAME]["PTYPE"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["PNUM"] != null)
                    {
                        PNUM = doc[__XMLROOTNODENAME]["PNUM"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["RRN"] != null)
                    {
                        RRN = doc[__XMLROOTNODENAME]["RRN"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["TRESP"] != null)
                    {
                        TRESP = doc[__XMLROOTNODENAME]["TRESP"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["HNAME"] != null)
                    {
                        HNAME = doc[__XMLROOTNODENAME]["HNAME"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["ACODE"] != null)
                    {
                        ACODE = doc[__XMLROOTNODENAME]["ACODE"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["BAISO"] != null)
                    {
                        BAISO = doc[__XMLROOTNODENAME]["BAISO"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["BARES"] != null)
                    {
                        BARES = doc[__XMLROOTNODENAME]["BARES"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["HOREC"] != null)
                    {
                        HOREC = doc[__XMLROOTNODENAME]["HOREC"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["BAT"] != null)
                    {
                        BAT = doc[__XMLROOTNODENAME]["BAT"].InnerText;
                    }

                    if (doc[__XMLROOTNODENAME]["CUSNA"] != null)
                    {
                        CUSNA = doc[__XMLROOTNODENAME]["CUSNA"].InnerText;
                    }
                }
                catch (Exception)
                {
                    // Parse errors are swallowed here as well; the XML text values themselves
                    // cannot raise errors after parsing, since every field is a plain string.
                    return;
                }
            }
        }
        #endregion
    }
#pragma warning restore 1591

    #endregion

    /// <summary>
    /// Plain data holder with no validation; the request carries one but does not include it in its
    /// XML.
    /// </summary>
    public class SurveyResult
    {
        public long Amount { get; set; }
        public string Server { get; set; }
        public string Table { get; set; }
        public string Check { get; set; }

        /// <summary>
        /// Ratings are unconstrained integers; nothing here checks a range.
        /// </summary>
        public int CategoryRating_1 { get; set; }
        public int CategoryRating_2 { get; set; }

        public int CategoryRating_3 { get; set; }

        public int CategoryRating_4 { get; set; }
    }
}
