/*
 * Builds and reads the request messages a POS exchanges with the terminal. Outgoing,
 * GetRawTerminalMessage lays the fields out as tagged text behind two four-digit length prefixes,
 * adding batch and payment data when TTYPE is 66, and GetEncodedTerminalMessageBytes rotates that
 * text with MessageTools.Encode and puts a plain four-digit length in front. Incoming, the byte
 * constructor decodes the bytes, and ParseMessage logs the text with card data masked, fills this
 * class's own fields, which hide those of the base class, and passes the parts on to the nested
 * PaymentDetail and CardPayment. CardPayment writes PINFO in the same slot order its parser reads.
 */
using PayLTool;
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Linq;

namespace ca.renvolia.paymentprocessors.Ingenico
{
	/// <summary>
	/// Container for all the informations that can be passed from a POS to the terminal when requesting a transaction.
	/// </summary>
	internal class IngenicoProcessorRequest : IngenicoProcessorMessageBase
	{

		#region Properties

		/// <summary>
		/// These public properties hide the base class's internal ones of the same names and use
		/// this class's own fields, so values set here are not seen through a base-typed reference,
		/// and the reverse.
		/// </summary>
		public string MTYPE
		{
			get { return _mtype; }
			set { _mtype = value; }
		}

		public string SRC
		{
			get { return _src; }
			set { _src = value; }
		}

		public string DEST
		{
			get { return _dest; }
			set { _dest = value; }
		}

		public string ACT
		{
			get { return _act; }
			set { _act = value; }
		}

		public string VER
		{
			get { return _ver; }
			set { _ver = value; }
		}

		public string TTYPE
		{
			get { return _ttype; }
			set { _ttype = value; }
		}

		public string TBLNO
		{
			get { return _tblno; }
			set { _tblno = value; }
		}

		public string CHECK
		{
			get { return _check; }
			set { _check = value; }
		}

		public string DEPT
		{
			get { return _dept; }
			set { _dept = value; }
		}

		public string CLERK
		{
			get { return _clerk; }
			set { _clerk = value; }
		}

		public string TSN
		{
			get { return _tsn; }
			set { _tsn = value; }
		}

		public string POS
		{
			get { return _pos; }
			set { _pos = value; }
		}

		public string BATCH
		{
			get { return _batch; }
			set { _batch = value; }
		}

		public string DATE
		{
			get { return _date; }
			set { _date = value; }
		}

		public string TIME
		{
			get { return _time; }
			set { _time = value; }
		}

		public string SEQ
		{
			get { return _seq; }
			set { _seq = value; }
		}

		public string MID
		{
			get { return _mid; }
			set { _mid = value; }
		}

		public string TID
		{
			get { return _tid; }
			set { _tid = value; }
		}

		public string TENAM
		{
			get { return _tenam; }
			set { _tenam = value; }
		}

		public string UTBID
		{
			get { return _utbid; }
			set { _utbid = value; }
		}

		/// <summary>
		/// Returns this class's nested PaymentDetail, which offers DataString for output, not the
		/// base class's PaymentDetail.
		/// </summary>
		public IngenicoProcessorRequest.PaymentDetail PaymentResult
		{
			get { return _paymentDetail; }
			set { _paymentDetail = value; }
		}

		#endregion

		#region Fields

		private string _mtype = string.Empty;
		private string _src = string.Empty;
		private string _dest = string.Empty;
		private string _act = string.Empty;
		private string _ver = string.Empty;
		private string _ttype = string.Empty;
		private string _tblno = string.Empty;
		private string _check = string.Empty;
		private string _dept = string.Empty;
		private string _clerk = string.Empty;
		private string _batch = string.Empty;
		private string _date = string.Empty;
		private string _time = string.Empty;
		private string _tsn = string.Empty;
		private string _pos = string.Empty;
		private string _seq = string.Empty;
		private string _mid = string.Empty;
		private string _tid = string.Empty;
		private string _tenam = string.Empty;
		private string _utbid = string.Empty;

		private IngenicoProcessorRequest.PaymentDetail _paymentDetail = new IngenicoProcessorRequest.PaymentDetail();
		#endregion

		#region Constructors

		public IngenicoProcessorRequest() { }

		/// <summary>
		/// No base constructor taking bytes is chained, so the base's parameterless constructor
		/// runs and this class's own ParseMessage fills the fields the properties above read;
		/// Decode rewrites msg in place.
		/// </summary>
		public IngenicoProcessorRequest(byte[] msg)
		{
			this.ParseMessage(MessageTools.Decode(msg));
		}
		#endregion

		#region Public Methods

		/// <summary>
		/// The wire form is a four-digit ASCII decimal count of encoded bytes, left unrotated,
		/// followed by the rotated text. Encode gives one byte per character, so a 190-character
		/// raw message goes out as '0190' plus 190 rotated bytes. A count of 10000 or more gives
		/// five digits, which do not fit the four reserved bytes, and CopyTo throws.
		/// </summary>
		public override byte[] GetEncodedTerminalMessageBytes()
		{
			string rawMessage = GetRawTerminalMessage();

			//Encode Message
			byte[] encodedRawMessage = MessageTools.Encode(rawMessage);

			//Prepend Message-length
			byte[] encodedRawMessageWithLengthHeader = new byte[encodedRawMessage.Length + 4];
			Encoding.ASCII.GetBytes(encodedRawMessage.Length.ToString().PadLeft(4, '0')).CopyTo(encodedRawMessageWithLengthHeader, 0);
			encodedRawMessage.CopyTo(encodedRawMessageWithLengthHeader, 4);

			return encodedRawMessageWithLengthHeader;
		}

		public override string GetRawTerminalMessage()
		{
			// VER is always written as 3, whatever the VER property holds.
			string ttypesection = "<MTYPE>" + MTYPE + "<SRC>" + SRC + "<DEST>" + DEST + "<ACT>" + ACT + "<VER>3";
			// Fields go out in this fixed order; TENAM is left out when blank, all others are
			// written even when empty, and values are inserted as they are, so one holding '<' or
			// '>' would split differently when parsed.
			string ttypeData = "<TTYPE>" + TTYPE
								+ "<TBLNO>" + TBLNO
								+ "<CHECK>" + CHECK
								+ "<DEPT>" + DEPT
								+ "<CLERK>" + CLERK
								+ "<TSN>" + TSN
								+ "<POS>" + POS
								+ "<SEQ>" + SEQ
								+ "<MID>" + MID
								+ "<TID>" + TID
								+ (!String.IsNullOrWhiteSpace(TENAM) ? "<TENAM>" + TENAM : string.Empty)
								+ "<UTBID>" + UTBID;

			// Only a TTYPE of exactly '66' adds batch, date, time and the full payment data; any
			// other value sends the header fields alone.
			if (TTYPE == "66")
			{
				ttypeData += "<BATCH>" + BATCH
							+ "<DATE>" + DATE
							+ "<TIME>" + TIME
							+ this.PaymentResult.DataString;
			}

			// The inner prefix counts only ttypesection; the outer one counts everything after
			// itself, inner prefix included. Example: a 40-character section and 150 characters of
			// data make completeMsg 194 characters long, sent as '0194' followed by it.
			string completeMsg = ttypesection.Length.ToString().PadLeft(4, '0') + ttypesection + ttypeData;

			return completeMsg.Length.ToString().PadLeft(4, '0') + completeMsg;
		}

		/// <summary>
		/// Logs before parsing, with card data masked, so a message that then fails to parse is
		/// still recorded. The tag rules match the base class parser: any letter case, exactly one
		/// '&gt;' per part, first CLERK or TK2 value that is neither blank nor '0' kept, and the
		/// part list then passed to PaymentResult.
		/// </summary>
		internal void ParseMessage(string msg)
		{
			PayLLogger.WriteCommMsg("Message from Terminal: " + MaskCardData(msg));
			//Parse Message Length
			int rawMsgLength = Convert.ToInt32(msg.Substring(0, 4));
			msg = msg.Substring(4);

			//Parse Partial Message Length
			int partialMsgLength = Convert.ToInt32(msg.Substring(0, 4));
			msg = msg.Substring(4);

			//Separate Message
			List<string> messageParts = msg.Split('<')
				.Where(x => !string.IsNullOrEmpty(x))
				.Select(x => "<" + x)
				.ToList();

			//input x = "<mtype>field_value"
			Action<string> setVal = x =>
			{
				string[] keyValue = x.TrimStart('<').Split('>');
				if (keyValue.Length != 2)
				{
					return;
				}
				switch (keyValue[0].ToUpper())
				{
					case "MTYPE":
						this._mtype = keyValue[1];
						break;

					case "SRC":
						this._src = keyValue[1];
						break;

					case "DEST":
						this._dest = keyValue[1];
						break;

					case "ACT":
						this._act = keyValue[1];
						break;

					case "VER":
						this._ver = keyValue[1];
						break;

					case "TTYPE":
						this._ttype = keyValue[1];
						break;

					case "TBLNO":
						this._tblno = keyValue[1];
						break;

					case "CHECK":
						this._check = keyValue[1];
						break;

					case "DEPT":
						this._dept = keyValue[1];
						break;

					case "CLERK":
						if (String.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
							this._clerk = keyValue[1];
						break;

					case "TK2":
						if (String.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
							this._clerk = keyValue[1];
						break;

					case "TSN":
						this._tsn = keyValue[1];
						break;

					case "POS":
						this._pos = keyValue[1];
						break;

					case "SEQ":
						this._seq = keyValue[1];
						break;

					case "MID":
						this._mid = keyValue[1];
						break;

					case "TID":
						this._tid = keyValue[1];
						break;

					case "TENAM":
						this.TENAM = keyValue[1];
						break;

					case "UTBID":
						this._utbid = keyValue[1];
						break;

					case "BATCH":
						this._batch = keyValue[1];
						break;

					case "DATE":
						this._date = keyValue[1];
						break;

					case "TIME":
						this._time = keyValue[1];
						break;

					default:
						break;
				}
			};

			//Set Message Values
			messageParts.ForEach(x =>
				{
					setVal(x);
				});

			//Parse Payment data
			PaymentResult.ParseMessage(messageParts);
		}

		/// <summary>
		/// Replaces everything after a PINFO or TK2 tag, up to the next '&lt;', with four
		/// asterisks, in any letter case: '&lt;TK2&gt;abc&lt;SEQ&gt;1' becomes
		/// '&lt;TK2&gt;****&lt;SEQ&gt;1'. Null or empty input is returned unchanged.
		/// </summary>
		private static string MaskCardData(string msg)
		{
			if (string.IsNullOrEmpty(msg))
			{
				return msg;
			}
			return Regex.Replace(msg, "(<(?:PINFO|TK2)>)[^<]*", "$1****", RegexOptions.IgnoreCase);
		}
		#endregion

		#region Classes and Structs
		public class PaymentDetail
		{
			#region Fields
			private string _ptype = string.Empty;
			private string _pnum = string.Empty;
			private string _rrn = string.Empty;
			private string _pinfo = string.Empty;
			private string _seq = string.Empty;
			private string _tresp = string.Empty;
			private string _hname = string.Empty;
			private string _acode = string.Empty;
			private string _baiso = string.Empty;
			private string _bares = string.Empty;
			private string _horec = string.Empty;
			private string _tenam = string.Empty;
			private string _bat = string.Empty;
			private string _cusna = string.Empty;
			private CardPayment _cardPaymentDetail = new CardPayment();

			#endregion
			#region Properties

			/// <summary>
			/// Built on every read from the current values, so it reflects changes made after
			/// parsing.
			/// </summary>
			public string DataString
			{
				get
				{
					return GetDataString();
				}
			}


			internal string PTYPE
			{
				get { return _ptype; }
				set
				{
					_ptype = value;
				}
			}

			internal string PNUM
			{
				get { return _pnum; }
				set
				{
					_pnum = value;
				}
			}

			internal string RRN
			{
				get { return _rrn; }
				set
				{
					_rrn = value;
				}
			}

			internal string PINFO
			{
				get { return _pinfo; }
				set
				{
					_pinfo = value;
				}
			}

			internal string SEQ
			{
				get { return _seq; }
				set
				{
					_seq = value;
				}
			}

			internal string TRESP
			{
				get { return _tresp; }
				set
				{
					_tresp = value;
				}
			}

			internal string HNAME
			{
				get { return _hname; }
				set
				{
					_hname = value;
				}
			}

			internal string ACODE
			{
				get { return _acode; }
				set
				{
					_acode = value;
				}
			}

			internal string BAISO
			{
				get { return _baiso; }
				set
				{
					_baiso = value;
				}
			}

			internal string BARES
			{
				get { return _bares; }
				set
				{
					_bares = value;
				}
			}

			internal string HOREC
			{
				get { return _horec; }
				set
				{
					_horec = value;
				}
			}

			internal string TENAM
			{
				get { return _tenam; }
				set
				{
					_tenam = value;
				}
			}

			internal string BAT
			{
				get { return _bat; }
				set
				{
					_bat = value;
				}
			}

			internal string CUSNA
			{
				get { return _cusna; }
				set
				{
					_cusna = value;
				}
			}

			internal CardPayment CardPaymentDetail
			{
				get { return _cardPaymentDetail; }
				set
				{
					_cardPaymentDetail = value;
				}
			}
			#endregion

			#region Methods
			/// <summary>
			/// Writes the payment tags in fixed order with PINFO last; SEQ, TENAM and the PINFO
			/// property are not included, and the PINFO value is built by CardPaymentDetail.
			/// </summary>
			private string GetDataString()
			{
				return "<PTYPE>" + this.PTYPE
						+ "<PNUM>" + this.PNUM
						+ "<RRN>" + this.RRN
						+ "<TRESP>" + this.TRESP
						+ "<HNAME>" + this.HNAME  
						+ "<ACODE>" + this.ACODE
						+ "<BAISO>" + this.BAISO
						+ "<BARES>" + this.BARES
						+ "<HOREC>" + this.HOREC
						+ "<BAT>" + this.BAT
						+ "<CUSNA>" + this.CUSNA
						+ "<PINFO>" + this.CardPaymentDetail.DataString;
			}

			/// <summary>
			/// As in the base class, a PINFO value is split into CardPaymentDetail instead of being
			/// stored in the PINFO property.
			/// </summary>
			internal void ParseMessage(List<string> messageParts)
			{
				//input x = "<mtype>field_value"
				Action<string> setVal = x =>
				{
					string[] keyValue = x.TrimStart('<').Split('>');
					if (keyValue.Length != 2)
					{
						return;
					}
					switch (keyValue[0].ToUpper())
					{
						case "PTYPE":
							this.PTYPE = keyValue[1];
							break;

						case "PNUM":
							this.PNUM = keyValue[1];
							break;

						case "RRN":
							this.RRN = keyValue[1];
							break;

						case "PINFO":
							this.CardPaymentDetail.ParseMessage(keyValue[1]);
							break;

						case "SEQ":
							this.SEQ = keyValue[1];
							break;
						case "TRESP":
							this.TRESP = keyValue[1];
							break;

						case "HNAME":
							this.HNAME = keyValue[1];
							break;

						case "ACODE":
							this.ACODE = keyValue[1];
							break;

						case "BAISO":
							this.BAISO = keyValue[1];
							break;

						case "BARES":
							this.BARES = keyValue[1];
							break;

						case "HOREC":
							this.HOREC = keyValue[1];
							break;

						case "TENAM":
							this.TENAM = keyValue[1];
							break;

						case "BAT":
							this.BAT = keyValue[1];
							break;

						case "CUSNA":
							this.CUSNA = keyValue[1];
							break;

						default:
							break;
					}
				};

				//Set Values
				messageParts.ForEach(x =>
					{
						setVal(x);
					});
			}
			#endregion
			#region Classes and structs
			internal class CardPayment
			{
				#region Fields
				/// <summary>
				/// The 0x1C separator, used both to split incoming PINFO and to join outgoing
				/// slots.
				/// </summary>
				private const char FS = (char)0X1C;

				private int _cashBack = 0;
				private string _cardNumber = string.Empty;
				private string _expirationDate = string.Empty;
				private int _amount = 0;
				private int _tip = 0;
				private int _surcharge = 0;
				private string _approvalCode = string.Empty;
				private CardTypes _cardType = CardTypes.DEBIT;
				#endregion
				#region Properties
				internal int CashBack
				{
					get { return _cashBack; }
					set { _cashBack = value; }
				}

				internal string CardNumber
				{
					get { return _cardNumber; }
					set { _cardNumber = value; }
				}

				internal string ExpirationDate
				{
					get { return _expirationDate; }
					set { _expirationDate = value; }
				}

				internal int Amount
				{
					get { return _amount; }
					set { _amount = value; }
				}

				internal int Tip
				{
					get { return _tip; }
					set { _tip = value; }
				}

				internal int Surcharge
				{
					get { return _surcharge; }
					set { _surcharge = value; }
				}

				internal string ApprovalCode
				{
					get { return _approvalCode; }
					set { _approvalCode = value; }
				}

				internal CardTypes CardType
				{
					get { return _cardType; }
					set { _cardType = value; }
				}

				public string DataString
				{
					get { return GetDataString(); }
				}
				#endregion

				#region Methods

				/// <summary>
				/// Reads slots 0 to 8 except 2, the layout GetDataString writes, so a value written
				/// there parses back the same. Each TryParse leaves 0 on failure, so a blank
				/// amount, cashback, surcharge or tip reads as 0 and a blank issuer as DEBIT.
				/// </summary>
				internal void ParseMessage(string cardPaymentDetails)
				{
					//pinfo = "4105<FS><FS><FS><FS>003100"
					string[] pinfo = cardPaymentDetails.Split(CardPayment.FS);

					if (pinfo.Length >= 1)//card number
					{
						CardNumber = pinfo[0];
					}
					if (pinfo.Length > 1)//expiration date
					{
						ExpirationDate = pinfo[1];
					}
					if (pinfo.Length > 3)//approval code
					{
						ApprovalCode = pinfo[3];
					}
					if (pinfo.Length > 4)//card issuer
					{
						int cardType;
						int.TryParse(pinfo[4], out cardType);
						// The cast keeps a number with no member, such as 20, as a bare value.
						CardType = (CardTypes)cardType;
					}
					if (pinfo.Length > 5)//amount
					{
						int.TryParse(pinfo[5], out this._amount);
					}
					if (pinfo.Length > 6)//cashback
					{
						int.TryParse(pinfo[6], out this._cashBack);
					}
					if (pinfo.Length > 7)//surcharge
					{
						int.TryParse(pinfo[7], out this._surcharge);
					}
					if (pinfo.Length > 8)//tip
					{
						int.TryParse(pinfo[8], out _tip);
					}
				}
				/// <summary>
				/// Slot order: 0 card number, 1 expiration, 2 always empty, 3 approval code, 4 card
				/// type number, 5 amount, 6 cashback, 7 surcharge, 8 tip, then a trailing
				/// separator. Example, with | for 0x1C: card 'N', expiry 'E', no approval code,
				/// VISA, amount 1500 and the rest 0 give 'N|E|||2|1500|0|0|0|'.
				/// </summary>
				private string GetDataString()
				{
					return CardNumber
							+ FS + ExpirationDate
							+ FS + FS
							+ ApprovalCode
							+ FS + ((int)CardType).ToString()
							+ FS + Amount.ToString()
							+ FS + CashBack.ToString()
							+ FS + Surcharge.ToString()
							+ FS + Tip.ToString()
							+ FS;
				}
				#endregion

				#region Types
				/// <summary>
				/// DEBIT is 0 and the default for a new CardPayment; numbering runs up to CUP at
				/// 10, the same as CARD_TYPES in the base class and unlike the base's sparse
				/// CardTypes.
				/// </summary>
				internal enum CardTypes
				{
					DEBIT = 0,
					MC,
					VISA,
					DINERS,
					DISCOVER,
					AMEX,
					JCB,
					PRIVATE,
					CASH,
					GIFT,
					CUP
				}
				#endregion
			}
			#endregion
		}



		#endregion
	}
}
