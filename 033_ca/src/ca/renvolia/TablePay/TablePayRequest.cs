/*
 * Models a table-pay request and converts it to and from an XML string whose root element is
 * TablePayRequest. Reading Xml builds a new document and writes only values that are set:
 * non-blank strings, positive counts, enums other than UNDEFINED, flags that are true and a
 * non-empty token. Writing Xml parses the text and copies each recognized child element into its
 * property, leaving absent ones unchanged. The nested ExtProperties does the same for an
 * ExtendedProperties element, whose markup is appended inside the request root. Payment responses
 * are handed to ProcessorResponseParam's SerializeResponse and DeSerializeXMLResponse.
 * SurveyResult is a plain holder with no XML handling of its own.
 */
using System;
using System.Linq;
using System.Xml;
using System.Collections.Generic;
using ZenbeVia;


namespace ca.renvolia.TablePay
{
    [Serializable]
    public class TablePayRequest : TablePayBase
    {
        /// <summary>
        /// Shared by GetXml and LoadXml as the root element name, so changing it makes strings
        /// produced before the change load as nothing.
        /// </summary>
        public const string __XMLROOTNODENAME = "TablePayRequest";

        /// <summary>
        /// Flat set of string values, each written as a same-named child element when not blank.
        /// Output order is fixed by GetXml, not by field order: POS, SEQ, MID, TID, TENAM, UTBID
        /// come first.
        /// </summary>
        public class ExtProperties
        {
            public const string __XMLROOTNODENAME = "ExtendedProperties";

            public string MID           = string.Empty;
            public string POS           = string.Empty;
            public string SEQ           = string.Empty;
            public string TENAM         = string.Empty;
            public string TID           = string.Empty;
            public string UTBID         = string.Empty;

            public string BATCH         = string.Empty;
            public string DATE          = string.Empty;
            public string TIME          = string.Empty;
            public string PTYPE         = string.Empty;
            public string PNUM          = string.Empty;
            public string RRN           = string.Empty;
            public string TRESP         = string.Empty;
            public string HNAME         = string.Empty;
            public string ACODE         = string.Empty;
            public string BAISO         = string.Empty;
            public string BARES         = string.Empty;
            public string HOREC         = string.Empty;

            public string BAT           = string.Empty;
            public string CUSNA         = string.Empty;


            /// <summary>
            /// Each get builds a fresh string. Each set overwrites only the fields whose elements
            /// are present, so fields missing from the input keep their current values.
            /// </summary>
            public string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            /// <summary>
            /// Example: with POS = "12" and every other field blank, the result is an
            /// ExtendedProperties element holding only &lt;POS&gt;12&lt;/POS&gt;. With every field
            /// blank, it is still an empty ExtendedProperties element, never an empty string.
            /// </summary>
            private string GetXml()
            {

                XmlDocument xml = new XmlDocument();
                xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

                XmlNode root = xml[__XMLROOTNODENAME];

                // The lambda captures root and xml, so every call appends to the same root.
                // Assigning InnerText escapes characters such as < and &, and reading InnerText
                // back restores them.
                var create = new Action<string, string>((nodeName, value) =>
                {
                    root.AppendChild(xml.CreateElement(nodeName)).InnerText = value;
                });

                // Whitespace-only values are dropped, so a field holding " " is not written. After
                // a round trip that field keeps whatever value the loading object already had.
                if (!string.IsNullOrWhiteSpace(POS)) { create("POS", POS); }
                if (!string.IsNullOrWhiteSpace(SEQ)) { create("SEQ", SEQ); }
                if (!string.IsNullOrWhiteSpace(MID)) { create("MID", MID); }
                if (!string.IsNullOrWhiteSpace(TID)) { create("TID", TID); }
                if (!string.IsNullOrWhiteSpace(TENAM)) { create("TENAM", TENAM); }
                if (!string.IsNullOrWhiteSpace(UTBID)) { create("UTBID", UTBID); }

                if (!string.IsNullOrWhiteSpace(BATCH)) { create("BATCH", BATCH); }
                if (!string.IsNullOrWhiteSpace(DATE)) { create("DATE", DATE); }
                if (!string.IsNullOrWhiteSpace(TIME)) { create("TIME", TIME); }
                if (!string.IsNullOrWhiteSpace(PTYPE)) { create("PTYPE", PTYPE); }
                if (!string.IsNullOrWhiteSpace(PNUM)) { create("PNUM", PNUM); }
                if (!string.IsNullOrWhiteSpace(RRN)) { create("RRN", RRN); }
                if (!string.IsNullOrWhiteSpace(TRESP)) { create("TRESP", TRESP); }
                if (!string.IsNullOrWhiteSpace(HNAME)) { create("HNAME", HNAME); }
                if (!string.IsNullOrWhiteSpace(ACODE)) { create("ACODE", ACODE); }
                if (!string.IsNullOrWhiteSpace(BAISO)) { create("BAISO", BAISO); }
                if (!string.IsNullOrWhiteSpace(BARES)) { create("BARES", BARES); }
                if (!string.IsNullOrWhiteSpace(HOREC)) { create("HOREC", HOREC); }

                if (!string.IsNullOrWhiteSpace(BAT)) { create("BAT", BAT); }
                if (!string.IsNullOrWhiteSpace(CUSNA)) { create("CUSNA", CUSNA); }

                return xml.InnerXml;
            }

            /// <summary>
            /// Does nothing unless the root is ExtendedProperties. xml["POS"] returns the first
            /// child named POS, so duplicate elements after it are ignored. Any exception inside
            /// the try, such as malformed markup, is swallowed, leaving earlier assignments in
            /// place.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                XmlDocument xml = new XmlDocument();
                try
                {
                    xml.InnerXml = xmlData;

                    if (xml[__XMLROOTNODENAME] == null) return;

                    if (xml[__XMLROOTNODENAME]["POS"] != null) { POS = xml[__XMLROOTNODENAME]["POS"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["SEQ"] != null) { SEQ = xml[__XMLROOTNODENAME]["SEQ"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["MID"] != null) { MID = xml[__XMLROOTNODENAME]["MID"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["TID"] != null) { TID = xml[__XMLROOTNODENAME]["TID"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["TENAM"] != null) { TENAM = xml[__XMLROOTNODENAME]["TENAM"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["UTBID"] != null) { UTBID = xml[__XMLROOTNODENAME]["UTBID"].InnerText; }

                    if (xml[__XMLROOTNODENAME]["BATCH"] != null) { BATCH = xml[__XMLROOTNODENAME]["BATCH"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["DATE"] != null) { DATE = xml[__XMLROOTNODENAME]["DATE"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["TIME"] != null) { TIME = xml[__XMLROOTNODENAME]["TIME"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["PTYPE"] != null) { PTYPE = xml[__XMLROOTNODENAME]["PTYPE"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["PNUM"] != null) { PNUM = xml[__XMLROOTNODENAME]["PNUM"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["RRN"] != null) { RRN = xml[__XMLROOTNODENAME]["RRN"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["TRESP"] != null) { TRESP = xml[__XMLROOTNODENAME]["TRESP"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["HNAME"] != null) { HNAME = xml[__XMLROOTNODENAME]["HNAME"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["ACODE"] != null) { ACODE = xml[__XMLROOTNODENAME]["ACODE"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["BAISO"] != null) { BAISO = xml[__XMLROOTNODENAME]["BAISO"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["BARES"] != null) { BARES = xml[__XMLROOTNODENAME]["BARES"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["HOREC"] != null) { HOREC = xml[__XMLROOTNODENAME]["HOREC"].InnerText; }

                    if (xml[__XMLROOTNODENAME]["BAT"] != null) { BAT = xml[__XMLROOTNODENAME]["BAT"].InnerText; }
                    if (xml[__XMLROOTNODENAME]["CUSNA"] != null) { CUSNA = xml[__XMLROOTNODENAME]["CUSNA"].InnerText; }

                }
                catch (Exception)
                {                   
                }
            }

        }

        /// <summary>
        /// Written only when true. LoadXml uses Convert.ToBoolean, which accepts "True" or "False"
        /// in any case but throws on other text, which ends the load at that element.
        /// </summary>
        public bool AutoSettleToZero
        {
            get;
            set;
        }

        /// <summary>
        /// The value is trimmed on set, so " A1 " is stored as "A1". Assigning null throws a
        /// NullReferenceException because Trim is called on it.
        /// </summary>
        public string ClientId
        {
            get { return _clientId; }
            set { _clientId = value.Trim(); }
        }

        public bool DeliveryEnabled
        {
            get;
            set;
        }

        public ExtProperties ExtendedProperties
        {
            get { return _extendedProperties; }
            set { _extendedProperties = value; }
        }

        /// <summary>
        /// True only for non-blank text, so a Check of "  " counts as absent, just as GetXml treats
        /// it.
        /// </summary>
        public bool HasCheck
        {
            get { return !string.IsNullOrWhiteSpace(Check); }
        }

        public bool HasServer
        {
            get { return !string.IsNullOrWhiteSpace(Server); }
        }

        public bool HasTable
        {
            get { return !string.IsNullOrWhiteSpace(Table); }
        }

        /// <summary>
        /// True for any non-blank PFAVer, even one such as "abc" for which PFAMajorVer and
        /// PFAMinorVer both return 0.
        /// </summary>
        public bool IsPFARequest
        {
            get { return !string.IsNullOrWhiteSpace(PFAVer); }
        }

        /// <summary>
        /// Written only when greater than zero. LoadXml parses straight into the backing field, so
        /// unparsable text resets it to 0.
        /// </summary>
        public int NumberOfSplits
        {
            get { return _numberOfSplits; }
            set { _numberOfSplits = value; }
        }

        public string PFAVer
        {
            get;
            set;
        }

        /// <summary>
        /// Recomputed from PFAVer on every read. Nothing is cached, so changing PFAVer changes this
        /// at once.
        /// </summary>
        public int PFAMajorVer
        {
            get { return GetPFAMajorVer(); }
        }

        public int PFAMinorVer
        {
            get { return GetPFAMinorVer(); }
        }

        public string Check
        {
            get { return _check; }
            set { _check = value; }
        }

        public string PathwayId
        {
            get;
            set;
        }

        public string Server
        {
            get { return _server; }
            set { _server = value; }
        }

        public string Table
        {
            get { return _table; }
            set { _table = value; }
        }

        public bool SendTransactionCompleteNotification
        {
            get { return _sendTransactionCompleteNotification; }
            set { _sendTransactionCompleteNotification = value; }
        }

        public bool TableToCheckTranslation
        {
            get;
            set;
        }

        public string TerminalIPAddress
        {
            get;
            set;
        }

        public string TerminalSerialNumber
        {
            get;
            set;
        }

        public int TransactionHistoryStartIndex
        {
            get;
            set;
        }

        /// <summary>
        /// Each new instance gets a fresh Guid from the constructor. LoadXml's Guid.TryParse writes
        /// Guid.Empty on failure, and GetXml then omits the element.
        /// </summary>
        public Guid TransactionToken
        {
            get { return _transactionToken; }
            set { _transactionToken = value; }
        }

        public RequestTypes RequestType
        {
            get;
            set;
        }

        public SourceTypes SourceType
        {
            get;
            set;
        }

        public SurveyResult SurveyResult
        {
            get;
            set;
        }

        public ProcessorResponseParam PaymentResponse
        {
            get;
            set;
        }

        /// <summary>
        /// Starts as an empty list. LoadXml appends without clearing, so loading into the same
        /// object twice duplicates its entries.
        /// </summary>
        public List<ProcessorResponseParam> PaymentResponseCollection
        {
            get;
            set;
        } = new List<ProcessorResponseParam>();

        public string PaymentResponseJson
        {
            get;
            set;
        }

        /// <summary>
        /// Same contract as ExtProperties.Xml: get serializes the current state, and set merges
        /// parsed values into it.
        /// </summary>
        public string Xml
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        private string _check           = string.Empty;
        private string _clientId        = string.Empty;
        private ExtProperties _extendedProperties = new ExtProperties();
        /// <summary>
        /// LoadXml passes _numberOfSplits and _transactionToken directly as out arguments, so parse
        /// failures write their defaults into these fields.
        /// </summary>
        private int  _numberOfSplits    = 0;
        private bool _sendTransactionCompleteNotification = true;
        private string _server          = string.Empty;
        private string _table           = string.Empty;
        private Guid _transactionToken  = Guid.Empty;

        /// <summary>
        /// Sets the defaults that XML loading then overrides. Because SourceInterface starts as
        /// INGENICO_PAT and the token is freshly generated, GetXml of a new object already writes
        /// both of them.
        /// </summary>
        public TablePayRequest()
        {
            AutoSettleToZero = false;
            // Replaces the field initializer's true, so new requests start with the notification
            // flag off, and GetXml omits it until it is set.
            SendTransactionCompleteNotification = false;
            Check = string.Empty;
            Server = string.Empty;
            Table = string.Empty;
            TerminalIPAddress = string.Empty;
            TerminalSerialNumber = string.Empty;
            TransactionToken = Guid.NewGuid();
            RequestType = RequestTypes.UNDEFINED;
            PaymentResponse = new ProcessorResponseParam();
            SourceInterface = POS_TERM_INTERFACES.INGENICO_PAT;
        }

        /// <summary>
        /// this() runs first, so any element missing from the XML keeps its constructor default,
        /// including the newly generated TransactionToken.
        /// </summary>
        public TablePayRequest(string xml) : this()
        {
            Xml = xml;
        }


        //Get PFA Source Version
        //Substr(they pass thru want part before decimal)
        private int GetPFAMajorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
            {
                return 0;
            }
            else
            {
                string[] arrPFAVer = PFAVer.Split('.');

                if (arrPFAVer.Length >= 2)
                {
                    if (arrPFAVer[0].ToArray().All(d => Char.IsDigit(d)))
                    {
                        return Int32.Parse(arrPFAVer[0]);
                    }
                }

                return 0;
            }

        }

        //Get PFA Source Version
        //Substr(they pass thru want part after decimal)
        private int GetPFAMinorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
            {
                return 0;
            }
            else
            {
                string[] arrPFAVer = PFAVer.Split('.');

                if (arrPFAVer.Length >= 2)
                {
                    if (arrPFAVer[1].ToArray().All(d => Char.IsDigit(d)))
                    {
                        return Int32.Parse(arrPFAVer[1]);
                    }
                }

                return 0;
            }
        }




        /// <summary>
        /// Elements are appended in a fixed order ending with ExtendedProperties. LoadXml looks
        /// elements up by name, so the order matters only to other readers of the string.
        /// </summary>
        private string GetXml()
        {
            XmlDocument xml = new XmlDocument();
            xml.AppendChild(xml.CreateElement(__XMLROOTNODENAME));

            XmlNode root = xml[__XMLROOTNODENAME];

            var create = new Action<string, string>((nodeName, value) =>
            {
                root.AppendChild(xml.CreateElement(nodeName)).InnerText = value;
            });

            // Enums are written as their integer values, and LoadXml casts them back with
            // Convert.ToInt32. Renumbering an enum therefore changes the meaning of strings that
            // were already stored.
            if (SourceInterface != POS_TERM_INTERFACES.UNDEFINED) { create("SourceInterface", ((Int32)SourceInterface).ToString()); }
            if (!string.IsNullOrWhiteSpace(SourceResponseCode)) { create("SourceResponseCode", SourceResponseCode); }
            if (!string.IsNullOrWhiteSpace(SourceResponseText)) { create("SourceResponseText", SourceResponseText); }

            if (AutoSettleToZero) { create("AutoSettleToZero", AutoSettleToZero.ToString()); }
            if (!string.IsNullOrWhiteSpace(ClientId)) { create("CLIENTID", ClientId); }
            // Zero and negative split counts are not written, so after a round trip they load as
            // the existing value, 0 for a new object.
            if (NumberOfSplits > 0) { create("NumberOfSplits", NumberOfSplits.ToString()); }
            if (SendTransactionCompleteNotification) { create("SendTransactionCompleteNotification", SendTransactionCompleteNotification.ToString()); }
            if (!string.IsNullOrWhiteSpace(Check)) { create("Check", Check); }
            if (!string.IsNullOrWhiteSpace(Server)) { create("Server", Server); }
            if (!string.IsNullOrWhiteSpace(Table)) { create("Table", Table); }
            if (!string.IsNullOrWhiteSpace(TerminalIPAddress)) { create("TerminalIPAddress", TerminalIPAddress); }
            if (!string.IsNullOrWhiteSpace(TerminalSerialNumber)) { create("TerminalSerialNumber", TerminalSerialNumber); }
            if (!string.IsNullOrWhiteSpace(PFAVer)) { create("PFAVer", PFAVer); }

            if (TransactionToken != Guid.Empty) { create("TransactionToken", TransactionToken.ToString()); }
            if (TransactionHistoryStartIndex > 0) { create("TransactionHistoryStartIndex", TransactionHistoryStartIndex.ToString()); }
            if (RequestType != RequestTypes.UNDEFINED) { create("RequestType", ((Int32)RequestType).ToString()); }
            if (SourceType != SourceTypes.UNDEFINED) { create("SourceType", ((Int32)SourceType).ToString()); }

            //Sometimes we need the xml and other times we need the object populated
            //So we can set either
            if (RequestType == RequestTypes.postPayment ||
                RequestType == RequestTypes.postPaymentSimple ||
                RequestType == RequestTypes.suspendPayment)
            {
                // Written only for postPayment, postPaymentSimple and suspendPayment; for other
                // request types a populated PaymentResponse is left out. InnerXml += parses the
                // serialized string as markup, not text.
                root.AppendChild(xml.CreateElement("PaymentResponse")).InnerXml += this.PaymentResponse.SerializeResponse();
            }

            // Assigned as InnerText, so XML special characters in the JSON text are escaped.
            if (!string.IsNullOrWhiteSpace(PaymentResponseJson)) { create("PaymentResponseJson", PaymentResponseJson); }

            // The element is named PathwayID, not PathwayId, and LoadXml reads the same spelling.
            if (!string.IsNullOrWhiteSpace(PathwayId)) { create("PathwayID", PathwayId); }

            // Each entry's markup is concatenated into one wrapper. LoadXml turns each child node
            // of that wrapper into one entry, so entries map one to one only when every
            // SerializeResponse string is a single element.
            if (PaymentResponseCollection.Count > 0)
            {
                XmlNode paramCollRoot = root.AppendChild(xml.CreateElement("PaymentResponseCollection"));
                foreach (var paramX in PaymentResponseCollection)
                {
                    paramCollRoot.InnerXml += paramX.SerializeResponse();
                }
            }

            // Always appended, because ExtProperties.Xml always yields at least an empty
            // ExtendedProperties element.
            root.InnerXml += ExtendedProperties.Xml;

            return xml.InnerXml;
        }

        /// <summary>
        /// Returns with no change unless the root is TablePayRequest. A Convert call on bad text,
        /// for example "abc" for RequestType, throws, and the catch ends the load there, keeping
        /// elements read before it and skipping all later ones.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            XmlDocument xml = new XmlDocument();
            try
            {
                xml.InnerXml = xmlData;

                if (xml[__XMLROOTNODENAME] == null) return;
                if (xml[__XMLROOTNODENAME]["SourceInterface"] != null) { SourceInterface = (POS_TERM_INTERFACES)Convert.ToInt32(xml[__XMLROOTNODENAME]["SourceInterface"].InnerText); }
                if (xml[__XMLROOTNODENAME]["SourceResponseCode"] != null) { SourceResponseCode = xml[__XMLROOTNODENAME]["SourceResponseCode"].InnerText; }
                if (xml[__XMLROOTNODENAME]["SourceResponseText"] != null) { SourceResponseText = xml[__XMLROOTNODENAME]["SourceResponseText"].InnerText; }

                if (xml[__XMLROOTNODENAME]["AutoSettleToZero"] != null) { AutoSettleToZero = Convert.ToBoolean(xml[__XMLROOTNODENAME]["AutoSettleToZero"].InnerText); }
                // CLIENTID takes priority, and ClientId is read only when CLIENTID is absent. Both
                // go through the trimming setter.
                if (xml[__XMLROOTNODENAME]["CLIENTID"] != null) { ClientId = xml[__XMLROOTNODENAME]["CLIENTID"].InnerText; }                           //From 5.124
                else if (xml[__XMLROOTNODENAME]["ClientId"] != null) { ClientId = xml[__XMLROOTNODENAME]["ClientId"].InnerText; }                      //Backward compatibility
                if (xml[__XMLROOTNODENAME]["NumberOfSplits"] != null) { int.TryParse(xml[__XMLROOTNODENAME]["NumberOfSplits"].InnerText, out _numberOfSplits); }
                // bool.TryParse writes false into the field when the text is not "true" or
                // "false".
                if (xml[__XMLROOTNODENAME]["SendTransactionCompleteNotification"] != null) { bool.TryParse(xml[__XMLROOTNODENAME]["SendTransactionCompleteNotification"].InnerText, out _sendTransactionCompleteNotification); }
                if (xml[__XMLROOTNODENAME]["Check"] != null) { Check = xml[__XMLROOTNODENAME]["Check"].InnerText; }
                if (xml[__XMLROOTNODENAME]["Server"] != null) { Server = xml[__XMLROOTNODENAME]["Server"].InnerText; }
                if (xml[__XMLROOTNODENAME]["Table"] != null) { Table = xml[__XMLROOTNODENAME]["Table"].InnerText; }
                if (xml[__XMLROOTNODENAME]["TerminalIPAddress"] != null) { TerminalIPAddress = xml[__XMLROOTNODENAME]["TerminalIPAddress"].InnerText; }
                if (xml[__XMLROOTNODENAME]["TerminalSerialNumber"] != null) { TerminalSerialNumber = xml[__XMLROOTNODENAME]["TerminalSerialNumber"].InnerText; }
                if (xml[__XMLROOTNODENAME]["PFAVer"] != null) { PFAVer = xml[__XMLROOTNODENAME]["PFAVer"].InnerText; }

                // Parses into a local first, so unparsable text leaves the current value
                // unchanged, unlike NumberOfSplits.
                if (xml[__XMLROOTNODENAME]["TransactionHistoryStartIndex"] != null)
                {
                    int id = 0;
                    if (Int32.TryParse(xml[__XMLROOTNODENAME]["TransactionHistoryStartIndex"].InnerText, out id))
                    {
                        TransactionHistoryStartIndex = id;
                    }
                }

                if (xml[__XMLROOTNODENAME]["TransactionToken"] != null) { Guid.TryParse(xml[__XMLROOTNODENAME]["TransactionToken"].InnerText, out _transactionToken); }
                if (xml[__XMLROOTNODENAME]["RequestType"] != null) { RequestType = (RequestTypes)Convert.ToInt32(xml[__XMLROOTNODENAME]["RequestType"].InnerText); }
                if (xml[__XMLROOTNODENAME]["SourceType"] != null) { SourceType = (SourceTypes)Convert.ToInt32(xml[__XMLROOTNODENAME]["SourceType"].InnerText); }
                // Read whenever the element exists, whatever the RequestType. InnerXml passes only
                // the element's contents, without the PaymentResponse wrapper.
                if (xml[__XMLROOTNODENAME]["PaymentResponse"] != null) { PaymentResponse.DeSerializeXMLResponse(xml[__XMLROOTNODENAME]["PaymentResponse"].InnerXml); }
                // InnerText mirrors GetXml, which writes the JSON as text; text with XML special
                // characters round-trips as it was written.
                if (xml[__XMLROOTNODENAME]["PaymentResponseJson"] != null) { PaymentResponseJson = xml[__XMLROOTNODENAME]["PaymentResponseJson"].InnerText; }

                if (xml[__XMLROOTNODENAME]["PathwayID"] != null) { PathwayId = xml[__XMLROOTNODENAME]["PathwayID"].InnerText; }

                if (xml[__XMLROOTNODENAME]["PaymentResponseCollection"] != null)
                {
                    // Each child node becomes a new ProcessorResponseParam built from that node's
                    // inner markup. Text or comment nodes inside the wrapper also count as
                    // children.
                    foreach (XmlNode paymentParamNode in xml[__XMLROOTNODENAME]["PaymentResponseCollection"].ChildNodes)
                    {
                        var payParam = new ProcessorResponseParam();
                        payParam.DeSerializeXMLResponse(paymentParamNode.InnerXml);
                        PaymentResponseCollection.Add(payParam);
                    }
                }


                if (xml[__XMLROOTNODENAME]["ExtendedProperties"] != null) 
                { 
                    // OuterXml keeps the ExtendedProperties wrapper, which ExtProperties.LoadXml
                    // needs as its root; passing InnerXml would load nothing.
                    ExtendedProperties.Xml = xml[__XMLROOTNODENAME]["ExtendedProperties"].OuterXml; 
                }

            }
            catch (Exception)
            {
                //Don't allow the thread to break (we are running inside SVC)
                return;
            }
        }

    }

    /// <summary>
    /// Plain data holder with no validation. TablePayRequest's XML methods do not read or write it.
    /// </summary>
    public class SurveyResult
    {
        public long Amount
        {
            get;
            set;
        }

        public string Server
        {
            get;
            set;
        }

        public string Table
        {
            get;
            set;
        }

        public string Check
        {
            get;
            set;
        }

        /// <summary>
        /// The four rating slots accept any int, since there is no range check.
        /// </summary>
        public int CategoryRating_1
        {
            get;
            set;
        }

        public int CategoryRating_2
        {
            get;
            set;
        }

        public int CategoryRating_3
        {
            get;
            set;
        }

        public int CategoryRating_4
        {
            get;
            set;
        }
    }

}
