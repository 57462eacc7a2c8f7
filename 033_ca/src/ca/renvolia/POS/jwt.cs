/*
 * Models a point-of-sale request message and converts it to and from XML text. POSRequest holds
 * the request fields, a dictionary of POSCheck objects keyed by check number, payment responses
 * and an ExtProperties block. Its GetXml builds a POSRequest root element and embeds the XML
 * strings of each check and of the extended block. Its LoadXml parses such text back, handing each
 * Check element to a new POSCheck and the ExtendedProperties element to ExtProperties. The XML and
 * Xml properties send a get to GetXml and a set to LoadXml, so assigning a string loads it.
 * Loading adds to the existing collections rather than replacing them, and a field is overwritten
 * only when its element is present with non-blank text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ca.renvolia.POS
{

    [Serializable]
    internal class POSRequest
    {
        #region Classes, Enums & Constants ----------------
        /// <summary>
        /// Name of the root element that GetXml writes and LoadXml requires. Inside ExtProperties,
        /// the nested constant of the same name shadows this one.
        /// </summary>
        public const string __XMLROOTNODENAME = "POSRequest";


        /// <summary>
        /// Holds one transaction's result as plain public fields. Amount is an integer, while every
        /// other value, ProcessAmt and TipAmount included, is kept as a string.
        /// </summary>
        public class TransactionResult
        {
            // Fields
            //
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

        // --- EXTENDED PARAMETERS ---------- 
        public class ExtProperties
        {
            // Fields
            public const string __XMLROOTNODENAME = "ExtendedProperties";

            /// <summary>
            /// GetXml writes only POS, SEQ, MID, TID, TENAM and UTBID. The other fields are filled
            /// only by LoadXml, so they do not survive a GetXml then LoadXml round trip.
            /// </summary>
            public string MID = string.Empty;
            public string POS = string.Empty;
            public string SEQ = string.Empty;
            public string TENAM = string.Empty;
            public string TID = string.Empty;
            public string UTBID = string.Empty;
            public string BATCH = string.Empty;
            public string DATE  = string.Empty;  // eg. 20150403 = YYYYMMDD
            public string TIME  = string.Empty;  // eg. 012344   = HHmmSS
            public string PTYPE = string.Empty;
            public string PNUM  = string.Empty;
            public string RRN   = string.Empty;
            public string TRESP = string.Empty;  // Host transaction result... 
            public string HNAME = string.Empty;
            public string ACODE = string.Empty;
            public string BAISO = string.Empty;
            public string BARES = string.Empty;
            public string HOREC = string.Empty;
            public string BAT   = string.Empty;  // Log -> Batch Record# - 32-bit unsigned Integer - "Host Batch Unique Identifier"
            public string CUSNA = string.Empty;  // Plain clear text card holder name

            #region Constructor --------------------
            public ExtProperties()
            {
            }
            #endregion
            #region Properties ---------------------
            /// <summary>
            /// Reading builds a fresh XML string from the current fields on every access. Assigning
            /// parses the text into the fields, and any field whose element is missing keeps its
            /// previous value.
            /// </summary>
            public string Xml
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }
            #endregion
            #region Methods ------------------------
            /// <summary>
            /// Builds an ExtendedProperties root and appends one child element per non-blank field,
            /// so a blank or whitespace value is left out rather than written empty. When all six
            /// written fields are blank, the result is just the empty root element.
            /// </summary>
            string GetXml()
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
                if (!string.IsNullOrWhiteSpace(POS))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("POS"));
                    xmlDoc[__XMLROOTNODENAME]["POS"].InnerText = POS;
                }
                if (!string.IsNullOrWhiteSpace(SEQ))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("SEQ"));
                    xmlDoc[__XMLROOTNODENAME]["SEQ"].InnerText = SEQ;
                }
                if (!string.IsNullOrWhiteSpace(MID))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("MID"));
                    xmlDoc[__XMLROOTNODENAME]["MID"].InnerText = MID;
                }
                if (!string.IsNullOrWhiteSpace(TID))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TID"));
                    xmlDoc[__XMLROOTNODENAME]["TID"].InnerText = TID;
                }
                if (!string.IsNullOrWhiteSpace(TENAM))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TENAM"));
                    xmlDoc[__XMLROOTNODENAME]["TENAM"].InnerText = TENAM;
                }
                if (!string.IsNullOrWhiteSpace(UTBID))
                {
                    xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("UTBID"));
                    xmlDoc[__XMLROOTNODENAME]["UTBID"].InnerText = UTBID;
                }

                return xmlDoc.InnerXml;
            }
            /// <summary>
            /// Expects a whole ExtendedProperties element as its root, which is why
            /// POSRequest.LoadXml passes that element's OuterXml rather than its InnerXml. Any
            /// exception is swallowed by the catch below, so malformed text leaves every field
            /// unchanged.
            /// </summary>
            void LoadXml(string xmlData)
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver, the parser fetches no external DTD or entity named in the
                // input text.
                xmlDoc.XmlResolver = null;
                try
                {
                    xmlDoc.InnerXml = xmlData;
                    // A different root element means the text is not an extended-properties block,
                    // so the method returns with no field changed.
                    if (xmlDoc[__XMLROOTNODENAME] == null)
                    {
                        return;
                    }

                    // Mandatory.
                    //
                    if (xmlDoc[__XMLROOTNODENAME]["POS"] != null)
                    {
                        // Each element overwrites its field only when present. Its text is copied
                        // as is, so an empty element sets the field to an empty string.
                        POS = xmlDoc[__XMLROOTNODENAME]["POS"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["SEQ"] != null)
                    {
                        SEQ = xmlDoc[__XMLROOTNODENAME]["SEQ"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["MID"] != null)
                    {
                        MID = xmlDoc[__XMLROOTNODENAME]["MID"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["TID"] != null)
                    {
                        TID = xmlDoc[__XMLROOTNODENAME]["TID"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["TENAM"] != null)
                    {
                        TENAM = xmlDoc[__XMLROOTNODENAME]["TENAM"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["UTBID"] != null)
                    {
                        UTBID = xmlDoc[__XMLROOTNODENAME]["UTBID"].InnerText;
                    }
                    // Additional Optional (from Payment Server).
                    //
                    if (xmlDoc[__XMLROOTNODENAME]["BATCH"] != null)
                    {
                        // These fields also keep their previous value when absent, so loading a
                        // second block without them does not clear values from an earlier load.
                        BATCH = xmlDoc[__XMLROOTNODENAME]["BATCH"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["DATE"] != null)
                    {
                        DATE = xmlDoc[__XMLROOTNODENAME]["DATE"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["TIME"] != null)
                    {
                        TIME = xmlDoc[__XMLROOTNODENAME]["TIME"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["PTYPE"] != null)
                    {
                        PTYPE = xmlDoc[__XMLROOTNODENAME]["PTYPE"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["PNUM"] != null)
                    {
                        PNUM = xmlDoc[__XMLROOTNODENAME]["PNUM"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["RRN"] != null)
                    {
                        RRN = xmlDoc[__XMLROOTNODENAME]["RRN"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["TRESP"] != null)
                    {
                        TRESP = xmlDoc[__XMLROOTNODENAME]["TRESP"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["HNAME"] != null)
                    {
                        HNAME = xmlDoc[__XMLROOTNODENAME]["HNAME"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["ACODE"] != null)
                    {
                        ACODE = xmlDoc[__XMLROOTNODENAME]["ACODE"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["BAISO"] != null)
                    {
                        BAISO = xmlDoc[__XMLROOTNODENAME]["BAISO"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["BARES"] != null)
                    {
                        BARES = xmlDoc[__XMLROOTNODENAME]["BARES"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["HOREC"] != null)
                    {
                        HOREC = xmlDoc[__XMLROOTNODENAME]["HOREC"].InnerText;
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["BAT"] != null)
                    {
                        BAT = xmlDoc[__XMLROOTNODENAME]["BAT"].InnerText;     // Log -> Batch Record# - 32-bit unsigned Integer - "Host Batch Unique Identifier"
                    }
                    if (xmlDoc[__XMLROOTNODENAME]["CUSNA"] != null)
                    {
                        CUSNA = xmlDoc[__XMLROOTNODENAME]["CUSNA"].InnerText;
                    }

                }
                catch (Exception ) { }
            }
            #endregion
        }

        // --- TRXN CODE (MSG TYPE) --- 
        public enum TransactionCodes : int
        {
            /// <summary>
            /// GetXml writes a member by its name through ToString, and LoadXml reads it back with
            /// Enum.Parse, which accepts the name or its number. Renaming a member therefore
            /// changes the serialized text, while the explicit numbers matter only when numeric
            /// text is read.
            /// </summary>
            Undefined = 0,
            ChecksByCheckNo = 1,                
	        ChecksByServerNo = 2,
	        ChecksByTable = 3,
	        PostPaymentToPOS = 4,
	        TablesByCashier = 5,   // Get Servers List (TIP TIME)   
	        SuspendPayment = 20,   // Slow processing or TAB or FREEZE (...Context: disconnect periph. payment gateway) 
	        PrintReceipt = 50,
	        CheckCancel = 70, 
	        Query 		= 99	
        }
        #endregion

        #region Properties ---------------
        /// <summary>
        /// Keyed by each check's number. GetXml writes only the values, and LoadXml rebuilds the
        /// keys from each Number element.
        /// </summary>
        public Dictionary<string, POSCheck> Checks
        {
            get; set;
        }
        private string _check = string.Empty;
        public string Check
        {
            get { return _check; }
            set
            {
                // The text "0" is ignored and the previous value kept, so a zero check number read
                // from XML never replaces a real one. Null and empty strings are stored.
                if (value != "0") { _check = value; }
            }
        }

		/// <summary>
		/// Marked obsolete as an error, so any code that reads or writes it fails to compile.
		/// GetXml and LoadXml do not touch it.
		/// </summary>
		[Obsolete("Use TerminalSerialNumber", true)]  
		public string DeviceId
        {
            get; set;
        }

        /// <summary>
        /// GetXml writes it only when true, as the text True. LoadXml accepts any text
        /// bool.TryParse understands and ignores anything else.
        /// </summary>
        public bool Delivery
        {
            get;
            set;
        }

        public string DriverNumber
        {
            get; set;
        }
        public string ErrorCode
        {
            get; set;
        }

        // --- EXTENDED PROPERTIES ---------- 
        private ExtProperties _extendedProperties = new ExtProperties();
        /// <summary>
        /// Created together with the request, so GetXml and LoadXml can use it directly.
        /// </summary>
        public ExtProperties ExtendedProperties
        {
            get { return _extendedProperties; }
            set { _extendedProperties = value; }
        }
        /// <summary>
        /// Parsed on every read of PFAMajorVer and PFAMinorVer, which take its first and second
        /// dot-separated parts.
        /// </summary>
        public string PFAVer
        {
            get; set;
        }
        public int PFAMajorVer
        {
            get { return GetPFAMajorVer(); }
        }
        public int PFAMinorVer
        {
            get { return GetPFAMinorVer(); }
        }

        /// <summary>
        /// Defaults to 27 in the constructor. GetXml writes it, under both Width and PrintWidth,
        /// only for PrintReceipt requests. LoadXml reads neither element, so a loaded request keeps
        /// whatever width it already had.
        /// </summary>
        public int PrintWidth
        {
            get;
            set;
        }

        public string Result
        {
            get; set;
        }
        /// <summary>
        /// Set through the constructor overload. Neither this nor RevenueCenter is written or read
        /// by GetXml and LoadXml.
        /// </summary>
        public bool ResponseRequired
        {
            get; set;
        }
        public string RevenueCenter
        {
            get;
            set;
        }
        private string _server = string.Empty;  //employeeId
        public string Server
        {
            get { return _server; }
            // Same rule as Check: the text "0" is dropped and the prior value stays. ServerSwipeId
            // and Table follow it too.
            set { if (value != "0") { _server = value; } }
        }
        private string _serverSwipeId = string.Empty;  //employeeName
        public string ServerSwipeId
        {
            get { return _serverSwipeId; }
            set { if (value != "0") { _serverSwipeId = value; } }
        }
        private string _table = string.Empty;
        public string Table
        {
            get { return _table; }
            set { if (value != "0") { _table = value; } }
        }

        public string TerminalSerialNumber
        {
            get;
            set;
        }
        public TransactionCodes TransactionCode
        {
            get; set;
        }

        private string _transactionResponse = string.Empty;

        /// <summary>
        /// Getting serializes the current state. Setting loads text into this instance, adding to
        /// Checks and PaymentResponseCollection rather than replacing them.
        /// </summary>
        public string XML
        {
            get { return GetXml(); }
            set
            {
                LoadXml(value);
            }
        }
        /// <summary>
        /// The constructor creates an instance so LoadXml can deserialize into it in place. GetXml
        /// writes it only when TransactionCode is PostPaymentToPOS.
        /// </summary>
        public ZenbeVia.ProcessorResponseParam PaymentResponse
        {
            get; 
            set;
        }
        /// <summary>
        /// Each entry becomes one child of a PaymentResponseCollection element, and loading appends
        /// entries to this list.
        /// </summary>
        public List<ZenbeVia.ProcessorResponseParam> PaymentResponseCollection
        {
            get;
            set;
        }
        #endregion

        #region Constructors -------------
        /// <summary>
        /// Sets the string fields to empty and the collections to new instances, so the serializers
        /// can use them without null checks. Delivery, PFAVer and RevenueCenter keep their type
        /// defaults, false and null.
        /// </summary>
        public POSRequest()
        {
			Checks = new Dictionary<string, POSCheck>();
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
            PaymentResponseCollection = new List<ZenbeVia.ProcessorResponseParam>();
        }
        /// <summary>
        /// Runs the parameterless constructor first, then overrides ResponseRequired.
        /// </summary>
        public POSRequest(bool responseRequired) : this()
        {
            ResponseRequired = responseRequired;
        }
        /// <summary>
        /// The chained constructor runs first, so the collections and PaymentResponse exist before
        /// the XML setter loads into them.
        /// </summary>
        public POSRequest(string xml) : this()
        {
            XML = xml;
        }
        #endregion

        #region Methods ------------------
        /// <summary>
        /// Splits PFAVer on dots and parses the first part when every character in it is a digit. A
        /// blank version, a version with no dot, or a non-numeric first part gives 0. For "5.17.25"
        /// the parts are 5, 17 and 25, so this returns 5.
        /// </summary>
        private int GetPFAMajorVer()
        {
            //
            // Ex: (PFA_VER="5.17.25") 
            //
            if (string.IsNullOrWhiteSpace(PFAVer))
            {
                return 0;
            }

            string[] stageVersions = PFAVer.Split('.');
            // At least two parts are required even though only the first is parsed, so a bare "5"
            // has one part and reads as 0.
            if (stageVersions.Length < 2)
            {
                return 0;
            }
            else if (stageVersions[0].ToCharArray().All(d => char.IsDigit(d)))
            {
                return int.Parse(stageVersions[0]);
            }
            return 0;
        }
        /// <summary>
        /// Same checks as GetPFAMajorVer, applied to the second part. So "5.17.25" gives 17, and
        /// "5.x" gives 0 because x is not a digit.
        /// </summary>
        private int GetPFAMinorVer()
        {
            //
            // Ex: (PFA_VER="5.17.25") 
            //
            if (string.IsNullOrWhiteSpace(PFAVer))
            {
                return 0;
            }

            string[] stageVersions = PFAVer.Split('.');
            if (stageVersions.Length < 2)
            {
                return 0;
            }
            else if (stageVersions[1].ToCharArray().All(d => char.IsDigit(d)))
            {
                return int.Parse(stageVersions[1]);
            }
            return 0;
        }


        /// <summary>
        /// Builds the POSRequest element with TransactionCode always first, then each optional
        /// field only when it has a value, then checks and responses, and the extended block last.
        /// LoadXml finds elements by name, so this order matters only to readers of the text.
        /// </summary>
        internal string GetXml()
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

                      
            XmlNode node = xmlDoc[__XMLROOTNODENAME];
            // Written as the enum member name, for example PostPaymentToPOS rather than 4.
            node.AppendChild(xmlDoc.CreateElement("TransactionCode")).InnerText = TransactionCode.ToString();
            if (!string.IsNullOrWhiteSpace(Check))
            {
                node.AppendChild(xmlDoc.CreateElement("Check")).InnerText = Check;
            }
            if (Delivery)
            {
                node.AppendChild(xmlDoc.CreateElement("Delivery")).InnerText = Delivery.ToString();
            }
            if (!string.IsNullOrWhiteSpace(DriverNumber))
            {
                node.AppendChild(xmlDoc.CreateElement("DriverNumber")).InnerText = DriverNumber;
            }
            if (!string.IsNullOrWhiteSpace(PFAVer))
            {
                node.AppendChild(xmlDoc.CreateElement("PFAVer")).InnerText = PFAVer;
            }

            if (!string.IsNullOrWhiteSpace(Server))
            {
                node.AppendChild(xmlDoc.CreateElement("Server")).InnerText = Server;
            }

            if (!string.IsNullOrWhiteSpace(ServerSwipeId))
            {
                node.AppendChild(xmlDoc.CreateElement("ServerSwipeId")).InnerText = ServerSwipeId;
            }

            if (!string.IsNullOrWhiteSpace(Table))
            {
                node.AppendChild(xmlDoc.CreateElement("Table")).InnerText = Table;
            }
            // Dictionary keys are not written; each check carries its own Number element, from
            // which LoadXml rebuilds the key.
            if (Checks.Count > 0)
            {
                node.AppendChild(xmlDoc.CreateElement("Checks"));
                foreach (POSCheck posCheck in Checks.Values)
                {
                    // Appending to InnerXml re-parses the element's existing content together with
                    // the new Check element on each pass.
                    node["Checks"].InnerXml += posCheck.XML;
                }
            }
            if (!string.IsNullOrWhiteSpace(ErrorCode))
            {
				node.AppendChild(xmlDoc.CreateElement("ErrorCode")).InnerText = ErrorCode;
            }
            if (!string.IsNullOrWhiteSpace(Result))
            {
                node.AppendChild(xmlDoc.CreateElement("Result")).InnerText = Result;
            }
            // Only payment postings carry the single response, embedded as the inner content of a
            // PaymentResponse element.
            if (TransactionCode == TransactionCodes.PostPaymentToPOS && PaymentResponse != null)
			{
				node.AppendChild(xmlDoc.CreateElement("PaymentResponse")).InnerXml = PaymentResponse.SerializeResponse();
            }
            if (TransactionCode == TransactionCodes.PrintReceipt)
            {
                // The same width is written under two element names.
                node.AppendChild(xmlDoc.CreateElement("Width")).InnerText = PrintWidth.ToString();
                node.AppendChild(xmlDoc.CreateElement("PrintWidth")).InnerText = PrintWidth.ToString();
            }
			if (!string.IsNullOrWhiteSpace(TerminalSerialNumber))
			{ 
				node.AppendChild(xmlDoc.CreateElement("TerminalSerialNumber")).InnerText = TerminalSerialNumber;
			}
			// Each response is appended as serialized XML. LoadXml reads back the whole XML of
			// each child, root element included, as the single PaymentResponse is read.
			if (PaymentResponseCollection.Count > 0)
            {
                XmlNode paymentResponsesNode = node.AppendChild(xmlDoc.CreateElement("PaymentResponseCollection"));
                foreach (var paymentResponse in PaymentResponseCollection)
                {
                    paymentResponsesNode.InnerXml += paymentResponse.SerializeResponse();
                }
            }
            // The extended block is appended as a full ExtendedProperties element, which LoadXml
            // finds by name and hands back to ExtProperties.
            node.InnerXml += ExtendedProperties.Xml;

            // The document's InnerXml is the root element markup with no XML declaration.
            return xmlDoc.InnerXml;
        }


        /// <summary>
        /// Parses text whose root is POSRequest and copies each present, non-blank element into the
        /// matching property; an absent or blank element leaves its property unchanged. Any
        /// exception is swallowed, whether from malformed text, a duplicate check number or an
        /// unknown transaction code. Steps after the failure are skipped, while steps before it
        /// keep their effect.
        /// </summary>
        internal void LoadXml(string xml)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                xmlDoc.InnerXml = xml;
                // A different root means the text is not a request, so nothing is loaded.
                if (xmlDoc[__XMLROOTNODENAME] == null)
                {
                    return;
                }

                XmlNode posRequestNode = xmlDoc[__XMLROOTNODENAME];
                if (posRequestNode["Checks"] != null)
                {
                    foreach (XmlNode checkNode in posRequestNode["Checks"])
                    {
                        // Each child is passed whole, root included, because POSCheck.LoadXml
                        // requires a Check root. A child with another name yields a check with a
                        // blank number, which is skipped below.
                        POSCheck posCheck = new POSCheck(checkNode.OuterXml);
                        if (string.IsNullOrWhiteSpace(posCheck.number))
                        {
                            continue;
                        }
                        // Dictionary.Add throws when the number is already present, for example
                        // two Check elements both numbered 12. That ends the load here through the
                        // outer catch.
                        Checks.Add(posCheck.number, posCheck);
                    }
                }
                if (posRequestNode["Check"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Check"].InnerText))
                {
                    // Passing through the Check setter means a loaded "0" leaves the existing
                    // value in place.
                    Check = posRequestNode["Check"].InnerText;
                }
                if (posRequestNode["Delivery"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Delivery"].InnerText))
                {
                    bool delivery = false;
                    if (bool.TryParse(posRequestNode["Delivery"].InnerText, out delivery))
                    {
                        Delivery = delivery;
                    }
                }
                if (posRequestNode["DriverNumber"] != null && !string.IsNullOrWhiteSpace(posRequestNode["DriverNumber"].InnerText))
                {
                    DriverNumber = posRequestNode["DriverNumber"].InnerText;
                }
                if (posRequestNode["PFAVer"] != null && !string.IsNullOrWhiteSpace(posRequestNode["PFAVer"].InnerText))
                {
                    PFAVer = posRequestNode["PFAVer"].InnerText;
                }
                if (posRequestNode["ErrorCode"] != null && !string.IsNullOrWhiteSpace(posRequestNode["ErrorCode"].InnerText))
                {
                    ErrorCode = posRequestNode["ErrorCode"].InnerText;
                }
                if (posRequestNode["PaymentResponse"] != null && !string.IsNullOrWhiteSpace(posRequestNode["PaymentResponse"].InnerXml))
                {
                    // Read whatever the transaction code is, unlike GetXml, which writes it only
                    // for PostPaymentToPOS. The inner content is deserialized into the existing
                    // instance.
                    PaymentResponse.DeSerializeXMLResponse(posRequestNode["PaymentResponse"].InnerXml);
                }
                if (posRequestNode["Result"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Result"].InnerText))
                {
                    Result = posRequestNode["Result"].InnerText;
                }
                if (posRequestNode["Server"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Server"].InnerText))
                {
                    Server = posRequestNode["Server"].InnerText;
                }
                if (posRequestNode["ServerSwipeId"] != null && !string.IsNullOrWhiteSpace(posRequestNode["ServerSwipeId"].InnerText))
                {
                    ServerSwipeId = posRequestNode["ServerSwipeId"].InnerText;
                }
                if (posRequestNode["Table"] != null && !string.IsNullOrWhiteSpace(posRequestNode["Table"].InnerText))
                {
                    Table = posRequestNode["Table"].InnerText;
                }
                if (posRequestNode["TerminalSerialNumber"] != null && !string.IsNullOrWhiteSpace(posRequestNode["TerminalSerialNumber"].InnerText))
                {
                    TerminalSerialNumber = posRequestNode["TerminalSerialNumber"].InnerText;
                }
                if (posRequestNode["TransactionCode"] != null && !string.IsNullOrWhiteSpace(posRequestNode["TransactionCode"].InnerText))
                {
                    // Enum.Parse takes a member name such as PrintReceipt or a number such as 50.
                    // Unrecognised text throws, which leaves PaymentResponseCollection and
                    // ExtendedProperties unread.
                    TransactionCode = (TransactionCodes)Enum.Parse(typeof(TransactionCodes), posRequestNode["TransactionCode"].InnerText);
                }
                if (posRequestNode["PaymentResponseCollection"] != null)
                {
                    foreach (XmlNode xmlNode in posRequestNode["PaymentResponseCollection"].ChildNodes)
                    {
                        ZenbeVia.ProcessorResponseParam requestParam = new ZenbeVia.ProcessorResponseParam();
                        requestParam.DeSerializeXMLResponse(xmlNode.OuterXml);
                        PaymentResponseCollection.Add(requestParam);
                    }
                }
                if (posRequestNode["ExtendedProperties"] != null)
                {
                    // OuterXml is passed because ExtProperties.LoadXml expects ExtendedProperties
                    // as its root element.
                    ExtendedProperties.Xml = posRequestNode["ExtendedProperties"].OuterXml;
                }
            }
            catch (Exception ) { }
        }
        #endregion
    }



    /// <summary>
    /// One check with its amount, payments, and table and server details, converted to and from a
    /// Check XML element. The balance and paid state are computed from the amount and the payments
    /// list on each read.
    /// </summary>
    public class POSCheck
    {
        #region Constants ----------------
        public const string __XMLROOTNODENAME = "Check";
        #endregion

        #region Properties ---------------
        
        /// <summary>
        /// Derived on every read by GetBalance, not stored.
        /// </summary>
        public int balance
        {
            get { return GetBalance(); }
        }
        private int _balance = 0;
        private int _checkAmount = 0;
        public int amount
        {
            get { return _checkAmount; }
            set
            {
                // The setter also seeds _balance while it is still zero. LoadXml writes
                // _checkAmount directly and so skips this step.
                _checkAmount = value;
                if (_balance == 0) { _balance = value; }
            }
        }
        public string employee { get; set; }  //Name
        public string employeeId { get; set; }  //Id
        public string employeeName { get; set; }  //Name
        public string label { get; set; }       //empty
        public string number { get; set; }      //Check Number
        public bool hasServerNumber
        {
            // False for null, empty, whitespace or the text "0", matching the rule POSRequest
            // applies to Server and Table.
            get { return (!string.IsNullOrWhiteSpace(server) && server != "0"); }
        }
        public bool hasTableNumber
        {
            get { return (!string.IsNullOrWhiteSpace(tableNumber) && tableNumber != "0"); }
        }
        public bool isPaid
        {
            get { return GetIsPaid(); }
        }
        public bool IsRefund { get; set; }
        public bool isSplit
        {
            // Any positive splitNumber counts as split; 0 and negative values do not.
            get { return splitNumber > 0; }
        }
        /// <summary>
        /// Payment amounts applied to this check. GetXml writes them as one comma-separated list,
        /// and GetBalance sums them.
        /// </summary>
        public List<int> payments { get; set; }
        /// <summary>
        /// Opaque strings, each written as the text of its own Payment element. XmlDocument escapes
        /// markup characters in the text, so the strings read back unchanged.
        /// </summary>
        public List<string> paymentsAppliedJson { get; set; } = new List<string>();
        public string receipt { get; set; }
        public int seat { get; set; }
        public string revenueCenter { get; set; }
        public string server { get; set; }      //Employee
        public string servicingTerminalId { get; set; }
        public int splitNumber { get; set; }
        /// <summary>
        /// Not included in GetXml or LoadXml.
        /// </summary>
        public List<POSCheckPayment> CheckPayments { get; set; } = new List<POSCheckPayment>();
        public string tableLabel { get; set; }
        public string tableNumber { get; set; }
        private int _taxAmount = 0;
        /// <summary>
        /// Written only when positive, so zero or a negative value is dropped and reads back as 0.
        /// TipAmount follows the same rule.
        /// </summary>
        public int taxAmount         //New Field in 5.23
        {
            get { return _taxAmount; }
            set { _taxAmount = value; }
        }
        private int _tipAmount = 0;
        public int tipAmount    //New Field in 5.23
        {
            get { return _tipAmount; }
            set { _tipAmount = value; }
        }
        private bool _tipMandatory = false;
        public bool tipMandatory //New Field in 5.23
        {
            get { return _tipMandatory; }
            set { _tipMandatory = value; }
        }

        public string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }
        #endregion

        #region Constructors -------------
        /// <summary>
        /// Assigning amount through its setter also leaves _balance at 0. The employee fields,
        /// revenueCenter and seat keep their type defaults.
        /// </summary>
        public POSCheck()
        {
            amount = 0;
            label = string.Empty;
            number = string.Empty;
            payments = new List<int>();
            receipt = string.Empty;
            server = string.Empty;
            servicingTerminalId = string.Empty;
            splitNumber = 0;
            tableLabel = string.Empty;
            tableNumber = string.Empty;
            taxAmount = 0;
            tipAmount = 0;
            tipMandatory = false;

        }
        /// <summary>
        /// Fields start at the constructor defaults and are then overwritten from the parsed XML.
        /// Malformed text throws out of this constructor, because the check's LoadXml has no catch.
        /// </summary>
        public POSCheck(string xml) : this()
        {
            XML = xml;
        }
        #endregion

        #region Methods ------------------
        /// <summary>
        /// Records the amount, and balance and isPaid reflect it on their next read. Repeated
        /// amounts are all kept, so applying 500 twice counts as 1000.
        /// </summary>
        public void ApplyPayment(int amount)
        {
            payments.Add(amount);
        }

        /// <summary>
        /// For a positive amount the payments are subtracted: 1000 with payments of 400 and 600
        /// gives 0. For zero or a negative amount they are added: -500 with a payment of 200 gives
        /// -300. An empty payments list sums to 0, so the balance then equals the amount.
        /// </summary>
        private int GetBalance()
        {
            if (amount > 0)
            {
                return amount - payments.Sum();
            }

			return amount + payments.Sum();
        }


        /// <summary>
        /// Amount, Number, IsRefund, ServerNumber, SplitNumber, TableNumber and Seat are always
        /// written, even when blank or zero. The rest appear only when non-blank, positive or true.
        /// The employee field, servicingTerminalId and CheckPayments are never written.
        /// </summary>
        private string GetXml()
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Amount")).InnerText = amount.ToString();
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Number")).InnerText = number;
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("IsRefund")).InnerText = IsRefund.ToString();
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("ServerNumber")).InnerText = server;
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("SplitNumber")).InnerText = splitNumber.ToString();
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TableNumber")).InnerText = tableNumber;
            xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Seat")).InnerText = seat.ToString();
            if (!string.IsNullOrWhiteSpace(employeeId))  //employee
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("EmployeeId")).InnerText = employeeId;
            }
            if (!string.IsNullOrWhiteSpace(employeeName))  //employee
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("EmployeeName")).InnerText = employeeName;
            }
            if (!string.IsNullOrWhiteSpace(label))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Label")).InnerText = label;
            }
            if (!string.IsNullOrWhiteSpace(receipt))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Receipt")).InnerText = receipt;
            }
            if (!string.IsNullOrWhiteSpace(revenueCenter))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("RevenueCenter")).InnerText = revenueCenter;
            }
            if (!string.IsNullOrWhiteSpace(tableLabel))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TableLabel")).InnerText = tableLabel;
            }
            if (taxAmount > 0)
            {
				xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TaxAmount")).InnerText = taxAmount.ToString();
            }
            if (tipAmount > 0)
            {
				xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TipAmount")).InnerText = tipAmount.ToString();
            }
            if (tipMandatory)
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("TipMandatory")).InnerText = tipMandatory.ToString();
            }
            if (payments.Count > 0)
            {
                // Payments of 400 and 600 become the text "400,600", which LoadXml splits back
                // into the list.
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Payments")).InnerText = string.Join(",", payments.Select(x => x.ToString()));
            }
            if (paymentsAppliedJson.Count > 0)
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("PaymentsAppliedJson"));
                foreach (string json in paymentsAppliedJson)
                {
                    XmlElement xmlJsonElement = xmlDoc.CreateElement("Payment");
                    xmlJsonElement.InnerText = json;
                    xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"].AppendChild(xmlJsonElement);
                }
            }
            return xmlDoc.InnerXml;
        }


        /// <summary>
        /// Paid when the balance is zero or below, so an overpaid check with a balance of -100
        /// counts as paid.
        /// </summary>
        private bool GetIsPaid()
        {
            return balance <= 0;
        }

        /// <summary>
        /// Requires a Check root and returns with nothing changed otherwise. Malformed XML, a
        /// non-boolean IsRefund or a non-numeric SplitNumber throws, since this method has no
        /// catch.
        /// </summary>
        private void LoadXml(string xml)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            xmlDoc.InnerXml = xml;
            if (xmlDoc[__XMLROOTNODENAME] == null)
            {
                return;
            }
            if (xmlDoc[__XMLROOTNODENAME]["Amount"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Amount"].InnerText))
            {
                // Parsed straight into the backing field, bypassing the amount setter. If parsing
                // fails, TryParse sets the field to 0.
                int.TryParse(xmlDoc[__XMLROOTNODENAME]["Amount"].InnerText, out _checkAmount);
            }
            if (xmlDoc[__XMLROOTNODENAME]["EmployeeId"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["EmployeeId"].InnerText))
            {
                employeeId = xmlDoc[__XMLROOTNODENAME]["EmployeeId"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["EmployeeName"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["EmployeeName"].InnerText))
            {
                employeeName = xmlDoc[__XMLROOTNODENAME]["EmployeeName"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["IsRefund"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["IsRefund"].InnerText))
            {
                IsRefund = bool.Parse(xmlDoc[__XMLROOTNODENAME]["IsRefund"].InnerText);
            }
            if (xmlDoc[__XMLROOTNODENAME]["Label"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Label"].InnerText))
            {
                label = xmlDoc[__XMLROOTNODENAME]["Label"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["Number"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Number"].InnerText))
            {
                number = xmlDoc[__XMLROOTNODENAME]["Number"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["Receipt"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Receipt"].InnerText))
            {
                receipt = xmlDoc[__XMLROOTNODENAME]["Receipt"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["RevenueCenter"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["RevenueCenter"].InnerText))
            {
                revenueCenter = xmlDoc[__XMLROOTNODENAME]["RevenueCenter"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["Seat"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["Seat"].InnerText))
            {
                int result;
                // A temporary keeps the old seat when the text is not a number, unlike Amount,
                // TaxAmount and TipAmount, which drop to 0.
                if (int.TryParse(xmlDoc[__XMLROOTNODENAME]["Seat"].InnerText, out result))
                {
                    seat = result;
                }
            }
            if (xmlDoc[__XMLROOTNODENAME]["ServerNumber"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["ServerNumber"].InnerText))
            {
                server = xmlDoc[__XMLROOTNODENAME]["ServerNumber"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["SplitNumber"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["SplitNumber"].InnerText))
            {
                splitNumber = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME]["SplitNumber"].InnerText);
            }
            if (xmlDoc[__XMLROOTNODENAME]["TableLabel"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TableLabel"].InnerText))
            {
                tableLabel = xmlDoc[__XMLROOTNODENAME]["TableLabel"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["TableNumber"] != null && !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TableNumber"].InnerText))
            {
                tableNumber = xmlDoc[__XMLROOTNODENAME]["TableNumber"].InnerText;
            }
            if (xmlDoc[__XMLROOTNODENAME]["TaxAmount"] != null && 
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TaxAmount"].InnerText))
            {
                int.TryParse(xmlDoc[__XMLROOTNODENAME]["TaxAmount"].InnerText, out _taxAmount);
            }
            if (xmlDoc[__XMLROOTNODENAME]["TipAmount"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TipAmount"].InnerText))
            {
                int.TryParse(xmlDoc[__XMLROOTNODENAME]["TipAmount"].InnerText, out _tipAmount);
            }
            if (xmlDoc[__XMLROOTNODENAME]["TipMandatory"] != null &&
                !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME]["TipMandatory"].InnerText))
            {
                // Any text other than true or false sets tipMandatory to false.
                bool.TryParse(xmlDoc[__XMLROOTNODENAME]["TipMandatory"].InnerText, out _tipMandatory);
            }
            if (xmlDoc[__XMLROOTNODENAME]["Payments"] != null)
            {
                // Empty entries are dropped and non-numeric ones skipped, so "400,,abc,600" adds
                // 400 and 600. Amounts are appended to the existing list, so loading the same text
                // twice into one check counts each payment twice.
                foreach (string paymentAmountText in xmlDoc[__XMLROOTNODENAME]["Payments"].InnerText.Split(new string[] { "," }, 
                    StringSplitOptions.RemoveEmptyEntries))
                {
                    int paymentAmount = 0;
                    if (int.TryParse(paymentAmountText, out paymentAmount))
                    {
                        payments.Add(paymentAmount);
                    }
                }
            }
            if (xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"] != null)
            {
                foreach (XmlNode xmlChild in xmlDoc[__XMLROOTNODENAME]["PaymentsAppliedJson"].ChildNodes)
                {
                    // Each child's text becomes one entry, in document order.
                    paymentsAppliedJson.Add(xmlChild.InnerText);
                }
            }
        }
        #endregion
    }

    // CHECK PAYMENT
    public class POSCheckPayment
    {
        #region Constructors -----------
        /// <summary>
        /// A plain holder whose properties start at their type defaults. Nothing in this code
        /// serializes it.
        /// </summary>
        public POSCheckPayment()
        {
        }
        #endregion

        #region Properties -------------
        public int Amount
        {
            get; set;
        }

        public int Tip
        {
            get; set;
        }
        public string ReferenceNumber
        {
            get; set;
        }
        public string AuthCode
        {
            get; set;
        }
		#endregion
	}



}
