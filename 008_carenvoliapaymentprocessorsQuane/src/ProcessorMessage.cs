using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;

namespace ca.renvolia.paymentprocessors.Quanedor
{
    /// <summary>
    /// One terminal message held as a table of two-character element ids to string values. It is
    /// filled by parsing, building or merging, and written back as separator-delimited ASCII.
    /// </summary>
    public class ProcessorMessage
    {
        public const string SPSI_TENDERTYPE_VISA = "V";
        public const string SPSI_TENDERTYPE_MASTERCARD = "M";
        public const string SPSI_TENDERTYPE_AMEX = "AX";
        public const string SPSI_TENDERTYPE_ACCORDD = "AD";
        public const string SPSI_TENDERTYPE_SEARS = "JS";
        public const string SPSI_TENDERTYPE_DISCOVER = "DI";
        public const string SPSI_TENDERTYPE_INTERAC = "P";
        public const string SPSI_TENDERTYPE_INTERAC2 = "PI"; // used to be used for Interac Flash
        public const string SPSI_TENDERTYPE_CASH = "CA";
        public const string SPSI_TENDERTYPE_FANBOX = "FP"; // will most likely never be processed by the PPS. FanBox is processed by its own payment terminal.
        public const string SPSI_TENDERTYPE_PREPAID = "CP";
        public const string SPSI_TENDERTYPE_PRIVATELABEL = "MP"; // will most likely never be processed by the PPS; Quanedor is busy migrating all private labels to mainstream Mastercard.

        /// <summary>
        /// The ASCII file separator character, placed before every field on the wire.
        /// </summary>
        private const char FIELD_SEPARATOR = '\u001C';
        private const bool IS_BIG_ENDIAN = true;

        /// <summary>
        /// Keyed by element id; each id appears at most once.
        /// </summary>
        Dictionary<string, string> _dataElements = new Dictionary<string, string>();

        /// <summary>
        /// Returns an empty string instead of throwing for an absent id, so callers cannot tell a
        /// missing element from an element sent with no value.
        /// </summary>
        public string this[string dataElementId]
        {
            get
            {
                if (!_dataElements.ContainsKey(dataElementId))
                    return string.Empty;

                return _dataElements[dataElementId];
            }
        }

        public Dictionary<string, string> ElementsByName
        {
            get { return GetElementsByName(); }
        }

        public string FieldsValues
        {
            get { return GetFieldsValuesString(); }
        }

        /// <summary>
        /// True only when element 11, the response code, is exactly "000". A missing or blank code
        /// counts as failure.
        /// </summary>
        public bool Success
        {
            get
            {
                return
                    !string.IsNullOrWhiteSpace(this["11"])
                    && this["11"] == ResponseCodes.SPSI_RESPONSECODE_SUCCESS;
            }
        }

        /// <summary>
        /// Creates an empty message; the indexer returns an empty string for every id until
        /// elements are added.
        /// </summary>
        public ProcessorMessage()
        {
        }

        /// <summary>
        /// Parses immediately. Input that is blank or lacks the expected header leaves the message
        /// empty rather than throwing.
        /// </summary>
        public ProcessorMessage(string message) : this()
        {
            ParseMessage(message);
        }

        /// <summary>
        /// Decodes the bytes as ASCII before parsing, so any byte above 127 becomes '?'.
        /// </summary>
        public ProcessorMessage(byte[] bytes) : this()
        {
            ParseMessage(bytes);
        }

        /// <summary>
        /// First write wins: a second add for the same id is ignored rather than replacing the
        /// value or throwing. Builders that need to change a value must do so before the first add.
        /// </summary>
        public void AddDataElement(string dataElement, string value)
        {
            if (_dataElements.ContainsKey(dataElement))
                return;

            _dataElements.Add(dataElement, value);
        }
        /// <summary>
        /// Merges a follow-up reply into this one. Ids not yet present are added as they come. The
        /// header ids (service request number, protocol version, service ID) always keep the first
        /// message's value. The response code is replaced by the newer one. Every other id already
        /// present has the new text appended to the old, so split fields such as receipts or text
        /// lines are rebuilt in arrival order. For example, "Line A" followed by "Line B" becomes
        /// "Line ALine B", with no separator added.
        /// </summary>
        public void Append(ProcessorMessage message)
        {
            foreach (var item in message._dataElements)
            {
                if (!_dataElements.ContainsKey(item.Key))
                    AddDataElement(item.Key, item.Value);
                else if (item.Key != DataElementTypes.SPSI_SERVICE_REQ_NUM
                    && item.Key != DataElementTypes.SPSI_PROTOCOL_VERSION
                    && item.Key != DataElementTypes.SPSI_SERVICE_ID
                    )
                {
                    // Overwriting rather than concatenating keeps the response code at its
                    // three-character form, so Success still compares it to "000" after merging.
                    if (item.Key == DataElementTypes.SPSI_RESPONSE_CODE) // Response Code is usually last, or close to last, but reports a failure irrespectively of later status.
                        _dataElements[item.Key] = item.Value;
                    else
                        _dataElements[item.Key] += item.Value;
                }
            }
        }

        /// <summary>
        /// Equivalent to the byte-array constructor.
        /// </summary>
        public static ProcessorMessage FromByteArray(byte[] bytes)
        {
            return new ProcessorMessage(bytes);
        }

        /// <summary>
        /// Frames the full message as ASCII, optionally preceded by a two-byte big-endian length.
        /// The length counts characters, which matches the byte count only because ASCII encodes
        /// one byte per character. Lengths above 32767 make Convert.ToInt16 throw
        /// OverflowException.
        /// </summary>
        public byte[] ToByteArray(bool prefixMessageLength)
        {
            string message = ToProcessorMessageString();

            var messageBytes = Encoding.ASCII.GetBytes(message).ToList();

            if (prefixMessageLength)
            {
                // BitConverter yields bytes in machine order. For a length of 300 (0x012C) on a
                // little-endian machine the array is {0x2C, 0x01}.
                var messageLengthPrefix = BitConverter.GetBytes(Convert.ToInt16(message.Length));

                // Inserting at index 0 reverses the order of the two inserts. Byte [0] goes in
                // first and byte [1] goes in front of it, so 300 is sent as 0x01 0x2C, high byte
                // first.
                if (BitConverter.IsLittleEndian)
                {
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                }
                else
                {
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                }
            }

            return messageBytes.ToArray();
        }

        /// <summary>
        /// Same framing as ToByteArray, applied to the header-only continuation string.
        /// </summary>
        public byte[] ToContinuationMessageByteArray(bool prefixMessageLength)
        {
            string message = ToProcessorContinuationMessageString();

            var messageBytes = Encoding.ASCII.GetBytes(message).ToList();

            if (prefixMessageLength)
            {
                // The prefix is laid out high byte first exactly as in ToByteArray; a length of
                // 300 gives 0x01 0x2C.
                var messageLengthPrefix = BitConverter.GetBytes(Convert.ToInt16(message.Length));

                if (BitConverter.IsLittleEndian)
                {
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                }
                else
                {
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                }
            }

            return messageBytes.ToArray();
        }

        /// <summary>
        /// Framed from the same header-only continuation string as ToContinuationMessageByteArray,
        /// so both produce identical bytes for the same message.
        /// </summary>
        public byte[] ToRequestAdditionalDataMessageByteArray(bool prefixMessageLength)
        {
            string message = ToProcessorContinuationMessageString();

            var messageBytes = Encoding.ASCII.GetBytes(message).ToList();

            if (prefixMessageLength)
            {
                // The prefix is laid out high byte first exactly as in ToByteArray.
                var messageLengthPrefix = BitConverter.GetBytes(Convert.ToInt16(message.Length));

                if (BitConverter.IsLittleEndian)
                {
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                }
                else
                {
                    messageBytes.Insert(0, messageLengthPrefix[1]);
                    messageBytes.Insert(0, messageLengthPrefix[0]);
                }
            }

            return messageBytes.ToArray();
        }

        /// <summary>
        /// Builds the wire string. Each field is a separator, a two-character id and a value, so
        /// the result always starts with a separator and is empty when there are no elements. The
        /// header fields are forced to the front in the order that ParseMessage checks them.
        /// </summary>
        public string ToProcessorMessageString()
        {
            string message = string.Empty;

            // The terminal request number takes precedence. The POS request number is written here
            // only when the terminal one is absent; otherwise it is left out entirely, because the
            // loop below skips it too.
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_REQ_NUM))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_REQ_NUM + _dataElements[DataElementTypes.SPSI_SERVICE_REQ_NUM];
            else if (_dataElements.ContainsKey(DataElementTypes.SPSI_POS_SERVICE_REQ_NUM))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_POS_SERVICE_REQ_NUM + _dataElements[DataElementTypes.SPSI_POS_SERVICE_REQ_NUM];

            if (_dataElements.ContainsKey(DataElementTypes.SPSI_PROTOCOL_VERSION))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_PROTOCOL_VERSION + _dataElements[DataElementTypes.SPSI_PROTOCOL_VERSION];

            // The same precedence applies between the terminal service ID and the POS service ID.
            // The POS id is dropped whenever the terminal id is present.
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_ID))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_ID + _dataElements[DataElementTypes.SPSI_SERVICE_ID];
            else if (_dataElements.ContainsKey(DataElementTypes.SPSI_POS_SERVICE_ID))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_POS_SERVICE_ID + _dataElements[DataElementTypes.SPSI_POS_SERVICE_ID];

            // All remaining fields follow in dictionary enumeration order, which is not a
            // guaranteed order.
            foreach (KeyValuePair<string, string> item in _dataElements)
            {
                if (item.Key != DataElementTypes.SPSI_SERVICE_REQ_NUM
                    && item.Key != DataElementTypes.SPSI_POS_SERVICE_REQ_NUM
                    && item.Key != DataElementTypes.SPSI_PROTOCOL_VERSION
                    && item.Key != DataElementTypes.SPSI_SERVICE_ID
                    && item.Key != DataElementTypes.SPSI_POS_SERVICE_ID
                    )
                    message += string.Format("{0}{1}{2}", FIELD_SEPARATOR.ToString(), item.Key, item.Value);
            }

            return message;
        }
        /// <summary>
        /// Carries only the three header fields and no body. There is no fallback to the POS
        /// request number or POS service ID, so a message holding only POS headers yields at most
        /// the protocol version field.
        /// </summary>
        public string ToProcessorContinuationMessageString()
        {
            string message = string.Empty;

            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_REQ_NUM))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_REQ_NUM + _dataElements[DataElementTypes.SPSI_SERVICE_REQ_NUM];

            if (_dataElements.ContainsKey(DataElementTypes.SPSI_PROTOCOL_VERSION))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_PROTOCOL_VERSION + _dataElements[DataElementTypes.SPSI_PROTOCOL_VERSION];

            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_ID))
                message += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_ID + _dataElements[DataElementTypes.SPSI_SERVICE_ID];

            return message;
        }

        /// <summary>
        /// One "Name:  value" line per element, in dictionary order. Ids with no matching constant
        /// get an empty name, giving a line that starts with ":". Trim removes the final line
        /// break.
        /// </summary>
        public string GetFieldsValuesString()
        {
            string result = string.Empty;

            foreach (var item in _dataElements)
            {
                result += string.Format("{0}:  {1}\r\n",
                    DataElementTypes.GetDataElementNameByValue(item.Key),
                    item.Value);
            }

            return result.Trim();
        }

        /// <summary>
        /// Ids with no matching constant have no name, so they are keyed by their raw id instead.
        /// </summary>
        Dictionary<string, string> GetElementsByName()
        {
            Dictionary<string, string> elementsByName = new Dictionary<string, string>();

            foreach (var item in _dataElements)
            {
                string name = DataElementTypes.GetDataElementNameByValue(item.Key);
                elementsByName.Add(string.IsNullOrEmpty(name) ? item.Key : name, item.Value);
            }

            return elementsByName;
        }

        /// <summary>
        /// ASCII decoding keeps one character per byte, so a length prefix, if present, stays as
        /// two characters ahead of the first separator.
        /// </summary>
        void ParseMessage(byte[] message)
        {
            ParseMessage(Encoding.ASCII.GetString(message));
        }
        void ParseMessage(string message)
        {
            // Null, empty or whitespace-only input leaves the message empty.
            if (string.IsNullOrWhiteSpace(message))
                return;

            // The message begins with a separator, so RemoveEmptyEntries drops that leading empty
            // entry. Any other empty field, such as two separators in a row, is dropped as well
            // rather than kept as a blank element.
            string[] dataElements = message.Split(new char[] { FIELD_SEPARATOR }, StringSplitOptions.RemoveEmptyEntries);

            // make sure the request number, protocol version and service ID lead the message
            if (dataElements.Length < 4 || 
                (!dataElements[1].StartsWith(DataElementTypes.SPSI_SERVICE_REQ_NUM) && !dataElements[1].StartsWith(DataElementTypes.SPSI_POS_SERVICE_REQ_NUM))
                || !dataElements[2].StartsWith(DataElementTypes.SPSI_PROTOCOL_VERSION)
                || (!dataElements[3].StartsWith(DataElementTypes.SPSI_SERVICE_ID) && !dataElements[3].StartsWith(DataElementTypes.SPSI_POS_SERVICE_ID)))
                return;

            // Starting at 1 keeps entry 0 out of the element table; see the header check above.
            for (int i = 1; i < dataElements.Length; i++)
            {
                // Each entry is a two-character element id followed by its value. An entry shorter
                // than two characters makes Substring throw ArgumentOutOfRangeException.
                var elementId = dataElements[i].Substring(0, 2);
                var value = dataElements[i].Substring(2);

                // AddDataElement keeps the first value for an id, so a repeated id later in the
                // same message is silently ignored.
                AddDataElement(elementId, value);
            }

        }

        /// <summary>
        /// The options field value sent as element 40.
        /// </summary>
        internal class SPSI_PROCESSING_OPTIONS
        {
            public bool PrintAtPaymentTerminal { get; set; }
            public bool ReturnDetail { get; set; }
            public bool ReturnPreformattedTransactionRecord { get; set; }

            /// <summary>
            /// Three '0'/'1' flags in a fixed order: print at terminal, preformatted record, return
            /// detail. With the constructor defaults this gives "011".
            /// </summary>
            public string ValueString
            {
                get { return this.GetValueString(); }
            }

            /// <summary>
            /// Defaults to no printing at the terminal, with both the detail and the preformatted
            /// record returned.
            /// </summary>
            public SPSI_PROCESSING_OPTIONS()
            {
                PrintAtPaymentTerminal = false;
                ReturnPreformattedTransactionRecord = true;
                ReturnDetail = true;
            }

            public override string ToString()
            {
                return this.GetValueString();
            }

            string GetValueString()
            {
                // Character order is print, then preformatted record, then detail. This differs
                // from the declaration order of the properties, so reordering the expressions
                // changes the meaning on the wire.
                return (PrintAtPaymentTerminal ? "1" : "0") +
                    (ReturnPreformattedTransactionRecord ? "1" : "0") +
                    (ReturnDetail ? "1" : "0");
            }
        }

        /// <summary>
        /// Codes compared against response element 11, plus the status and signature values for
        /// elements 69 and 46.
        /// </summary>
        public class ResponseCodes
        {
            /// <summary>
            /// The only value that Success treats as success.
            /// </summary>
            public const string SPSI_RESPONSECODE_SUCCESS = "000";
            public const string SPSI_RESPONSECODE_C01_INVOICENOTFOUND = "C01";
            public const string SPSI_RESPONSECODE_C02_INVOICESETTLED = "C02";
            public const string SPSI_RESPONSECODE_C03_POSERROR = "C03";
            public const string SPSI_RESPONSECODE_C04_POSLOCKED = "C04";
            public const string SPSI_RESPONSECODE_C05_EMPLOYEENOTAUTHORIZED = "C05";
            public const string SPSI_RESPONSECODE_C06_EMPLOYEENOTSPECIFIED = "C06";
            public const string SPSI_RESPONSECODE_C07_INVOICEMODIFIED = "C07";
            public const string SPSI_RESPONSECODE_C08_BATCHCLOSENOTPERMITTEDPENDINGCANCELLATION = "C08";
            public const string SPSI_RESPONSECODE_C98_SEQUENCENUMBERREPEATED = "C98";
            public const string SPSI_RESPONSECODE_P01 = "P01";
            public const string SPSI_RESPONSECODE_P02 = "P02";
            public const string SPSI_RESPONSECODE_P03 = "P03";
            public const string SPSI_RESPONSECODE_R01 = "R01";

            public const string SPSI_TRX_STATUS_APPROVED = "0";
            public const string SPSI_TRX_STATUS_DECLINED = "1";
            public const string SPSI_TRX_STATUS_NOTCOMPLETED = "2";
            public const string SPSI_TRX_STATUS_CANCELLED = "3";

            public const string SPSI_TRX_SIGNATURE_INFO_NONE = "0";
            public const string SPSI_TRX_SIGNATURE_INFO_MERCHANT = "1";
            public const string SPSI_TRX_SIGNATURE_INFO_CUSTOMER = "2";
            public const string SPSI_TRX_SIGNATURE_INFO_BOTH = "3";
        }

        /// <summary>
        /// Two-character service IDs. The terminal IDs and the POS IDs overlap in value ("01" to
        /// "03"), so the field id they are sent under decides their meaning.
        /// </summary>
        public class TransactionTypes
        {
            //^Protocol 1.3 (English or French) ^SPSI version: 5.6.2.39 (English only) ^
            //^ Service ID ^ Description ^
            public const string SPSI_SERVICE_ID_PURCHASE = "01"; //^ Purchase
            public const string SPSI_SERVICE_ID_PURCHASEWITHDRAWL = "02"; //^ Purchase with withdrawal
            public const string SPSI_SERVICE_ID_PURCHASETIP = "03"; //^ Purchase with tip
            public const string SPSI_SERVICE_ID_PURCHASETELEPHONEMAIL = "04"; //^ Telephone/mail purchase
            public const string SPSI_SERVICE_ID_REFUND = "05"; //^ Refund
            public const string SPSI_SERVICE_ID_CANCELLATION = "06"; //^ Cancellation
            public const string SPSI_SERVICE_ID_BALANCEINQUIRY = "07"; //^ Deposit account balance inquiry
            public const string SPSI_SERVICE_ID_PURCHASEOFFLINE = "10"; //^ Offline purchase
            public const string SPSI_SERVICE_ID_PURCHASEOFFLINETIP = "11"; //^ Offline purchase with tip
            public const string SPSI_SERVICE_ID_PURCHASETELEPHONEMAILOFFLINE = "12"; //^ Telephone/mail offline purchase
            public const string SPSI_SERVICE_ID_REFUNDOFFLINE = "13"; //^ Offline refund
            public const string SPSI_SERVICE_ID_CANCELLATIONOFFLINE = "14"; //^ Offline cancellation
            public const string SPSI_SERVICE_ID_PREAUTHORIZATION = "20"; //^ Preauthorization
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONCOMPLETION = "21"; //^ Preauthorization completion
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONREVERSAL = "22"; //^ Preauthorization reversal
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONTELEPHONEMAIL = "23"; //^ Telephone/mail preauthorization
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONTELEPHONEMAILWITHTIP = "24"; //^ Telephone/mail preauthorization with tip
            public const string SPSI_SERVICE_ID_BATCHTOTALS = "30"; //^ Batch totals
            public const string SPSI_SERVICE_ID_BATCHCLOSE = "31"; //^ Batch close
            public const string SPSI_SERVICE_ID_PAYMENTTERMINALINITALIZATION = "32"; //^ Payment terminal initialization
            public const string SPSI_SERVICE_ID_REPRINTLASTTRANSACTION = "33"; //^ Re-print last transaction
            public const string SPSI_SERVICE_ID_TRANSACTIONLIST = "34"; //^ Transaction list
            public const string SPSI_SERVICE_ID_PPCACTIVATION = "40"; //^ PPC activation
            public const string SPSI_SERVICE_ID_PPCLOYCARDINFORMATION = "41"; //^ PPC or Loyalty Card Information
            public const string SPSI_SERVICE_ID_PPCCREDITNOTE = "42"; //^ PPC credit note
            public const string SPSI_SERVICE_ID_PPCRELOAD = "43"; //^ PPC reload
            public const string SPSI_SERVICE_ID_PPCCASHBACK = "44"; //^ PPC cash back
            public const string SPSI_SERVICE_ID_LOYALTYPOINTSACCUMULATION = "50"; //^ Loyalty points accumulation
            public const string SPSI_SERVICE_ID_LOYALTYPOINTSACCUMULATIONREVERSAL = "51"; //^ Loyalty points accumulation reversal
            public const string SPSI_SERVICE_ID_RESERVEDAM1 = "60"; //^ Reserved (Active mode 1)
            public const string SPSI_SERVICE_ID_RESERVEDAM2 = "61"; //^ Reserved (Active mode 2)
            public const string SPSI_SERVICE_ID_RESERVEDAM3 = "62"; //^ Reserved (Active mode 3)
            public const string SPSI_SERVICE_ID_RESERVEDAM4 = "63"; //^ Reserved (Active mode 4)
            public const string SPSI_SERVICE_ID_TRANSACTIONSINNOMADMODE = "80"; //^ Transactions in nomad mode
            public const string SPSI_SERVICE_ID_AUTHORIZEDCARDSREADINGPROFILESLOADING = "90"; //^ Authorized cards reading profiles loading
            public const string SPSI_SERVICE_ID_AUTHORIZEDCARDREAD = "91"; //^ Authorized card read
            public const string SPSI_SERVICE_ID_DOWNLOAD = "92"; //^ Download
            public const string SPSI_SERVICE_ID_PAYMENTTERMINALSTATUS = "99"; //^ Payment terminal status

            /// <summary>
            /// Sent under element 73 rather than 13.
            /// </summary>
            public const string SPSI_POS_SERVICE_ID_SETTLEINVOICE = "01";
            public const string SPSI_POS_SERVICE_ID_SYNCRONIZATION = "02";
            public const string SPSI_POS_SERVICE_ID_BATCHCLOSE = "03";

            /// <summary>
            /// Looks up constants of DataElementTypes, not of this class. A value such as "01"
            /// resolves to the first matching data element name, SPSI_AMOUNT1.
            /// </summary>
            public static string GetDataElementNameByValue(string value)
            {
                var element = new DataElementTypes();

                // get the property
                FieldInfo prop =
                    element.GetType().GetFields().FirstOrDefault(t =>
                        ((string)t.GetValue(null)).Equals(value, StringComparison.InvariantCultureIgnoreCase));

                if (prop != null)
                    return prop.Name;

                return string.Empty;
            }

            /// <summary>
            /// Reverse lookup by constant name, ignoring case. Returns an empty string when no
            /// field has that name.
            /// </summary>
            public static string GetDataElementValueByElementName(string elementName)
            {
                var element = new DataElementTypes();

                // get the property
                FieldInfo prop = element.GetType().GetFields().FirstOrDefault(x => x.Name.Equals(elementName, StringComparison.InvariantCultureIgnoreCase));

                // The instance passed to GetValue is ignored for a const field.
                if (prop != null)
                    return (string)prop.GetValue(element);

                return string.Empty;
            }
        }

        /// <summary>
        /// Entry point for creating outgoing requests with a consistent header.
        /// </summary>
        public class MessageBuilder
        {
            /// <summary>
            /// Convenience overload that builds a request with only the three header fields.
            /// </summary>
            public static ProcessorMessage GetMessageForTransactionType(
                    string transactionType,
                    string serviceRequestNumber
                )
            {
                return GetMessageForTransactionType(transactionType, serviceRequestNumber, null);
            }

            /// <summary>
            /// Builds a request with the header fields added first. Because AddDataElement keeps
            /// the first value, an entry in messageParameters that uses a header id cannot override
            /// the header. A null dictionary is allowed.
            /// </summary>
            public static ProcessorMessage GetMessageForTransactionType(
                string transactionType,
                string serviceRequestNumber,
                Dictionary<string, string> messageParameters                   
                )
            {
                ProcessorMessage message = new ProcessorMessage();

                message.AddDataElement(DataElementTypes.SPSI_SERVICE_REQ_NUM, serviceRequestNumber);
                // The protocol version is always sent as "02" by this builder.
                message.AddDataElement(DataElementTypes.SPSI_PROTOCOL_VERSION, "02");

                message.AddDataElement(DataElementTypes.SPSI_SERVICE_ID, transactionType);

                if (messageParameters != null)
                {
                    foreach (var item in messageParameters)
                    {
                        message.AddDataElement(item.Key, item.Value);
                    }
                }

                return message;
            }
        }

        /// <summary>
        /// Element id constants. The names given back by GetDataElementNameByValue and used by
        /// ElementsByName are these field names, so renaming a constant changes those outputs.
        /// </summary>
        public class DataElementTypes
        {
            // reference: Senior_Pro_Software_Integration_Guide

            /*^DataElement id^Description of DataElement^
^01^Amount 1^
^02^Amount 2^
^03^Authorization number^
^04^Batch status^
^05^Batch totals^
^06^Encrypted card number^
^07^Card type^
^08^Print transaction list^
^09^Protocol version^
^10^Reference number^
^11^Response code^
^12^Sequence number^
^13^Service ID^
^14^Total amount^
^15^Service request number^
^16^Accord D information^
^17^Accord D period^
^18^Accord D plan^
^19^Accord D term^
^20^Accord D type^
^21^CAP account balance^
^22^CAP administration fees information^
^23^CAP amount due^
^24^Reserved for future use^
^25^Card account type^
^26^EMV card AID^
^27^EMV card name^
^28^Encrypted card expiration date^
^29^Cardholder name^
^30^Clerk ID^
^31^Display text^
^32^Quanedor merchant account number^
^33^Merchant address^
^34^Merchant city^
^35^Merchant name^
^36^Reserved for future use^
^37^POS number^
^38^POS serial number^
^39^Client copy^
^40^Processing options^
^41^Transaction authorization date^
^42^Transaction authorization time^
^43^Batch number^
^44^Response reason^
^45^Transaction authentication risk^
^46^Transaction signature info^
^47^Warning code^
^48^Warning message^
^49^Warnings^
^50^CAP information^
^51^Transaction is fallback^
^52^Transaction list^
^53^Transaction label^
^54^Transaction is confirmed^
^55^Transaction is voided^
^56^Transaction is in balance^
^57^Transaction date^
^58^Pre-Accord D list^
^59^Clerk totals^
^60^Card label^
^61^Receipt language^
^62^Text line formatting^
^63^Text line^
^64^Merchant copy^
^65^Administration report^
^66^Transaction mode^
^67^Force completion^
^68^Force manual entry^
^69^Transaction status code^
^70^Original service ID^
^71^Original response code^
^72^Invoice number^
^73^POS service ID^
^74^POS service request number^
^75^Transaction reference number^
^76^Transaction amount due^
^77^SA response code^
^78^Loyalty batch totals^
^79^Print contactless receipt^
^80^Voided Service ID^
^81^Pinpad Application Version^
^82^Transaction authorization time (HHMMSS)^
^83^Tip amount is due^
^C0^CAP account number^
^C1^CAP account status^
^C2^CAP account name^
^C3^CAP account expiry date^
^C4^CAP account information^
^D1^Download is required^
^L0^Loyalty item^
^L1^Loyalty product code^
^L2^Loyalty product code type^
^L3^Loyalty item quantity^
^L4^Loyalty item total amount^
^L5^Loyalty information^
^L6^Loyalty points added^
^L7^Loyalty points redeemed^
^L8^Loyalty points cancelled^
^L9^Loyalty points balance^
^LA^Loyalty points available^
^LB^Loyalty amount added^
^LC^Loyalty amount redeemed^
^LD^Loyalty amount cancelled^
^LE^Loyalty amount balance^
^LF^Loyalty amount available^
^LG^Customer message^
^LH^Loyalty item id^
^LI^(Reserved for Loyalty X-Series )^
^LJ^(Reserved for Loyalty X-Series )^
^LK^(Reserved for Loyalty X-Series )^
^LL^(Reserved for Loyalty X-Series )^
^LM^(Reserved for Loyalty X-Series )^
^LN^(Reserved for Loyalty X-Series )^
^M0^Force post-dip^
^M3^(Reserved for MXXXX)^
^M4^(Reserved for MXXXX)^
^M5^(Reserved for MXXXX)^
^M6^(Reserved for MXXXX)^
^M7^(Reserved for MXXXX)^
^M8^(Reserved for MXXXX)^
^M9^(Reserved for MXXXX)^
^MA^(Reserved for MXXXX)^
^MB^(Reserved for MXXXX)^
^MC^(Reserved for MXXXX)^
^R0^Authorized cards reading profiles list^
^R1^Authorized cards reading profile^
^R2^Authorized cards reading track 1^
^R3^Authorized cards reading track 2@*/

            //^01^Amount 1^
            public const string SPSI_AMOUNT1 = "01";

            //^02^Amount 2^
            public const string SPSI_AMOUNT2 = "02";

            //^03^Authorization number^
            public const string SPSI_AUTHOR_NUM = "03";

            //^04^Batch status^
            public const string SPSI_BATCH_STATUS = "04";

            //^05^Batch totals^
            public const string SPSI_BATCH_TOTALS = "05";

            //^06^Encrypted card number^
            public const string SPSI_CARD_NUM = "06";

            //^07^Card type^
            public const string SPSI_CARD_TYPE = "07";

            //^08^Print transaction list^
            public const string SPSI_PRINT_TRX_LIST = "08";

            //^09^Protocol version^
            public const string SPSI_PROTOCOL_VERSION = "09";

            //^10^Reference number^
            public const string SPSI_REF_NUM = "10";

            //^11^Response code^
            public const string SPSI_RESPONSE_CODE = "11";

            //^12^Sequence number^
            public const string SPSI_SEQ_NUM = "12";

            //^13^Service ID^
            public const string SPSI_SERVICE_ID = "13";

            //^14^Total amount^
            public const string SPSI_TOTAL_AMOUNT = "14";

            //^15^Service request number^
            public const string SPSI_SERVICE_REQ_NUM = "15";

            //^16^Accord D information^
            public const string SPSI_ACCORD_D_INFO = "16";

            //^17^Accord D period^
            public const string SPSI_ACCORD_D_PERIOD = "17";

            //^18^Accord D plan^
            public const string SPSI_ACCORD_D_PLAN = "18";

            //^19^Accord D term^
            public const string SPSI_ACCORD_D_TERM = "19";

            //^20^Accord D type^
            public const string SPSI_ACCORD_D_TYPE = "20";

            //^21^CAP account balance^
            public const string SPSI_CAP_ACC_BALANCE = "21";

            //^22^CAP administration fees information^
            public const string SPSI_CAP_ADMIN_FEE_INFO = "22";

            //^23^CAP amount due^
            public const string SPSI_CAP_AMOUNT_DUE = "23";

            //^24^Reserved for future use^
            public const string SPSI_RESERVED_24 = "24";

            //^25^Card account type^
            public const string SPSI_CARD_ACCOUNT_TYPE = "25";

            //^26^EMV card AID^
            public const string SPSI_CARD_AID = "26";

            //^27^EMV card name^
            public const string SPSI_CARD_APP_LABEL = "27";

            //^28^Encrypted card expiration date^
            public const string SPSI_CARD_EXP_DATE = "28";

            //^29^Cardholder name^
            public const string SPSI_CARDHOLDER_NAME = "29";

            //^30^Clerk ID^
            public const string SPSI_CLERK_ID = "30";

            //^31^Display text^
            public const string SPSI_DISPLAY_TEXT = "31";

            //^32^Quanedor merchant account number^
            public const string SPSI_MERCH_SEC_ACC_NUM = "32";

            //^33^Merchant address^
            public const string SPSI_MERCH_ADDRESS = "33";

            //^34^Merchant city^
            public const string SPSI_MERCH_CITY_PROVINCE = "34";

            //^35^Merchant name^
            public const string SPSI_MERCH_NAME = "35";

            //^36^Reserved for future use^
            public const string SPSI_RESERVED_36 = "36";

            //^37^POS number^
            public const string SPSI_POS_NUM = "37";

            //^38^POS serial number^
            public const string SPSI_POS_SERIAL_NUM = "38";

            //^39^Client copy^
            public const string SPSI_CUSTOMER_RECEIPT = "39";

            //^40^Processing options^
            public const string SPSI_PROCESSING_OPTIONS = "40";

            //^41^Transaction authorization date^
            public const string SPSI_TRX_AUTHOR_DATE = "41";

            //^42^Transaction authorization time^
            public const string SPSI_TRX_AUTHOR_TIME = "42";

            //^43^Batch number^
            public const string SPSI_BATCH_NUM = "43";

            //^44^Response reason^
            public const string SPSI_TRX_ISO_CODE = "44";

            //^45^Transaction authentication risk^
            public const string SPSI_TRX_LPS_CODE = "45";

            //^46^Transaction signature info^
            public const string SPSI_TRX_SIGNATURE_INFO = "46";

            //^47^Warning code^
            public const string SPSI_WARN_CODE = "47";

            //^48^Warning message^
            public const string SPSI_WARN_MESSAGE = "48";

            //^49^Warnings^
            public const string SPSI_WARNINGS = "49";

            //^50^CAP information^
            public const string SPSI_CAP_INFO = "50";

            //^51^Transaction is fallback^
            public const string SPSI_TRX_IS_FALLBACK = "51";

            //^52^Transaction list^
            public const string SPSI_TRX_LIST = "52";

            //^53^Transaction label^
            public const string SPSI_TRX_LABEL = "53";

            //^54^Transaction is confirmed^
            public const string SPSI_TRX_IS_CONFIRMED = "54";

            //^55^Transaction is voided^
            public const string SPSI_TRX_IS_VOIDED = "55";

            //^56^Transaction is in balance^
            public const string SPSI_TRX_IS_IN_BALANCE = "56";

            //^57^Transaction date^
            public const string SPSI_TRX_DATE = "57";

            //^58^Pre-Accord D list^
            public const string SPSI_PRE_ACCORD_D_LIST = "58";

            //^59^Clerk totals^
            public const string SPSI_CLERK_TOTALS = "59";

            //^60^Card label^
            public const string SPSI_CARD_LABEL = "60";

            //^61^Receipt language^
            public const string SPSI_RECEIPT_LANG = "61";

            //^62^Text line formatting^
            public const string SPSI_TEXT_LINE_FORMAT = "62";

            //^63^Text line^
            public const string SPSI_TEXT_LINE = "63";

            //^64^Merchant copy^
            public const string SPSI_MERCHANT_RECEIPT = "64";

            //^65^Administration report^
            public const string SPSI_ADMIN_REPORT = "65";

            //^66^Transaction mode^
            public const string SPSI_TRX_MODE = "66";

            //^67^Force completion^
            public const string SPSI_FORCE_COMPLETION = "67";

            //^68^Force manual entry^
            public const string SPSI_FORCE_MANUAL_ENTRY = "68";

            //^69^Transaction status code^
            public const string SPSI_TRX_STATUS_CODE = "69";

            //^70^Original service ID^
            public const string SPSI_ORG_SERVICE_ID = "70";

            //^71^Original response code^
            public const string SPSI_ORG_RESPONSE_CODE = "71";

            //^72^Invoice number^
            public const string SPSI_INVOICE_NUM = "72";

            //^73^POS service ID^
            public const string SPSI_POS_SERVICE_ID = "73";

            //^74^POS service request number^
            public const string SPSI_POS_SERVICE_REQ_NUM = "74";

            //^75^Transaction reference number^
            public const string SPSI_TRX_REF_NUM = "75";

            //^76^Transaction amount due^
            public const string SPSI_TRX_AMOUNT_DUE = "76";

            //^77^SA response code^
            public const string SPSI_SA_RESPONSE_CODE = "77";

            //^78^Loyalty batch totals^
            public const string SPSI_LOY_BATCH_TOTALS = "78";

            //^79^Print contactless receipt^
            public const string SPSI_PRINT_CLESS_RECEIPT = "79";

            //^80^Voided Service ID^
            public const string SPSI_VOIDED_SERVICE_ID = "80";

            //^81^Pinpad Application Version^
            public const string SPSI_APP_VERSION = "81";

            //^82^Transaction authorization time (HHMMSS)^
            public const string SPSI_TRX_AUTHOR_TIME_HHMMSS = "82";

            //^83^Tip amount is due^
            public const string SPSI_TIP_AMOUNT_IS_DUE = "83";

            //^A0     // Privately added data element ID to signal the terminal it is
            //        to request additional data from the operator or to confirm
            //        existing data. To be added in an additional SPSI_REQUEST block
            //        in the message.
            public const string SPSI_REQUEST_MORE_DATA = "A0";

            //^C0^CAP account number^
            public const string SPSI_CAP_ACC_NUM = "C0";

            //^C1^CAP account status^
            public const string SPSI_CAP_ACC_STATUS = "C1";

            //^C2^CAP account name^
            public const string SPSI_CAP_ACC_NAME = "C2";

            //^C3^CAP account expiry date^
            public const string SPSI_CAP_ACC_EXPIRY_DATE = "C3";

            //^C4^CAP account information^
            public const string SPSI_CAP_ACC_INFO = "C4";

            //^D1^Download is required^
            public const string SPSI_DOWNLOAD_REQUIRED = "D1";

            //^L0^Loyalty item^
            public const string SPSI_LOY_ITEM = "L0";

            //^L1^Loyalty product code^
            public const string SPSI_LOY_PRODUCT_CODE = "L1";

            //^L2^Loyalty product code type^
            public const string SPSI_LOY_PRODUCT_CODE_TYPE = "L2";

            //^L3^Loyalty item quantity^
            public const string SPSI_LOY_ITEM_QUANTITY = "L3";

            //^L4^Loyalty item total amount^
            public const string SPSI_LOY_ITEM_TOTAL_AMOUNT = "L4";

            //^L5^Loyalty information^
            public const string SPSI_LOY_INFO = "L5";

            //^L6^Loyalty points added^
            public const string SPSI_LOY_POINTS_ADDED = "L6";

            //^L7^Loyalty points redeemed^
            public const string SPSI_LOY_POINTS_REDEEMED = "L7";

            //^L8^Loyalty points cancelled^
            public const string SPSI_LOY_POINTS_CANCELLED = "L8";

            //^L9^Loyalty points balance^
            public const string SPSI_LOY_POINTS_BALANCE = "L9";

            //^LA^Loyalty points available^
            public const string SPSI_LOY_POINTS_AVAILABLE = "LA";

            //^LB^Loyalty amount added^
            public const string SPSI_LOY_AMOUNT_ADDED = "LB";

            //^LC^Loyalty amount redeemed^
            public const string SPSI_LOY_AMOUNT_REDEEMED = "LC";

            //^LD^Loyalty amount cancelled^
            public const string SPSI_LOY_AMOUNT_CANCELLED = "LD";

            //^LE^Loyalty amount balance^
            public const string SPSI_LOY_AMOUNT_BALANCE = "LE";

            //^LF^Loyalty amount available^
            public const string SPSI_LOY_AMOUNT_AVAILABLE = "LF";

            //^LG^Customer message^
            public const string SPSI_CUSTOMER_MSG = "LG";

            //^LH^Loyalty item id^
            public const string SPSI_LOY_ITEM_ID = "LH";

            //^LI^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LI = "LI";

            //^LJ^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LJ = "LJ";

            //^LK^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LK = "LK";

            //^LL^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LL = "LL";

            //^LM^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LM = "LM";

            //^LN^(Reserved for Loyalty X-Series )^
            public const string SPSI_RESERVED_LN = "LN";

            //^M0^Force post-dip^
            public const string SPSI_RESERVED_M0 = "M0";

            //^M3^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M3 = "M3";

            //^M4^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M4 = "M4";

            //^M5^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M5 = "M5";

            //^M6^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M6 = "M6";

            //^M7^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M7 = "M7";

            //^M8^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M8 = "M8";

            //^M9^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_M9 = "M9";

            //^MA^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_MA = "MA";

            //^MB^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_MB = "MB";

            //^MC^(Reserved for MXXXX)^
            public const string SPSI_RESERVED_MC = "MC";

            //^R0^Authorized cards reading profiles list^
            public const string SPSI_AUTH_RC_PROFILE_LIST = "R0";

            //^R1^Authorized cards reading profile^
            public const string SPSI_AUTH_RC_PROFILE = "R1";

            //^R2^Authorized cards reading track 1^
            public const string SPSI_AUTH_RC_TRACK1 = "R2";

            //^R3^Authorized cards reading track 2^
            public const string SPSI_AUTH_RC_TRACK2 = "R3";

            /// <summary>
            /// Reflection over this class's public string constants, matched case-insensitively;
            /// the first hit wins. For example, "13" gives SPSI_SERVICE_ID. An id with no matching
            /// constant returns an empty string.
            /// </summary>
            public static string GetDataElementNameByValue(string value)
            {
                var element = new DataElementTypes();

                // get the property
                FieldInfo prop =
                    element.GetType().GetFields().FirstOrDefault(t =>
                        ((string)t.GetValue(null)).Equals(value, StringComparison.InvariantCultureIgnoreCase));

                if (prop != null)
                    return prop.Name;

                return string.Empty;
            }

            /// <summary>
            /// Name-to-id lookup, ignoring case. For example, "spsi_service_id" gives "13"; an
            /// unknown name returns an empty string.
            /// </summary>
            public static string GetDataElementValueByElementName(string elementName)
            {
                var element = new DataElementTypes();

                // get the property
                FieldInfo prop = element.GetType().GetFields().FirstOrDefault(x => x.Name.Equals(elementName, StringComparison.InvariantCultureIgnoreCase));

                // The instance passed to GetValue is ignored for a const field.
                if (prop != null)
                    return (string)prop.GetValue(element);

                return string.Empty;
            }
        }

        /// <summary>
        /// Flag values for elements 68 and 08.
        /// </summary>
        public class DataElementValues
        {
            // reference: Senior_Pro_Software_Integration_Guide
            /*
^68^Force manual entry^
Value^Description^
0^No^
1^Yes^

^08^Print transaction list^

^Value ^Description^
^0 ^No. ^
^1 ^Yes. ^
*/
            public const string SPSI_FORCE_MANUAL_ENTRY_NO = "0";
            public const string SPSI_FORCE_MANUAL_ENTRY_YES = "1";

            public const string SPSI_PRINT_TRX_LIST_NO = "0";
            public const string SPSI_PRINT_TRX_LIST_YES = "1";
        }
    }
}
