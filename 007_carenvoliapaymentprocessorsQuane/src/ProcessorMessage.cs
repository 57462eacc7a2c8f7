using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;


namespace ca.renvolia.paymentprocessors.Quanedor
{
    /// <summary>
    /// Wrapper around the message format for transit communication with the Quanedor payment terminal.
    /// </summary>
    public class ProcessorMessage
    {
        /// <summary>
        /// Tender type codes for the card type field. They are one or two characters long and are
        /// not the same length as the two-character data element identifiers.
        /// </summary>
        public const string SPSI_TENDERTYPE_VISA = "V";
        public const string SPSI_TENDERTYPE_MASTERCARD = "M";
        public const string SPSI_TENDERTYPE_AMEX = "AX";
        public const string SPSI_TENDERTYPE_ACCORDD = "AD";
        public const string SPSI_TENDERTYPE_SEARS = "JS";
        public const string SPSI_TENDERTYPE_DISCOVER = "DI";
        public const string SPSI_TENDERTYPE_INTERAC = "P";
        public const string SPSI_TENDERTYPE_INTERAC2 = "PI";
        public const string SPSI_TENDERTYPE_CASH = "CA";
        public const string SPSI_TENDERTYPE_FANBOX = "FP";
        public const string SPSI_TENDERTYPE_PREPAID = "CP";
        public const string SPSI_TENDERTYPE_PRIVATELABEL = "MP";

        /// <summary>
        /// Every field on the wire starts with this separator, followed by a two-character element
        /// identifier and then the value, for example FS + "15" + "0001".
        /// </summary>
        private const char FIELD_SEPARATOR = (char)28; // 'FS' (File Separator)
        private const bool IS_BIG_ENDIAN = true;
        /// <summary>
        /// Keyed by the two-character element identifier. Each identifier appears at most once, and
        /// AddDataElement keeps the first value it receives.
        /// </summary>
        private Dictionary<string, string> _dataElements = new Dictionary<string, string>();

        /// <summary>
        /// A missing element reads as an empty string, never null, so callers can compare the
        /// result without a null check.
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
            get
            {
                return GetElementsByName();
            }
        }

        public string FieldsValues
        {
            get
            {
                return GetFieldsValuesString();
            }
        }

        /// <summary>
        /// Get the success state of the current message.
        /// </summary>
        public bool Success
        {
            get
            {
                // Only element "11" equal to "000" counts as success. A missing, blank or any
                // other code, such as "P01", gives false.
                return !string.IsNullOrWhiteSpace(this["11"]) && this["11"] == ResponseCodes.SPSI_RESPONSECODE_SUCCESS;
            }
        }

        public ProcessorMessage()
        {
        }

        public ProcessorMessage(string message)
            : this()
        {
            ParseMessage(message);
        }

        public ProcessorMessage(byte[] bytes)
            : this()
        {
            ParseMessage(bytes);
        }

        /// <summary>
        /// Add a data element and its value  to the message's data elements dictionary.
        /// </summary>
        /// <param name="dataElement"></param>
        /// <param name="value"></param>
        public void AddDataElement(string dataElement, string value)
        {
            // The first value wins and later adds of the same identifier are silently ignored.
            // Because of this, MessageBuilder parameters cannot overwrite the three header fields
            // it sets first.
            if (_dataElements.ContainsKey(dataElement))
                return;

            _dataElements.Add(dataElement, value);
        }

        /// <summary>
        /// Merges another message into this one. New identifiers are added, the header fields keep
        /// this message's values, the response code takes the incoming value, and every other
        /// repeated field has the incoming value appended to its text.
        /// </summary>
        public void Append(ProcessorMessage message)
        {
            foreach (var data in message._dataElements)
            {
                if (!_dataElements.ContainsKey(data.Key))
                {
                    AddDataElement(data.Key, data.Value);
                }
                else
                {
                    // Request number, protocol version and service id describe this message, so a
                    // continuation reply must not change or lengthen them.
                    if ((data.Key == DataElementTypes.SPSI_SERVICE_REQ_NUM)
                        || (data.Key == DataElementTypes.SPSI_PROTOCOL_VERSION)
                        || (data.Key == DataElementTypes.SPSI_SERVICE_ID))
                        continue;

                    // The response code is replaced rather than concatenated, so Success reflects
                    // the latest reply. For example, "000" then "000" stays "000" and does not
                    // become "000000".
                    if (data.Key == DataElementTypes.SPSI_RESPONSE_CODE)
                    {
                        _dataElements[data.Key] = data.Value;
                        continue;
                    }

                    // Repeated data fields are joined end to end. For example, receipt text "AB"
                    // followed by "CD" becomes "ABCD".
                    _dataElements[data.Key] += data.Value;
                }
            }
        }

        public static ProcessorMessage FromByteArray(byte[] bytes)
        {
            return new ProcessorMessage(bytes);
        }

        /// <summary>
        /// Convert the message to a byte array.
        /// </summary>
        /// <param name="prefixMessageLength">Indicate if the message must be prefix by the message's length.</param>
        public byte[] ToByteArray(bool prefixMessageLength)
        {
            // One byte per character in ASCII, so the string length equals the payload byte count
            // used for the prefix.
            var messageString = ToProcessorMessageString();

            var list = Encoding.ASCII.GetBytes(messageString).ToList();

            if (prefixMessageLength)
            {
                // The two-byte length prefix counts only the payload. Convert.ToInt16 throws
                // OverflowException when a message is longer than 32767 characters.
                var messageLength = BitConverter.GetBytes(Convert.ToInt16(messageString.Length));
                // Inserting at index 0 twice reverses the order, so on either host the high byte
                // goes first. For example, a length of 300 (0x012C) is sent as 0x01 0x2C.
                if (BitConverter.IsLittleEndian)
                {
                    list.Insert(0, messageLength[0]);
                    list.Insert(0, messageLength[1]);
                }
                else
                {
                    list.Insert(0, messageLength[1]);
                    list.Insert(0, messageLength[0]);
                }
            }

            return list.ToArray();
        }

        /// <summary>
        /// Convert the message to a byte array.
        /// </summary>
        /// <param name="prefixMessageLength">Indicate if the message must be prefix by the message's length.</param>
        public byte[] ToContinuationMessageByteArray(bool prefixMessageLength)
        {
            // Same framing as ToByteArray, but the payload holds only the three header fields.
            var messageString = ToProcessorContinuationMessageString();

            var list = Encoding.ASCII.GetBytes(messageString).ToList();

            if (prefixMessageLength)
            {
                // The prefix is the payload length only and is sent high byte first, as in
                // ToByteArray.
                var messageLength = BitConverter.GetBytes(Convert.ToInt16(messageString.Length));
                if (BitConverter.IsLittleEndian)
                {
                    list.Insert(0, messageLength[0]);
                    list.Insert(0, messageLength[1]);
                }
                else
                {
                    list.Insert(0, messageLength[1]);
                    list.Insert(0, messageLength[0]);
                }
            }

            return list.ToArray();
        }

        /// <summary>
        /// Builds the wire text with header fields first in the fixed order 15, 09, 13, then every
        /// other element in dictionary enumeration order. The result starts with a separator, and
        /// an empty message gives an empty string.
        /// </summary>
        public string ToProcessorMessageString()
        {
            var sResult = string.Empty;

            // Each header field is written only if present, so a message without one simply omits
            // that field instead of writing an empty one.
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_REQ_NUM))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_REQ_NUM + _dataElements[DataElementTypes.SPSI_SERVICE_REQ_NUM];
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_PROTOCOL_VERSION))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_PROTOCOL_VERSION + _dataElements[DataElementTypes.SPSI_PROTOCOL_VERSION];
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_ID))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_ID + _dataElements[DataElementTypes.SPSI_SERVICE_ID];

            foreach (var data in _dataElements)
            {
                // The header fields were already written above, and skipping them here keeps each
                // one from appearing twice.
                if ((data.Key == DataElementTypes.SPSI_SERVICE_REQ_NUM)
                    || (data.Key == DataElementTypes.SPSI_PROTOCOL_VERSION)
                    || (data.Key == DataElementTypes.SPSI_SERVICE_ID))
                    continue;

                sResult = string.Format("{0}{1}{2}", sResult, FIELD_SEPARATOR, data.Key) + data.Value;
            }

            return sResult;
        }

        /// <summary>
        /// A continuation carries only the identifying header, which is enough for the terminal to
        /// send the next part of a reply.
        /// </summary>
        public string ToProcessorContinuationMessageString()
        {
            var sResult = string.Empty;

            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_REQ_NUM))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_REQ_NUM + _dataElements[DataElementTypes.SPSI_SERVICE_REQ_NUM];
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_PROTOCOL_VERSION))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_PROTOCOL_VERSION + _dataElements[DataElementTypes.SPSI_PROTOCOL_VERSION];
            if (_dataElements.ContainsKey(DataElementTypes.SPSI_SERVICE_ID))
                sResult += FIELD_SEPARATOR + DataElementTypes.SPSI_SERVICE_ID + _dataElements[DataElementTypes.SPSI_SERVICE_ID];

            return sResult;
        }

        public string GetFieldsValuesString()
        {
            var sResult = string.Empty;

            foreach (var field in _dataElements)
            {
                // Identifiers not declared in DataElementTypes show with an empty name before the
                // colon.
                sResult += string.Format("{0}:  {1}\r\n", DataElementTypes.GetDataElementNameByValue(field.Key), field.Value);
            }

            return sResult.Trim();
        }

        /// <summary>
        /// Undeclared identifiers have no declared name, so they are keyed by their raw
        /// identifier instead.
        /// </summary>
        private Dictionary<string, string> GetElementsByName()
        {
            var result = new Dictionary<string, string>();

            foreach (var element in _dataElements)
            {
                var name = DataElementTypes.GetDataElementNameByValue(element.Key);
                result.Add(string.IsNullOrEmpty(name) ? element.Key : name, element.Value);
            }

            return result;
        }

        private void ParseMessage(byte[] message)
        {
            ParseMessage(Encoding.ASCII.GetString(message));
        }

        private void ParseMessage(string message)
        {
            // A null or blank input leaves the message empty, and the indexer then returns empty
            // strings for every identifier.
            if (string.IsNullOrWhiteSpace(message))
                return;

            // RemoveEmptyEntries drops empty pieces between adjacent separators, so the index
            // positions below count only non-empty pieces.
            string[] dataElements = message.Split(new char[] { FIELD_SEPARATOR }, StringSplitOptions.RemoveEmptyEntries);

            // Fewer than four pieces cannot hold a leading piece plus the three header fields, so
            // the input is ignored and nothing is stored.
            if (dataElements.Length < 4)
                return;

            // The header fields must sit at positions 1 to 3 in the order request number, version,
            // service id. Otherwise no element is stored at all.
            if (!dataElements[1].StartsWith(DataElementTypes.SPSI_SERVICE_REQ_NUM)
                || !dataElements[2].StartsWith(DataElementTypes.SPSI_PROTOCOL_VERSION)
                || !dataElements[3].StartsWith(DataElementTypes.SPSI_SERVICE_ID))
                return;

            // Starts at 1, so the piece before the first header field is never stored as an
            // element.
            for (int i = 1; i < dataElements.Length; i++)
            {
                // Every piece must be at least two characters long. A shorter piece makes
                // Substring throw ArgumentOutOfRangeException.
                string sDataElement = dataElements[i].Substring(0, 2);
                string sValue = dataElements[i].Substring(2);

                // A repeated identifier keeps its first occurrence, as AddDataElement ignores
                // duplicates.
                AddDataElement(sDataElement, sValue);
            }
        }

        /// <summary>
        /// Wrapper around the processing options bit mask
        /// </summary>
        internal class SPSI_PROCESSING_OPTIONS
        {
            /// <summary>
            /// Element "40" is three flag digits that must be sent in the fixed order print,
            /// preformatted record, detail.
            /// </summary>
            public bool PrintAtPaymentTerminal { get; set; }
            public bool ReturnDetail { get; set; }
            public bool ReturnPreformattedTransactionRecord { get; set; }

            public string ValueString { get { return GetValueString(); } }

            /// <summary>
            /// Defaults to all three options on, which gives the value "111".
            /// </summary>
            public SPSI_PROCESSING_OPTIONS()
            {
                // register the default processing options
                PrintAtPaymentTerminal = true;
                ReturnPreformattedTransactionRecord = true;
                ReturnDetail = true;
            }

            public override string ToString()
            {
                return GetValueString();
            }

            private string GetValueString()
            {
                // The order of these digits is the wire order. It does not follow the order in
                // which the properties are declared.
                return (PrintAtPaymentTerminal ? "1" : "0")
                    + (ReturnPreformattedTransactionRecord ? "1" : "0")
                    + (ReturnDetail ? "1" : "0");
            }
        }

        public class ResponseCodes
        {
            // terminal response codes
            public const string SPSI_RESPONSECODE_SUCCESS = "000";
            /// <summary>
            /// Non-success terminal codes. Success compares only against "000", so any of these
            /// makes Success false.
            /// </summary>
            public const string SPSI_RESPONSECODE_P01 = "P01";
            public const string SPSI_RESPONSECODE_P02 = "P02";
            public const string SPSI_RESPONSECODE_P03 = "P03";
            public const string SPSI_RESPONSECODE_R01 = "R01";

            // transaction status values
            public const string SPSI_TRX_STATUS_APPROVED = "0";
            public const string SPSI_TRX_STATUS_DECLINED = "1";
            public const string SPSI_TRX_STATUS_NOTCOMPLETED = "2";
            public const string SPSI_TRX_STATUS_CANCELLED = "3";

            // transaction signature values
            public const string SPSI_TRX_SIGNATURE_INFO_NONE = "0";
            public const string SPSI_TRX_SIGNATURE_INFO_MERCHANT = "1";
            public const string SPSI_TRX_SIGNATURE_INFO_CUSTOMER = "2";
            public const string SPSI_TRX_SIGNATURE_INFO_BOTH = "3";
        }

        public class TransactionTypes
        {
            // Point of Transaction
            public const string SPSI_SERVICE_ID_PURCHASE = "01"; // Purchase/Hotel check-in (debit, credit card or credit account), Loyalty Points
            public const string SPSI_SERVICE_ID_PURCHASEWITHDRAWL = "02"; // Purchase with withdrawal (debit card only)
            public const string SPSI_SERVICE_ID_PURCHASETIP = "03"; // Purchase with tip (credit card), Loyalty Points
            public const string SPSI_SERVICE_ID_PURCHASETELEPHONEMAIL = "04"; // Purchase with telephone or mail
            public const string SPSI_SERVICE_ID_REFUND = "05"; // Refund (credit card or credit account)
            public const string SPSI_SERVICE_ID_CANCELLATION = "06";  // Cancellation of an on-line transaction
            public const string SPSI_SERVICE_ID_BALANCEINQUIRY = "07"; // Balance inquiry (debit, credit card or credit account)
            public const string SPSI_SERVICE_ID_PURCHASEOFFLINE = "10"; // Purchase (forced/off-line) including pre-authorization completion
            public const string SPSI_SERVICE_ID_PURCHASEOFFLINETIP = "11"; // Purchase with tip (forced/off-line)
            public const string SPSI_SERVICE_ID_PURCHASETELEPHONEMAILOFFLINE = "12"; // Purchase with telephone or mail (forced/off-line) including pre-authorization completion
            public const string SPSI_SERVICE_ID_REFUNDOFFLINE = "13"; // Refund (forced/off-line)
            public const string SPSI_SERVICE_ID_CANCELLATIONOFFLINE = "14"; // Cancellation of an off-line transaction

            // Pre-Authorization
            public const string SPSI_SERVICE_ID_PREAUTHORIZATION = "20";  // Pre-authorization (credit card only)
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONCOMPLETION = "21"; // Pre-authorization completion (credit card, credit account)
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONREVERSAL = "22"; // Pre-authorization completion reversal (credit card, credit account)
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONTELEPHONEMAIL = "23"; // Pre-authorization with telephone and mail ( credit card )
            public const string SPSI_SERVICE_ID_PREAUTHORIZATIONTELEPHONEMAILWITHTIP = "24"; // Pre-authorization with telephone and mail with tip ( credit card )

            // Point Of Service
            public const string SPSI_SERVICE_ID_BATCHTOTALS = "30"; // Batch totals
            public const string SPSI_SERVICE_ID_BATCHCLOSE = "31"; // Batch close
            public const string SPSI_SERVICE_ID_PAYMENTTERMINALINITALIZATION = "32"; // Payment terminal initialization
            public const string SPSI_SERVICE_ID_REPRINTLASTTRANSACTION = "33"; // Reprint last transaction
            public const string SPSI_SERVICE_ID_TRANSACTIONLIST = "34"; // Transaction's list

            // E-Purse
            public const string SPSI_SERVICE_ID_PPCACTIVATION = "40"; // e-purse card Activation
            public const string SPSI_SERVICE_ID_PPCLOYCARDINFORMATION = "41"; // Loyalty card information
            public const string SPSI_SERVICE_ID_PPCCREDITNOTE = "42"; // e-Purse Credit note
            public const string SPSI_SERVICE_ID_PPCRELOAD = "43"; // e-Purse Credit reload
            public const string SPSI_SERVICE_ID_PPCCASHBACK = "44"; // e-Purse Cash-back

            // Loyalty Program
            public const string SPSI_SERVICE_ID_LOYALTYPOINTSACCUMULATION = "50"; // Loyalty Points Accumulation
            public const string SPSI_SERVICE_ID_LOYALTYPOINTSACCUMULATIONREVERSAL = "51"; // Loyalty Points Accumulation Reversal

            // Reserved for Location Administrator's Server
            public const string SPSI_SERVICE_ID_RESERVEDAM1 = "60"; // Reserved for Location Administrator's Server
            public const string SPSI_SERVICE_ID_RESERVEDAM2 = "61"; // Reserved for Location Administrator's Server
            public const string SPSI_SERVICE_ID_RESERVEDAM3 = "62"; // Reserved for Location Administrator's Server
            public const string SPSI_SERVICE_ID_RESERVEDAM4 = "63"; // Reserved for Location Administrator's Server

            // Nomad
            public const string SPSI_SERVICE_ID_TRANSACTIONSINNOMADMODE = "80"; // Nomad mode

            // Administrative
            public const string SPSI_SERVICE_ID_AUTHORIZEDCARDSREADINGPROFILESLOADING = "90"; // Authorized cards reading profiles loading
            public const string SPSI_SERVICE_ID_AUTHORIZEDCARDREAD = "91"; // Authorized card reading
            public const string SPSI_SERVICE_ID_DOWNLOAD = "92"; // Terminal software download
            public const string SPSI_SERVICE_ID_PAYMENTTERMINALSTATUS = "99"; // Payment terminal status

            /// <summary>
            /// Searches the public fields of DataElementTypes, not of this class, comparing
            /// case-insensitively and returning the first match in declaration order, or an empty
            /// string.
            /// </summary>
            public static string GetDataElementNameByValue(string value)
            {
                var elements = new DataElementTypes();
                // GetValue(null) works here because const fields are static, so no instance is
                // needed to read them.
                var result = elements.GetType().GetFields().FirstOrDefault(t => ((string)t.GetValue(null)).Equals(value, StringComparison.InvariantCultureIgnoreCase));
                if (result != null)
                    return result.Name;

                return string.Empty;
            }

            /// <summary>
            /// Looks up a DataElementTypes field by name, ignoring case, and returns an empty
            /// string when no field has that name.
            /// </summary>
            public static string GetDataElementValueByElementName(string elementName)
            {
                var elements = new DataElementTypes();
                var result = elements.GetType().GetFields().FirstOrDefault(x => x.Name.Equals(elementName, StringComparison.InvariantCultureIgnoreCase));
                if (result != null)
                    return (string)result.GetValue(elements);

                return string.Empty;
            }
        }

        public class MessageBuilder
        {
            /// <summary>
            /// Same as the overload below with no extra elements.
            /// </summary>
            public static ProcessorMessage GetMessageForTransactionType(string transactionType, string serviceRequestNumber)
            {
                return GetMessageForTransactionType(transactionType, serviceRequestNumber, null);
            }

            /// <summary>
            /// Builds a request holding the three header fields plus the optional extra elements. A
            /// null parameter dictionary adds nothing more.
            /// </summary>
            public static ProcessorMessage GetMessageForTransactionType(string transactionType, string serviceRequestNumber, Dictionary<string, string> messageParameters)
            {
                var message = new ProcessorMessage();

                #region COMMON FIELDS
                // Added first, so an extra parameter with the same identifier cannot replace these
                // header values.
                message.AddDataElement(DataElementTypes.SPSI_SERVICE_REQ_NUM, serviceRequestNumber);
                // Protocol version "02" is sent with every request built here.
                message.AddDataElement(DataElementTypes.SPSI_PROTOCOL_VERSION, "02");
                message.AddDataElement(DataElementTypes.SPSI_SERVICE_ID, transactionType);
                #endregion

                if (messageParameters != null)
                {
                    foreach (var messageParameter in messageParameters)
                    {
                        message.AddDataElement(messageParameter.Key, messageParameter.Value);
                    }
                }

                return message;
            }
        }

        /// <summary>
        /// Two-character element identifiers. Their values must stay unique, because name lookups
        /// return the first match and GetElementsByName would collide on duplicates.
        /// </summary>
        public class DataElementTypes
        {
            public const string SPSI_AMOUNT1 = "01";
            public const string SPSI_AMOUNT2 = "02";
            public const string SPSI_AUTHOR_NUM = "03";
            public const string SPSI_BATCH_STATUS = "04";
            public const string SPSI_BATCH_TOTALS = "05";
            public const string SPSI_CARD_NUM = "06";
            public const string SPSI_CARD_TYPE = "07";
            public const string SPSI_PRINT_TRX_LIST = "08";
            public const string SPSI_PROTOCOL_VERSION = "09";
            public const string SPSI_REF_NUM = "10";
            public const string SPSI_RESPONSE_CODE = "11";
            public const string SPSI_SEQ_NUM = "12";
            public const string SPSI_SERVICE_ID = "13";
            public const string SPSI_TOTAL_AMOUNT = "14";
            public const string SPSI_SERVICE_REQ_NUM = "15";
            public const string SPSI_ACCORD_D_INFO = "16";
            public const string SPSI_ACCORD_D_PERIOD = "17";
            public const string SPSI_ACCORD_D_PLAN = "18";
            public const string SPSI_ACCORD_D_TERM = "19";
            public const string SPSI_ACCORD_D_TYPE = "20";
            public const string SPSI_CAP_ACC_BALANCE = "21";
            public const string SPSI_CAP_ADMIN_FEE_INFO = "22";
            public const string SPSI_CAP_AMOUNT_DUE = "23";
            public const string SPSI_RESERVED_24 = "24";    // Reserved
            public const string SPSI_CARD_ACCOUNT_TYPE = "25";
            public const string SPSI_CARD_AID = "26";
            public const string SPSI_CARD_APP_LABEL = "27";
            public const string SPSI_CARD_EXP_DATE = "28";
            public const string SPSI_CARDHOLDER_NAME = "29";
            public const string SPSI_CLERK_ID = "30";
            public const string SPSI_DISPLAY_TEXT = "31";
            public const string SPSI_MERCH_SEC_ACC_NUM = "32";
            public const string SPSI_MERCH_ADDRESS = "33";
            public const string SPSI_MERCH_CITY_PROVINCE = "34";
            public const string SPSI_MERCH_NAME = "35";
            public const string SPSI_RESERVED_36 = "36"; // Reserved
            public const string SPSI_POS_NUM = "37";
            public const string SPSI_POS_SERIAL_NUM = "38";
            public const string SPSI_CUSTOMER_RECEIPT = "39";
            public const string SPSI_PROCESSING_OPTIONS = "40";
            public const string SPSI_TRX_AUTHOR_DATE = "41";
            public const string SPSI_TRX_AUTHOR_TIME = "42";
            public const string SPSI_BATCH_NUM = "43";
            public const string SPSI_TRX_ISO_CODE = "44";
            public const string SPSI_TRX_LPS_CODE = "45";
            public const string SPSI_TRX_SIGNATURE_INFO = "46";
            public const string SPSI_WARN_CODE = "47";
            public const string SPSI_WARN_MESSAGE = "48";
            public const string SPSI_WARNINGS = "49";
            public const string SPSI_CAP_INFO = "50";
            public const string SPSI_TRX_IS_FALLBACK = "51";
            public const string SPSI_TRX_LIST = "52";
            public const string SPSI_TRX_LABEL = "53";
            public const string SPSI_TRX_IS_CONFIRMED = "54";
            public const string SPSI_TRX_IS_VOIDED = "55";
            public const string SPSI_TRX_IS_IN_BALANCE = "56";
            public const string SPSI_TRX_DATE = "57";
            public const string SPSI_PRE_ACCORD_D_LIST = "58";
            public const string SPSI_CLERK_TOTALS = "59";
            public const string SPSI_CARD_LABEL = "60";
            public const string SPSI_RECEIPT_LANG = "61";
            public const string SPSI_TEXT_LINE_FORMAT = "62";
            public const string SPSI_TEXT_LINE = "63";
            public const string SPSI_MERCHANT_RECEIPT = "64";
            public const string SPSI_ADMIN_REPORT = "65";
            public const string SPSI_TRX_MODE = "66";
            public const string SPSI_FORCE_COMPLETION = "67";
            public const string SPSI_FORCE_MANUAL_ENTRY = "68";
            public const string SPSI_TRX_STATUS_CODE = "69";
            public const string SPSI_ORG_SERVICE_ID = "70";
            public const string SPSI_ORG_RESPONSE_CODE = "71";
            public const string SPSI_INVOICE_NUM = "72";
            public const string SPSI_POS_SERVICE_ID = "73";
            public const string SPSI_POS_SERVICE_REQ_NUM = "74";
            public const string SPSI_TRX_REF_NUM = "75";
            public const string SPSI_TRX_AMOUNT_DUE = "76";
            public const string SPSI_SA_RESPONSE_CODE = "77";
            public const string SPSI_LOY_BATCH_TOTALS = "78";
            public const string SPSI_PRINT_CLESS_RECEIPT = "79";
            public const string SPSI_VOIDED_SERVICE_ID = "80";
            public const string SPSI_APP_VERSION = "81";
            public const string SPSI_TRX_AUTHOR_TIME_HHMMSS = "82";
            public const string SPSI_TIP_AMOUNT_IS_DUE = "83";	// Requesting Server calculated tip Amount.

            /// <summary>
            /// Letter-prefixed identifiers share the same two-character width as the numeric ones,
            /// which ParseMessage relies on when it splits the identifier from the value.
            /// </summary>
            public const string SPSI_REQUEST_MORE_DATA = "A0";   // Request more Data
            public const string SPSI_CAP_ACC_NUM = "C0";     // Card Account Number (C0)
            public const string SPSI_CAP_ACC_STATUS = "C1";     // Card Account Status (C1)
            public const string SPSI_CAP_ACC_NAME = "C2";     // Cardholder Name (C2)
            public const string SPSI_CAP_ACC_EXPIRY_DATE = "C3";     // Card Expiration Date (C3)
            public const string SPSI_CAP_ACC_INFO = "C4";     // Auxiliary Card Account Information (C4)
            public const string SPSI_DOWNLOAD_REQUIRED = "D1";     // Software Download Information (D1)
            public const string SPSI_LOY_ITEM = "L0";     // Item (L0), Item (L0) is repeated up to 24 times
            public const string SPSI_LOY_PRODUCT_CODE = "L1";     // Product Code (L1)
            public const string SPSI_LOY_PRODUCT_CODE_TYPE = "L2";     // Product Code Type (L2)
            public const string SPSI_LOY_ITEM_QUANTITY = "L3";     // Item Quantity (L3)
            public const string SPSI_LOY_ITEM_TOTAL_AMOUNT = "L4";     // Item Total Amount (L4)
            public const string SPSI_LOY_INFO = "L5";     // Loyalty Program Information And Point (L5)
            public const string SPSI_LOY_POINTS_ADDED = "L6";     // Loyalty Points Added (L6)
            public const string SPSI_LOY_POINTS_REDEEMED = "L7";     // Loyalty Points Redeemed (L7)
            public const string SPSI_LOY_POINTS_CANCELLED = "L8";     // Loyalty Points Cancelled (L8)
            public const string SPSI_LOY_POINTS_BALANCE = "L9";     // Loyalty Points Balance (L9)
            public const string SPSI_LOY_POINTS_AVAILABLE = "LA";     // Loyalty Points Available (LA)
            public const string SPSI_LOY_AMOUNT_ADDED = "LB";     // Loyalty Amount Added (LB)
            public const string SPSI_LOY_AMOUNT_REDEEMED = "LC";     // Loyalty Amount Redeemed (LC)
            public const string SPSI_LOY_AMOUNT_CANCELLED = "LD";     // Loyalty Amount Cancelled (LD)
            public const string SPSI_LOY_AMOUNT_BALANCE = "LE";     // Loyalty Amount Balance (LE)
            public const string SPSI_LOY_AMOUNT_AVAILABLE = "LF";     // Loyalty Amount Available (LF)
            public const string SPSI_CUSTOMER_MSG = "LG";     // Customer Message (LG)
            public const string SPSI_LOY_ITEM_ID = "LH";     // Item ID (LH)
            public const string SPSI_RESERVED_LI = "LI";     // Reserved for Merchant specific implementation (DE LI to DE LN)
            public const string SPSI_RESERVED_LJ = "LJ";
            public const string SPSI_RESERVED_LK = "LK";
            public const string SPSI_RESERVED_LL = "LL";
            public const string SPSI_RESERVED_LM = "LM";
            public const string SPSI_RESERVED_LN = "LN";
            public const string SPSI_RESERVED_M0 = "M0";     // For external buttons signalling from Merchant Server to the Payment Terminal (DE M0)
            public const string SPSI_RESERVED_M3 = "M3";     // Reserved (DE M3 to DE M9)
            public const string SPSI_RESERVED_M4 = "M4";
            public const string SPSI_RESERVED_M5 = "M5";
            public const string SPSI_RESERVED_M6 = "M6";
            public const string SPSI_RESERVED_M7 = "M7";
            public const string SPSI_RESERVED_M8 = "M8";
            public const string SPSI_RESERVED_M9 = "M9";
            public const string SPSI_RESERVED_MA = "MA";     // PCI Hardware Identification Information (DE MA)
            public const string SPSI_RESERVED_MB = "MB";     // Unique Number reserved for Software Evolution (DE MB)
            public const string SPSI_RESERVED_MC = "MC";     // Unique Number reserved for Merchant specific customization (DE MC)
            public const string SPSI_AUTH_RC_PROFILE_LIST = "R0";     // Authorized Card Reading Profiles (DE R0)
            public const string SPSI_AUTH_RC_PROFILE = "R1";     // Authorized Card Reading Profile (DE R1), Authorized Card Reading Profile (DE R1) is repeated up to 32 times
            public const string SPSI_AUTH_RC_TRACK1 = "R2";     // Authorized Card Reading Profile Track 1 (DE R2), Authorized Card Reading Profile Track 1 (DE R2) is repeated up to 32 times
            public const string SPSI_AUTH_RC_TRACK2 = "R3";     // Authorized Card Reading Profile Track 2 (DE R3), Authorized Card Reading Profile Track 2 (DE R3) is repeated up to 32 times

            /// <summary>
            /// Get a the name of the data element as declared
            /// </summary>
            /// <param name="value">the data element as specified in the protocol's documentation (for example, "01")</param>
            /// <returns>the name of the data element (for example, SPSI_AMOUNT1)</returns>
            public static string GetDataElementNameByValue(string value)
            {
                // Declaration order decides which name comes back if two constants ever share a
                // value.
                var elements = new DataElementTypes();
                var result = elements.GetType().GetFields().FirstOrDefault(t => ((string)t.GetValue(null)).Equals(value, StringComparison.InvariantCultureIgnoreCase));
                if (result != null)
                    return result.Name;

                return string.Empty;
            }

            /// <summary>
            /// Get the value of a String data element.
            /// </summary>
            /// <param name="elementName">The name of the string constant for which we want the value.</param>
            /// <returns>The value of the string constant.</returns>
            public static string GetDataElementValueByElementName(string elementName)
            {
                // Returns an empty string for an unknown name, which callers cannot tell apart
                // from a constant whose value is empty.
                var elements = new DataElementTypes();
                var result = elements.GetType().GetFields().FirstOrDefault(x => x.Name.Equals(elementName, StringComparison.InvariantCultureIgnoreCase));
                if (result != null)
                    return (string)result.GetValue(elements);

                return string.Empty;
            }
        }

        /// <summary>
        /// Some data element accept specific values.  These are wrapped here.
        /// </summary>
        public class DataElementValues
        {
            #region SPSI_FORCE_MANUAL_ENTRY
            /// <summary>
            /// Single-digit flags for element "68".
            /// </summary>
            public const string SPSI_FORCE_MANUAL_ENTRY_NO = "0";
            public const string SPSI_FORCE_MANUAL_ENTRY_YES = "1";
            #endregion

            #region SPSI_PRINT_TRX_LIST
            /// <summary>
            /// Single-digit flags for element "08".
            /// </summary>
            public const string SPSI_PRINT_TRX_LIST_NO = "0";
            public const string SPSI_PRINT_TRX_LIST_YES = "1";
            #endregion
        }
    }
}
