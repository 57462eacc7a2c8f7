/*
 * Builds and parses the XML messages this program exchanges. Each message is a UNIO root element
 * that carries an action code, a result code, routing fields such as terminal, table and check,
 * and the detail section that the action selects. Every nested detail class follows one pattern.
 * Reading its XML property builds a fresh XmlDocument. Assigning the property parses the string
 * into the instance's properties. Parents splice child XML in by appending to InnerXml, and when
 * reading they pass each child element's OuterXml back down. Loading merges into the current
 * instance: a scalar is overwritten only when its element is present, and collections are appended
 * to. Parse errors escape the top-level loader, while the nested loaders swallow theirs. Static
 * properties hand out ready-made request and response messages, a new instance on every read.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

#endregion

namespace ca.renvolia.UNIO
{

    /// <summary>
    /// Top-level message. Members used here but not declared here, such as AppId, Version,
    /// UNIOLoggingIP, UNIOLoggingPort and the TerminalIP and TerminalSerialNumber members, come
    /// from UNIOMessageBase. This class overrides that base's XML property, so reading XML
    /// serializes and assigning it parses.
    /// </summary>
    public class UNIOMessage : UNIOMessageBase, IDisposable
    {
        #region Public Constants

        /// <summary>
        /// Name of the root element. GetXml builds the document under it, LoadXml looks it up, and
        /// IsMessageType builds its opening and closing tags from it. XML names are case-sensitive,
        /// so any change here changes what a peer must send.
        /// </summary>
        public const string __XMLROOTNODENAME = "UNIO";

        #endregion

        #region Public Enumerations

        /// <summary>
        /// Written into ACTION as its integer value and cast straight back on load, so these
        /// numbers are what travels on the wire. A number from a peer that matches no member still
        /// casts without error. GetXml uses the action to decide which detail section to append.
        /// </summary>
        public enum ACTIONTYPES
        {
            /// <summary>
            /// The field behind Action is never initialised, so a new message starts at 0, which is
            /// this member and None alike.
            /// </summary>
            Undefined = 0,
            None = Undefined,

            AppConfiguration = 1,               // Configure application server.
            /// <summary>
            /// No detail section is tied to this action, so only the common fields are serialized
            /// with it.
            /// </summary>
            StartAppServiceRequest = 2,
            AnnounceRequestPending = 3,         // Announce something is being requested.
            GetRequestPending = 4,
            OptionRequest = 5,                  // Provide options for more work.

            /// <summary>
            /// Both menu actions make GetXml append the MENU section from MenuRequest.
            /// </summary>
            MenuDisplay = 10,
            MenuSelection = 11,

            /// <summary>
            /// Both input actions make GetXml append the INPUT section from InputRequest.
            /// </summary>
            InputRequest = 20,
            InputResponse = 21,

            /// <summary>
            /// Makes GetXml append the PRINT section from PrintRequest.
            /// </summary>
            Print = 30,

            /// <summary>
            /// Makes GetXml append the DISPLAY section from DisplayRequest.
            /// </summary>
            Display = 40,

            /// <summary>
            /// PaymentRequest, PaymentResponse and SplitPayment, together with CONFIGURATION, make
            /// GetXml append the Transaction section.
            /// </summary>
            PaymentRequest = 50,
            PaymentResponse = 51,
            SplitPayment = 55,

            /// <summary>
            /// The barcode actions have no detail section, so any data has to travel in common
            /// fields such as ResponseValue or FormResults.
            /// </summary>
            BarcodeScan = 60,
            BarcodeScanResponse = 61,

            PrintReceipt = 70,                  // Asks the third party app to print the payment processor receipt
            GetReceipt = 71,                    // Asks the third party app to deliver the payment processor receipt to the client

            /// <summary>
            /// REQUEST_STARTTRANSACTION sends this action together with a freshly generated TaskId.
            /// </summary>
            StartTablePayTrans = 98,            // Announces a TablePay transaction is starting on the local network
            CancelTablePayTrans = 99,           // Announces the cancellation of a TablePay transaction

            #region Table Pay Constants

            /// <summary>
            /// RESPONSE_TRANSCOMPLETE sends this action with WaitForResponse turned off.
            /// </summary>
            TransComplete = 100,

            #endregion

            #region Execute Intent Constants

            /// <summary>
            /// Specify the intent to be consumed.
            /// </summary>
            ExecuteRequest = 200,

            /// <summary>
            /// Confirm execution of the specified intent.
            /// </summary>
            ExecuteResponse = 201,

            #endregion


            // These last two are hard coded and should never be changed.  They are used to tell the status of a device.
            CONFIGURATION = 990,
            /// <summary>
            /// RESPONSE_RESET sends this value. The CONFIGURATION value above also makes GetXml
            /// append the Transaction section.
            /// </summary>
            RESET = 999
        }

        /// <summary>
        /// Bit flags, so values combine with the | operator, and every FORMAT or FORMATTING element
        /// stores the combined integer. For example, BOLD | ALIGNCENTER is 1024 + 4 = 1028 and is
        /// written as "1028", which the loaders cast straight back. Nothing in the code stops two
        /// alignment flags from being combined.
        /// </summary>
        [FlagsAttribute]
        public enum Formatting : int
        {
            /// <summary>
            /// Default formatting
            /// </summary>
            NONE = 0,

            #region Alignment Flags

            /// <summary>
            /// Align Left
            /// </summary>
            ALIGNLEFT = 1,

            /// <summary>
            /// Align Right
            /// </summary>
            ALIGNRIGHT = 2,

            /// <summary>
            /// Align Center
            /// </summary>
            ALIGNCENTER = 4,

            /// <summary>
            /// Align Justify
            /// </summary>
            ALIGNJUSTIFY = 8,

            #endregion

            #region General Formatting

            /// <summary>
            /// Bold Message
            /// </summary>
            BOLD = 1024,    // 0x0400

            /// <summary>
            /// Underline Message
            /// </summary>
            UNDERLINE = 2048,   // 0x0800

            /// <summary>
            /// Italic Message
            /// </summary>
            ITALIC = 4096,  // 0x1000

            #endregion

            #region Font Size Options

            /// <summary>
            /// Extra Small Text
            /// </summary>
            FONT_XSMALL = 16384,    // 0x4000

            /// <summary>
            /// Small Text
            /// </summary>
            FONT_SMALL = 32768, // 0x8000

            /// <summary>
            /// Large Text
            /// </summary>
            FONT_LARGE = 65536, // 0x10000

            /// <summary>
            /// Extra Large Text
            /// </summary>
            FONT_XLARGE = 131072    // 0x20000

            #endregion
        }

        /// <summary>
        /// Unknown is 0, so a Paragraph whose DisplayType is never set reports Unknown.
        /// </summary>
        public enum MEDIATYPES
        {
            Unknown,
            Image,
            Audio,
            Video,
        }

        /// <summary>
        /// Written as an integer in RESULTTYPE on every message. The backing field starts at 0, so
        /// a message that never sets a result serializes as OK.
        /// </summary>
        public enum ResultTypes
        {
            /// <summary>
            /// The Action was processed wit success, examine the response.
            /// </summary>
            OK = 0,
            /// <summary>
            /// TRUE is an alias of OK. Both are 0 and cannot be told apart once cast from the wire.
            /// </summary>
            TRUE = OK,

            /// <summary>
            /// The Action indicated a canceled request.
            /// </summary>
            CANCEL = 1,

            /// <summary>
            /// The Terminal is in a mode or state that prevents execution of the action.
            /// </summary>
            INUSE = 2,

            /// <summary>
            /// An error occured and the transaction ended in an unexpected state.
            /// </summary>
            ERROR = 3,

            /// <summary>
            /// The transaction was not possible (e.g. no terminal in use, invalid responses, etc.)
            /// </summary>
            INVALID = 4,

            /// <summary>
            /// Indicates that a pos error occured while processing the task.
            /// </summary>
            POSERROR = 99
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Changing the action changes only which detail section GetXml emits. The detail objects
        /// keep their content, so switching back re-emits what they held.
        /// </summary>
        public ACTIONTYPES Action
        {
            get { return _actionType; }
            set { _actionType = value; }
        }

        /// <summary>
        /// Serialized only when at least one application id is present, so an empty dictionary adds
        /// nothing to the message.
        /// </summary>
        public ApplicationsDetail Applications
        {
            get { return _applications; }
            set { _applications = value; }
        }

        /// <summary>
        /// Emitted as CHECK only when non-empty. On load it is overwritten only if a CHECK element
        /// exists.
        /// </summary>
        public string Check
        {
            get { return _check; }
            set { _check = value; }
        }

        /// <summary>
        /// The default language to be used in prompts, etc.
        /// English will be used by default if none is supplied.
        /// </summary>
        public string DefaultLanguage
        {
            get { return _defaultLanguage; }
            // Normalises to trimmed lower case, so " EN " is stored as "en". Passing null throws
            // NullReferenceException. GetXml writes DEFAULTLANGUAGE on every message.
            set { _defaultLanguage = value.Trim().ToLower(); }
        }

        /// <summary>
        /// Serialized only when Action is Display. LoadXml reads a DISPLAY element whatever the
        /// action.
        /// </summary>
        public DisplayDetail DisplayRequest
        {
            get { return _display; }
            set { _display = value; }
        }

        /// <summary>
        /// Serialized only when Action is ExecuteRequest. It is read back from an EXECUTE element.
        /// </summary>
        public ExecuteDetail ExecuteRequest
        {
            get { return _execute; }
            set { _execute = value; }
        }

        /// <summary>
        /// Each key becomes an element name under FORMRESULTS and each value its trimmed text. Keys
        /// must therefore be valid XML names, and a null value throws when the message is
        /// serialized.
        /// </summary>
        public List<KeyValuePair<string, string>> FormResults
        {
            get { return _formResults; }
            set { _formResults = value; }
        }

        public InputDetail InputRequest
        {
            get { return _inputRequest; }
            set { _inputRequest = value; }
        }

        /// <summary>
        /// True when AppId is non-blank and, ignoring case, differs from the text form of
        /// Guid.Empty. A blank or empty-GUID AppId means the message is not tied to an application.
        /// </summary>
        public bool IsAppRequestResponse
        {
            get { return !string.IsNullOrWhiteSpace(AppId) && !AppId.Equals(Guid.Empty.ToString(), StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Holds raw XML markup that GetXml splices into the root unchanged. LoadXml stores the
        /// whole LAYOUT element, wrapper included, so the value round-trips as one element.
        /// </summary>
        public string Layout
        {
            get { return _layout; }
            set { _layout = value; }
        }

        /// <summary>
        /// Serialized for MenuDisplay and MenuSelection only. It is read back from a MENU element.
        /// </summary>
        public MenuDetail MenuRequest
        {
            get { return _menuRequest; }
            set { _menuRequest = value; }
        }

        public bool OptionSelected
        {
            // Uses IsNullOrWhiteSpace while GetXml tests OptionSelection with IsNullOrEmpty. A
            // selection of "  " therefore reports false here, yet is still emitted as
            // OPTIONSELECTION.
            get { return !string.IsNullOrWhiteSpace(OptionSelection); }
        }

        public string OptionSelection
        {
            get { return _optionSelection; }
            set { _optionSelection = value; }
        }

        /// <summary>
        /// Serialized only when Action is Print. It is read back from a PRINT element.
        /// </summary>
        public PrintDetail PrintRequest
        {
            get { return _printRequest; }
            set { _printRequest = value; }
        }

        /// <summary>
        /// Written as PRINTATTERMINAL only when true. When the element is missing, loading leaves
        /// the current value, false on a new message.
        /// </summary>
        public bool PrintAtTerminal
        {
            get { return _printAtTerminal; }
            set { _printAtTerminal = value; }
        }

        /// <summary>
        /// Appended as a PRINTJOBS element whenever it holds at least one job, whatever the action.
        /// </summary>
        public PrintJobsDetail PrintJobs
        {
            get { return _printJobs; }
            set { _printJobs = value; }
        }

        /// <summary>
        /// Written as PURCHASEASAUTH only when true, with the same absent-means-unchanged rule on
        /// load as PrintAtTerminal.
        /// </summary>
        public bool PurchaseAsAuth
        {
            get { return _purchaseAsAuth; }
            set { _purchaseAsAuth = value; }
        }

        /// <summary>
        /// Each string becomes a RECEIPT element under RECEIPTS. Loading appends to this list
        /// instead of replacing it.
        /// </summary>
        public List<string> Receipts
        {
            get { return _receipts; }
            set { _receipts = value; }
        }

        /// <summary>
        /// Emitted as REGISTERID only when non-empty.
        /// </summary>
        public string RegisterId
        {
            get { return _registerId; }
            set { _registerId = value; }
        }

        public string ResponseValue
        {
            get { return _responseValue; }
            // Stored trimmed. Null throws NullReferenceException. GetXml skips the value when it
            // is blank.
            set { _responseValue = value.Trim(); }
        }

        /// <summary>
        /// Backed by an int cast, so the value read from RESULTTYPE may fall outside the named
        /// members.
        /// </summary>
        public ResultTypes ResultType
        {
            get { return _resultType; }
            set { _resultType = value; }
        }

        /// <summary>
        /// Emitted as SERVER only when non-empty.
        /// </summary>
        public string Server
        {
            get { return _server; }
            set { _server = value; }
        }

        /// <summary>
        /// Emitted as TABLE only when non-empty.
        /// </summary>
        public string Table
        {
            get { return _table; }
            set { _table = value; }
        }

        /// <summary>
        /// Starts as Guid.Empty. REQUEST_STARTTRANSACTION assigns a new Guid on each read of that
        /// property.
        /// </summary>
        public Guid TaskId
        {
            get { return _taskId; }
            set { _taskId = value; }
        }

        public string TerminalId
        {
            get { return _terminalId; }
            // Stored trimmed. Null throws NullReferenceException. Emitted as TERMINALID only when
            // non-empty.
            set { _terminalId = value.Trim(); }
        }

        /// <summary>
        /// Serialized for PaymentRequest, PaymentResponse, SplitPayment and CONFIGURATION. It is
        /// read back from an element named exactly "Transaction".
        /// </summary>
        public TransactionDetail TransactionRequest
        {
            get { return _transaction; }
            set { _transaction = value; }
        }

        /// <summary>
        /// Serialized only when it has paragraphs. Its MESSAGE element is nested inside a
        /// USERMESSAGE wrapper, and LoadXml unwraps it with InnerXml.
        /// </summary>
        public MessageDetail UserMessage
        {
            get { return _userMessage; }
            set { _userMessage = value; }
        }

        /// <summary>
        /// Defaults to true and is written on every message as "True" or "False".
        /// </summary>
        public bool WaitForResponse
        {
            get { return _waitForResponse; }
            set { _waitForResponse = value; }
        }

        /// <summary>
        /// Reading builds a new XML string each time. Assigning merges the parsed values into this
        /// instance rather than resetting it first.
        /// </summary>
        public override string XML
        {
            get { return GetXml(); }
            set { LoadXml(value); }
        }

        #endregion

        #region Private Fields

        /// <summary>
        /// Left uninitialised, so it starts at 0 (Undefined).
        /// </summary>
        private ACTIONTYPES _actionType;

        /// <summary>
        /// All detail objects are created up front so GetXml and LoadXml can reach into them
        /// without null checks.
        /// </summary>
        private ApplicationsDetail _applications = new ApplicationsDetail();

        private string _check = string.Empty;

        /// <summary>
        /// Assigned directly, bypassing the normalising setter, and already in the lower-case form
        /// that the setter produces.
        /// </summary>
        private string _defaultLanguage = "en";

        private DisplayDetail _display = new DisplayDetail();

        private ExecuteDetail _execute = new ExecuteDetail();

        /// <summary>
        /// Loading adds to this list, so loading a message twice into the same instance repeats its
        /// form results.
        /// </summary>
        private List<KeyValuePair<string, string>> _formResults = new List<KeyValuePair<string, string>>();

        private InputDetail _inputRequest = new InputDetail();

        private string _layout = string.Empty;

        private MenuDetail _menuRequest = new MenuDetail();

        private string _optionSelection = string.Empty;

        private bool _printAtTerminal = false;

        private PrintDetail _printRequest = new PrintDetail();

        private PrintJobsDetail _printJobs = new PrintJobsDetail();

        private bool _purchaseAsAuth = false;

        /// <summary>
        /// Like FormResults, loading adds to this list rather than replacing it.
        /// </summary>
        private List<string> _receipts = new List<string>();

        private string _registerId = string.Empty;

        /// <summary>
        /// 0 is ResultTypes.OK.
        /// </summary>
        private ResultTypes _resultType = 0;

        private string _responseValue = string.Empty;

        private string _server = string.Empty;

        private string _table = string.Empty;

        private Guid _taskId = Guid.Empty;

        private string _terminalId = string.Empty;

        private TransactionDetail _transaction = new TransactionDetail();

        private MessageDetail _userMessage = new MessageDetail();

        /// <summary>
        /// Messages expect a reply unless a sender turns this off, as RESPONSE_TRANSCOMPLETE does.
        /// </summary>
        private bool _waitForResponse = true;

        #endregion

        #region Constructors

        /// <summary>
        /// Provides a new instance of the Message class.
        /// </summary>
        public UNIOMessage()
        {
        }

        /// <summary>
        /// Provides a new instance of the Message class which is loaded with
        /// the specified XML data.
        /// </summary>
        /// <param name="xml"></param>
        public UNIOMessage(string xml)
            : this()
        {
            // Malformed XML or an unparsable numeric or boolean field escapes from this
            // constructor, because the top-level LoadXml rethrows.
            LoadXml(xml);
        }

        /// <summary>
        /// Only the finalizer path calls Dispose(false), which merely marks the instance disposed,
        /// since the class holds no unmanaged resources.
        /// </summary>
        ~UNIOMessage()
        {
            Dispose(false);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// A cheap text test that never parses. It needs the string to start with the root tag,
        /// either closed or followed by a space for attributes, and to end with the closing tag.
        /// </summary>
        public static bool IsMessageType(string message)
        {
            // Null or empty input falls through to false.
            if (!string.IsNullOrEmpty(message))
            {
                // "<UNIO><ACTION>1</ACTION></UNIO>" passes. Leading whitespace, an XML
                // declaration, a self-closing root or "<UNIOX>" all fail. Trailing whitespace also
                // fails the EndsWith test.
                if (message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) || message.StartsWith(string.Format("<{0} ", __XMLROOTNODENAME)))
                    return message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME));
            }

            // Reached for empty input or for any string that does not start with the root tag.
            return false;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Builds a new document on every call. Elements appear in the order of the steps below,
        /// and an optional element is left out entirely rather than written empty.
        /// </summary>
        private string GetXml()
        {
            XmlDocument doc = new XmlDocument();
            // The root must exist before any step below, because every step reaches it through the
            // doc[name] indexer.
            doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
            
            // APPID is written only for a non-blank AppId and is forced to upper case.
            if (!string.IsNullOrWhiteSpace(AppId))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("APPID"));
                doc[__XMLROOTNODENAME]["APPID"].InnerText = AppId.ToString().ToUpper();
            }

            // The logging address is optional, but the port is always written, even when it is 0.
            if (!string.IsNullOrWhiteSpace(UNIOLoggingIP))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("UNIOLOGGINGIP"));
                doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"].InnerText = UNIOLoggingIP.ToString();
            }
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("UNIOLOGGINGPORT"));
            doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"].InnerText = UNIOLoggingPort.ToString();

            // VERSION is always written, so a reader can always find it.
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VERSION"));
            doc[__XMLROOTNODENAME]["VERSION"].InnerText = Version.ToString();
            
            // AppendChild returns the new element, so its text can be set in the same statement.
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DEFAULTLANGUAGE")).InnerText = DefaultLanguage;

            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ACTION"));
            // The action travels as its integer value, for example "50" for PaymentRequest.
            doc[__XMLROOTNODENAME]["ACTION"].InnerText = ((int)Action).ToString();

            // Appending to InnerXml turns the existing children back into text, adds the fragment
            // and reparses everything. Earlier elements stay reachable by name, but a malformed
            // fragment throws XmlException out of GetXml.
            if (Applications.HasApplications)
                doc[__XMLROOTNODENAME].InnerXml += Applications.XML;

            if (!string.IsNullOrEmpty(Check))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CHECK"));
                doc[__XMLROOTNODENAME]["CHECK"].InnerText = Check;
            }

            // Layout is spliced in verbatim, so it must be a well-formed fragment, normally the
            // LAYOUT element captured by LoadXml.
            if (!string.IsNullOrWhiteSpace(Layout))
            {
                doc[__XMLROOTNODENAME].InnerXml += Layout;
            }

            // Uses IsNullOrEmpty, so a whitespace-only selection is still written.
            if (!string.IsNullOrEmpty(OptionSelection))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("OPTIONSELECTION"));
                doc[__XMLROOTNODENAME]["OPTIONSELECTION"].InnerText = OptionSelection;
            }

            // CreateElement rejects keys that are not valid XML names, such as "2nd" or "my key",
            // by throwing XmlException.
            if (FormResults.Count > 0)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMRESULTS"));
                foreach (KeyValuePair<string, string> result in FormResults)
                    doc[__XMLROOTNODENAME]["FORMRESULTS"].AppendChild(doc.CreateElement(result.Key)).InnerText = result.Value.Trim();
            }

            // Written only when true, so the text is always "True".
            if (PrintAtTerminal)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTATTERMINAL"));
                doc[__XMLROOTNODENAME]["PRINTATTERMINAL"].InnerText = PrintAtTerminal.ToString();
            }

            // Appended only when at least one print job exists.
            if (PrintJobs.Count > 0)
                doc[__XMLROOTNODENAME].InnerXml += PrintJobs.XML;

            // Written only when true, so the text is always "True".
            if (PurchaseAsAuth)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PURCHASEASAUTH"));
                doc[__XMLROOTNODENAME]["PURCHASEASAUTH"].InnerText = PurchaseAsAuth.ToString();
            }

            // Writes one RECEIPT element per string, in list order.
            if (Receipts.Count > 0)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RECEIPTS"));
                foreach (string receipt in Receipts)
                {
                    XmlNode node = doc.CreateElement("RECEIPT");
                    node.InnerText = receipt;
                    doc[__XMLROOTNODENAME]["RECEIPTS"].AppendChild(node);
                }
            }

            if (!string.IsNullOrEmpty(RegisterId))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("REGISTERID"));
                doc[__XMLROOTNODENAME]["REGISTERID"].InnerText = RegisterId;
            }

            // Blank values are skipped. The ResponseValue setter has already trimmed the text.
            if (!string.IsNullOrWhiteSpace(ResponseValue))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RESPONSEVALUE"));
                doc[__XMLROOTNODENAME]["RESPONSEVALUE"].InnerText = ResponseValue;
            }

            // RESULTTYPE is always written, so a fresh message reports OK as "0".
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RESULTTYPE"));
            doc[__XMLROOTNODENAME]["RESULTTYPE"].InnerText = ((int)ResultType).ToString();

            // The terminal address comes from the base class and is written only when non-blank.
            if (!string.IsNullOrWhiteSpace(TerminalIPAddress))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALIP"));
                doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText = TerminalIPAddress;
            }

            if (!string.IsNullOrEmpty(Server))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SERVER"));
                doc[__XMLROOTNODENAME]["SERVER"].InnerText = Server;
            }

            if (!string.IsNullOrEmpty(Table))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TABLE"));
                doc[__XMLROOTNODENAME]["TABLE"].InnerText = Table;
            }

            if (!string.IsNullOrEmpty(TerminalId))
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALID"));
                doc[__XMLROOTNODENAME]["TERMINALID"].InnerText = TerminalId;
            }

            // A port of 0 or below is treated as unset and left out.
            if (TerminalIPPort > 0)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALPORT"));
                doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = TerminalIPPort.ToString();
            }

            // The serial number is written only when non-blank.
            if (!string.IsNullOrWhiteSpace(TerminalSerialNumber))
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALSERIALNUMBER")).InnerText = TerminalSerialNumber;

            // The USERMESSAGE wrapper receives the complete MESSAGE element as its inner XML,
            // giving USERMESSAGE, then MESSAGE, then the paragraphs.
            if (UserMessage.Paragraphs.Count > 0)
            {
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("USERMESSAGE"));
                doc[__XMLROOTNODENAME]["USERMESSAGE"].InnerXml = UserMessage.XML;
            }

            // Always written. bool.ToString yields "True" or "False", which Convert.ToBoolean in
            // LoadXml reads back.
            doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("WAITFORRESPONSE"));
            doc[__XMLROOTNODENAME]["WAITFORRESPONSE"].InnerText = WaitForResponse.ToString();

            // At most one detail section is emitted, because the action values tested below do not
            // overlap.
            if (Action == ACTIONTYPES.Display)
                doc[__XMLROOTNODENAME].InnerXml += DisplayRequest.XML;

            if (Action == ACTIONTYPES.ExecuteRequest)
                doc[__XMLROOTNODENAME].InnerXml += ExecuteRequest.XML;

            if (Action == ACTIONTYPES.InputRequest || Action == ACTIONTYPES.InputResponse)
                doc[__XMLROOTNODENAME].InnerXml += InputRequest.XML;

            if (Action == ACTIONTYPES.MenuDisplay || Action == ACTIONTYPES.MenuSelection)
                doc[__XMLROOTNODENAME].InnerXml += MenuRequest.XML;

            if (Action == ACTIONTYPES.Print)
                doc[__XMLROOTNODENAME].InnerXml += PrintRequest.XML;

            // CONFIGURATION is grouped with the payment actions, so a configuration message also
            // carries the Transaction section with its flags.
            if (Action == ACTIONTYPES.PaymentRequest || Action == ACTIONTYPES.PaymentResponse || Action == ACTIONTYPES.CONFIGURATION || Action == ACTIONTYPES.SplitPayment)
                doc[__XMLROOTNODENAME].InnerXml += TransactionRequest.XML;

            // InnerXml has no XML declaration, so the output starts with the root tag and passes
            // IsMessageType.
            return doc.InnerXml;
        }

        /// <summary>
        /// Merges parsed values into this instance. Each field is assigned only when its element
        /// exists, so absent elements leave current values, and any collection grows rather than
        /// being replaced.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                // Malformed XML throws XmlException here. The catch below rethrows it, so it
                // reaches the caller.
                doc.InnerXml = xmlData;

                // Well-formed XML with a different root returns silently and leaves the instance
                // untouched.
                if (doc[__XMLROOTNODENAME] == null) return;

                // A blank APPID is ignored rather than clearing an AppId that is already set.
                if (doc[__XMLROOTNODENAME]["APPID"] != null && !string.IsNullOrWhiteSpace(doc[__XMLROOTNODENAME]["APPID"].InnerText))
                    AppId = doc[__XMLROOTNODENAME]["APPID"].InnerText;

                if (doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"] != null)
                    UNIOLoggingIP = doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"].InnerText;

                // Convert.ToInt32 throws FormatException on text such as "" or "abc" and
                // OverflowException on values beyond the int range. Fields assigned before that
                // point keep their new values.
                if (doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"] != null)
                    UNIOLoggingPort = Convert.ToInt32(doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"].InnerText);

                if (doc[__XMLROOTNODENAME]["VERSION"] != null)
                    Version = Convert.ToInt32(doc[__XMLROOTNODENAME]["VERSION"].InnerText);

                // Any integer is accepted. The cast does not check that it names an ACTIONTYPES
                // member.
                if (doc[__XMLROOTNODENAME]["ACTION"] != null)
                    Action = (ACTIONTYPES)Convert.ToInt32(doc[__XMLROOTNODENAME]["ACTION"].InnerText);

                if (doc[__XMLROOTNODENAME]["CHECK"] != null)
                    Check = doc[__XMLROOTNODENAME]["CHECK"].InnerText;

                // Goes through the setter, so the language is trimmed and lower-cased.
                if (doc[__XMLROOTNODENAME]["DEFAULTLANGUAGE"] != null)
                    DefaultLanguage = doc[__XMLROOTNODENAME]["DEFAULTLANGUAGE"].InnerText;

                if (doc[__XMLROOTNODENAME]["OPTIONSELECTION"] != null)
                    OptionSelection = doc[__XMLROOTNODENAME]["OPTIONSELECTION"].InnerText;

                // Every child element of FORMRESULTS becomes a pair of its tag name and its inner
                // text, appended to FormResults.
                if (doc[__XMLROOTNODENAME]["FORMRESULTS"] != null)
                {
                    foreach (XmlNode node in doc[__XMLROOTNODENAME]["FORMRESULTS"].ChildNodes)
                    {
                        FormResults.Add(new KeyValuePair<string, string>(node.Name, node.InnerText));
                    }
                }

                // Keeps the LAYOUT wrapper by storing OuterXml, so GetXml can later splice it back
                // unchanged.
                if (doc[__XMLROOTNODENAME]["LAYOUT"] != null)
                    Layout = doc[__XMLROOTNODENAME]["LAYOUT"].OuterXml;

                if (doc[__XMLROOTNODENAME]["SERVER"] != null)
                    Server = doc[__XMLROOTNODENAME]["SERVER"].InnerText;

                if (doc[__XMLROOTNODENAME]["TABLE"] != null)
                    Table = doc[__XMLROOTNODENAME]["TABLE"].InnerText;

                // Convert.ToBoolean accepts "true" or "false" in any letter case. Text such as "1"
                // or "yes" throws FormatException, and that exception escapes from LoadXml.
                if (doc[__XMLROOTNODENAME]["PRINTATTERMINAL"] != null)
                    PrintAtTerminal = Convert.ToBoolean(doc[__XMLROOTNODENAME]["PRINTATTERMINAL"].InnerText);

                if (doc[__XMLROOTNODENAME]["PURCHASEASAUTH"] != null)
                    PurchaseAsAuth = Convert.ToBoolean(doc[__XMLROOTNODENAME]["PURCHASEASAUTH"].InnerText);

                // Every child node of RECEIPTS contributes its inner text, whatever its element
                // name.
                if (doc[__XMLROOTNODENAME]["RECEIPTS"] != null && doc[__XMLROOTNODENAME]["RECEIPTS"].ChildNodes.Count > 0)
                {
                    foreach (XmlNode node in doc[__XMLROOTNODENAME]["RECEIPTS"])
                    {
                        Receipts.Add(node.InnerText);
                    }
                }

                if (doc[__XMLROOTNODENAME]["REGISTERID"] != null)
                    RegisterId = doc[__XMLROOTNODENAME]["REGISTERID"].InnerText;

                if (doc[__XMLROOTNODENAME]["RESPONSEVALUE"] != null)
                    ResponseValue = doc[__XMLROOTNODENAME]["RESPONSEVALUE"].InnerText;

                // Like Action, any integer is cast without a range check.
                if (doc[__XMLROOTNODENAME]["RESULTTYPE"] != null)
                    ResultType = (ResultTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["RESULTTYPE"].InnerText);

                // Goes through the setter, so the terminal id is stored trimmed.
                if (doc[__XMLROOTNODENAME]["TERMINALID"] != null)
                    TerminalId = doc[__XMLROOTNODENAME]["TERMINALID"].InnerText;

                if (doc[__XMLROOTNODENAME]["TERMINALIP"] != null)
                    TerminalIPAddress = doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText;

                if (doc[__XMLROOTNODENAME]["TERMINALSERIALNUMBER"] != null)
                    TerminalSerialNumber = doc[__XMLROOTNODENAME]["TERMINALSERIALNUMBER"].InnerText;

                if (doc[__XMLROOTNODENAME]["TERMINALPORT"] != null)
                    TerminalIPPort = Convert.ToInt32(doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText);

                // USERMESSAGE wraps a MESSAGE element, so its InnerXml is exactly what
                // MessageDetail's loader expects.
                if (doc[__XMLROOTNODENAME]["USERMESSAGE"] != null)
                    UserMessage.XML = doc[__XMLROOTNODENAME]["USERMESSAGE"].InnerXml;

                if (doc[__XMLROOTNODENAME]["WAITFORRESPONSE"] != null)
                    WaitForResponse = Convert.ToBoolean(doc[__XMLROOTNODENAME]["WAITFORRESPONSE"].InnerText);

                // The detail sections below are loaded whenever they are present, regardless of
                // Action, unlike GetXml, which selects by action.
                if (doc[__XMLROOTNODENAME]["APPLICATIONS"] != null)
                    Applications.XML = doc[__XMLROOTNODENAME]["APPLICATIONS"].OuterXml;

                if (doc[__XMLROOTNODENAME]["DISPLAY"] != null)
                    DisplayRequest.XML = doc[__XMLROOTNODENAME]["DISPLAY"].OuterXml;

                if (doc[__XMLROOTNODENAME]["EXECUTE"] != null)
                    ExecuteRequest.XML = doc[__XMLROOTNODENAME]["EXECUTE"].OuterXml;

                if (doc[__XMLROOTNODENAME]["INPUT"] != null)
                    InputRequest.XML = doc[__XMLROOTNODENAME]["INPUT"].OuterXml;

                if (doc[__XMLROOTNODENAME]["MENU"] != null)
                    MenuRequest.XML = doc[__XMLROOTNODENAME]["MENU"].OuterXml;

                if (doc[__XMLROOTNODENAME]["PRINT"] != null)
                    PrintRequest.XML = doc[__XMLROOTNODENAME]["PRINT"].OuterXml;

                if (doc[__XMLROOTNODENAME]["PRINTJOBS"] != null)
                    PrintJobs.XML = doc[__XMLROOTNODENAME]["PRINTJOBS"].OuterXml;

                // The Transaction element name is mixed case and XML names are case-sensitive, so
                // "TRANSACTION" would not match.
                if (doc[__XMLROOTNODENAME]["Transaction"] != null)
                    TransactionRequest.XML = doc[__XMLROOTNODENAME]["Transaction"].OuterXml;
            }
            catch (Exception)
            {
                // A bare throw keeps the original stack trace, so callers see the exact parse
                // failure.
                throw;
            }
        }

        #endregion

        #region IDisposable Implementation

        private bool _disposed;

        /// <summary>
        /// GC.SuppressFinalize skips the finalizer once disposal has run.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The _disposed flag makes repeated calls harmless.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            if (_disposed)
                return;

            if (disposing)
            {
                // Clears four detail references. After disposal, a message whose Action selects
                // one of these sections throws NullReferenceException when serialized, so a
                // disposed message should not be serialized.
                DisplayRequest = null;
                InputRequest = null;
                MenuRequest = null;
                PrintRequest = null;
            }
            _disposed = true;
        }

        #endregion

        #region Utility Messages

        /// <summary>
        /// Each ready-made message is built fresh on every read, so callers may change the result
        /// without affecting later reads.
        /// </summary>
        public static UNIOMessage RESPONSE_ERROR
        {
            get {return new UNIOMessage() { ResultType = ResultTypes.ERROR }; }
        }

        public static UNIOMessage RESPONSE_COMMUNICATIONERROR
        {
            // Shares the ERROR result with RESPONSE_ERROR and adds explanatory text in
            // ResponseValue.
            get { return new UNIOMessage() {  ResultType = ResultTypes.ERROR, ResponseValue = "Communication Timeout" }; }
        }

        public static UNIOMessage RESPONSE_RESET
        {
            // Sets only the action. The result stays at its OK default.
            get { return new UNIOMessage() { Action = ACTIONTYPES.RESET }; }
        }

        public static UNIOMessage RESPONSE_SUCCESS
        {
            get { return new UNIOMessage() { ResultType = ResultTypes.OK }; }
        }

        public static UNIOMessage RESPONSE_TERMINALINUSE
        {
            get { return new UNIOMessage() { ResultType = ResultTypes.INUSE, ResponseValue = "Terminal In Use" }; }
        }

        public static UNIOMessage RESPONSE_TRANSCOMPLETE
        {
            // WaitForResponse is false so the receiver knows no reply is expected.
            get { return new UNIOMessage() { Action = ACTIONTYPES.TransComplete, WaitForResponse = false }; }
        }

        public static UNIOMessage REQUEST_REQUESTPENDING
        {
            get { return new UNIOMessage() { Action = ACTIONTYPES.AnnounceRequestPending }; }
        }

        public static UNIOMessage REQUEST_CANCELTRANSACTION
        {
            get { return new UNIOMessage() { Action = ACTIONTYPES.CancelTablePayTrans }; }
        }

        /// <summary>
        /// Returns the start transaction request for table pay.
        /// </summary>
        public static UNIOMessage REQUEST_STARTTRANSACTION
        {
            // Reading this property twice yields two different TaskId values.
            get { return new UNIOMessage() { Action = ACTIONTYPES.StartTablePayTrans, TaskId = Guid.NewGuid() }; }
        }

        /// <summary>
        /// Provides a request to input a server number.
        /// </summary>
        public static UNIOMessage REQUEST_INPUT_SERVERNUMBER
        {
            // The nested initializer without new fills the InputDetail and MessageDetail objects
            // the message already holds rather than replacing them. It appends one paragraph and
            // sets a whole-number input type.
            get { return new UNIOMessage()
            {
                Action = ACTIONTYPES.InputRequest,
                InputRequest = { Message = { Paragraphs = { new MessageDetail.Paragraph() { Text = "Server Number" } } }, SpecialInputType = InputDetail.SPECIALINPUTTYPES.ServerNumber, Type = InputDetail.InputTypes.NumericWhole }
            }; }
        }

        /// <summary>
        /// Provides a request to input a table number.
        /// </summary>
        public static UNIOMessage REQUEST_INPUT_TABLENUMBER
        {
            get {
                // Same pattern as the server-number request, with the special input type set to
                // Table.
                return new UNIOMessage()
                {
                    Action = ACTIONTYPES.InputRequest,
                    InputRequest = { Message = { Paragraphs = { new MessageDetail.Paragraph() { Text = "Table Number" } } }, SpecialInputType = InputDetail.SPECIALINPUTTYPES.Table, Type = InputDetail.InputTypes.NumericWhole }
                };
            }
        }

        /// <summary>
        /// Provides a request to input a check number.
        /// </summary>
        public static UNIOMessage REQUEST_INPUT_CHECKNUMBER
        {
            get
            {
                // Same pattern again, with the special input type set to Check.
                return new UNIOMessage()
                {
                    Action = ACTIONTYPES.InputRequest,
                    InputRequest = { Message = { Paragraphs = { new MessageDetail.Paragraph() { Text = "Check Number" } } }, SpecialInputType = InputDetail.SPECIALINPUTTYPES.Check, Type = InputDetail.InputTypes.NumericWhole }
                };
            }
        }

        /// <summary>
        /// Provides a request for the user to select a check to initiate a payment.
        /// </summary>
        public static UNIOMessage REQUEST_MENU_SELECTCHECK
        {
            // Carries an empty menu, so it serializes as a bare MENU element until the caller adds
            // items.
            get { return new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay }; }
        }

        /// <summary>
        /// Provides a request for the user to select a payment method.
        /// </summary>
        public static UNIOMessage REQUEST_MENU_SELECTPAYMENTMETHOD
        {
            get
            {
                // Three items added to the existing MenuItems list. Each serializes as an ITEM
                // element holding its TEXT and VALUE.
                return new UNIOMessage()
                {
                    Action = ACTIONTYPES.MenuDisplay,
                    MenuRequest = { Items = { new MenuDetail.MenuItem() { Text = "Credit/Debit", Value = "CRDB" }, new MenuDetail.MenuItem() { Text = "Gift Card", Value = "GIFT" }, new MenuDetail.MenuItem() { Text = "Cash", Value = "CASH" } } }
                };
            }
        }

        /// <summary>
        /// Provides a request for the user to choose between selecting a table or a check.
        /// </summary>
        public static UNIOMessage REQUEST_MENU_SELECTTABLEORCHECK
        {
            // Offers three choices whose values are TABLELIST, TABLENUMBER and CHECK.
            get { return new UNIOMessage()
            {
                Action = ACTIONTYPES.MenuDisplay,
                MenuRequest = {Items = { new MenuDetail.MenuItem() {Text = "Table List", Value = "TABLELIST"}, new MenuDetail.MenuItem() {Text = "Table #", Value = "TABLENUMBER"}, new MenuDetail.MenuItem() {Text = "Check #", Value = "CHECK"} } }
            };}
        }

        /// <summary>
        /// Provides a request for the user to select a table.
        /// </summary>
        public static UNIOMessage REQUEST_MENU_SELECTTABLE
        {
            // Like REQUEST_MENU_SELECTCHECK, it starts empty and the caller supplies the items.
            get { return new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay }; }
        }

        #endregion

        #region Private Detail Classes


        /// <summary>
        /// Represents a detail for a Applications element.
        /// </summary>
        public class ApplicationsDetail
        {
            #region Public Constants

            /// <summary>
            /// The same name is used twice, for the outer element and for a nested element of the
            /// same name that holds the APPLICATION entries.
            /// </summary>
            public const string __XMLROOTNODENAME = "APPLICATIONS";

            #endregion

            #region Public Properties

            /// <summary>
            /// A collection of key value pairs that represent
            /// the list of application ids and application names
            /// </summary>
            public Dictionary<string, string> ApplicationIds
            {
                get { return _applicationIds; }
                set { _applicationIds = value; }
            }

            /// <summary>
            /// Used by UNIOMessage.GetXml to decide whether to emit this section at all.
            /// </summary>
            public bool HasApplications { get { return _applicationIds.Count > 0; } }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private Dictionary<string, string> _applicationIds = new Dictionary<string, string>();

            #endregion

            #region Private Methods

            /// <summary>
            /// An entry with key "A1" and value "Menu" becomes an APPLICATION element with
            /// APPID="A1" and APPNAME="Menu", inside the nested APPLICATIONS element. Entries
            /// follow the dictionary's enumeration order.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                // The inner element of the same name is created even when the dictionary is empty.
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement(__XMLROOTNODENAME));
                foreach (var app in ApplicationIds)
                {
                    // The double indexer reaches the inner element, because the outer one is found
                    // first by name.
                    System.Xml.XmlNode node = doc[__XMLROOTNODENAME][__XMLROOTNODENAME].AppendChild(doc.CreateElement("APPLICATION"));
                    node.Attributes.Append(doc.CreateAttribute("APPID"));
                    node.Attributes["APPID"].Value = app.Key;
                    node.Attributes.Append(doc.CreateAttribute("APPNAME"));
                    node.Attributes["APPNAME"].Value = app.Value;
                }

                return doc.InnerXml;
            }

            /// <summary>
            /// Adds entries from the nested APPLICATIONS element to the existing dictionary.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;

                    if (doc[__XMLROOTNODENAME] == null) return;

                    // Without the inner element, nothing is read.
                    if (doc[__XMLROOTNODENAME][__XMLROOTNODENAME] != null)
                    {
                        foreach(XmlNode node in doc[__XMLROOTNODENAME][__XMLROOTNODENAME].ChildNodes)
                        {
                            // Entries lacking either attribute are skipped. A duplicate APPID
                            // makes Dictionary.Add throw, the catch swallows the exception, and
                            // loading stops with the earlier entries kept.
                            if(node.Attributes["APPID"] != null && node.Attributes["APPNAME"] != null)
                                ApplicationIds.Add(node.Attributes["APPID"].Value, node.Attributes["APPNAME"].Value);
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Execute element.
        /// </summary>
        public class ExecuteDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the EXECUTE element name, both when this detail is written and when
            /// UNIOMessage looks for it.
            /// </summary>
            public const string __XMLROOTNODENAME = "EXECUTE";

            #endregion

            #region Public Properties

            /// <summary>
            /// Gets or sets the class name for the target recipient of the intent.
            /// This is set by the POS and used by the Android Platform.
            /// </summary>
            public string Class
            {
                get { return _class; }
                // Stored trimmed. Null throws NullReferenceException.
                set { _class = value.Trim(); }
            }

            /// <summary>
            /// Gets or sets the extra information to accompany the intent.
            /// This is set by the POS and provides information to the task for execution.
            /// </summary>
            public ExtraParameters Extras
            {
                get { return _extras; }
                set { _extras = value; }
            }

            /// <summary>
            /// Gets or sets the package which defines the class.
            /// This is set by the POS and used by the Android Platform for execution.
            /// </summary>
            public string Package
            {
                get { return _package; }
                // Stored trimmed, with the same null behaviour as Class.
                set { _package = value.Trim(); }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private string _class = string.Empty;

            private ExtraParameters _extras = new ExtraParameters();

            private string _package = string.Empty;

            #endregion

            #region Private Methods

            /// <summary>
            /// CLASS and PACKAGE are always written, even when empty. EXTRAS is added only when at
            /// least one parameter exists.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CLASS"));
                doc[__XMLROOTNODENAME]["CLASS"].InnerText = Class;

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PACKAGE"));
                doc[__XMLROOTNODENAME]["PACKAGE"].InnerText = Package;

                // ExtraParameters drops parameters whose DataType is Undefined, so the EXTRAS
                // element can end up empty even when Count is above zero.
                if (Extras.Count > 0)
                    doc[__XMLROOTNODENAME].InnerXml += Extras.Xml;

                return doc.InnerXml;
            }

            /// <summary>
            /// A malformed string or a missing EXECUTE root leaves the instance as it was. The
            /// catch swallows errors, so partial loads are silent.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    if (doc[__XMLROOTNODENAME]["CLASS"] != null)
                        Class = doc[__XMLROOTNODENAME]["CLASS"].InnerText;

                    if (doc[__XMLROOTNODENAME]["PACKAGE"] != null)
                        Package = doc[__XMLROOTNODENAME]["PACKAGE"].InnerText;

                    // The whole EXTRAS element is handed down, and its parameters are appended to
                    // the current list.
                    if (doc[__XMLROOTNODENAME]["EXTRAS"] != null)
                        Extras.Xml = doc[__XMLROOTNODENAME]["EXTRAS"].OuterXml;
                }
                catch (Exception)
                {
                }
            }

            #endregion

            #region Private Classes
            
            /// <summary>
            /// Represents a parameter to be passed with the execute intent.
            /// </summary>
            public class ExtraParameter
            {
                #region Public Constants

                /// <summary>
                /// Each parameter is an EXTRA element with DATATYPE, NAME and VALUE children.
                /// </summary>
                public const string __XMLROOTNODENAME = "EXTRA";

                #endregion

                #region Public Properties

                /// <summary>
                /// Gets or sets the data type of the parameter value.
                /// </summary>
                public DataTypes DataType
                {
                    get { return _dataType; }
                    set { _dataType = value; }
                }

                /// <summary>
                /// Gets or sets the name of the parameter.
                /// </summary>
                public string Name
                {
                    get { return _name; }
                    // Stored trimmed. Null throws NullReferenceException.
                    set { _name = value.Trim(); }
                }

                /// <summary>
                /// Gets or sets a string representation of the data for the name details.
                /// </summary>
                public string Value
                {
                    get { return _value; }
                    set { _value = value; }
                }


                /// <summary>
                /// Gets or sets the Xml representation of the parameter.
                /// </summary>
                public string Xml
                {
                    get { return GetXml(); }
                    // Trimming happens before the loader's try block, so assigning null throws
                    // instead of being swallowed.
                    set { LoadXml(value.Trim()); }
                }

                #endregion

                #region Private Fields

                private DataTypes _dataType;

                private string _name = string.Empty;

                private string _value = string.Empty;

                #endregion

                #region Constructors

                public ExtraParameter()
                {
                }

                /// <summary>
                /// Runs through the property setters, so the name is trimmed here as well.
                /// </summary>
                public ExtraParameter(DataTypes dataType, string name, string value)
                    : this()
                {
                    DataType = dataType;
                    Name = name;
                    Value = value;
                }

                #endregion

                #region Public Methods

                /// <summary>
                /// Returns the serialized EXTRA element rather than a readable summary.
                /// </summary>
                public override string ToString()
                {
                    return Xml;
                }
                
                #endregion

                #region Private Methods

                /// <summary>
                /// All three children are always written. The value text is kept untrimmed.
                /// </summary>
                private string GetXml()
                {
                    XmlDocument doc = new XmlDocument();
                    doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DATATYPE"));
                    // The data type is written by member name, for example "Int", not by its
                    // number.
                    doc[__XMLROOTNODENAME]["DATATYPE"].InnerText = DataType.ToString();

                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("NAME"));
                    doc[__XMLROOTNODENAME]["NAME"].InnerText = Name;

                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VALUE"));
                    doc[__XMLROOTNODENAME]["VALUE"].InnerText = Value;

                    return doc.InnerXml;
                }

                /// <summary>
                /// Fields present before a failure keep their new values, and the catch hides the
                /// error.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.InnerXml = xmlData;
                        
                        if (doc[__XMLROOTNODENAME] == null) return;

                        // Enum.Parse is case-sensitive by default and also accepts numeric text.
                        // An unknown name throws, so DataType stays Undefined and NAME and VALUE
                        // are not read.
                        if (doc[__XMLROOTNODENAME]["DATATYPE"] != null)
                            DataType = (DataTypes)Enum.Parse(typeof(DataTypes), doc[__XMLROOTNODENAME]["DATATYPE"].InnerText);

                        if (doc[__XMLROOTNODENAME]["NAME"] != null)
                            Name = doc[__XMLROOTNODENAME]["NAME"].InnerText;

                        if (doc[__XMLROOTNODENAME]["VALUE"] != null)
                            Value = doc[__XMLROOTNODENAME]["VALUE"].InnerText;
                    }
                    catch (Exception)
                    {
                    }
                }

                #endregion
            }

            /// <summary>
            /// Represents a list of parameters which can be appended to an execute request.
            /// </summary>
            public class ExtraParameters : List<ExtraParameter>
            {
                #region Public Constants
                
                /// <summary>
                /// The EXTRAS element wraps one EXTRA element per parameter.
                /// </summary>
                public const string __XMLROOTNODENAME = "EXTRAS";

                #endregion

                #region Public Properties

                public string Xml
                {
                    get { return GetXmlData(); }
                    // Trimming happens before the try block, so a null value throws
                    // NullReferenceException.
                    set { LoadXmlData(value.Trim()); }
                }

                #endregion

                #region Private Methods

                /// <summary>
                /// Parameters are emitted in list order, each appended to the EXTRAS element's
                /// inner XML.
                /// </summary>
                private string GetXmlData()
                {
                    XmlDocument doc = new XmlDocument();
                    doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                    // Parameters whose DataType is Undefined are skipped. A parameter whose
                    // DATATYPE failed to parse is therefore dropped the next time the list is
                    // serialized.
                    foreach (var extra in this.Where(x => x.DataType != DataTypes.Undefined))
                    {
                        doc[__XMLROOTNODENAME].InnerXml += extra.Xml;
                    }

                    return doc.InnerXml;
                }

                /// <summary>
                /// Appends to the existing list. Any child node becomes a parameter, and one that
                /// is not an EXTRA element yields an empty, Undefined entry.
                /// </summary>
                private void LoadXmlData(string xmlData)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.InnerXml = xmlData;

                        if (doc[__XMLROOTNODENAME] == null) return;

                        foreach(System.Xml.XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
                        {
                            // Each child's OuterXml is given to a new parameter, which checks for
                            // its own EXTRA root.
                            Add(new ExtraParameter() {Xml = node.OuterXml});
                        }
                    }
                    catch
                    {
                    }
                }

                #endregion
            }

            /// <summary>
            /// Represents the possible data types for an execute parameter.
            /// </summary>
            public enum DataTypes
            {
                /// <summary>
                /// Undefined marks a parameter that will not be serialized. The other members
                /// travel by name.
                /// </summary>
                Undefined = 0,
                String = 1,
                Char = 2,
                Int = 10,
                Double = 11,
                Long = 12,
                Byte = 13,
                Float = 14,
                Short = 15,
                Boolean = 20
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Input element.
        /// </summary>
        public class InputDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the INPUT element name.
            /// </summary>
            public const string __XMLROOTNODENAME = "INPUT";

            #endregion

            #region Public Enumerations

            /// <summary>
            /// The input type travels as its integer value in TYPE. The default, AlphaNumeric, is
            /// 0.
            /// </summary>
            public enum InputTypes
            {
                AlphaNumeric = 0,
                NumericWhole = 1,
                NumericDecimal = 2,
                Currency = 5,
                CardNumber = 10,
                Date = 20,
                CardExpirationDate = 21,
                YesNo = 30,
                EmailAddress = 40
            }

            /// <summary>
            /// Written as SPECIALINPUTTYPE only when not Undefined.
            /// </summary>
            public enum SPECIALINPUTTYPES
            {
                Undefined = 0,
                ServerNumber = 1,
                Table = 2,
                Check = 3,
                Money = 10
            }

            #endregion

            #region Public Properties

            /// <summary>
            /// Always written as DEFAULT, even when empty.
            /// </summary>
            public string Default
            {
                get { return _default; }
                set { _default = value; }
            }

            /// <summary>
            /// Always written as FORMAT in integer form, 0 when unset.
            /// </summary>
            public Formatting Format
            {
                get { return _format; }
                set { _format = value; }
            }

            public string InputValueTag
            {
                get { return _inputValueTag; }
                // Stored trimmed. Null throws NullReferenceException.
                set { _inputValueTag = value.Trim(); }
            }

            /// <summary>
            /// Its paragraphs become a MESSAGE element inside INPUT when there is at least one.
            /// </summary>
            public MessageDetail Message
            {
                get { return _message; }
                set { _message = value; }
            }

            /// <summary>
            /// Gets or sets the special input type for this input message, if any.
            /// Special input types are interpretted by the POS/waitstaff application.
            /// For example, SPECIALINPUTTYPES.ServerNumber would cause the POS to add
            /// the value to switch to the new server.
            /// </summary>
            public SPECIALINPUTTYPES SpecialInputType
            {
                get { return _specialInputType; }
                set { _specialInputType = value; }
            }

            public InputTypes Type
            {
                get { return _type; }
                set { _type = value; }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private string _default = string.Empty;

            /// <summary>
            /// Left uninitialised, so it starts at Formatting.NONE.
            /// </summary>
            private Formatting _format;

            private string _inputValueTag = string.Empty;

            private MessageDetail _message = new MessageDetail();

            private SPECIALINPUTTYPES _specialInputType = 0;

            private InputTypes _type = 0;

            #endregion

            #region Private Methods

            /// <summary>
            /// DEFAULT, FORMAT, INPUTVALUETAG and TYPE are always written. SPECIALINPUTTYPE and
            /// MESSAGE are conditional.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DEFAULT"));
                doc[__XMLROOTNODENAME]["DEFAULT"].InnerText = Default;

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
                doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)Format).ToString();

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("INPUTVALUETAG"));
                doc[__XMLROOTNODENAME]["INPUTVALUETAG"].InnerText = InputValueTag;

                // Undefined is left out, and a missing element reads back as 0 on a new instance,
                // so the round trip is unaffected.
                if (SpecialInputType != 0)
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SPECIALINPUTTYPE"));
                    doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"].InnerText = ((int)SpecialInputType).ToString();
                }

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TYPE"));
                doc[__XMLROOTNODENAME]["TYPE"].InnerText = ((int)Type).ToString();

                // The message is spliced in whole, appending a MESSAGE element after TYPE.
                if (Message.Paragraphs.Count > 0)
                    doc[__XMLROOTNODENAME].InnerXml += Message.XML;

                return doc.InnerXml;
            }

            /// <summary>
            /// Uses a single try block, so a failed conversion stops all later fields, which keep
            /// their previous values. For example, a non-numeric FORMAT leaves INPUTVALUETAG,
            /// MESSAGE and TYPE unread.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    if (doc[__XMLROOTNODENAME]["DEFAULT"] != null)
                        Default = doc[__XMLROOTNODENAME]["DEFAULT"].InnerText;

                    // Convert.ToInt32 throws on non-numeric text. That aborts the rest of this
                    // loader, and the catch hides the error.
                    if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
                        Format = (Formatting) Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText);

                    if (doc[__XMLROOTNODENAME]["INPUTVALUETAG"] != null)
                        InputValueTag = doc[__XMLROOTNODENAME]["INPUTVALUETAG"].InnerText;

                    // MESSAGE paragraphs are appended to the existing Message rather than
                    // replacing it.
                    if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
                        Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;

                    if (doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"] != null)
                        SpecialInputType = (SPECIALINPUTTYPES)Convert.ToInt32(doc[__XMLROOTNODENAME]["SPECIALINPUTTYPE"].InnerText);

                    if (doc[__XMLROOTNODENAME]["TYPE"] != null)
                        Type = (InputTypes) Convert.ToInt32(doc[__XMLROOTNODENAME]["TYPE"].InnerText);
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Menu element.
        /// </summary>
        public class MenuDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the MENU element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "MENU";

            #endregion

            #region Public Properties

            public Formatting Formatting
            {
                get { return _formatting; }
                set { _formatting = value; }
            }

            public MenuItems Items
            {
                get { return _menuItems; }
                set { _menuItems = value; }
            }

            /// <summary>
            /// Unlike the other text setters here, this one stores the value untrimmed.
            /// </summary>
            public string MenuTypeTag
            {
                get { return _menuTypeTag; }
                set { _menuTypeTag = value; }
            }

            public string Title
            {
                get { return _title; }
                set { _title = value.Trim(); }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            /// <summary>
            /// NONE is 0, so the FORMATTING element is left out unless a flag is set.
            /// </summary>
            private Formatting _formatting = Formatting.NONE;

            private MenuItems _menuItems = new MenuItems();

            private string _menuTypeTag = string.Empty;

            private string _title = string.Empty;

            #endregion

            #region Private Methods

            /// <summary>
            /// TITLE, FORMATTING and MENUTYPETAG are written only when set. ITEMS is written only
            /// when the menu has items, so an empty menu serializes as a bare MENU element.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                // A whitespace-only title is treated as absent.
                if (!string.IsNullOrWhiteSpace(Title))
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
                    doc[__XMLROOTNODENAME]["TITLE"].InnerText = Title;
                }

                // Flags are written as their combined integer, for example 1028 for BOLD |
                // ALIGNCENTER.
                if (Formatting != 0)
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMATTING"));
                    doc[__XMLROOTNODENAME]["FORMATTING"].InnerText = ((int)Formatting).ToString();
                }

                if (!string.IsNullOrWhiteSpace(MenuTypeTag))
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("MENUTYPETAG"));
                    doc[__XMLROOTNODENAME]["MENUTYPETAG"].InnerText = MenuTypeTag;
                }

                // The ITEMS element is spliced in after the scalar fields.
                if (Items.Count > 0)
                    doc[__XMLROOTNODENAME].InnerXml += Items.XML;

                return doc.InnerXml;
            }

            /// <summary>
            /// A bad FORMATTING value stops the loader before TITLE, MENUTYPETAG and ITEMS are
            /// read, and the catch hides the error.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    if (doc[__XMLROOTNODENAME]["FORMATTING"] != null)
                        this.Formatting = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMATTING"].InnerText);

                    if(doc[__XMLROOTNODENAME]["TITLE"] != null)
                        Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;

                    if(doc[__XMLROOTNODENAME]["MENUTYPETAG"] != null)
                        MenuTypeTag = doc[__XMLROOTNODENAME]["MENUTYPETAG"].InnerText;

                    // Items are appended to the existing list, so loading twice repeats them.
                    if(doc[__XMLROOTNODENAME]["ITEMS"] != null)
                        Items.XML = doc[__XMLROOTNODENAME]["ITEMS"].OuterXml;
                }
                catch (Exception)
                {
                }
            }

            #endregion

            #region Private Classes

            /// <summary>
            /// Represents a MenuItem.
            /// </summary>
            public class MenuItem
            {
                #region Public Constants

                /// <summary>
                /// Each menu entry is an ITEM element with optional TEXT, TITLE and VALUE children.
                /// </summary>
                public new const string __XMLROOTNODENAME = "ITEM";

                #endregion

                #region Public Properties

                public string Text
                {
                    get { return _text; }
                    // Text, Title and Value are all stored trimmed. Null throws
                    // NullReferenceException.
                    set { _text = value.Trim(); }
                }

                public string Title
                {
                    get { return _title; }
                    set { _title = value.Trim(); }
                }

                public string Value
                {
                    get { return _value; }
                    set { _value = value.Trim(); }
                }

                public string XML
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                #endregion

                #region Private Fields

                private string _text = string.Empty;

                private string _title = string.Empty;

                private string _value = string.Empty;

                #endregion

                #region Private Methods

                /// <summary>
                /// Each child is written only when its value is non-blank, so a blank item
                /// serializes as an empty ITEM element.
                /// </summary>
                private string GetXml()
                {
                    XmlDocument doc = new XmlDocument();
                    doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                    if (!string.IsNullOrWhiteSpace(Text))
                    {
                        doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TEXT"));
                        doc[__XMLROOTNODENAME]["TEXT"].InnerText = Text;
                    }

                    if (!string.IsNullOrWhiteSpace(Title))
                    {
                        doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
                        doc[__XMLROOTNODENAME]["TITLE"].InnerText = Title;
                    }

                    if (!string.IsNullOrWhiteSpace(Value))
                    {
                        doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VALUE"));
                        doc[__XMLROOTNODENAME]["VALUE"].InnerText = Value;
                    }

                    return doc.InnerXml;
                }

                /// <summary>
                /// Returns early when the root is not ITEM, leaving the item with empty strings.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.InnerXml = xmlData;
                        if (doc[__XMLROOTNODENAME] == null) return;

                        if (doc[__XMLROOTNODENAME]["TEXT"] != null)
                            Text = doc[__XMLROOTNODENAME]["TEXT"].InnerText;

                        if (doc[__XMLROOTNODENAME]["TITLE"] != null)
                            Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;

                        if (doc[__XMLROOTNODENAME]["VALUE"] != null)
                            Value = doc[__XMLROOTNODENAME]["VALUE"].InnerText;
                    }
                    catch (Exception)
                    {
                    }
                }

                #endregion
            }

            /// <summary>
            /// Represents a list of Menu items.
            /// </summary>
            public class MenuItems : List<MenuItem>
            {
                #region Public Properties

                #region Public Constants

                /// <summary>
                /// Used as the ITEMS element name.
                /// </summary>
                public new const string __XMLROOTNODENAME = "ITEMS";

                #endregion

                public string XML
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                #endregion

                #region Private Methods

                /// <summary>
                /// Items are emitted in list order, each appended to the ITEMS element's inner XML.
                /// </summary>
                private string GetXml()
                {
                    XmlDocument doc = new XmlDocument();
                    doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                    foreach (MenuItem item in this)
                    {
                        doc[__XMLROOTNODENAME].InnerXml += item.XML;
                    }

                    return doc.InnerXml;
                }

                /// <summary>
                /// Every child node becomes a MenuItem, and a child that is not an ITEM element
                /// still adds an empty item.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.InnerXml = xmlData;
                        if (doc[__XMLROOTNODENAME] == null) return;

                        foreach (XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
                        {
                            Add(new MenuItem() {XML = node.OuterXml});
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                
                #endregion
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Display element.
        /// </summary>
        public class DisplayDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the DISPLAY element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "DISPLAY";

            #endregion

            #region Public Properties

            public MessageDetail Message
            {
                get { return _message; }
                set { _message = value; }
            }
            
            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private MessageDetail _message = new MessageDetail();

            #endregion

            #region Private Methods

            /// <summary>
            /// Always contains a MESSAGE element, even when the message has no paragraphs or
            /// format.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                doc[__XMLROOTNODENAME].InnerXml += Message.XML;

                return doc.InnerXml;
            }

            /// <summary>
            /// Only the MESSAGE child is read, and its paragraphs are appended to the existing
            /// Message.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
                        Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a message with multiple paragraphs element.
        /// </summary>
        public class MessageDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the MESSAGE element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "MESSAGE";

            #endregion

            #region Public Properties

            /// <summary>
            /// Applies to the whole message. Each Paragraph also carries its own Format.
            /// </summary>
            public Formatting Format
            {
                get { return _formatting; }
                set { _formatting = value; }
            }

            /// <summary>
            /// A list of paragraphs to be presented to the target.
            /// </summary>
            public List<Paragraph> Paragraphs
            {
                get { return _paragraphs; }
                set { _paragraphs = value; }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private Formatting _formatting = Formatting.NONE;

            private List<Paragraph> _paragraphs = new List<Paragraph>();

            #endregion

            #region Private Methods

            /// <summary>
            /// Bold formatting with one paragraph "Hi" gives a MESSAGE element containing FORMAT
            /// 1024, then one PARA element with TEXT "Hi".
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
                
                // NONE is left out. On load, a missing FORMAT keeps the current value.
                if (Format != 0)
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
                    doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)Format).ToString();
                }
                
                if (Paragraphs.Count > 0)
                {
                    foreach (Paragraph paragraph in Paragraphs)
                        doc[__XMLROOTNODENAME].InnerXml += paragraph.XML;
                }

                return doc.InnerXml;
            }

            /// <summary>
            /// Paragraphs are appended. Every child other than FORMAT is treated as a paragraph.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    // The inner try makes a bad FORMAT value skip only the format, so the
                    // paragraphs still load.
                    if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
                    {
                        try
                        {
                            Format = (Formatting)Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText);
                        }
                        catch
                        {
                        }
                    }

                    // Any child node other than FORMAT becomes a Paragraph, and a child that is
                    // not a PARA element yields an empty one.
                    foreach (XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
                    {
                        if (node.Name == "FORMAT")
                            continue;

                        Paragraphs.Add(new Paragraph() { XML = node.OuterXml });
                    }

                }
                catch (Exception)
                {
                }
            }

            #endregion

            #region Private Classes

            /// <summary>
            /// Represents a individual paragraph of content as part of a message.
            /// </summary>
            public class Paragraph
            {
                #region Public Constants

                /// <summary>
                /// Used as the PARA element name.
                /// </summary>
                public new const string __XMLROOTNODENAME = "PARA";
                #endregion

                #region Public Properties

                public Formatting Format
                {
                    get { return _formatting; }
                    set { _formatting = value; }
                }

                /// <summary>
                /// Kept only in memory. The paragraph's XML has no element for it.
                /// </summary>
                public MEDIATYPES DisplayType
                {
                    get { return _mediaType; }
                    set { _mediaType = value; }
                }

                public string Text
                {
                    get { return _text; }
                    // Stored as given, without trimming. GetXml skips a blank value.
                    set { _text = value; }
                }

                public string XML
                {
                    get { return GetXml(); }
                    set { LoadXml(value); }
                }

                #endregion

                #region Private Fields

                private Formatting _formatting = Formatting.NONE;

                private MEDIATYPES _mediaType;

                private string _text = string.Empty;

                #endregion

                #region Private Methods

                /// <summary>
                /// FORMAT is written only when non-zero, and TEXT only when non-blank, so an empty
                /// paragraph serializes as a bare PARA element.
                /// </summary>
                private string GetXml()
                {
                    XmlDocument doc = new XmlDocument();
                    doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                    if (Format != 0)
                    {
                        doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMAT"));
                        doc[__XMLROOTNODENAME]["FORMAT"].InnerText = ((int)Format).ToString();
                    }

                    // Text that is only whitespace is dropped on output.
                    if (!string.IsNullOrWhiteSpace(Text))
                    {
                        doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TEXT"));
                        doc[__XMLROOTNODENAME]["TEXT"].InnerText = Text;
                    }

                    return doc.InnerXml;
                }

                /// <summary>
                /// Returns early when the root is not PARA, leaving the defaults in place.
                /// </summary>
                private void LoadXml(string xmlData)
                {
                    try
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.InnerXml = xmlData;
                        if (doc[__XMLROOTNODENAME] == null) return;

                        // The nested try lets TEXT load even when FORMAT is not numeric.
                        if (doc[__XMLROOTNODENAME]["FORMAT"] != null)
                        {
                            try
                            {
                                Format = (Formatting) Convert.ToInt32(doc[__XMLROOTNODENAME]["FORMAT"].InnerText);
                            }
                            catch
                            {
                            }
                        }

                        if (doc[__XMLROOTNODENAME]["TEXT"] != null)
                            Text = doc[__XMLROOTNODENAME]["TEXT"].InnerText;
                    }
                    catch (Exception)
                    {
                    }
                }

                #endregion
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Print element.
        /// </summary>
        public class PrintDetail
        {
            #region Public Constants

            /// <summary>
            /// Used as the PRINT element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "PRINT";

            #endregion

            #region Public Properties

            public MessageDetail Message
            {
                get
                {
                    return _message;
                }
                set
                {
                    _message = value;
                }
            }

            /// <summary>
            /// Returns/Sets the Title of the print job.
            /// </summary>
            public string Title
            {
                get
                {
                    return _title;
                }
                set
                {
                    // Stored as given, unlike most other text setters in this file.
                    _title = value;
                }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            private MessageDetail _message = new MessageDetail();

            private string _title = string.Empty;

            #endregion

            #region Private Methods

            /// <summary>
            /// TITLE is always written, followed by the complete MESSAGE element.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TITLE"));
                doc[__XMLROOTNODENAME]["TITLE"].InnerText = Title;

                // The message is appended through InnerXml after TITLE, so the output order is
                // TITLE then MESSAGE.
                doc[__XMLROOTNODENAME].InnerXml += Message.XML;

                return doc.InnerXml;
            }

            /// <summary>
            /// MESSAGE paragraphs are appended to the existing message, and TITLE overwrites the
            /// current title.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    if (doc[__XMLROOTNODENAME]["MESSAGE"] != null)
                        Message.XML = doc[__XMLROOTNODENAME]["MESSAGE"].OuterXml;

                    if (doc[__XMLROOTNODENAME]["TITLE"] != null)
                        Title = doc[__XMLROOTNODENAME]["TITLE"].InnerText;
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a List of print jobs.
        /// </summary>
        public class PrintJobsDetail : List<PrintJob>
        {
            #region Public Constants
            
            /// <summary>
            /// Used as the PRINTJOBS element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "PRINTJOBS";

            #endregion

            #region Public Properties

            public string XML { get { return GetXml(); } set { LoadXml(value);} }

            #endregion

            #region Private Methods

            /// <summary>
            /// Jobs are emitted in list order, each appended to the PRINTJOBS element's inner XML.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                foreach(PrintJob job in this)
                {
                    doc[__XMLROOTNODENAME].InnerXml += job.XML;
                }

                return doc.InnerXml;
            }

            /// <summary>
            /// Appends to the existing list rather than replacing it.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    foreach (XmlNode node in doc[__XMLROOTNODENAME].ChildNodes)
                    {
                        // Every child node becomes a PrintJob, and one that is not a PRINTJOB
                        // element stays at its defaults.
                        Add(new PrintJob() {XML = node.OuterXml});
                    }
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a print job element to be printed by the POS/waitstaff.
        /// </summary>
        public class PrintJob
        {
            #region Public Constants

            /// <summary>
            /// Used as the PRINTJOB element name.
            /// </summary>
            public new const string __XMLROOTNODENAME = "PRINTJOB";

            #endregion

            #region Public Enumerations

            /// <summary>
            /// Travels by member name, for example "TEXT", not by number.
            /// </summary>
            public enum PRINTJOBTYPES
            {
                UNDEFINED = 0,
                TEXT = 1,
                IMAGE = 2
            }

            #endregion

            #region Public Properties
            
            /// <summary>
            /// Gets or sets if a prompt should be displayed to the user to allow the print job to be 
            /// deffered. Of example, the server may select to not print a kitchen or utility copy of
            /// a receipt because it is, in fact, an exact copy of something already printed.
            /// </summary>
            public bool PrintAfterConfirm
            {
                get { return _printAfterConfirm; }
                set { _printAfterConfirm = value; }
            }

            /// <summary>
            /// Holds the job's content as text and is written as PRINTDETAIL, even when empty.
            /// </summary>
            public string PrintDetail { get { return _printDetail; } set { _printDetail = value; } }

            public PRINTJOBTYPES PrintJobType { get { return _printJobType; } set { _printJobType = value; } }

            public string XML { get { return GetXml(); } set { LoadXml(value); } }

            #endregion

            #region Private Fields

            private bool _printAfterConfirm = false;  // default to No confirmation

            private string _printDetail = string.Empty;

            private PRINTJOBTYPES _printJobType = PRINTJOBTYPES.UNDEFINED;

            private string _title = string.Empty;

            #endregion

            #region Private Methods

            /// <summary>
            /// All three children are always written, so a default job still produces
            /// PRINTAFTERCONFIRM, PRINTDETAIL and PRINTJOBTYPE.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTAFTERCONFIRM"));
                // Written from the field as "True" or "False".
                doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"].InnerText = _printAfterConfirm.ToString();

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTDETAIL"));
                doc[__XMLROOTNODENAME]["PRINTDETAIL"].InnerText = PrintDetail;
                
                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTJOBTYPE"));
                // Enum.ToString yields the member name, which Enum.Parse in LoadXml reads back.
                doc[__XMLROOTNODENAME]["PRINTJOBTYPE"].InnerText = PrintJobType.ToString();

                return doc.InnerXml;
            }

            /// <summary>
            /// Values are applied in order until one fails, and the catch hides the failure.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    // bool.TryParse writes false into the field when the text is not "true" or
                    // "false", so bad input resets the flag rather than keeping it.
                    if (doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"] != null)
                        bool.TryParse(doc[__XMLROOTNODENAME]["PRINTAFTERCONFIRM"].InnerText, out _printAfterConfirm);

                    if (doc[__XMLROOTNODENAME]["PRINTDETAIL"] != null)
                        PrintDetail = doc[__XMLROOTNODENAME]["PRINTDETAIL"].InnerText;

                    // Enum.Parse is case-sensitive by default. "text" throws and leaves the
                    // previous job type.
                    if (doc[__XMLROOTNODENAME]["PRINTJOBTYPE"] != null)
                        PrintJobType = (PRINTJOBTYPES)System.Enum.Parse(typeof(PRINTJOBTYPES), doc[__XMLROOTNODENAME]["PRINTJOBTYPE"].InnerText);
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        /// <summary>
        /// Represents a detail for a Transaction element.
        /// </summary>
        public class TransactionDetail
        {
            #region Public Constants

            /// <summary>
            /// The mixed-case name must match exactly what UNIOMessage.LoadXml looks up.
            /// </summary>
            public new const string __XMLROOTNODENAME = "Transaction";

            #endregion

            #region Public Enumerations

            /// <summary>
            /// Combined into one integer. For example, Server | Table | CreditDebit is 128 + 256 +
            /// 8192 = 8576, written as "8576".
            /// </summary>
            [FlagsAttribute]
            public enum TablePayConfigurationFlags : int
            {
                None = 0,
                TablePayEnabled = 1,
                Server = 128,
                Table = 256,
                Check = 512,
                CreditDebit = 8192,
                Cash = 16384,
                GiftCard = 32768
            }   // Enumeration for parsing and mapping XML request.ConfigurationFlags

            #endregion

            #region Public Properties

            /// <summary>
            /// Gets or sets the flags which control the table pay configuration parametesr.
            /// </summary>
            public TablePayConfigurationFlags ConfigurationFlags
            {
                get { return _configurationFlags; }
                set { _configurationFlags = value; }
            }

            /// <summary>
            /// Gets or sets a value indicating if this transaction is starting on StartTablePayTrans
            /// on the terminal.
            /// </summary> 
            public bool IsTablePayTransaction
            {
                // Written only when true, and then in lower case as "true".
                get { return _isTablePayTransaction; }
                set { _isTablePayTransaction = value; }
            }

            /// <summary>
            /// Returns/Sets the request detail for a payment request.
            /// </summary>
            public ZenbeVia.ProcessorRequestParamCrDB PaymentRequest
            {
                get { return _paymentRequest; }
                set { _paymentRequest = value; }
            }

            /// <summary>
            /// Returns/Sets the response detail for a payment response.
            /// </summary>
            public ZenbeVia.ProcessorResponseParam PaymentResponse
            {
                get { return _paymentResponse; }
                set { _paymentResponse = value; }
            }

            public string XML
            {
                get { return GetXml(); }
                set { LoadXml(value); }
            }

            #endregion

            #region Private Fields

            /// <summary>
            /// Defaults to Server. None is written as 0, so it reads back as None; a reader that
            /// finds no CONFIGURATIONFLAGS keeps this default.
            /// </summary>
            private TablePayConfigurationFlags _configurationFlags = TablePayConfigurationFlags.Server;

            private bool _isTablePayTransaction = false;

            private ZenbeVia.ProcessorRequestParamCrDB _paymentRequest = new ZenbeVia.ProcessorRequestParamCrDB();

            private ZenbeVia.ProcessorResponseParam _paymentResponse = new ZenbeVia.ProcessorResponseParam();
            
            #endregion

            #region Private Methods

            /// <summary>
            /// CONFIGURATIONFLAGS is always written. The payment request and response are then
            /// appended from their own serializers, in that order.
            /// </summary>
            private string GetXml()
            {
                XmlDocument doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
                

                doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CONFIGURATIONFLAGS"));
                // Always written, so a reader always finds the flags, even when they are None.
                doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"].InnerText = ((int)ConfigurationFlags).ToString();

                // Left out when false, so the reader keeps its current value, false on a new
                // instance.
                if (IsTablePayTransaction)
                {
                    doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ISTABLEPAYTRANSACTION"));
                    doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"].InnerText = IsTablePayTransaction.ToString().ToLower();
                }

                // Each serializer's output is appended as raw XML, so it must be a well-formed
                // fragment or the InnerXml assignment throws XmlException.
                doc[__XMLROOTNODENAME].InnerXml += PaymentRequest.SerializeRequest();
                doc[__XMLROOTNODENAME].InnerXml += PaymentResponse.SerializeResponse();

                return doc.InnerXml;
            }

            /// <summary>
            /// A failure in any step stops the remaining steps, and the catch hides it. The flags
            /// have their own inner try.
            /// </summary>
            private void LoadXml(string xmlData)
            {
                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.InnerXml = xmlData;
                    if (doc[__XMLROOTNODENAME] == null) return;

                    // A non-numeric value is ignored by the inner catch, so the current flags stay
                    // in place.
                    if (doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"] != null)
                    {
                        try
                        {
                            ConfigurationFlags = (TablePayConfigurationFlags)Convert.ToInt32(doc[__XMLROOTNODENAME]["CONFIGURATIONFLAGS"].InnerText);
                        }
                        catch
                        {
                        }
                    }

                    // bool.TryParse accepts "true" in any letter case, and it sets the field to
                    // false when the text does not parse.
                    if (doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"] != null)
                        bool.TryParse(doc[__XMLROOTNODENAME]["ISTABLEPAYTRANSACTION"].InnerText, out _isTablePayTransaction);

                    // The request and response are found under elements named ReqInfo and
                    // RespInfo, and their OuterXml is handed to the corresponding deserialize
                    // methods.
                    if (doc[__XMLROOTNODENAME]["ReqInfo"] != null)
                        PaymentRequest.DeSerializeXMLRequest(doc[__XMLROOTNODENAME]["ReqInfo"].OuterXml);

                    if (doc[__XMLROOTNODENAME]["RespInfo"] != null)
                        PaymentResponse.DeSerializeXMLResponse(doc[__XMLROOTNODENAME]["RespInfo"].OuterXml);
                }
                catch (Exception)
                {
                }
            }

            #endregion
        }

        #endregion
    }
}
