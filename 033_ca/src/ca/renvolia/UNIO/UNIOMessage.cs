/*
 * Holds the top-level UNIO message: routing and state values plus one instance of each detail
 * type, all created empty so they can be filled without null checks. GetXml writes the scalar
 * elements under a UNIO root, then appends at most one detail section chosen by Action. LoadXml
 * reads every element it finds, whatever the action, and hands detail elements to their own XML
 * setters. The XML constructor calls LoadXml, where parse errors propagate instead of being
 * swallowed as in the detail types. Static properties build preset request and response messages,
 * a new one on each access.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace ca.renvolia.UNIO
{
	public partial class UNIOMessage : UNIOMessageBase, IDisposable
	{
		#region Properties

		public ACTIONTYPES Action
		{
			get { return _actionType; }
			set { _actionType = value; }
		}

		public ApplicationsDetail Applications
		{
			get { return _applications; }
			set { _applications = value; }
		}

		public string Check
		{
			get { return _check; }
			set { _check = value; }
		}

		public string DefaultLanguage
		{
			get { return _defaultLanguage; }
			// Normalised so "EN " is stored as "en", and a null assignment throws. GetXml always
			// writes it, defaulting to "en".
			set { _defaultLanguage = value.Trim().ToLower(); }
		}

		public DisplayDetail DisplayRequest
		{
			get { return _display; }
			set { _display = value; }
		}

		public ExecuteDetail ExecuteRequest
		{
			get { return _execute; }
			set { _execute = value; }
		}

		/// <summary>
		/// Each pair becomes a child of FORMRESULTS whose element name is the key and whose text is
		/// the trimmed value, so every key must be a valid XML name.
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

		public bool IsAppRequestResponse
		{
			get
			{
				return string.IsNullOrWhiteSpace(this.AppId) == false && this.AppId.Equals(Guid.Empty) == false;
			}
		}

		/// <summary>
		/// Holds raw markup, not text. GetXml appends it to the root as XML, and LoadXml stores the
		/// whole LAYOUT element's OuterXml, so it round-trips as a LAYOUT element.
		/// </summary>
		public string Layout
		{
			get { return _layout; }
			set { _layout = value; }
		}

		public MenuDetail MenuRequest
		{
			get { return _menuRequest; }
			set { _menuRequest = value; }
		}

		public bool OptionSelected
		{
			get
			{
				return string.IsNullOrWhiteSpace(this.OptionSelection) == false;
			}
		}

		public string OptionSelection
		{
			get { return _optionSelection; }
			set { _optionSelection = value; }
		}

		/// <summary>
		/// Written only when true. A message without PRINTATTERMINAL loads as false only because
		/// that is the field's starting value.
		/// </summary>
		public bool PrintAtTerminal
		{
			get { return _printAtTerminal; }
			set { _printAtTerminal = value; }
		}

		public PrintJobsDetail PrintJobs
		{
			get { return _printJobs; }
			set { _printJobs = value; }
		}

		public PrintDetail PrintRequest
		{
			get { return _printRequest; }
			set { _printRequest = value; }
		}

		/// <summary>
		/// Like PrintAtTerminal, it is sent only when true, as "True".
		/// </summary>
		public bool PurchaseAsAuth
		{
			get { return _purchaseAsAuth; }
			set { _purchaseAsAuth = value; }
		}

		public List<string> Receipts
		{
			get { return _receipts; }
			set { _receipts = value; }
		}

		public string RegisterId
		{
			get { return _registerId; }
			set { _registerId = value; }
		}

		public string ResponseValue
		{
			get { return _responseValue; }
			set { _responseValue = value.Trim(); }
		}

		public ResultTypes ResultType
		{
			get { return _resultType; }
			set { _resultType = value; }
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

		/// <summary>
		/// GetXml and LoadXml in this class neither write nor read it.
		/// </summary>
		public Guid TaskId
		{
			get { return _taskId; }
			set { _taskId = value; }
		}

		public string TerminalId
		{
			get { return _terminalId; }
			set { _terminalId = value.Trim(); }
		}

		public TransactionDetail TransactionRequest
		{
			get { return _transaction; }
			set { _transaction = value; }
		}

		public MessageDetail UserMessage
		{
			get { return _userMessage; }
			set { _userMessage = value; }
		}

		/// <summary>
		/// Starts true and is always written, so the receiver always gets an explicit "True" or
		/// "False".
		/// </summary>
		public bool WaitForResponse
		{
			get { return _waitForResponse; }
			set { _waitForResponse = value; }
		}

		public override string XML
		{
			get { return GetXml(); }
			set { LoadXml(value); }
		}

		#endregion //Properties

		#region Data Members

		private ApplicationsDetail _applications = new ApplicationsDetail();
		private string _check = string.Empty;

		/// <summary>
		/// Lets Dispose run its work once; later calls return immediately.
		/// </summary>
		private bool _disposed = false;
		private ACTIONTYPES _actionType = ACTIONTYPES.Undefined;

		private string _defaultLanguage = "en";
		private DisplayDetail _display = new DisplayDetail();

		private ExecuteDetail _execute = new ExecuteDetail();

		private List<KeyValuePair<string, string>> _formResults = new List<KeyValuePair<string, string>>();

		private InputDetail _inputRequest = new InputDetail();

		private string _layout = string.Empty;
		
		private MenuDetail _menuRequest = new MenuDetail();
		private string _optionSelection = string.Empty;
		private bool _printAtTerminal = false;
		private PrintJobsDetail _printJobs = new PrintJobsDetail();
		private PrintDetail _printRequest = new PrintDetail();
		private bool _purchaseAsAuth = false;

		private List<string> _receipts = new List<string>();
		private string _registerId = string.Empty;
		private string _responseValue = string.Empty;
		private ResultTypes _resultType = ResultTypes.OK;

		private string _server = string.Empty;
		private string _table = string.Empty;
		private Guid _taskId = Guid.Empty;
		private string _terminalId = string.Empty;
		private TransactionDetail _transaction = new TransactionDetail();
		private MessageDetail _userMessage = new MessageDetail();
		private bool _waitForResponse = true;

		#endregion //Data Members

		#region Constructors

		public UNIOMessage() { }

		/// <summary>
		/// Loading starts from the defaults set by the field initialisers. An exception from
		/// LoadXml reaches the caller and no object is returned.
		/// </summary>
		public UNIOMessage(string xml) : this()
		{
			this.LoadXml(xml);
		}

		/// <summary>
		/// Dispose(false) only marks the object disposed and does not touch the detail references.
		/// </summary>
		~UNIOMessage()
		{
			Dispose(false);
		}

		#endregion //Constructors

		#region Public Methods

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Determines whether the message is type of UNIOMessage
		/// </summary>
		/// <param name="message"></param>
		/// <returns>True if type is UNIOMessage</returns>
		public static bool IsMessageType(string message)
		{
			// A plain text test, not a parse. "<UNIO>...</UNIO>" and "<UNIO a=\"1\">...</UNIO>"
			// pass, but an XML declaration, leading whitespace, a self-closing "<UNIO/>" or a
			// trailing newline make it false.
			return string.IsNullOrEmpty(message) == false &&
				(message.StartsWith(string.Format("<{0}>", __XMLROOTNODENAME)) || message.StartsWith(string.Format("<{0} ", __XMLROOTNODENAME))) &&
				message.EndsWith(string.Format("</{0}>", __XMLROOTNODENAME));
		}

		/// <summary>
		/// Gets the XML message based on the data
		/// </summary>
		/// <returns>XML String</returns>
		private string GetXml()
		{
			XmlDocument doc = new XmlDocument();
			doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));

			if (string.IsNullOrWhiteSpace(this.AppId) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("APPID"));
				// APPID is upper-cased on write, while LoadXml keeps whatever case arrives.
				doc[__XMLROOTNODENAME]["APPID"].InnerText = AppId.ToString().ToUpper();
			}

			if (string.IsNullOrWhiteSpace(this.UNIOLoggingIP) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("UNIOLOGGINGIP"));
				doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"].InnerText = UNIOLoggingIP.ToString();
			}

			// The logging port, version, language and action are always written, even when zero or
			// at their defaults.
			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("UNIOLOGGINGPORT"));
			doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"].InnerText = UNIOLoggingPort.ToString();

			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("VERSION"));
			doc[__XMLROOTNODENAME]["VERSION"].InnerText = Version.ToString();

			// AppendChild returns the new element, so InnerText is set on it directly without a
			// second lookup.
			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("DEFAULTLANGUAGE")).InnerText = DefaultLanguage;

			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("ACTION"));
			doc[__XMLROOTNODENAME]["ACTION"].InnerText = ((int)Action).ToString();

			// Appending to InnerXml reparses everything written so far together with the new
			// fragment.
			if (this.Applications.HasApplications == true)
				doc[__XMLROOTNODENAME].InnerXml += this.Applications.XML;

			if (string.IsNullOrEmpty(Check) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("CHECK"));
				doc[__XMLROOTNODENAME]["CHECK"].InnerText = Check;
			}

			// Layout must be well-formed markup; the InnerXml reparse throws on malformed text,
			// which escapes GetXml.
			if (string.IsNullOrWhiteSpace(this.Layout) == false)
				doc[__XMLROOTNODENAME].InnerXml += this.Layout;

			if (string.IsNullOrEmpty(OptionSelection) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("OPTIONSELECTION"));
				doc[__XMLROOTNODENAME]["OPTIONSELECTION"].InnerText = OptionSelection;
			}

			if (this.FormResults.Count > 0)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("FORMRESULTS"));

				foreach (KeyValuePair<string, string> result in this.FormResults)
				{
					// CreateElement throws XmlException for a key that is not a valid XML name,
					// and Trim throws for a null value.
					XmlNode Label = doc[__XMLROOTNODENAME]["FORMRESULTS"].AppendChild(doc.CreateElement(result.Key));
					Label.InnerText = result.Value.Trim();
				}
			}

			if (PrintAtTerminal == true)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PRINTATTERMINAL"));
				doc[__XMLROOTNODENAME]["PRINTATTERMINAL"].InnerText = PrintAtTerminal.ToString();
			}

			if (PrintJobs.Count > 0)
				doc[__XMLROOTNODENAME].InnerXml += PrintJobs.XML;

			if (PurchaseAsAuth == true)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("PURCHASEASAUTH"));
				doc[__XMLROOTNODENAME]["PURCHASEASAUTH"].InnerText = PurchaseAsAuth.ToString();
			}

			if (Receipts.Count > 0)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RECEIPTS"));
				foreach (string receipt in Receipts)
				{
					// Receipts are written in list order as RECEIPT elements; LoadXml reads them
					// back from every child of RECEIPTS.
					XmlNode receiptNode = doc.CreateElement("RECEIPT");
					receiptNode.InnerText = receipt;

					doc[__XMLROOTNODENAME]["RECEIPTS"].AppendChild(receiptNode);
				}
			}

			if (string.IsNullOrEmpty(RegisterId) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("REGISTERID"));
				doc[__XMLROOTNODENAME]["REGISTERID"].InnerText = RegisterId;
			}

			if (string.IsNullOrWhiteSpace(ResponseValue) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RESPONSEVALUE"));
				doc[__XMLROOTNODENAME]["RESPONSEVALUE"].InnerText = ResponseValue;
			}

			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("RESULTTYPE"));
			doc[__XMLROOTNODENAME]["RESULTTYPE"].InnerText = ((int)ResultType).ToString();

			if (string.IsNullOrWhiteSpace(TerminalIPAddress) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALIP"));
				doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText = TerminalIPAddress;
			}

			if (string.IsNullOrEmpty(Server) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("SERVER"));
				doc[__XMLROOTNODENAME]["SERVER"].InnerText = Server;
			}

			if (string.IsNullOrEmpty(Table) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TABLE"));
				doc[__XMLROOTNODENAME]["TABLE"].InnerText = Table;
			}

			if (string.IsNullOrEmpty(TerminalId) == false)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALID"));
				doc[__XMLROOTNODENAME]["TERMINALID"].InnerText = TerminalId;
			}

			// A port of zero or less counts as unset and is omitted.
			if (TerminalIPPort > 0)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALPORT"));
				doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText = TerminalIPPort.ToString();
			}

			if (string.IsNullOrWhiteSpace(TerminalSerialNumber) == false)
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("TERMINALSERIALNUMBER")).InnerText = TerminalSerialNumber;

			if (UserMessage.Paragraphs.Count > 0)
			{
				doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("USERMESSAGE"));
				// The MessageDetail output is nested inside USERMESSAGE, as
				// <USERMESSAGE><MESSAGE>...</MESSAGE></USERMESSAGE>, so LoadXml passes
				// USERMESSAGE's InnerXml rather than its OuterXml.
				doc[__XMLROOTNODENAME]["USERMESSAGE"].InnerXml = UserMessage.XML;
			}

			doc[__XMLROOTNODENAME].AppendChild(doc.CreateElement("WAITFORRESPONSE"));
			doc[__XMLROOTNODENAME]["WAITFORRESPONSE"].InnerText = WaitForResponse.ToString();

			// Only the detail that matches Action is written, so Action Print appends PRINT alone
			// even if the menu or input details hold data. Applications and PrintJobs above are
			// written whenever they are non-empty, whatever the action.
			if (Action == ACTIONTYPES.Display)
				doc[__XMLROOTNODENAME].InnerXml += DisplayRequest.XML;

			if (Action == ACTIONTYPES.ExecuteRequest)
				doc[__XMLROOTNODENAME].InnerXml += ExecuteRequest.XML;

			if (Action == ACTIONTYPES.InputRequest || Action == ACTIONTYPES.InputResponse)
				doc[__XMLROOTNODENAME].InnerXml += this.InputRequest.XML;

			if (Action == ACTIONTYPES.MenuDisplay || Action == ACTIONTYPES.MenuSelection)
				doc[__XMLROOTNODENAME].InnerXml += MenuRequest.XML;

			if (Action == ACTIONTYPES.Print)
				doc[__XMLROOTNODENAME].InnerXml += PrintRequest.XML;

			// Payment request and response, split payment and configuration all share the
			// Transaction section.
			if (Action == ACTIONTYPES.PaymentRequest || Action == ACTIONTYPES.PaymentResponse || Action == ACTIONTYPES.CONFIGURATION
				|| Action == ACTIONTYPES.SplitPayment)
				doc[__XMLROOTNODENAME].InnerXml += TransactionRequest.XML;

			return doc.InnerXml;
		}

		/// <summary>
		/// Loads the XML message into its data structure
		/// </summary>
		/// <param name="xmlData">XML message</param>
		private void LoadXml(string xmlData)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.XmlResolver = null;
				doc.InnerXml = xmlData;

				// A root other than UNIO returns with nothing loaded and no error.
				if (doc[__XMLROOTNODENAME] == null)
					return;

				//Load
				if (doc[__XMLROOTNODENAME]["APPID"] != null && string.IsNullOrWhiteSpace(doc[__XMLROOTNODENAME]["APPID"].InnerText) == false)
					this.AppId = doc[__XMLROOTNODENAME]["APPID"].InnerText;

				if (doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"] != null)
					this.UNIOLoggingIP = doc[__XMLROOTNODENAME]["UNIOLOGGINGIP"].InnerText;

				// Convert.ToInt32 throws on non-numeric text. The catch rethrows, so the load
				// stops there with the values read so far already set.
				if (doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"] != null)
					this.UNIOLoggingPort = Convert.ToInt32(doc[__XMLROOTNODENAME]["UNIOLOGGINGPORT"].InnerText);

				if (doc[__XMLROOTNODENAME]["VERSION"] != null)
					this.Version = Convert.ToInt32(doc[__XMLROOTNODENAME]["VERSION"].InnerText);

				if (doc[__XMLROOTNODENAME]["ACTION"] != null)
					this.Action = (ACTIONTYPES)Convert.ToInt32(doc[__XMLROOTNODENAME]["ACTION"].InnerText);

				if (doc[__XMLROOTNODENAME]["CHECK"] != null)
					this.Check = doc[__XMLROOTNODENAME]["CHECK"].InnerText;

				if (doc[__XMLROOTNODENAME]["DEFAULTLANGUAGE"] != null)
					this.DefaultLanguage = doc[__XMLROOTNODENAME]["DEFAULTLANGUAGE"].InnerText;

				if (doc[__XMLROOTNODENAME]["OPTIONSELECTION"] != null)
					this.OptionSelection = doc[__XMLROOTNODENAME]["OPTIONSELECTION"].InnerText;

				if (doc[__XMLROOTNODENAME]["FORMRESULTS"] != null)
				{
					// Appended to existing results. Each child's name becomes the key and its text
					// the value, the reverse of what GetXml writes.
					foreach (XmlNode node in doc[__XMLROOTNODENAME]["FORMRESULTS"].ChildNodes)
						this.FormResults.Add(new KeyValuePair<string, string>(node.Name, node.InnerText));
				}

				if (doc[__XMLROOTNODENAME]["LAYOUT"] != null)
					this.Layout = doc[__XMLROOTNODENAME]["LAYOUT"].OuterXml;

				if (doc[__XMLROOTNODENAME]["SERVER"] != null)
					this.Server = doc[__XMLROOTNODENAME]["SERVER"].InnerText;

				if (doc[__XMLROOTNODENAME]["TABLE"] != null)
					this.Table = doc[__XMLROOTNODENAME]["TABLE"].InnerText;

				if (doc[__XMLROOTNODENAME]["PRINTATTERMINAL"] != null)
					this.PrintAtTerminal = Convert.ToBoolean(doc[__XMLROOTNODENAME]["PRINTATTERMINAL"].InnerText);

				if (doc[__XMLROOTNODENAME]["PURCHASEASAUTH"] != null)
					this.PurchaseAsAuth = Convert.ToBoolean(doc[__XMLROOTNODENAME]["PURCHASEASAUTH"].InnerText);

				// Receipt text is added after any receipts already in the list.
				if (doc[__XMLROOTNODENAME]["RECEIPTS"] != null && doc[__XMLROOTNODENAME]["RECEIPTS"].ChildNodes.Count > 0)
				{
					foreach (XmlNode receipt in doc[__XMLROOTNODENAME]["RECEIPTS"])
						Receipts.Add(receipt.InnerText);
				}

				if (doc[__XMLROOTNODENAME]["REGISTERID"] != null)
					this.RegisterId = doc[__XMLROOTNODENAME]["REGISTERID"].InnerText;

				if (doc[__XMLROOTNODENAME]["RESPONSEVALUE"] != null)
					this.ResponseValue = doc[__XMLROOTNODENAME]["RESPONSEVALUE"].InnerText;

				if (doc[__XMLROOTNODENAME]["RESULTTYPE"] != null)
					this.ResultType = (ResultTypes)Convert.ToInt32(doc[__XMLROOTNODENAME]["RESULTTYPE"].InnerText);

				if (doc[__XMLROOTNODENAME]["TERMINALID"] != null)
					this.TerminalId = doc[__XMLROOTNODENAME]["TERMINALID"].InnerText;

				if (doc[__XMLROOTNODENAME]["TERMINALIP"] != null)
					this.TerminalIPAddress = doc[__XMLROOTNODENAME]["TERMINALIP"].InnerText;

				if (doc[__XMLROOTNODENAME]["TERMINALSERIALNUMBER"] != null)
					this.TerminalSerialNumber = doc[__XMLROOTNODENAME]["TERMINALSERIALNUMBER"].InnerText;

				if (doc[__XMLROOTNODENAME]["TERMINALPORT"] != null)
					this.TerminalIPPort = Convert.ToInt32(doc[__XMLROOTNODENAME]["TERMINALPORT"].InnerText);

				if (doc[__XMLROOTNODENAME]["USERMESSAGE"] != null)
					this.UserMessage.XML = doc[__XMLROOTNODENAME]["USERMESSAGE"].InnerXml;

				if (doc[__XMLROOTNODENAME]["WAITFORRESPONSE"] != null)
					this.WaitForResponse = Convert.ToBoolean(doc[__XMLROOTNODENAME]["WAITFORRESPONSE"].InnerText);

				//Special Sub elements
				if (doc[__XMLROOTNODENAME]["APPLICATIONS"] != null)
					this.Applications.XML = doc[__XMLROOTNODENAME]["APPLICATIONS"].OuterXml;

				// Detail sections load whenever present, regardless of Action. Each detail
				// swallows its own parse errors, so a bad section leaves that detail partly filled
				// without failing the message.
				if (doc[__XMLROOTNODENAME]["DISPLAY"] != null)
					this.DisplayRequest.XML = doc[__XMLROOTNODENAME]["DISPLAY"].OuterXml;

				if (doc[__XMLROOTNODENAME]["EXECUTE"] != null)
					this.ExecuteRequest.XML = doc[__XMLROOTNODENAME]["EXECUTE"].OuterXml;

				if (doc[__XMLROOTNODENAME]["INPUT"] != null)
					this.InputRequest.XML = doc[__XMLROOTNODENAME]["INPUT"].OuterXml;

				if (doc[__XMLROOTNODENAME]["MENU"] != null)
					this.MenuRequest.XML = doc[__XMLROOTNODENAME]["MENU"].OuterXml;

				if (doc[__XMLROOTNODENAME]["PRINT"] != null)
					this.PrintRequest.XML = doc[__XMLROOTNODENAME]["PRINT"].OuterXml;

				if (doc[__XMLROOTNODENAME]["PRINTJOBS"] != null)
					this.PrintJobs.XML = doc[__XMLROOTNODENAME]["PRINTJOBS"].OuterXml;

				// Matched as "Transaction" in this exact case, the root name TransactionDetail
				// writes.
				if (doc[__XMLROOTNODENAME]["Transaction"] != null)
					this.TransactionRequest.XML = doc[__XMLROOTNODENAME]["Transaction"].OuterXml;
			}
			catch (Exception ex)
			{
				// A bare throw keeps the original stack trace.
				throw;
			}
		}

		#endregion //Public Methods

		#region Protected Methods

		/// <summary>
		/// After Dispose(true), the display, input, menu and print properties return null. Reading
		/// them then, or serialising a message whose Action selects one of them, throws
		/// NullReferenceException.
		/// </summary>
		protected void Dispose(bool disposing)
		{
			if (_disposed == true)
				return;

			if (disposing)
			{
				this.DisplayRequest = null;
				this.InputRequest = null;
				this.MenuRequest = null;
				this.PrintRequest = null;
			}

			_disposed = true;
		}

		#endregion //Protected Methods

		#region Standard Responses

		/// <summary>
		/// Each standard message is an expression-bodied property, so every access builds a new
		/// instance and changes to one never affect the next.
		/// </summary>
		public static UNIOMessage RESPONSE_ERROR => new UNIOMessage() { ResultType = ResultTypes.ERROR };

		public static UNIOMessage RESPONSE_COMMUNICATIONERROR => new UNIOMessage() { ResultType = ResultTypes.ERROR, ResponseValue = "Communication Timeout" };

		public static UNIOMessage RESPONSE_RESET => new UNIOMessage() { Action = ACTIONTYPES.RESET };

		public static UNIOMessage RESPONSE_SUCCESS => new UNIOMessage() { ResultType = ResultTypes.OK };

		public static UNIOMessage RESPONSE_TERMINALINUSE => new UNIOMessage() { ResultType = ResultTypes.INUSE, ResponseValue = "Terminal In Use" };

		public static UNIOMessage RESPONSE_TRANSCOMPLETE => new UNIOMessage() { Action = ACTIONTYPES.TransComplete, WaitForResponse = false };

		public static UNIOMessage REQUEST_REQUESTPENDING => new UNIOMessage() { Action =  ACTIONTYPES.AnnounceRequestPending };

		public static UNIOMessage REQUEST_CANCELTRANSACTION => new UNIOMessage() { Action = ACTIONTYPES.CancelTablePayTrans };

		/// <summary>
		/// A new Guid is generated on each access, so two reads give different task ids.
		/// </summary>
		public static UNIOMessage REQUEST_STARTTRANSACTION => new UNIOMessage() { Action = ACTIONTYPES.StartTablePayTrans, TaskId = System.Guid.NewGuid() };

		public static UNIOMessage REQUEST_INPUT_SERVERNUMBER {
			get{
				var message = new UNIOMessage() { Action = ACTIONTYPES.InputRequest };
				// Adding a paragraph makes InputDetail.GetXml emit MESSAGE. ServerNumber and
				// NumericWhole are then written as SPECIALINPUTTYPE 1 and TYPE 1.
				message.InputRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph { Text = "Server Number" });
				message.InputRequest.SpecialInputType = UNIOMessage.InputDetail.SPECIALINPUTTYPES.ServerNumber;
				message.InputRequest.Type = UNIOMessage.InputDetail.InputTypes.NumericWhole;
				return message;
			}
		}

		public static UNIOMessage REQUEST_INPUT_TABLENUMBER {
			get
			{
				var message = new UNIOMessage() { Action = ACTIONTYPES.InputRequest };
				message.InputRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph { Text = "Table Number" });
				message.InputRequest.SpecialInputType = UNIOMessage.InputDetail.SPECIALINPUTTYPES.Table;
				message.InputRequest.Type = UNIOMessage.InputDetail.InputTypes.NumericWhole;
				return message;
			}
		}

		public static UNIOMessage REQUEST_INPUT_CHECKNUMBER {
			get
			{
				var message = new UNIOMessage() { Action = ACTIONTYPES.InputRequest };
				message.InputRequest.Message.Paragraphs.Add(new UNIOMessage.MessageDetail.Paragraph { Text = "Check Number" });
				message.InputRequest.SpecialInputType = UNIOMessage.InputDetail.SPECIALINPUTTYPES.Check;
				message.InputRequest.Type = UNIOMessage.InputDetail.InputTypes.NumericWhole;
				return message;
			}
		}

		public static UNIOMessage REQUEST_MENU_SELECTCHECK {
			get
			{
				// An empty menu, serialised as <MENU /> with no items, title or tag.
				return new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay };
			}
		}

		public static UNIOMessage REQUEST_MENU_SELECTPAYMENTMETHOD {
			get
			{
				var message = new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay };
				// Title is left empty, so each ITEM carries only TEXT and VALUE, and a selection
				// reports the VALUE, such as "CRDB".
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Credit/Debit", Value = "CRDB" });
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Gift Card", Value = "GIFT" });
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Cash", Value = "CASH" });
				return message;
			}
		}

		public static UNIOMessage REQUEST_MENU_SELECTTABLEORCHECK {
			get
			{
				var message = new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay };
				// Same item layout as the payment menu; the values "TABLELIST", "TABLENUMBER" and
				// "CHECK" come back as the selection.
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Table List", Value = "TABLELIST" });
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Table #", Value = "TABLENUMBER" });
				message.MenuRequest.Items.Add(new UNIOMessage.MenuDetail.MenuItem() { Text = "Check #", Value = "CHECK" });
				return message;
			}
		}

		public static UNIOMessage REQUEST_MENU_SELECTTABLE {
			get
			{
				// Identical to REQUEST_MENU_SELECTCHECK: an empty MenuDisplay message.
				return new UNIOMessage() { Action = ACTIONTYPES.MenuDisplay };
			}
		}

		#endregion //Standard Responses
	}

}
