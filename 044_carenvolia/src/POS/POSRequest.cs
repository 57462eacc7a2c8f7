/*
 * Models a message exchanged with the point-of-sale side: a transaction code, the check, server
 * and table it targets, any checks returned, payment responses, and a block of extended processor
 * properties, all serialised to and from a POSRequest XML element. GetXml builds the element fresh
 * from the current properties, nesting each POSCheck's own XML and each payment response's
 * serialised form. LoadXml parses text back, creating POSCheck objects keyed by check number and
 * appending payment responses. The Check, Server, ServerSwipeId and Table setters drop the value
 * "0", so a zero never overwrites them. LoadXml swallows every exception, keeping whatever it had
 * set before the failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.POS
{
    //Representation of Restaurant XSD v1.10
    [Serializable()]
    class POSRequest
    {
        #region ENUMERATORS

    /*
     * 
     * TransactionCode AND RESPONSES
     * 
     */

        public enum TransactionCodes
        {
            /// <summary>
            /// GetXml writes the member name (for example PostPaymentToPOS), and LoadXml reads it
            /// back with Enum.Parse, which also accepts the number such as "4". Renaming a member
            /// stops XML that uses the old name from loading its code.
            /// </summary>
            Undefined = 0,
            /// <summary>
            /// •	Request:          Method      InputParameters:		Results:
            ///      POST              GetChecks	Check = {check number}	If successful:
            /// 		                            ISALEAVAILABLE = Y      Result = SUCCESS
            ///                                                         Checks =
            ///                                                             {Check XML}
            ///                                     ISALEAVAILABLE = N  Result = NOSALE
            ///                                                         ErrorCode = 3
            ///                                                         ErrorText = Error: SALE NOT AVAILABLE
            ///                                                         Else                        
            ///                                                             Result = FAIL
            ///                                                             ErrorCode = {See errors below}
            ///                                                             ErrorText = {Description}
            /// </summary>
            ChecksByCheckNo = 1,

            /// <summary>
            /// •	Request:          Method	    InputParameters:		Results:
            ///      POST              GetChecks   Server = {serverid}     If successful:
            /// 		                            ISALEAVAILABLE = Y      Result = SUCCESS
            ///                                                         Checks =
            ///                                                             {Check XML}
            ///                                     ISALEAVAILABLE = N  Result =NOSALE
            ///                                                         ErrorCode = 3
            ///                                                         ErrorText = Error: SALE NOT AVAILABLE
            ///                                                         Else                        
            ///                                                             Result = FAIL
            ///                                                             ErrorCode = {See errors below}
            ///                                                             ErrorText = {Description}
            /// </summary>
            ChecksByServerNo = 2,

            /// <summary>
            /// •	Request:          Method	InputParameters:		Results:
            ///      POST              GetChecks Table = {table number}  If successful:
            /// 		                        ISALEAVAILABLE = Y      Result = SUCCESS
            ///                                                     Checks =
            ///                                                         {Check XML}
            ///                                 ISALEAVAILABLE = N  Result = NOSALE
            ///                                                     ErrorCode = 3
            ///                                                     ErrorText = Error: SALE NOT AVAILABLE
            ///                                                     Else                        
            ///                                                         Result = FAIL
            ///                                                         ErrorCode = {See errors below}
            ///                                                         ErrorText = {Description}
            /// </summary>
            ChecksByTable = 3,

            /// <summary>
            ///  •	Request to post payment:
            ///      Method	PostPaymentToPOS
            ///      InputParameters Check        Results:If successful:
            ///      CCAuth = {hex of encrypted magstripe data}  Result = SUCCESS
            ///                           Else                        
            ///                              Result = FAIL
            ///                              ErrorCode = {See errors below}
            ///                              ErrorText = {Description}
            /// </summary>
            PostPaymentToPOS = 4,

            /// <summary>
            /// •	Request:          Method	InputParameters:		Results:
            ///      POST              GetTables Resultsif successful:
            ///                                     Result = SUCCESS
            ///                                     Tables =
            ///                                       { Tables XML }
            ///                          Else                        
            ///                              Result = FAIL:
            ///                              ErrorCode = {See errors below}
            ///                              ErrorText = {Description}
            /// </summary>
            TablesByCashier = 5,

            /// <summary>
            /// Gets no specific handling in GetXml; only PostPaymentToPOS and PrintReceipt add
            /// extra elements there.
            /// </summary>
            SuspendPayment = 20,

            

            /// <summary>
            /// •	Request:          Method	InputParameters:		Results:
            ///      POST              PrintReceipt	Receipt = {receipt xml}	Result = SUCCESS
            ///                                             Else                        
            ///                                                 Result = FAIL
            ///                                                 ErrorCode = {See errors below}
            ///                                                 ErrorText = {Description}
            /// </summary>
            PrintReceipt = 50,

            /// <summary>
            /// •	Request(Optional)Method	InputParameters                 Results:
            /// POST CheckCancel	Check = {check number}	            Result=SUCCESS   
            ///                                                         Else
            ///                                                         Result= FAIL
            ///                                                         ErrorCode = 6(Payment was not allowed while a check is available)
            ///                                                         ErrorText = CARD PROCESSING UNAVAILABLE
            /// </summary>
            CheckCancel = 70,

            /// <summary>
            /// •	Request:          Method	InputParameters:	        Results:
            ///      POST              Query	                            If successful:
            ///                                                         Result = SUCCESS
            ///                                                         ErrorCode	= 0
            ///                  	                                    Else
            ///                                                         Result= FAIL
            ///                                                         ErrorCode = {See errors below}
            ///                                                         ErrorText = {Description}
            ///      POST              Query	DeviceID             If successful:
            ///                                                         Result = SUCCESS
            ///                                                         DeviceID=XXXX
            ///                                                         ErrorCode	= 0
            ///                  	                                    Else
            ///                                                         Result= FAIL
            ///                                                         ErrorCode = {See errors below}
            ///                                                         ErrorText = {Description}
            /// </summary>
            Query = 99
        }

        #endregion

        #region VARIABLES
        /// <summary>
        /// Root element name; LoadXml leaves the object unchanged when the document root has a
        /// different name.
        /// </summary>
        public const string __XMLROOTNODENAME = "POSRequest";
        /// <summary>
        /// Backing field for Check; it starts empty and keeps its value when "0" is assigned.
        /// </summary>
        private string _check = string.Empty;
        /// <summary>
        /// Must be non-null whenever GetXml runs, since its Xml is appended unconditionally.
        /// </summary>
        private ExtProperties _extendedProperties = new ExtProperties();
        /// <summary>
        /// _server, _serverSwipeId and _table follow the same "0"-ignoring rule as _check through
        /// their setters.
        /// </summary>
        private string _server = string.Empty;
        private string _serverSwipeId = string.Empty;
        private string _table = string.Empty;
        private string _transactionResponse = string.Empty;
        #endregion

        #region PROPERTIES
        /// <summary>
        /// Keyed by each check's number. LoadXml adds to it and throws on a repeated number, which
        /// the catch there turns into an early stop.
        /// </summary>
        public Dictionary<string, POSCheck> Checks { get; set; }
        /// <summary>
        /// Check ID (ie: 1234). Populate when an existing check should be loaded  
        /// A value of "0" is ignored
        /// </summary>
        public string Check
        {
            get
            {
                return _check;
            }
            set
            {
                // Example: with Check "1234", assigning "0" leaves "1234", while assigning "" does
                // replace it.
                if (value != "0")
                {
                    _check = value;
                }
            }
        }
        /// <summary>
        /// Marked obsolete with error set to true, so any code using it fails to compile; it is not
        /// serialised.
        /// </summary>
        [Obsolete("Use TerminalSerialNumber", true)]
        public string DeviceId { get; set; }
        public bool Delivery { get; set; }
        public string DriverNumber { get; set; }
        public string ErrorCode { get; set; }
        /// <summary>
        /// Replacing this object swaps the whole ExtendedProperties block that GetXml appends.
        /// </summary>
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
        /// Dotted version text such as "3.7", split by GetPFAMajorVer and GetPFAMinorVer.
        /// </summary>
        public string PFAVer { get; set; }
        /// <summary>
        /// Fetches the Major version number of the PreAuth from PFAVer:Version
        /// </summary>
        public int PFAMajorVer
        {
            get
            {
                return GetPFAMajorVer();
            }
        }
        /// <summary>
        /// Fetches the Minor version number of the PreAuth from PFAVer:Version
        /// </summary>
        public int PFAMinorVer
        {
            get
            {
                return GetPFAMinorVer();
            }
        }
        /// <summary>
        /// Defaults to 27; written twice, as Width and PrintWidth, only for PrintReceipt requests,
        /// and not read back by LoadXml.
        /// </summary>
        public int PrintWidth { get; set; }
        public string Result { get; set; }
        /// <summary>
        /// Neither written to nor read from XML; it is set by the bool constructor or directly.
        /// </summary>
        public bool ResponseRequired { get; set; }
        /// <summary>
        /// Not serialised by GetXml or read by LoadXml.
        /// </summary>
        public string RevenueCenter { get; set; }
        public string Server
        {
            get
            {
                return _server;
            }
            set
            {
                if (value != "0")
                {
                    _server = value;
                }
            }
        }
        /// <summary>
        /// Same rule as Check: assigning "0" keeps the previous value.
        /// </summary>
        public string ServerSwipeId
        {
            get { return _serverSwipeId; }
            set { if (value != "0") { _serverSwipeId = value; } }
        }
        public string Table
        {
            get
            {
                return _table;
            }
            set
            {
                if (value != "0")
                {
                    _table = value;
                }
            }
        }
        /// <summary>
        /// Replaces the obsolete DeviceId; it is written and read only when not blank.
        /// </summary>
        public string TerminalSerialNumber { get; set; }
        public TransactionCodes TransactionCode { get; set; }
        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }
        #endregion

        #region PAYMENT RESPONSE
        /// <summary>
        /// Created by the constructor; LoadXml fills this existing instance instead of making a new
        /// one, so it must be non-null when a PaymentResponse element is loaded.
        /// </summary>
        public ZenbeVia.ProcessorResponseParam PaymentResponse { get; set; }
        /// <summary>
        /// List of Payment response.
        /// </summary>
        public List<ZenbeVia.ProcessorResponseParam> PaymentResponseCollection { get; set; }
        #region PAYMENT RESPONSE CLASS
        /// <summary>
        /// Plain field holder for one processor result. Amount is an int, while ProcessAmt and
        /// TipAmount stay as text.
        /// </summary>
        public class TransactionResult
        {
            public int Amount = 0;
            public string ApprovalCode = string.Empty;
            public string CardNumber = string.Empty;
            public string HostRespCode = string.Empty;
            public string HostRespText = string.Empty;
            public string BatchNo = string.Empty;
            public string CustName = string.Empty;
            public string EmvName = string.Empty;
            public string InvoiceNo = string.Empty;
            public string DebitRRN = string.Empty;
            public string SequenceNumber = string.Empty;
            public string ProcessAmt = string.Empty;
            public string HostCardType = string.Empty;
            public string CustCardDesc = string.Empty;
            public string CardExpDt = string.Empty;
            public string TipAmount = string.Empty;
        }
        #endregion

        #endregion

        #region EXT
        /// <summary>
        /// Properties contains the ExtendedProperties subnode of every PreAuthRequest
        /// All properties are maintained as strings
        /// </summary>
        public class ExtProperties
        {
            /// <summary>
            /// Root element name. POSRequest.LoadXml hands over the element's OuterXml, so this
            /// name is the root that LoadXml here looks for.
            /// </summary>
            public const string __XMLROOTNODENAME = "ExtendedProperties";
            /// <summary>
            /// Every field starts empty, so GetXml's whitespace checks skip values that were never
            /// set.
            /// </summary>
            public string MID = string.Empty;
            /// <summary>
            /// POS Terminal
            /// </summary>
            public string POS = string.Empty;
            /// <summary>
            /// POS Sequence #
            /// </summary>
            public string SEQ = string.Empty;
            /// <summary>
            /// Terminal Name
            /// </summary>
            public string TENAM = string.Empty;
            /// <summary>
            /// Of TID through CUSNA, GetXml writes only TID and UTBID; the rest are filled only by
            /// LoadXml and are lost on a round trip.
            /// </summary>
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
            /// <summary>
            /// Reading builds XML from the non-blank fields; writing overwrites only the fields
            /// whose elements are present.
            /// </summary>
            public string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }
            /// <summary>
            /// Writes six fields in the fixed order POS, SEQ, MID, TID, TENAM, UTBID, skipping
            /// blanks; when all are blank the result is an empty ExtendedProperties element.
            /// </summary>
            private string GetXml()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                if (!string.IsNullOrWhiteSpace(POS)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("POS")); xmlDoc[__XMLROOTNODENAME]["POS"].InnerText = POS; }
                if (!string.IsNullOrWhiteSpace(SEQ)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("SEQ")); xmlDoc[__XMLROOTNODENAME]["SEQ"].InnerText = SEQ; }
                if (!string.IsNullOrWhiteSpace(MID)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("MID")); xmlDoc[__XMLROOTNODENAME]["MID"].InnerText = MID; }
                if (!string.IsNullOrWhiteSpace(TID)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TID")); xmlDoc[__XMLROOTNODENAME]["TID"].InnerText = TID; }
                if (!string.IsNullOrWhiteSpace(TENAM)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TENAM")); xmlDoc[__XMLROOTNODENAME]["TENAM"].InnerText = TENAM; }
                if (!string.IsNullOrWhiteSpace(UTBID)) { xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("UTBID")); xmlDoc[__XMLROOTNODENAME]["UTBID"].InnerText = UTBID; }
                return xmlDoc.InnerXml;
            }        

            /// <summary>
            /// Reads up to twenty child elements. An empty element assigns an empty string, unlike
            /// POSRequest.LoadXml, which skips blank text.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                // Malformed XML is swallowed by the catch below; fields assigned before the error
                // keep their new values.
                try
                {
                    xmlDoc.InnerXml = xmlData;
                    // A different root name leaves every field as it was.
                    if (xmlDoc[__XMLROOTNODENAME] == null) { return; }

                    if (xmlDoc[__XMLROOTNODENAME]["POS"] != null) { this.POS = xmlDoc[__XMLROOTNODENAME]["POS"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["SEQ"] != null) { SEQ = xmlDoc[__XMLROOTNODENAME]["SEQ"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["MID"] != null) { MID = xmlDoc[__XMLROOTNODENAME]["MID"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["TID"] != null) { TID = xmlDoc[__XMLROOTNODENAME]["TID"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["TENAM"] != null) { TENAM = xmlDoc[__XMLROOTNODENAME]["TENAM"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["UTBID"] != null) { UTBID = xmlDoc[__XMLROOTNODENAME]["UTBID"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["BATCH"] != null) { BATCH = xmlDoc[__XMLROOTNODENAME]["BATCH"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["DATE"] != null) { DATE = xmlDoc[__XMLROOTNODENAME]["DATE"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["TIME"] != null) { TIME = xmlDoc[__XMLROOTNODENAME]["TIME"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["PTYPE"] != null) { PTYPE = xmlDoc[__XMLROOTNODENAME]["PTYPE"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["PNUM"] != null) { PNUM = xmlDoc[__XMLROOTNODENAME]["PNUM"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["RRN"] != null) { RRN = xmlDoc[__XMLROOTNODENAME]["RRN"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["TRESP"] != null) { TRESP = xmlDoc[__XMLROOTNODENAME]["TRESP"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["HNAME"] != null) { HNAME = xmlDoc[__XMLROOTNODENAME]["HNAME"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["ACODE"] != null) { ACODE = xmlDoc[__XMLROOTNODENAME]["ACODE"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["BAISO"] != null) { BAISO = xmlDoc[__XMLROOTNODENAME]["BAISO"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["BARES"] != null) { BARES = xmlDoc[__XMLROOTNODENAME]["BARES"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["HOREC"] != null) { HOREC = xmlDoc[__XMLROOTNODENAME]["HOREC"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["BAT"] != null) { BAT = xmlDoc[__XMLROOTNODENAME]["BAT"].InnerText; }
                    if (xmlDoc[__XMLROOTNODENAME]["CUSNA"] != null) { CUSNA = xmlDoc[__XMLROOTNODENAME]["CUSNA"].InnerText; }
                }
                catch (Exception)
                {
                }
            }

        }
        #endregion

        #region METHODS
        /// <summary>
        /// Constructor event
        /// </summary>
        public POSRequest()
        {
            // Checks and PaymentResponseCollection must be non-null for GetXml's Count checks and
            // LoadXml's Add calls.
            Checks = new Dictionary<string, POSCheck>();
            // These assignments pass through the setters; empty strings are stored, since only "0"
            // is refused.
            Check = string.Empty;
            DriverNumber = string.Empty;
            ErrorCode = string.Empty;
            PaymentResponse = new ZenbeVia.ProcessorResponseParam();
            PrintWidth = 27;
            ResponseRequired = false;
            Result = string.Empty;
            Server = string.Empty;
            ServerSwipeId = string.Empty;
            Table = string.Empty;
            TerminalSerialNumber = string.Empty;
            TransactionCode = TransactionCodes.Undefined;
            #region PAYMENT UPDATE ADD-ON (2015-02-17)
            PaymentResponseCollection = new List<ZenbeVia.ProcessorResponseParam>();
            #endregion
        }
        /// <summary>
        /// Constructor with set ResponseRequired property.
        /// </summary>
        /// <param name="responseRequired"></param>
        public POSRequest(bool responseRequired) : this()
        {
            ResponseRequired = responseRequired;
        }
        /// <summary>
        /// Constructor with initial xml
        /// </summary>
        /// <param name="xml"></param>
        public POSRequest(string xml)
            : this()
        {
            // LoadXml swallows errors, so bad or mismatched xml yields a request holding the
            // constructor defaults.
            XML = xml;
        }

        /// <summary>
        /// Takes the text before the first dot when PFAVer contains a dot and that part is all
        /// digits. Examples: "3.7" gives 3, "3.7.1" gives 3, "3" gives 0 (no dot), and "v3.7" gives
        /// 0.
        /// </summary>
        private int GetPFAMajorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
            { return 0; }
            string[] means = PFAVer.Split('.');
            if (means.Length >= 2)
            {
                if (means[0].ToArray().All(d => char.IsDigit(d)))
                {
                    return int.Parse(means[0]);
                }
                return 0;
            }
            return 0;
        }

        /// <summary>
        /// Same rules applied to the part after the first dot: "3.7" gives 7, "3.7.1" gives 7, and
        /// "3.x" gives 0.
        /// </summary>
        private int GetPFAMinorVer()
        {
            if (string.IsNullOrWhiteSpace(PFAVer))
            { return 0; }
            string[] means = PFAVer.Split('.');
            if (means.Length >= 2)
            {
                if (means[1].ToArray().All(d => char.IsDigit(d)))
                {
                    return int.Parse(means[1]);
                }
                return 0;
            }
            return 0;
        }
        /// <summary>
        /// Builds a new document on each call. TransactionCode is always written; other values only
        /// when set. ResponseRequired and RevenueCenter never appear.
        /// </summary>
        internal string GetXml()
        {
            var xmlDoc = new XmlDocument();

            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
            // The root node is kept in a variable so that every append targets the same element.
            XmlNode posRequestNode = xmlDoc[__XMLROOTNODENAME];
            posRequestNode.AppendChild(xmlDoc.CreateElement("TransactionCode")).InnerText = TransactionCode.ToString();

            // Check, Server, ServerSwipeId and Table can't be "0" here, because their setters
            // refuse that value.
            if (!string.IsNullOrWhiteSpace(Check)) { posRequestNode.AppendChild(xmlDoc.CreateElement("Check")).InnerText = Check; }
            // Only a true Delivery is written; false is expressed by the element's absence.
            if (Delivery) { posRequestNode.AppendChild(xmlDoc.CreateElement("Delivery")).InnerText = Delivery.ToString(); }
            if (!string.IsNullOrWhiteSpace(DriverNumber)) { posRequestNode.AppendChild(xmlDoc.CreateElement("DriverNumber")).InnerText = DriverNumber; }
            if (!string.IsNullOrWhiteSpace(PFAVer)) { posRequestNode.AppendChild(xmlDoc.CreateElement("PFAVer")).InnerText = PFAVer; }
            if (!string.IsNullOrWhiteSpace(Server)) { posRequestNode.AppendChild(xmlDoc.CreateElement("Server")).InnerText = Server; }
            if (!string.IsNullOrWhiteSpace(ServerSwipeId)) { posRequestNode.AppendChild(xmlDoc.CreateElement("ServerSwipeId")).InnerText = ServerSwipeId; }
            if (!string.IsNullOrWhiteSpace(Table)) { posRequestNode.AppendChild(xmlDoc.CreateElement("Table")).InnerText = Table; }

            // The Checks element appears only when there is at least one check. Dictionary keys
            // aren't written, since each check's XML carries its own Number.
            if (Checks.Count > 0)
            {
                posRequestNode.AppendChild(xmlDoc.CreateElement("Checks"));
                foreach (POSCheck pCheck in Checks.Values)
                {
                    // Appending to InnerXml reparses the whole Checks content each time. Each
                    // POSCheck.XML is a single Check element with no declaration, so the joined
                    // text stays well-formed.
                    posRequestNode["Checks"].InnerXml += pCheck.XML;
                }
            }

            if (!string.IsNullOrWhiteSpace(ErrorCode)) { posRequestNode.AppendChild(xmlDoc.CreateElement("ErrorCode")).InnerText = ErrorCode; }
            if (!string.IsNullOrWhiteSpace(Result)) { posRequestNode.AppendChild(xmlDoc.CreateElement("Result")).InnerText = Result; }
            
            // PaymentResponse is written only with PostPaymentToPOS, as the inner XML of a
            // PaymentResponse element; other codes leave it out even when it is set.
            if (TransactionCode == TransactionCodes.PostPaymentToPOS && PaymentResponse != null)
            { posRequestNode.AppendChild(xmlDoc.CreateElement("PaymentResponse")).InnerXml = PaymentResponse.SerializeResponse(); }

            // Width and PrintWidth carry the same value.
            if (TransactionCode == TransactionCodes.PrintReceipt)
            {
                posRequestNode.AppendChild(xmlDoc.CreateElement("Width")).InnerText = PrintWidth.ToString();
                posRequestNode.AppendChild(xmlDoc.CreateElement("PrintWidth")).InnerText = PrintWidth.ToString();
            }

            if (!string.IsNullOrWhiteSpace(TerminalSerialNumber)) { posRequestNode.AppendChild(xmlDoc.CreateElement("TerminalSerialNumber")).InnerText = TerminalSerialNumber; }
            // Each response's SerializeResponse text is concatenated under one parent, so every
            // piece must parse as XML for the InnerXml assignment to succeed.
            if (PaymentResponseCollection.Count > 0)
            {
                XmlNode parent = posRequestNode.AppendChild(xmlDoc.CreateElement("PaymentResponseCollection"));
                foreach (ZenbeVia.ProcessorResponseParam ppPayResponse in PaymentResponseCollection)
                { parent.InnerXml += ppPayResponse.SerializeResponse(); }
            }
            // The ExtendedProperties element is always appended last, even when all its fields are
            // blank.
            posRequestNode.InnerXml += ExtendedProperties.Xml;

            return xmlDoc.InnerXml;
        }
        /// <summary>
        /// Merges xml into this instance. Scalars are overwritten only by non-blank elements, while
        /// Checks and PaymentResponseCollection gain entries, so loading the same text twice
        /// duplicates the responses.
        /// </summary>
        internal void LoadXml(string xml)
        {
            // Any exception (malformed XML, a duplicate check number, an unknown TransactionCode
            // or a failure while deserialising a response) is swallowed below; steps already done
            // stay applied and later ones are skipped.
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                // A null resolver stops external entities or DTDs referenced by the text from
                // being fetched.
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xml;
                if (xmlDoc[__XMLROOTNODENAME] == null) { return; }
                XmlNode posRequestNode = xmlDoc[__XMLROOTNODENAME];

                // Checks are loaded first, so an exception here stops every later element from
                // being read.
                if (posRequestNode["Checks"] != null)
                {
                    // Each child element is parsed by its own POSCheck; a child whose root isn't
                    // Check yields a check with an empty number.
                    foreach (XmlNode node in posRequestNode["Checks"])
                    {
                        POSCheck check = new POSCheck(node.OuterXml);
                        if (!string.IsNullOrWhiteSpace(check.number))
                        {
                            // Dictionary.Add throws when the number is already present, ending the
                            // load through the catch below; checks with a blank number are
                            // skipped.
                            Checks.Add(check.number, check);
                        }
                    }
                }

                // Goes through the Check setter, so a "0" in the XML leaves the previous value.
                if (posRequestNode["Check"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Check"].InnerText))
                { Check = posRequestNode["Check"].InnerText; }

                bool _bitOut;
                // Delivery changes only when the text parses as a bool.
                if (posRequestNode["Delivery"] != null &&
                !string.IsNullOrWhiteSpace(posRequestNode["Delivery"].InnerText) &&
                bool.TryParse(posRequestNode["Delivery"].InnerText, out _bitOut))
                { Delivery = _bitOut; }

                if (posRequestNode["DriverNumber"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["DriverNumber"].InnerText)) { DriverNumber = posRequestNode["DriverNumber"].InnerText; }

                if (posRequestNode["PFAVer"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["PFAVer"].InnerText)) { PFAVer = posRequestNode["PFAVer"].InnerText; }

                if (posRequestNode["ErrorCode"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["ErrorCode"].InnerText)) { ErrorCode = posRequestNode["ErrorCode"].InnerText; }

                // Deserialises into the constructor-made PaymentResponse using the element's inner
                // XML, without the PaymentResponse wrapper.
                if (posRequestNode["PaymentResponse"] != null && !string.IsNullOrWhiteSpace(posRequestNode["PaymentResponse"].InnerXml))
                { PaymentResponse.DeSerializeXMLResponse(posRequestNode["PaymentResponse"].InnerXml); }

                if (posRequestNode["Result"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["Result"].InnerText)) { Result = posRequestNode["Result"].InnerText; }

                if (posRequestNode["Server"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["Server"].InnerText)) { Server = posRequestNode["Server"].InnerText; }

                if (posRequestNode["Table"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["Table"].InnerText)) { Table = posRequestNode["Table"].InnerText; }

                if (posRequestNode["TerminalSerialNumber"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["TerminalSerialNumber"].InnerText)) { TerminalSerialNumber = posRequestNode["TerminalSerialNumber"].InnerText; }

                // Enum.Parse accepts a member name or a numeric string. Any other text throws,
                // which the catch absorbs, and the payment collection and extended properties
                // below are then skipped.
                if (posRequestNode["TransactionCode"] != null &&
                    !string.IsNullOrWhiteSpace(posRequestNode["TransactionCode"].InnerText))
                { TransactionCode = (TransactionCodes)Enum.Parse(typeof(TransactionCodes), posRequestNode["TransactionCode"].InnerText); }

                if (posRequestNode["PaymentResponseCollection"] != null)
                {
                    // A new response is made for each child, and the child's whole XML is passed on.
                    foreach (XmlNode node in posRequestNode["PaymentResponseCollection"].ChildNodes)
                    {
                        ZenbeVia.ProcessorResponseParam pay = new ZenbeVia.ProcessorResponseParam();
                        pay.DeSerializeXMLResponse(node.OuterXml);
                        PaymentResponseCollection.Add(pay);
                    }
                }
                
                // The whole element, wrapper included, is handed over, because
                // ExtProperties.LoadXml expects ExtendedProperties as its root.
                if(posRequestNode["ExtendedProperties"] != null)
                {
                    ExtendedProperties.Xml = posRequestNode["ExtendedProperties"].OuterXml;
                }
            }
            catch (Exception)
            {

            }
        }
        #endregion
    }
}
