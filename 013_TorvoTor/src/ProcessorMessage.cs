/*
 * Holds a payment-terminal message as a set of string key/value data elements and converts it to
 * and from a length-prefixed text format. Parsing reads a five-digit prefix, splits the rest on
 * FIELD_SEPARATOR into alternating key and value chunks, and stores each pair through
 * AddDataElement, which keeps the first value seen for a key. Serialising walks the same
 * dictionary and writes key, separator, value, separator for each element, then prefixes the body
 * length. The nested constant classes supply the element keys, transaction types, date formats and
 * response codes. DataElementTypes uses reflection to map between a key's value and its constant's
 * field name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Reflection;

namespace TorvoTor
{
    public class ProcessorMessage
    {
        #region Constants
        /// <summary>
        /// Written after every key and every value, so a serialised body ends with it and parsing
        /// sees an empty last chunk.
        /// </summary>
        internal const char FIELD_SEPARATOR = (char)0x5E;
        internal const Char ACK = (char)0x06;
        internal const bool IS_BIG_ENDIAN = false;

        /// <summary>
        /// Custom .NET date and time format strings; MMddyy gives two-digit month, day and year,
        /// and yyMMddHHmmss packs date and time into twelve digits.
        /// </summary>
        public class DataFormatting
        {
            public const string SIPA_TRANSACTION_DATEFORMAT = "MMddyy";
            public const string SIPA_TRANSACTION_TIMEFORMAT = "HHmmss";
            public const string SIPA_TERMINALLOG_DATEFORMAT = "yyMMddHHmmss";
        }

        public class TransactionTypes
        {
            public const string SIPA_TRANSACTIONTYPES_SALE = "sale";
            public const string SIPA_TRANSACTIONTYPES_REFUND = "refund";
            public const string SIPA_TRANSACTIONTYPES_VOID = "void";
            public const string SIPA_TRANSACTIONTYPES_PING = "ping";
            public const string SIPA_TRANSACTIONTYPES_SETTLEMENT = "settlement";
            public const string SIPA_TRANSACTIONTYPES_SUMMARY = "summary";
        }

        /// <summary>
        /// Each constant's value is the key used on the wire; the field names are what
        /// GetDataElementNameByValue returns and GetDataElementValueByElementName accepts.
        /// </summary>
        public class DataElementTypes
        {
            public const string SIPA_APPROVALCODE = "approvalcode";
            public const string SIPA_BASEAMOUNT = "baseamount";
            public const string SIPA_CARDACCOUNT = "cardaccount";
            public const string SIPA_CARDISSUERCODE = "cardissuercode";
            public const string SIPA_CLERKID = "clerkid";
            public const string SIPA_CUSTOMERRECEIPT = "customerreceipt";
            public const string SIPA_INVOICENUMBER = "invoicenumber";
            public const string SIPA_MERCHANTID = "merchantid";
            public const string SIPA_MERCHANTRECEIPT = "merchantreceipt";
            public const string SIPA_RESPONSECODE = "responsecode";
            public const string SIPA_SETTLEMENTREPORT = "settlementreport";
            public const string SIPA_SUMMARYREPORT = "summaryreport";
            public const string SIPA_TAXAMOUNT = "taxamount";
            public const string SIPA_TERMINALID = "terminalid";
            public const string SIPA_TERMINALLOG = "terminallog";
                    public const string SIPA_TERMINALLOG_CHECKPOINT = "checkpoint";
                    public const string SIPA_TERMINALLOG_DATETIME = "datetime";
                    public const string SIPA_TERMINALLOG_INFO = "info";
            public const string SIPA_TERMINALSERIALNUMBER = "terminalserialnumber";
            public const string SIPA_TIPAMOUNT = "tipamount";
            public const string SIPA_TOTALAMOUNT = "totalamount";
            public const string SIPA_TRANSACTIONDATE = "transactiondate";
            public const string SIPA_TRANSACTIONTIME = "transactiontime";
            public const string SIPA_TRANSACTIONTYPE = "transactiontype";

            /// <summary>
            /// Reflects over the public fields of this class, which include its constants, and
            /// returns the name of a field whose value matches case-insensitively; "ResponseCode"
            /// gives SIPA_RESPONSECODE. A value with no match, including null, gives an empty
            /// string.
            /// </summary>
            public static string GetDataElementNameByValue(string value)
            {
                DataElementTypes oElements = new DataElementTypes();
                Type elementsType = oElements.GetType();
                FieldInfo[] elementFields = elementsType.GetFields();

                var match = elementFields.FirstOrDefault(t => ((string)t.GetValue(null)).Equals(value, StringComparison.InvariantCultureIgnoreCase));

                return match != null ? match.Name : string.Empty;
            }

            /// <summary>
            /// Inverse lookup: the field name is matched case-insensitively, so "sipa_taxamount"
            /// returns "taxamount", and an unknown name returns an empty string. The fields are
            /// constants, so the instance passed to GetValue plays no part.
            /// </summary>
            public static string GetDataElementValueByElementName(string elementName)
            {
                DataElementTypes oElements = new DataElementTypes();
                Type t = oElements.GetType();
                FieldInfo[] fi = t.GetFields();

                var match = (from x in fi
                             where x.Name.Equals(elementName, StringComparison.InvariantCultureIgnoreCase)
                             select x).FirstOrDefault();

                return match != null ? (string)match.GetValue(oElements) : string.Empty;
            }
        }

        /// <summary>
        /// Two- and three-character transaction result codes, followed by single-character
        /// terminal-log checkpoint codes; Success compares only against RESPONSECODE_APPROVED.
        /// </summary>
        public class ResponseCodes
        {
            public const string RESPONSECODE_APPROVED = "00";
            public const string RESPONSECODE_REFERREDTOCARDISSUER = "01";
            public const string RESPONSECODE_REFERREDTOCARDISSUERSPECIALCONDITIONS = "02";
            public const string RESPONSECODE_PARTIALAUTHORIZATIONAMOUNTAPPROVAL = "10";
            public const string RESPONSECODE_INVALIDMESSAGETYPEPROCESSCODE = "12";
            public const string RESPONSECODE_INVALIDAMOUNT = "13";
            public const string RESPONSECODE_INVALIDORUNAUTHORIZEDCARDNUMBER = "14";
            public const string RESPONSECODE_MISCELLANEOUSDATAERROR = "19";
            public const string RESPONSECODE_INVALIDTERMINALID = "25";
            public const string RESPONSECODE_MISCELLANEOUSFORMATERROR = "30";
            public const string RESPONSECODE_DECLINED = "51";
            public const string RESPONSECODE_EXPIREDCARD = "54";
            public const string RESPONSECODE_INCORRECTPIN = "55";
            public const string RESPONSECODE_CANCELLEDATPINPAD = "555";
        public const string RESPONSECODE_DECLINEDCANADIANDEBIT = "57";
            public const string RESPONSECODE_INVALIDTRANSACTION = "58";
            public const string RESPONSECODE_INVALIDPRODUCTCODE = "76";
            public const string RESPONSECODE_RECONCILEERROR = "77";
            public const string RESPONSECODE_INVALIDTERMINALID_TERMINALRECORDLOCKED = "89";
            public const string RESPONSECODE_TIMEOUT = "91";
            public const string RESPONSECODE_INITIALIZATIONREQUIRED = "93";
            public const string RESPONSECODE_DUPLICATETRANSACTION = "94";
            public const string RESPONSECODE_RECONCILEERRORUPLOADBATCH = "95";
            public const string RESPONSECODE_MISCELLANEOUSPROCESSINGERROR = "96";
            public const string RESPONSECODE_NOTRANSACTIONSTORELOAD = "97";
        

        public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_REBOOT = "0";  // Power up/Reboot/Cold start
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_REQUESTFROMPOS = "1"; // Log was restarted / Request received / Any error sent to POS
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_REQUESTSENTTOPAYMENT = "2";
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_RESPONSERECEIVEDFROMPAYMENT = "3"; // May also indicate a timeout
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_RESPONSESENTTOPOS = "4";
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_KEYPRESSINIDLE = "K";
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_SWIPEREQUEST = "S";
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_PINGREQUEST = "Z";
            public const string RESPONSECODE_TERMINALLOG_CHECKPOINT_LOGRESTART = "z";
        }
        #endregion

        #region Class Properties
        /// <summary>
        /// Lookup is by wire key, such as this["responsecode"], and is case-sensitive under the
        /// dictionary's default comparer; a missing key yields an empty string instead of throwing,
        /// so absent and empty read the same.
        /// </summary>
        public string this[string dataElementId]
        {
            get
            {
                if (!_dataElements.ContainsKey(dataElementId))
                {
                    return string.Empty;
                }

                return _dataElements[dataElementId];
            }
        }

        /// <summary>
        /// Builds a new dictionary on every read, keyed by constant field names instead of wire
        /// keys.
        /// </summary>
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
        /// True only when the responsecode element is exactly "00"; a missing element reads as
        /// empty and gives false, as does partial approval "10".
        /// </summary>
        public bool Success
        {
            get
            {
                return !string.IsNullOrWhiteSpace(this[ProcessorMessage.DataElementTypes.SIPA_RESPONSECODE]) && this[ProcessorMessage.DataElementTypes.SIPA_RESPONSECODE] == ResponseCodes.RESPONSECODE_APPROVED;
            }
        }
        #endregion

        #region Data Members
        /// <summary>
        /// The one store for all elements, keyed by wire key; parsing, AddDataElement and Append
        /// write it, and every output method reads it.
        /// </summary>
        private Dictionary<string, string> _dataElements = new Dictionary<string, string>();
        #endregion

        #region Constructors
        public ProcessorMessage(){}

        /// <summary>
        /// Throws if the text is not blank but its first five characters are missing or not a
        /// number, because ParseMessage does not catch that step.
        /// </summary>
        public ProcessorMessage(string message):this()
        {
            ParseMessage(message);
        }

        /// <summary>
        /// The bytes are decoded as ASCII before parsing.
        /// </summary>
        public ProcessorMessage(byte[] bytes) : this()
        {
            ParseMessage(bytes);
        }
        #endregion

        #region Class Methods
        /// <summary>
        /// Add the data element to the message, if the data element does not already exist.
        /// </summary>
        /// <param name="dataElement">Value of the data element.</param>
        /// <param name="value">Value of the data element.</param>
        public void AddDataElement(string dataElement, string value)
        {
            // First value wins: a duplicate key is ignored silently, so a parsed message keeps the
            // earliest occurrence of each key.
            if (_dataElements.ContainsKey(dataElement))
            {
                return;
            }

            _dataElements.Add(dataElement, value);
        }

        /// <summary>
        /// Appends the data element values of the input <paramref name="message"/> to this instance of <see cref="ProcessorMessage"/>.
        /// </summary>
        /// <param name="message"></param>
        public void Append(ProcessorMessage message)
        {
            // New keys are added; an existing responsecode is overwritten by the incoming one, and
            // any other existing key gets the incoming value appended, so customerreceipt "A"
            // merged with "B" becomes "AB".
            foreach (var dataElement in message._dataElements)
            {
                if (!_dataElements.ContainsKey(dataElement.Key))
                {
                    this.AddDataElement(dataElement.Key, dataElement.Value);
                }
                else 
                {
                    if (dataElement.Key == DataElementTypes.SIPA_RESPONSECODE)
                    {
                        _dataElements[dataElement.Key] = dataElement.Value;
                    }
                    else
                    {
                        _dataElements[dataElement.Key] += dataElement.Value;
                    }
                };
            }
        }

        public static ProcessorMessage FromByteArray(byte[] bytes)
        {
            return new ProcessorMessage(bytes);
        }

        public byte[] ToByteArray()
        {
            string message = this.ToProcessorMessageString();

            // ASCII encoding turns any character outside 0-127 into '?', so non-ASCII values do
            // not survive a round trip.
            return System.Text.Encoding.ASCII.GetBytes(message).ToList().ToArray();
        }

        /// <summary>
        /// Elements are written in dictionary enumeration order. The prefix is the body's character
        /// count padded to five digits: responsecode with value 00 gives a 16-character body (12 +
        /// 1 + 2 + 1), so the result starts with 00016.
        /// </summary>
        public string ToProcessorMessageString()
        {
            string dataElements = string.Empty;
            foreach (var dataElement in _dataElements)
            {
                dataElements += string.Format("{1}{0}{2}{0}", FIELD_SEPARATOR.ToString(), dataElement.Key, dataElement.Value);
            }

            dataElements = string.Format("{0}{1}", dataElements.Length.ToString().PadLeft(5, '0'), dataElements);

            return dataElements;
        }

        /// <summary>
        /// One "NAME:  value" line per element using the constant field name, with CRLF between
        /// lines; Trim drops the final CRLF. A key with no matching constant prints with an empty
        /// name, as ":  value".
        /// </summary>
        public string GetFieldsValuesString()
        {
            string fieldsValues = string.Empty;

            foreach (var dataElement in _dataElements)
            {
                fieldsValues += string.Format("{0}:  {1}\r\n", ProcessorMessage.DataElementTypes.GetDataElementNameByValue(dataElement.Key), dataElement.Value);
            }

            return fieldsValues.Trim();
        }

        private Dictionary<string, string> GetElementsByName()
        {
            Dictionary<string, string> dataElements = new Dictionary<string, string>();

            foreach (var dataElement in _dataElements)
            {
                // Two unknown keys both map to an empty name, and the later value then replaces
                // the earlier one.
                dataElements[ProcessorMessage.DataElementTypes.GetDataElementNameByValue(dataElement.Key)] = dataElement.Value;
            }

            return dataElements;
        }        
            
        private void ParseMessage(byte[] message)
        {
            ParseMessage(System.Text.Encoding.ASCII.GetString(message));                
        }

        private void ParseMessage(string message)
        {
            if (string.IsNullOrWhiteSpace(message))
            {
                return;
            }

            // Substring throws for fewer than five characters and Convert throws for a non-numeric
            // prefix; neither is caught here.
            int messageFieldsLength = Convert.ToInt32(message.Substring(0, 5));
            message = message.Substring(5);

            // Split keeps empty entries, so "responsecode", separator, "00", separator becomes
            // ["responsecode", "00", ""].
            List<string> chunks = message.Split(FIELD_SEPARATOR).ToList();
            
            while (chunks.Count > 0)
            {
                try
                {
                    string key = chunks[0];
                    string val = chunks.Count > 1 ? chunks[1] : string.Empty;
                    // With one chunk left RemoveRange throws and the catch ends the loop, so a
                    // lone last chunk, usually the empty one after the final separator, is never
                    // stored although val was already set.
                    chunks.RemoveRange(0, 2);

                    // Blank keys and the invoicenumber element are dropped, so a parsed message
                    // never holds an invoice number.
                    if (string.IsNullOrWhiteSpace(key) || key.Equals(DataElementTypes.SIPA_INVOICENUMBER))
                        continue;

                    AddDataElement(key, val);
                }
                catch (Exception)
                {
                    break;
                }
            }
        }
        #endregion
    }
}
