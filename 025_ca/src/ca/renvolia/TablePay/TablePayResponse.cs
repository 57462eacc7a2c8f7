/*
 * Holds the outcome of a table-pay request and converts it to and from XML. The outcome is a
 * result code and text, tables and checks, a menu of key/value pairs, receipts, the terminal
 * address, an embedded payment request and a transaction history. Reading the Xml property builds
 * a fresh document from the current fields and leaves out most empty or zero values. Assigning it
 * parses a document and fills the fields, appending to any lists that already hold items. The two
 * nested types follow the same pattern, and the response embeds the history list's XML and later
 * hands it back whole to the list's loader. All three loaders catch every exception and return, so
 * a bad value stops a load partway and leaves the fields read before it set.
 */
namespace ca.renvolia.TablePay
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;
    using System.Xml.Serialization;
    using ca.renvolia.POS;
    using Newtonsoft.Json;
    using ZenbeVia;

    /// <summary>
    /// base response for returned from the inbound web service request
    /// </summary>
    [Serializable]
    public class TablePayResponse : TablePayBase
    {
        /// <summary>
        /// Name of the root element, which GetXml writes and LoadXml requires. A document with any
        /// other root loads nothing and leaves every field at its current value.
        /// </summary>
        public const string __XMLROOTNODENAME = "TablePayResponse";
        /// <summary>
        /// These explicit backing fields let LoadXml parse straight into them as out arguments to
        /// TryParse, which a property cannot be.
        /// </summary>
        private double _amountPaid = 0;
        private int _checksRemaining = 0;
        private int _serviceRequestNumber;
        private int _terminalPort;
        private Guid _transactionToken = Guid.Empty;
		/// <summary>
		/// Starts non-null so GetXml can check its Count on a response that never received a
		/// history.
		/// </summary>
		private TransactionHistoryList _transactionHistory = new TransactionHistoryList();

        /// <summary>
        /// Each of these static properties builds a new instance on every read. A caller can
        /// therefore change the returned object without affecting later reads.
        /// </summary>
        public static TablePayResponse RESPONSE_ACKNOWLEDGEMENT
        {
            get
            {
                return new TablePayResponse() { responseCode = ResultCodes.SUCCESS_ACKNOWLEDGEMENT };
            }
        }
        public static TablePayResponse RESPONSE_FAIL
        {
            get
            {
                return new TablePayResponse() { responseCode = ResultCodes.ERROR_UNSPECIFIED };
            }
        }
        public static TablePayResponse RESPONSE_FAIL_TERMINALNOTCONFIGURED
        {
            get
            {
                return new TablePayResponse() { responseCode = ResultCodes.ERROR_TERMINALNOTCONFIGURED };
            }
        }
        public static TablePayResponse RESPONSE_FAIL_NOCOMMUNICATIONWITHSERVICE
        {
            get
            {
                // This is the only preset that also fills responseText. The others leave it empty,
                // so GetXml omits the ResponseText element for them.
                return new TablePayResponse() { responseCode = ResultCodes.ERROR_COMMUNICATION, responseText = "Unable to communicate with Renvolia" };
            }
        }
        public static TablePayResponse RESPONSE_SUCCESS
        {
            get
            {
                return new TablePayResponse() { responseCode = ResultCodes.SUCCESS };
            }
        }
        public double amountPaid
        {
            get { return _amountPaid; }
            set { _amountPaid = value; }
        }
        public List<KeyValuePair<string, string>> Menu { get; set; }
        public List<POSCheck> checks { get; set; }
        public int checksRemaining
        {
            get { return _checksRemaining; }
            set { _checksRemaining = value; }
        }
        /// <summary>
        /// Counts the checks inside the tables list, not the top-level checks list. A response
        /// whose only checks are in the checks list reports false here.
        /// </summary>
        public bool hasChecks
        {
            get
            {
                return (tables.SelectMany(x => x.checks).Count() > 0);
            }
        }
        public bool hasTables
        {
            get
            {
                return (tables.Count > 0);
            }
        }
        public bool hasReceipts
        {
            get
            {
                return receipts.Count>0;
            }
        }
        public ResultCodes responseCode { get; set; }
        public List<string> receipts { get; set; }
        public string responseText { get; set; }
		public int serviceRequestNumber
        {
            get { return _serviceRequestNumber; }
            set { _serviceRequestNumber = value; }
        }
        /// <summary>
        /// True for both plain success and acknowledgement. Every other code, including any value
        /// cast in from XML, counts as failure.
        /// </summary>
        public bool success
        {
            get { return ((responseCode == ResultCodes.SUCCESS) || (responseCode == ResultCodes.SUCCESS_ACKNOWLEDGEMENT)); }
        }
        public bool supportsTipOnlyPayments { get; set; }
        public List<POSTable> tables { get; set; }
        public string terminalIp { get; set; }
        public ProcessorRequestParamCrDB paymentRequest { get; set; }
        public int terminalPort
        {
            get { return _terminalPort; }
            set { _terminalPort = value; }
        }
        public Guid transactionToken
        {
            get { return _transactionToken; }
            set { _transactionToken = value; }
        }
		public TransactionHistoryList transHistory
        {
            get { return _transactionHistory; }
            set { _transactionHistory = value; }
        }
        /// <summary>
        /// Left out of XmlSerializer output because the property is derived from the other fields.
        /// Setting it runs LoadXml against this instance, so lists that already hold items get the
        /// parsed items appended.
        /// </summary>
        [XmlIgnore]
        public string Xml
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
        /// Every list and the payment request start non-null, because GetXml reads their Count or
        /// Action without null checks. SourceInterface starts as INGENICO_PAT, so it is written to
        /// XML unless set back to UNSPECIFIED.
        /// </summary>
        public TablePayResponse()
        {
            amountPaid = 0;
            checks = new List<POSCheck>();
            checksRemaining = 0;
            Menu = new List<KeyValuePair<string, string>>();
            paymentRequest = new ProcessorRequestParamCrDB();
            receipts = new List<string>();
            responseText = string.Empty;
            tables = new List<POSTable>();
            terminalIp = string.Empty;
            terminalPort = 0;
            transactionToken = Guid.Empty;
            SourceInterface = POS_TERM_INTERFACES.INGENICO_PAT;
        }
		/// <summary>
		/// Runs the default constructor first, so the lists exist before LoadXml adds parsed items
		/// to them. Fields missing from the XML keep those defaults.
		/// </summary>
		public TablePayResponse(string xml) : this()
        {
            Xml = xml;
        }
        /// <summary>
        /// Builds a new document from the current fields and returns its InnerXml, which carries no
        /// XML declaration. Most elements appear only when their value is non-empty or positive. A
        /// missing element reads back as the constructor default, so a value of zero round-trips
        /// even though it is not written.
        /// </summary>
        private string GetXml()
        {
            XmlDocument theMessage = new XmlDocument();
            theMessage.AppendChild(theMessage.CreateElement(__XMLROOTNODENAME));
            if (SourceInterface != POS_TERM_INTERFACES.UNSPECIFIED) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("SourceInterface")).InnerText = ((int)SourceInterface).ToString();
            if (!string.IsNullOrWhiteSpace(SourceResponseCode)) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("SourceResponseCode")).InnerText = SourceResponseCode;
            if (!string.IsNullOrWhiteSpace(SourceResponseText)) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("SourceResponseText")).InnerText = SourceResponseText;
            // Written only when true, as "True" from bool.ToString. LoadXml's bool.TryParse
            // accepts that text regardless of case.
            if (supportsTipOnlyPayments == true) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("supportsTipOnlyPayments")).InnerText = supportsTipOnlyPayments.ToString();
            // Only positive amounts are written, and the fraction is kept.
            // For example, 12.75 is written as "12.75", and the load reads back 12.75.
            if (amountPaid > 0) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("AmountPaid")).InnerText = amountPaid.ToString();
            if (checks.Count > 0)
            {
                theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("Checks"));
                foreach (var check in checks)
                {
                    // Each check's XML is appended as text and re-parsed into the Checks element,
                    // so each one must be a well-formed fragment. A malformed fragment throws out
                    // of GetXml.
                    theMessage[__XMLROOTNODENAME]["Checks"].InnerXml += check.XML;
                }
            }
            if (checksRemaining > 0)
            {
                theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("ChecksRemaining"));
                theMessage[__XMLROOTNODENAME]["ChecksRemaining"].InnerText = checksRemaining.ToString();
            }
            if (Menu.Count > 0)
            {
                theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("Menu"));
                foreach (var kp in Menu)
                {
                    // Each pair becomes its own element. For example, ("1","Pay") gives
                    // <MenuItem><Key>1</Key><Value>Pay</Value></MenuItem>, which is the shape
                    // LoadXml reads back.
                    XmlNode kpNode = theMessage.CreateElement("MenuItem");
                    kpNode.AppendChild(theMessage.CreateElement("Key"));
                    kpNode["Key"].InnerText = kp.Key;
                    kpNode.AppendChild(theMessage.CreateElement("Value"));
                    kpNode["Value"].InnerText = kp.Value;

                    theMessage[__XMLROOTNODENAME]["Menu"].AppendChild(kpNode);
                }
            }
            theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("SourceResponseCode")).InnerText = SourceResponseCode;
            // The result code is always written as its integer value, even when it is the default,
            // so a reader always finds a code.
            theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("ResponseCode")).InnerText = ((int)responseCode).ToString();
            if (!string.IsNullOrWhiteSpace(responseText)) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("ResponseText")).InnerText = responseText;
            if (tables.Count > 0)
            {
                theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("Tables"));
                foreach (var t in tables)
                {
                    theMessage[__XMLROOTNODENAME]["Tables"].InnerXml += t.XML;
                }
            }
            if (!string.IsNullOrWhiteSpace(terminalIp)) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("TerminalIp")).InnerText = terminalIp;
            if (terminalPort > 0) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("TerminalPort")).InnerText = terminalPort.ToString();
            if (transactionToken != Guid.Empty) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("TransactionToken")).InnerText = transactionToken.ToString();
            // The payment request is included only when its Action is set. Its serialized form
            // becomes the inner XML of PaymentRequest, and LoadXml passes that same inner XML to
            // DeSerializeXMLRequest.
            if (!string.IsNullOrWhiteSpace(paymentRequest.Action)) theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("PaymentRequest")).InnerXml = paymentRequest.SerializeRequest();

            if (hasReceipts)
            {
                theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("Receipts"));

                foreach(var receipt in receipts)
                {
                    var receiptNode = theMessage.CreateElement("Receipt");

                    // InnerText escapes markup characters, so receipt text that contains < or &
                    // survives the round trip unchanged.
                    receiptNode.InnerText = receipt;

                    theMessage[__XMLROOTNODENAME]["Receipts"].AppendChild(receiptNode);
                }
            }

            if (transHistory.Count > 0)
            {
                // Appends the history list's own root element, TRANSACTIONHISTORYLIST, as a child
                // of this root. LoadXml looks it up by that name and passes its OuterXml back to
                // the list.
                theMessage[__XMLROOTNODENAME].InnerXml += transHistory.Xml;
            }

            return theMessage.InnerXml;
        }
        /// <summary>
        /// Parses xmlData and fills the fields element by element in a fixed order. Any exception,
        /// such as malformed XML or a non-numeric SourceInterface or ResponseCode, ends the load
        /// silently, keeping whatever was set before the failure.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            XmlDocument tempMessage = new XmlDocument();
            // With no resolver, external DTDs and entities in the incoming text are not fetched.
            tempMessage.XmlResolver = null;
            try
            {
                tempMessage.InnerXml = xmlData;
                if (tempMessage[__XMLROOTNODENAME] != null)
                {
                    if (tempMessage[__XMLROOTNODENAME]["SourceInterface" ] != null) SourceInterface = (POS_TERM_INTERFACES)Convert.ToInt32(tempMessage[__XMLROOTNODENAME]["SourceInterface"].InnerText);
                    if (tempMessage[__XMLROOTNODENAME]["SourceResponseCode"] != null) SourceResponseCode = tempMessage[__XMLROOTNODENAME]["SourceResponseCode"].InnerText;
                    if (tempMessage[__XMLROOTNODENAME]["SourceResponseText"] != null) SourceResponseText = tempMessage[__XMLROOTNODENAME]["SourceResponseText"].InnerText;
                    bool tempbool;
                    if (tempMessage[__XMLROOTNODENAME]["supportsTipOnlyPayments"] != null && bool.TryParse(tempMessage[__XMLROOTNODENAME]["supportsTipOnlyPayments"].InnerText,out tempbool)) supportsTipOnlyPayments = tempbool;
                    // On a parse failure TryParse writes 0 into the field, so malformed text
                    // clears any earlier value instead of keeping it. The same holds for
                    // ChecksRemaining, TerminalPort (0) and TransactionToken (Guid.Empty).
                    if (tempMessage[__XMLROOTNODENAME]["AmountPaid"] != null) double.TryParse(tempMessage[__XMLROOTNODENAME]["AmountPaid"].InnerText, out _amountPaid);
                    if (tempMessage[__XMLROOTNODENAME]["Checks"] != null)
                    {
                        foreach (XmlNode n in tempMessage[__XMLROOTNODENAME]["Checks"].ChildNodes)
                        {
                            // Each child element becomes a check built from its full outer XML.
                            // The items are appended, so loading twice into one instance
                            // duplicates them.
                            checks.Add(new POSCheck(n.OuterXml));
                        }
                    }
                    if (tempMessage[__XMLROOTNODENAME]["ChecksRemaining"] != null) int.TryParse(tempMessage[__XMLROOTNODENAME]["ChecksRemaining"].InnerText, out _checksRemaining);
                    if (tempMessage[__XMLROOTNODENAME]["Menu"] != null)
                    {
                        foreach (XmlNode n in tempMessage[__XMLROOTNODENAME]["Menu"].ChildNodes)
                        {
                            // A MenuItem missing Key or Value makes the indexer return null and
                            // throw. This inner catch skips only that item, and the remaining
                            // items still load.
                            try
                            {
                                Menu.Add(new KeyValuePair<string, string>(n["Key"].InnerText, n["Value"].InnerText));
                            }
                            catch { }
                        }
                    }
                    if (tempMessage[__XMLROOTNODENAME]["SourceResponseCode"] != null) SourceResponseCode = tempMessage[__XMLROOTNODENAME]["SourceResponseCode"].InnerText;
                    // Convert.ToInt32 throws on non-numeric text, which ends the whole load here.
                    // An integer outside the enum's defined values is still cast and stored.
                    if (tempMessage[__XMLROOTNODENAME]["ResponseCode"] != null) responseCode = (ResultCodes)Convert.ToInt32(tempMessage[__XMLROOTNODENAME]["ResponseCode"].InnerText);
                    if (tempMessage[__XMLROOTNODENAME]["ResponseText"] != null) responseText = tempMessage[__XMLROOTNODENAME]["ResponseText"].InnerText;
                    if (tempMessage[__XMLROOTNODENAME]["Tables"] != null)
                    {
                        foreach (XmlNode n in tempMessage[__XMLROOTNODENAME]["Tables"].ChildNodes)
                        {
                            tables.Add(new POSTable(n.OuterXml));
                        }
                    }
                    if (tempMessage[__XMLROOTNODENAME]["TerminalIp"] != null) terminalIp = tempMessage[__XMLROOTNODENAME]["TerminalIp"].InnerText;
                    if (tempMessage[__XMLROOTNODENAME]["TerminalPort"] != null) int.TryParse(tempMessage[__XMLROOTNODENAME]["TerminalPort"].InnerText, out _terminalPort);
                    if (tempMessage[__XMLROOTNODENAME]["TransactionToken"] != null) Guid.TryParse(tempMessage[__XMLROOTNODENAME]["TransactionToken"].InnerText, out _transactionToken);
                    if (tempMessage[__XMLROOTNODENAME]["Receipts"] != null)
                    {
                        foreach (XmlNode n in tempMessage[__XMLROOTNODENAME]["Receipts"].ChildNodes)
                        {
                            // Receipts are read from each child's InnerText, which undoes the
                            // escaping done by GetXml.
                            receipts.Add(n.InnerText);
                        }
                    }
                    if (tempMessage[__XMLROOTNODENAME]["PaymentRequest"] != null) paymentRequest.DeSerializeXMLRequest(tempMessage[__XMLROOTNODENAME]["PaymentRequest"].InnerXml);

                    // The history element is handed over whole, root included, because
                    // TransactionHistoryList.LoadXml expects its own root name.
                    if (tempMessage[__XMLROOTNODENAME]["TRANSACTIONHISTORYLIST"] != null)
                        transHistory.Xml = tempMessage[__XMLROOTNODENAME]["TRANSACTIONHISTORYLIST"].OuterXml;
                }
                return;
            }
            catch (Exception)
            {
                return;
            }
        }

		#region Internal Classes
        
		/// <summary>
		/// One history entry, serialized as a single TH element whose fields are short attributes.
		/// For example, ApprovalCode "123" and Tip 150 give AC="123" TP="150".
		/// </summary>
		public class TransactionHistory
		{
			public const string __XMLROOTNODENAME = "TH";

			public string ApprovalCode
			{
				get;
				set;
			}

			/// <summary>
			/// Amount, Surcharge and Tip are whole integers. Each is written only when it is above
			/// zero, so a zero or negative value reads back as 0.
			/// </summary>
			public Int32 Amount
			{
				get;
				set;
			}

			public string CardNumber
			{
				get;
				set;
			}

			public string CardType
			{
				get;
				set;
			}

			public string CardEntryMethod
			{
				get;
				set;
			}

			public string CVM
			{
				get;
				set;
			}

			public string PaymentId
			{
				get;
				set;
			}
            
			public string RenvoliaTransId
			{
				get;
				set;
			}

			public string SequenceNumber
			{
				get;
				set;
			}

			public Int32 Surcharge
			{
				get;
				set;
			}

			public Int32 Tip
			{
				get;
				set;
			}

			public string Trace
			{
				get;
				set;
			}

			public DateTime TransDate
			{
				get;
				set;
			}

			[XmlIgnore]
			public string Xml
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
			/// Builds a lone TH element. Text fields are written only when they are non-blank, and
			/// numeric fields only when they are positive.
			/// </summary>
			private string GetXml()
			{
				var theMessage = new XmlDocument();
				theMessage.AppendChild(theMessage.CreateElement(__XMLROOTNODENAME));
				if (!string.IsNullOrWhiteSpace(ApprovalCode))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("AC"));
					theMessage[__XMLROOTNODENAME].Attributes["AC"].Value = ApprovalCode;
				}

				if(Amount > 0)
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("AM"));
					theMessage[__XMLROOTNODENAME].Attributes["AM"].Value = Amount.ToString();
				}

				if(!string.IsNullOrWhiteSpace(CardEntryMethod))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("EM"));
					theMessage[__XMLROOTNODENAME].Attributes["EM"].Value = CardEntryMethod;
				}

				if(!string.IsNullOrWhiteSpace(CardNumber))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("CN"));
					theMessage[__XMLROOTNODENAME].Attributes["CN"].Value = CardNumber;
				}

				if(!string.IsNullOrWhiteSpace(CardType))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("CT"));
					theMessage[__XMLROOTNODENAME].Attributes["CT"].Value = CardType;
				}

				if(!string.IsNullOrWhiteSpace(CVM))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("CV"));
					theMessage[__XMLROOTNODENAME].Attributes["CV"].Value = CVM;
				}

				if(!string.IsNullOrWhiteSpace(PaymentId))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("PI"));
					theMessage[__XMLROOTNODENAME].Attributes["PI"].Value = PaymentId;
				}

				if(!string.IsNullOrWhiteSpace(RenvoliaTransId))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("PTI"));
					theMessage[__XMLROOTNODENAME].Attributes["PTI"].Value = RenvoliaTransId;
				}

				if(!string.IsNullOrWhiteSpace(SequenceNumber))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("SN"));
					theMessage[__XMLROOTNODENAME].Attributes["SN"].Value = SequenceNumber;
				}

				if(Surcharge > 0)
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("SC"));
					theMessage[__XMLROOTNODENAME].Attributes["SC"].Value = Surcharge.ToString();
				}
                
				if(Tip > 0)
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("TP"));
					theMessage[__XMLROOTNODENAME].Attributes["TP"].Value = Tip.ToString();
				}
                
				if(!string.IsNullOrWhiteSpace(Trace))
				{
					theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("TR"));
					theMessage[__XMLROOTNODENAME].Attributes["TR"].Value = Trace;
				}

				// TD is always written, as the tick count of TransDate. An unset date gives "0",
				// and any DateTimeKind is lost because only the ticks are stored.
				theMessage[__XMLROOTNODENAME].Attributes.Append(theMessage.CreateAttribute("TD"));
				theMessage[__XMLROOTNODENAME].Attributes["TD"].Value = TransDate.Ticks.ToString();

				return theMessage.InnerXml;
			}

			/// <summary>
			/// Reads each attribute that is present onto this entry. Integer attributes that fail
			/// to parse are skipped and leave their property unchanged.
			/// </summary>
			private void LoadXml(string xmlData)
			{
				XmlDocument tempMessage = new XmlDocument();
				tempMessage.XmlResolver = null;
				try
				{
					tempMessage.InnerXml = xmlData;
					if (tempMessage[__XMLROOTNODENAME] != null)
					{
						XmlNode node = tempMessage[__XMLROOTNODENAME];
						if (node.Attributes["AC"] != null)
						{
							this.ApprovalCode = node.Attributes["AC"].Value;
						}

						if (node.Attributes["AM"] != null)
						{
							Int32 amount = 0;
							if (Int32.TryParse(node.Attributes["AM"].Value, out amount))
							{
								this.Amount = amount;
							}
						}

						if (node.Attributes["CN"] != null)
						{
							this.CardNumber = node.Attributes["CN"].Value;
						}

						if (node.Attributes["CT"] != null)
						{
							this.CardType = node.Attributes["CT"].Value;
						}

						if (node.Attributes["EM"] != null)
						{
							this.CardEntryMethod = node.Attributes["EM"].Value;
						}

						if (node.Attributes["CV"] != null)
						{
							this.CVM = node.Attributes["CV"].Value;
						}

						if (node.Attributes["PI"] != null)
						{
							this.PaymentId = node.Attributes["PI"].Value;
						}

						if (node.Attributes["PTI"] != null)
						{
							this.RenvoliaTransId = node.Attributes["PTI"].Value;
						}

						if (node.Attributes["SN"] != null)
						{
							this.SequenceNumber = node.Attributes["SN"].Value;
						}

						if (node.Attributes["SC"] != null)
						{
							Int32 surcharge = 0;
							if (Int32.TryParse(node.Attributes["SC"].Value, out surcharge))
							{
								this.Surcharge = surcharge;
							}
						}

						if (node.Attributes["TP"] != null)
						{
							Int32 tip = 0;
							if (Int32.TryParse(node.Attributes["TP"].Value, out tip))
							{
								this.Tip = tip;
							}
						}

						if (node.Attributes["TR"] != null)
						{
							this.Trace = node.Attributes["TR"].Value;
						}

						if (node.Attributes["TD"] != null)
						{
							// Int64.Parse throws on bad text, and the catch then returns. TD is
							// read last, so every other attribute has already been applied. The
							// rebuilt date has Unspecified kind: for example, TD="0" gives
							// DateTime.MinValue.
							this.TransDate = new DateTime(Int64.Parse(node.Attributes["TD"].Value));
						}
					}
				}
				catch (Exception)
				{
					return;
				}
			}
		}

		
		/// <summary>
		/// A list of history entries that serializes them under one root, together with a separate
		/// TotalTransactions figure.
		/// </summary>
		public class TransactionHistoryList : List<TransactionHistory>
		{
			public const string __XMLROOTNODENAME = "TRANSACTIONHISTORYLIST";

			/// <summary>
			/// Set by the caller and never derived from Count, so it can differ from the number of
			/// entries in the list.
			/// </summary>
			public Int32 TotalTransactions
			{
				get;
				set;
			}

			[XmlIgnore]
			public string Xml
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
            /// The TRANSACTIONS element is always written, even when the list is empty.
            /// TOTALTRANSACTIONS is written only when there is at least one entry.
            /// </summary>
            private string GetXml()
			{
				var theMessage = new XmlDocument();
				theMessage.AppendChild(theMessage.CreateElement(__XMLROOTNODENAME));

				if (Count > 0)
				{
					theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("TOTALTRANSACTIONS"));
					theMessage[__XMLROOTNODENAME]["TOTALTRANSACTIONS"].InnerText = this.TotalTransactions.ToString();
				}

				theMessage[__XMLROOTNODENAME].AppendChild(theMessage.CreateElement("TRANSACTIONS"));
				foreach (var trans in this)
				{
					// Each entry's TH fragment is appended as text and re-parsed, so the entries
					// keep their list order.
					theMessage[__XMLROOTNODENAME]["TRANSACTIONS"].InnerXml += trans.Xml;
				}

				return theMessage.InnerXml;
			}

			/// <summary>
			/// Appends the parsed entries to whatever the list already holds. A failure while
			/// parsing any element ends the load, and the entries added before it stay in the list.
			/// </summary>
			private void LoadXml(string xmlData)
			{
				XmlDocument tempMessage = new XmlDocument();
				tempMessage.XmlResolver = null;
				try
				{
					tempMessage.InnerXml = xmlData;
					if (tempMessage[__XMLROOTNODENAME] != null)
					{
						if (tempMessage[__XMLROOTNODENAME]["TOTALTRANSACTIONS"] != null)
						{
							Int32 totalTrans = 0;
							if (Int32.TryParse(tempMessage[__XMLROOTNODENAME]["TOTALTRANSACTIONS"].InnerText, out totalTrans)) { this.TotalTransactions = totalTrans; }
						}

						if (tempMessage[__XMLROOTNODENAME]["TRANSACTIONS"] != null)
						{
							foreach (XmlNode n in tempMessage[__XMLROOTNODENAME]["TRANSACTIONS"].ChildNodes)
                            {
								// Each entry parses its own element through its Xml setter. An
								// entry with a bad attribute is still added, holding the values
								// read before the failure.
								var temp = new TransactionHistory { Xml = n.OuterXml };
								this.Add(temp);
                            }
                        }
					}
				}
				catch (Exception)
				{
					return;
				}
			}
		}
        #endregion
    }
}
