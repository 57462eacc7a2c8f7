/*
 * Builds and parses terminal messages made of <TAG>value pairs and framed by length prefixes.
 * Incoming bytes are decoded and passed to ParseMessage. It strips the two four-digit prefixes,
 * splits the rest into tag parts and fills the request's own fields. It then gives the same parts
 * to PaymentDetail, whose PINFO value CardPayment splits again on character 28. Outgoing,
 * GetRawTerminalMessage joins the header and body tags and adds payment data only when TTYPE is
 * 66. GetEncodedTerminalMessageBytes encodes that string and puts the encoded byte count in front
 * as four ASCII digits.
 */
using PayLTool;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>
    /// Holds one terminal message as flat string fields plus a nested payment block; the same
    /// object is filled by ParseMessage or serialized by GetRawTerminalMessage.
    /// </summary>
    class IngenicoProcessorRequest : IngenicoProcessorMessageBase
    {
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
        /// Created eagerly so ParseMessage and GetRawTerminalMessage can use PaymentResult without
        /// a null check unless a caller assigns null.
        /// </summary>
        private PaymentDetail _paymentDetail = new PaymentDetail();

        public string MTYPE { get { return _mtype; } set { _mtype = value; } }
        public string SRC { get { return _src; } set { _src = value; } }
        public string DEST { get { return _dest; } set { _dest = value; } }
        public string ACT { get { return _act; } set { _act = value; } }
        public string VER { get { return _ver; } set { _ver = value; } }
        public string TTYPE { get { return _ttype; } set { _ttype = value; } }
        public string TBLNO { get { return _tblno; } set { _tblno = value; } }
        public string CHECK { get { return _check; } set { _check = value; } }
        public string DEPT { get { return _dept; } set { _dept = value; } }
        public string CLERK { get { return _clerk; } set { _clerk = value; } }
        public string TSN { get { return _tsn; } set { _tsn = value; } }
        public string POS { get { return _pos; } set { _pos = value; } }
        public string BATCH { get { return _batch; } set { _batch = value; } }
        public string DATE { get { return _date; } set { _date = value; } }
        public string TIME { get { return _time; } set { _time = value; } }
        public string SEQ { get { return _seq; } set { _seq = value; } }
        public string MID { get { return _mid; } set { _mid = value; } }
        public string TID { get { return _tid; } set { _tid = value; } }
        public string TENAM { get { return _tenam; } set { _tenam = value; } }
        public string UTBID { get { return _utbid; } set { _utbid = value; } }
        public PaymentDetail PaymentResult { get { return _paymentDetail; } set { _paymentDetail = value; } }

        /// <summary>
        /// Payment data carried in the same flat tag list as the request; it reads only the tags it
        /// knows and ignores the rest.
        /// </summary>
        public class PaymentDetail
        {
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

            internal string PTYPE { get { return _ptype; } set { _ptype = value; } }
            internal string PNUM { get { return _pnum; } set { _pnum = value; } }
            internal string RRN { get { return _rrn; } set { _rrn = value; } }
            internal string PINFO { get { return _pinfo; } set { _pinfo = value; } }
            internal string SEQ { get { return _seq; } set { _seq = value; } }
            internal string TRESP { get { return _tresp; } set { _tresp = value; } }
            internal string HNAME { get { return _hname; } set { _hname = value; } }
            internal string ACODE { get { return _acode; } set { _acode = value; } }
            internal string BAISO { get { return _baiso; } set { _baiso = value; } }
            internal string BARES { get { return _bares; } set { _bares = value; } }
            internal string HOREC { get { return _horec; } set { _horec = value; } }
            internal string TENAM { get { return _tenam; } set { _tenam = value; } }
            internal string BAT { get { return _bat; } set { _bat = value; } }
            internal string CUSNA { get { return _cusna; } set { _cusna = value; } }
            internal CardPayment CardPaymentDetail { get { return _cardPaymentDetail; } set { _cardPaymentDetail = value; } }

            public string DataString { get { return GetDataString(); } }

            /// <summary>
            /// Writes the payment tags in a fixed order with PINFO last. SEQ and TENAM are read by
            /// ParseMessage but not written here; the enclosing request writes its own SEQ and
            /// TENAM in its body.
            /// </summary>
            private string GetDataString()
            {
                return "<PTYPE>" + this.PTYPE +
                    "<PNUM>" + this.PNUM +
                    "<RRN>" + this.RRN +
                    "<TRESP>" + this.TRESP +
                    "<HNAME>" + this.HNAME +
                    "<ACODE>" + this.ACODE +
                    "<BAISO>" + this.BAISO +
                    "<BARES>" + this.BARES +
                    "<HOREC>" + this.HOREC +
                    "<BAT>" + this.BAT +
                    "<CUSNA>" + this.CUSNA +
                    "<PINFO>" + this.CardPaymentDetail.DataString;
            }

            /// <summary>
            /// Takes the tag parts already split by the request parser, so each request tag is seen
            /// here too and skipped by the default of the switch.
            /// </summary>
            internal void ParseMessage(List<string> messageParts)
            {
                Action<string> setVal = x =>
                {
                    // "<RRN>123" becomes ["RRN", "123"]; a tag with an empty value such as
                    // "<ACODE>" gives ["ACODE", ""] and stores an empty string.
                    string[] vals = x.TrimStart('<').Split('>');

                    // A value containing '>' yields more than two pieces, and that part is dropped
                    // without setting anything.
                    if (vals.Length != 2)
                        return;

                    // Tag names are matched case-insensitively by upper-casing them; values keep
                    // their case.
                    switch (vals[0].ToUpper())
                    {
                        case "PTYPE":
                            this.PTYPE = vals[1];
                            break;
                        case "PNUM":
                            this.PNUM = vals[1];
                            break;
                        case "RRN":
                            this.RRN = vals[1];
                            break;
                        case "PINFO":
                            // PINFO is not stored as text; its value is split into card fields, so
                            // the field behind PINFO is never set by parsing.
                            this.CardPaymentDetail.ParseMessage(vals[1]);
                            break;
                        case "SEQ":
                            this.SEQ = vals[1];
                            break;
                        case "TRESP":
                            this.TRESP = vals[1];
                            break;
                        case "HNAME":
                            this.HNAME = vals[1];
                            break;
                        case "ACODE":
                            this.ACODE = vals[1];
                            break;
                        case "BAISO":
                            this.BAISO = vals[1];
                            break;
                        case "BARES":
                            this.BARES = vals[1];
                            break;
                        case "HOREC":
                            this.HOREC = vals[1];
                            break;
                        case "TENAM":
                            this.TENAM = vals[1];
                            break;
                        case "BAT":
                            this.BAT = vals[1];
                            break;
                        case "CUSNA":
                            this.CUSNA = vals[1];
                            break;
                    }
                };

                messageParts.ForEach(x => setVal(x));
            }

            /// <summary>
            /// Positional card data separated by character 28; ParseMessage and GetDataString use
            /// the same slot order, so a string written by one can be read back by the other.
            /// </summary>
            internal class CardPayment
            {
                /// <summary>
                /// Character 28 is the ASCII file separator, so ordinary text fields can contain
                /// '&lt;'-free values without clashing with it.
                /// </summary>
                const char FS = (char)28;
                private string _cardNumber = string.Empty;
                private string _expirationDate = string.Empty;
                private string _approvalCode = string.Empty;
                private int _cashBack = 0;
                private int _amount = 0;
                private int _tip = 0;
                private int _surcharge = 0;
                private CardTypes _cardType;

                internal int CashBack { get { return _cashBack; } set { _cashBack = value; } }
                internal string CardNumber { get { return _cardNumber; } set { _cardNumber = value; } }
                internal string ExpirationDate { get { return _expirationDate; } set { _expirationDate = value; } }
                internal int Amount { get { return _amount; } set { _amount = value; } }
                internal int Tip { get { return _tip; } set { _tip = value; } }
                internal int Surcharge { get { return _surcharge; } set { _surcharge = value; } }
                internal string ApprovalCode { get { return _approvalCode; } set { _approvalCode = value; } }
                internal CardTypes CardType { get { return _cardType; } set { _cardType = value; } }

                public string DataString { get { return GetDataString(); } }

                /// <summary>
                /// Slots are 0 card number, 1 expiry, 2 unused, 3 approval code, 4 card type, 5
                /// amount, 6 cashback, 7 surcharge, 8 tip; a shorter list leaves the later fields
                /// at their current values.
                /// </summary>
                internal void ParseMessage(string cardPaymentDetails)
                {
                    // A string with no separator gives one item, so only CardNumber is set; an
                    // empty string sets CardNumber to empty.
                    var items = cardPaymentDetails.Split(FS);

                    if (items.Length >= 1)
                        this.CardNumber = items[0];
                    if (items.Length >= 2)
                        this.ExpirationDate = items[1];
                    // Slot 2 is skipped on purpose to match the empty slot GetDataString writes
                    // after the expiry.
                    if (items.Length >= 4)
                        this.ApprovalCode = items[3];
                    if (items.Length >= 5)
                    {
                        int val;
                        // TryParse sets val to 0 when the text is not a number, so an unreadable
                        // card type becomes DEBIT rather than throwing.
                        int.TryParse(items[4], out val);
                        this.CardType = (CardTypes)val;
                    }
                    // TryParse writes straight into the backing fields, so a non-numeric amount,
                    // cashback, surcharge or tip overwrites the previous value with 0.
                    if (items.Length >= 6)
                        int.TryParse(items[5], out this._amount);
                    if (items.Length >= 7)
                        int.TryParse(items[6], out this._cashBack);
                    if (items.Length >= 8)
                        int.TryParse(items[7], out this._surcharge);
                    if (items.Length >= 9)
                        int.TryParse(items[8], out this._tip);
                }

                /// <summary>
                /// Ends with a trailing separator, so splitting the result gives ten items; the
                /// tenth is empty and ParseMessage ignores it.
                /// </summary>
                private string GetDataString()
                {
                    // With card "4111", expiry "1225", code "A1", type VISA and amount 500 the
                    // output is 4111␜1225␜␜A1␜2␜500␜0␜0␜0␜, where ␜ is character 28.
                    return CardNumber + FS +
                        ExpirationDate + FS +
                        FS +
                        ApprovalCode + FS +
                        ((int)CardType).ToString() + FS +
                        Amount.ToString() + FS +
                        CashBack.ToString() + FS + 
                        Surcharge.ToString() + FS +
                        Tip.ToString() + FS;
                }
                
                /// <summary>
                /// Values are the integers sent in slot 4; a number outside this list still casts
                /// to CardTypes without error.
                /// </summary>
                internal enum CardTypes
                {
                    DEBIT = 0x00,
                    MC = 0x01,
                    VISA = 0x02,
                    DINERS = 0x03,
                    DISCOVER = 0x04,
                    AMEX = 0x05,
                    JCB = 0x06,
                    PRIVATE = 0x07,
                    CASH = 0x08,
                    GIFT = 0x09,
                    CUP = 0x0A,
                }
            }
        }

        /// <summary>
        /// MessageTools.Encode turns the raw string into bytes, and the four ASCII digits in front
        /// give the length of those encoded bytes, not of the raw string.
        /// </summary>
        public override byte[] GetEncodedTerminalMessageBytes()
        {
            byte[] tmpBytes = MessageTools.Encode(GetRawTerminalMessage());
            byte[] retBytes = new byte[tmpBytes.Length + 4];
            
            // A 37-byte encoding gets the prefix "0037", which is copied into bytes 0 to 3 before
            // the payload is copied at offset 4.
            Encoding.ASCII.GetBytes(tmpBytes.Length.ToString().PadLeft(4, '0')).CopyTo(retBytes, 0);
            tmpBytes.CopyTo(retBytes, 4);

            return retBytes;
        }

        /// <summary>
        /// Produces two nested length prefixes: the header length before the header, then the total
        /// length of that prefix, header and body before everything. The header always carries VER
        /// 3, whatever VER holds.
        /// </summary>
        public override string GetRawTerminalMessage()
        {
            // create header
            string header = "<MTYPE>" + this.MTYPE +
                    "<SRC>" + this.SRC +
                    "<DEST>" + this.DEST +
                    "<ACT>" + this.ACT +
                    "<VER>3";

            // TENAM is left out completely when blank, while every other body tag is written even
            // with an empty value.
            string body = "<TTYPE>" + this.TTYPE +
                        "<TBLNO>" + this.TBLNO +
                        "<CHECK>" + this.CHECK +
                        "<DEPT>" + this.DEPT +
                        "<CLERK>" + this.CLERK +
                        "<TSN>" + this.TSN +
                        "<POS>" + this.POS +
                        "<SEQ>" + this.SEQ +
                        "<MID>" + this.MID +
                        "<TID>" + this.TID +
                        (string.IsNullOrWhiteSpace(TENAM) ? "" : "<TENAM>" + this.TENAM) +
                        "<UTBID>" + this.UTBID;

            // Only transaction type 66 carries batch, date, time and the full payment block.
            if (this.TTYPE == "66")
                body += "<BATCH>" + this.BATCH +
                        "<DATE>" + this.DATE +
                        "<TIME>" + this.TIME +
                        this.PaymentResult.DataString;

            // For header "<MTYPE>A<SRC>B<DEST>C<ACT>D<VER>3" (33 characters) this yields "0033"
            // followed by the header and body.
            string tmp = header.Length.ToString().PadLeft(4, '0') + header + body;
            // The outer prefix counts the inner four-digit prefix too: 4 + 33 + 50 body characters
            // gives "0087".
            return tmp.Length.ToString().PadLeft(4, '0') + tmp;
        }

        public IngenicoProcessorRequest()
        {

        }

        /// <summary>
        /// Decodes the raw terminal bytes with MessageTools.Decode and fills every field from them.
        /// </summary>
        public IngenicoProcessorRequest(byte[] msg)
        {
            ParseMessage(MessageTools.Decode(msg));
        }

        /// <summary>
        /// Replaces each PINFO value, up to the next '&lt;' or the end of the string, with "***" so
        /// card data is not written to the log.
        /// </summary>
        internal static string MaskPaymentInfo(string msg)
        {
            int start = msg.IndexOf("<PINFO>", StringComparison.OrdinalIgnoreCase);
            while (start >= 0)
            {
                // Moves past the seven characters of "<PINFO>" so only the value is replaced.
                start += 7;
                // With no following tag the value runs to the end: "<SEQ>1<PINFO>4111␜12" becomes
                // "<SEQ>1<PINFO>***".
                int end = msg.IndexOf('<', start);
                if (end < 0)
                    end = msg.Length;
                msg = msg.Substring(0, start) + "***" + msg.Substring(end);
                // The search restarts where the mask was inserted, so later PINFO tags are masked
                // too and the loop ends when none remain.
                start = msg.IndexOf("<PINFO>", start, StringComparison.OrdinalIgnoreCase);
            }
            return msg;
        }

        /// <summary>
        /// Expects a four-digit total length, a four-digit header length, then the tags; header and
        /// body tags are parsed the same way.
        /// </summary>
        internal void ParseMessage(string msg)
        {
            // The message is logged before any parsing, with payment info masked.
            PayLLogger.WriteCommMsg("Message from Terminal: " + MaskPaymentInfo(msg));
            // A prefix that is not numeric throws FormatException, and input shorter than four
            // characters throws from Substring.
            int len = Convert.ToInt32(msg.Substring(0, 4));
            msg = msg.Substring(4);

            len = Convert.ToInt32(msg.Substring(0, 4));
            // "<MTYPE>TAG<SEQ>5" splits into "", "MTYPE>TAG" and "SEQ>5"; the empty piece is
            // dropped and '<' is put back, giving "<MTYPE>TAG" and "<SEQ>5".
            List<string> parts = msg.Substring(4).Split(new char[] { '<' }).Where(x => !string.IsNullOrEmpty(x)).Select(x => "<" + x).ToList();

            Action<string> setVal = x =>
            {
                // As in PaymentDetail, a part whose value contains '>' does not split into two
                // pieces and is skipped.
                string[] vals = x.TrimStart('<').Split('>');

                if (vals.Length != 2)
                    return;

                switch (vals[0].ToUpper())
                {
                    case "MTYPE":
                        _mtype = vals[1];
                        break;
                    case "SRC":
                        _src = vals[1];
                        break;
                    case "DEST":
                        _dest = vals[1];
                        break;
                    case "ACT":
                        _act = vals[1];
                        break;
                    case "VER":
                        _ver = vals[1];
                        break;
                    case "TTYPE":
                        _ttype = vals[1];
                        break;
                    case "TBLNO":
                        _tblno = vals[1];
                        break;
                    case "CHECK":
                        _check = vals[1];
                        break;
                    case "DEPT":
                        _dept = vals[1];
                        break;
                    case "CLERK":
                        // CLERK and TK2 both fill the clerk, but only while it is blank or "0":
                        // "<CLERK>0<TK2>17" gives 17, while "<CLERK>12<TK2>17" keeps 12.
                        if (string.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
                            _clerk = vals[1];
                        break;
                    case "TK2":
                        if (string.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
                            _clerk = vals[1];
                        break;
                    case "TSN":
                        _tsn = vals[1];
                        break;
                    case "POS":
                        _pos = vals[1];
                        break;
                    case "SEQ":
                        _seq = vals[1];
                        break;
                    case "MID":
                        _mid = vals[1];
                        break;
                    case "TID":
                        _tid = vals[1];
                        break;
                    case "TENAM":
                        _tenam = vals[1];
                        break;
                    case "UTBID":
                        _utbid = vals[1];
                        break;
                    case "BATCH":
                        _batch = vals[1];
                        break;
                    case "DATE":
                        _date = vals[1];
                        break;
                    case "TIME":
                        _time = vals[1];
                        break;
                }
            };

            // Later duplicates of other tags overwrite earlier ones, since each match simply
            // assigns.
            parts.ForEach(x => setVal(x));

            // Runs after the request fields are set and reuses the same parts, so SEQ and TENAM
            // land both on the request and on PaymentResult.
            this.PaymentResult.ParseMessage(parts);
        }
    }
    }
