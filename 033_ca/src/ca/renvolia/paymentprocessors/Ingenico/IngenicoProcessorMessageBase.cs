/*
 * Holds the shared shape of messages exchanged with a payment terminal: tagged text fields, a
 * nested payment detail with card data, and a byte rotation codec. Incoming bytes go through
 * MessageTools.Decode, which rotates each byte right by two bits and reads them as ASCII text.
 * ParseMessage then drops two four-digit length prefixes, splits the rest on '<' into tag/value
 * parts and copies the tags it knows into the fields. The same part list goes to
 * PaymentDetail.ParseMessage, which takes its own tags and hands the PINFO value to CardPayment to
 * split on the 0x1C separator. Derived classes must supply the outgoing form through the two
 * abstract methods.
 */
using PayLTool;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>
    /// Derived classes build outgoing messages; incoming bytes are read by the byte constructor,
    /// which fills the fields through ParseMessage.
    /// </summary>
    public abstract class IngenicoProcessorMessageBase
    {
        #region Enums

        /// <summary>
        /// CLOSE_TABLE has its own value, 4, distinct from APPLY_PAYMENT (3).
        /// PRINT_CHECK is 5, so SETTLEMENT is 6 and POLLING is 7.
        /// </summary>
        public enum MESSAGE_TYPES
        {
            /// <summary>
            /// GET_DEPARTMENT_AND_TABLE takes 2 by implicit increment.
            /// </summary>
            GET_TABLES = 1,
            GET_DEPARTMENT_AND_TABLE,
            APPLY_PAYMENT,
            CLOSE_TABLE = 4,
            PRINT_CHECK = 5,
            SETTLEMENT,
            POLLING
        }

        public enum POS_TYPES
        {
            POS_TYPE1 = 1,
            POS_TYPE2,
            POS_TYPE3
        }

        public enum TYPES_OF_SERVICE
        {
            TABLE_SERVICE = 1,
            QUICK_SERVICE,
            BAR_SERVICE,
            CURB_SERVICE,
            DELIVERY
        }

        public enum REQUEST_TYPES
        {
            /// <summary>
            /// Members run 1 through 18 by implicit increment, from DEBIT_PURCHASE to GIFT_REFUND;
            /// SALE and VOID are set apart at 91 and 92, so nothing takes 19 to 90.
            /// </summary>
            DEBIT_PURCHASE = 1,
            DEBIT_PURCHASE_CORR,
            CREDIT_SALE,
            CREDIT_VOID,
            CREDIT_PREAUTH,
            SETTLEMENT,
            CREDIT_REFUND,
            DEBIT_REFUND,
            REFUND,
            GIFT_SALE,
            GIFT_VOID,
            PREAUTH_COMPLETION,
            CASH,
            GIFT_REDEEEM_SECURE,
            GIFT_LOAD,
            GIFT_ACTIVATE,
            GIFT_REDEEM_OTHER,
            GIFT_REFUND,
            SALE = 91,
            VOID = 92
        }

        public enum ACCOUNT_TYPES
        {
            /// <summary>
            /// No explicit start, so ACCOUNT_UNDEFINED is 0, checking 1 and savings 2.
            /// </summary>
            ACCOUNT_UNDEFINED,
            ACCOUNT_CHECKING,
            ACCOUNT_SAVINGS
        }

        public enum CARD_TYPES
        {
            /// <summary>
            /// DEBIT is 0 and each member adds one, ending with CUP at 10; these are the same
            /// numbers as CardTypes in the request class's CardPayment.
            /// </summary>
            DEBIT,
            MCRD,
            VISA,
            DINER,
            DSCVR,
            AMEX,
            JCB,
            PRIVATE_LABEL,
            CASH,
            GIFT,
            CUP
        }
        #endregion

        #region Fields

        /// <summary>
        /// Every field starts as an empty string rather than null, so a tag missing from a parsed
        /// message reads back as empty and string concatenation of the fields never meets null.
        /// </summary>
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

        /// <summary>
        /// Created up front so ParseMessage can hand it the message parts without a null check; it
        /// collects the payment tags of the same message.
        /// </summary>
        private IngenicoProcessorMessageBase.PaymentDetail _paymentDetail = new IngenicoProcessorMessageBase.PaymentDetail();

        #endregion

        #region Properties
        /// <summary>
        /// These properties only pass through to the fields; values are stored exactly as they
        /// followed their tag, with no trimming or conversion.
        /// </summary>
        internal string MTYPE
        {
            get { return _mtype; }
            set { _mtype = value; }
        }

        internal string SRC
        {
            get { return _src; }
            set { _src = value; }
        }

        internal string DEST
        {
            get { return _dest; }
            set { _dest = value; }
        }

        internal string ACT
        {
            get { return _act; }
            set { _act = value; }
        }

        internal string VER
        {
            get { return _ver; }
            set { _ver = value; }
        }

        internal string TTYPE
        {
            get { return _ttype; }
            set { _ttype = value; }
        }

        internal string TBLNO
        {
            get { return _tblno; }
            set { _tblno = value; }
        }

        internal string CHECK
        {
            get { return _check; }
            set { _check = value; }
        }

        internal string DEPT
        {
            get { return _dept; }
            set { _dept = value; }
        }

        internal string CLERK
        {
            get { return _clerk; }
            set { _clerk = value; }
        }

        internal string TSN
        {
            get { return _tsn; }
            set { _tsn = value; }
        }

        internal string POS
        {
            get { return _pos; }
            set { _pos = value; }
        }

        internal string BATCH
        {
            get { return _batch; }
            set { _batch = value; }
        }

        internal string DATE
        {
            get { return _date; }
            set { _date = value; }
        }

        internal string TIME
        {
            get { return _time; }
            set { _time = value; }
        }

        internal string SEQ
        {
            get { return _seq; }
            set { _seq = value; }
        }

        internal string MID
        {
            get { return _mid; }
            set { _mid = value; }
        }

        internal string TID
        {
            get { return _tid; }
            set { _tid = value; }
        }

        internal string TENAM
        {
            get { return _tenam; }
            set { _tenam = value; }
        }

        internal string UTBID
        {
            get { return _utbid; }
            set { _utbid = value; }
        }

        /// <summary>
        /// Settable, so a caller can put in another PaymentDetail; ParseMessage writes into
        /// whichever instance is held at the time it runs.
        /// </summary>
        internal IngenicoProcessorMessageBase.PaymentDetail PaymentResult
        {
            get { return _paymentDetail; }
            set { _paymentDetail = value; }
        }
        #endregion

        #region Constructors
        public IngenicoProcessorMessageBase() { }

        /// <summary>
        /// Decode rewrites the bytes of msg in place, so the caller's array holds the decoded text
        /// afterwards; a message shorter than eight characters throws in ParseMessage.
        /// </summary>
        public IngenicoProcessorMessageBase(byte[] msg)
        {
            this.ParseMessage(MessageTools.Decode(msg));
        }
        #endregion


        #region Methods
        public abstract byte[] GetEncodedTerminalMessageBytes();
        public abstract string GetRawTerminalMessage();

        /// <summary>
        /// Expects two four-digit decimal prefixes, total length then section length, followed by
        /// tagged fields; the prefixes are skipped rather than compared with the text, and fields
        /// are found by tag alone. Convert.ToInt32 throws FormatException on a non-numeric prefix,
        /// and Substring throws when fewer than four characters remain.
        /// </summary>
        internal void ParseMessage(string msg)
        {
            //Parse Message Length
            int rawMsgLength = Convert.ToInt32(msg.Substring(0, 4));
            msg = msg.Substring(4);

            //Parse Partial Message Length
            int partialMsgLength = Convert.ToInt32(msg.Substring(0, 4));
            // The remaining text is then cut at every '<', empty pieces dropped and '<' put back,
            // so '<MTYPE>1<SRC>2' yields '<MTYPE>1' and '<SRC>2'; a '<' inside a value would start
            // a new part there.
            msg = msg.Substring(4);

            //Separate Message
            List<string> messageParts = msg.Split('<')
                .Where(x=>!string.IsNullOrEmpty(x))
                .Select(x=>"<" + x)
                .ToList();

            //input x = "<mtype>field_value"
            Action<string> setVal = x =>
                {
                    // Trimming '<' and splitting on '>' gives exactly two pieces for a well-formed
                    // part, e.g. '<SEQ>12' gives 'SEQ' and '12'; a part with no '>' or with a '>'
                    // inside its value gives another count and is skipped by the check below.
                    string[] keyValue = x.TrimStart('<').Split('>');
                    if (keyValue.Length != 2)
                    {
                        return;
                    }
                    // Tag names match in any letter case through ToUpper; an empty value such as
                    // '<DEPT>' still sets the field to empty, and unlisted tags fall to default
                    // and are left for PaymentDetail.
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
                            // Only the first CLERK or TK2 value that is neither blank nor '0'
                            // sticks; later ones, in this message or a later parse on the same
                            // object, do not replace it. With '<CLERK>0<TK2>77' the clerk ends as
                            // '77'; with '<CLERK>5<TK2>77' it stays '5'.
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

                        // Goes through the property instead of the field, with the same effect;
                        // PaymentDetail also reads TENAM, and SEQ, from the same parts, so both
                        // objects receive those values.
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
                    // Parts are applied in message order, so a tag that appears twice keeps its
                    // later value, apart from the clerk rule above; afterwards the unchanged list
                    // goes to PaymentResult, which reads its own tags from it.
                    setVal(x);
                });

            //Parse Payment data
            PaymentResult.ParseMessage(messageParts);
        }
        #endregion

        #region Classes and Structs
        /// <summary>
        /// Holds the payment tags of one message; it reads from the same part list as the outer
        /// message, so tags it does not know are ignored here.
        /// </summary>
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
            /// Uses the same '&lt;TAG&gt;value' splitting rule as the outer parser; the PINFO value
            /// is not kept as text but handed to CardPaymentDetail, which splits it into card
            /// fields.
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
            /// <summary>
            /// Card data carried in a PINFO value as fields separated by 0x1C; the numeric fields
            /// are whole numbers taken as sent, with no scaling.
            /// </summary>
            internal class CardPayment
            {
                #region Fields
                private int _cashBack = 0;
                private string _cardNumber = string.Empty;
                private string _expirationDate = string.Empty;
                private int _amount = 0;
                private int _tip = 0;
                private int _surcharge = 0;
                private string _approvalCode = string.Empty;
                private CardTypes _cardType = CardTypes.UNKNOWN;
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
                #endregion

                #region Methods

                /// <summary>
                /// Reads slots 0, 2, 3, 4, 5 and 8 of the split; slots 1, 6 and 7 are not read
                /// here, so CashBack and Surcharge keep their values. Split always returns at least
                /// one element, so CardNumber is always assigned, even as empty. Example, with |
                /// for 0x1C: 'a|b|c|d|2|1500|x|y|200' gives CardNumber 'a', ExpirationDate 'c',
                /// ApprovalCode 'd', CardType VISA, Amount 1500 and Tip 200.
                /// </summary>
                internal void ParseMessage(string cardPaymentDetails)
                {
                    //pinfo = "4105<FS><FS><FS><FS>003100"
                    string[] pinfo = cardPaymentDetails.Split('\x1C');

                    if (pinfo.Length >= 1)//card number
                    {
                        CardNumber = pinfo[0];
                    }
                    if (pinfo.Length > 2)//expiration date
                    {
                        ExpirationDate = pinfo[2];
                    }
                    if (pinfo.Length > 3)//approval code
                    {
                        ApprovalCode = pinfo[3];
                    }
                    if (pinfo.Length > 4)//card issuer
                    {
                        int cardType;
                        // TryParse leaves 0 on failure, so a blank or non-numeric issuer becomes
                        // UNKNOWN; the cast accepts any integer, so a number with no member, such
                        // as 3, is kept as a bare value without error.
                        int.TryParse(pinfo[4], out cardType);
                        CardType = (CardTypes)cardType;
                    }
                    if (pinfo.Length > 5)//amount
                    {
                        // Writes straight into the field; a failed parse sets Amount to 0 rather
                        // than keeping the earlier value.
                        int.TryParse(pinfo[5], out _amount);
                    }
                    if (pinfo.Length > 8)//tip
                    {
                        int.TryParse(pinfo[8], out _tip);
                    }
                }
                #endregion

                #region Types
                /// <summary>
                /// Values are sparse, with no member for 3, 6 or 7; the ones present match the
                /// numbering of CARD_TYPES above (MC 1, VISA 2, discover 4, AMEX 5, CASH 8).
                /// </summary>
                internal enum CardTypes
                {
                    UNKNOWN = 0,
                    MC,
                    VISA,
                    DISC = 4,
                    AMEX,
                    CASH = 8
                }
                #endregion
            }
            #endregion
        }

        #endregion
        /// <summary>
        /// Shared helpers for the wire form; FS is the 0x1C separator used inside PINFO.
        /// </summary>
        internal static class MessageTools
        {
            #region Fields
            internal const char FS = (char)0X1C;
            #endregion
            #region Methods
            internal static string Decode(byte[] msgBytes)
            {
                for (int i = 0; i < msgBytes.Length; i++)
                {
                    // Rotates each byte right by two bits, moving the low two bits to the top and
                    // shifting the rest down, e.g. 0x05 becomes 0x41, which is 'A'; the caller's
                    // array is overwritten.
                    msgBytes[i] = (byte)((msgBytes[i] & 0X03) << 6 | (msgBytes[i] & 0XFC) >> 2);
                }

                // Bytes above 0x7F after rotation come out as '?' in the ASCII decoding.
                return Encoding.ASCII.GetString(msgBytes);
            }

            internal static byte[] Encode(string msg)
            {
                // Characters outside ASCII become '?' here before rotation, so they return from
                // Decode as '?'.
                byte[] msgBytes = Encoding.ASCII.GetBytes(msg);
                for (int i = 0; i < msgBytes.Length; i++)
                {
                    // Rotates each byte left by two bits, the inverse of Decode: 'A' (0x41)
                    // becomes 0x05, and the output has one byte per character.
                    msgBytes[i] = (byte)((msgBytes[i] >> 6 & 0X03) | (msgBytes[i] << 2 & 0XFC));
                }

                return msgBytes;
            }
            #endregion
        }

    }
}
