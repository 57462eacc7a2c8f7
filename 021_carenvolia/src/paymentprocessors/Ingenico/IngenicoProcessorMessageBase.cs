/*
 * Turns messages from an Ingenico terminal into field values and holds them for derived message
 * classes. Incoming bytes are unscrambled by MessageTools.Decode, which rotates each byte right
 * two bits. ParseMessage then skips two four-digit prefixes, cuts the text into <TAG>value parts
 * and stores known tags in the string properties. The same list of parts goes to PaymentResult, a
 * PaymentDetail, which takes its own tags and passes any PINFO value to its CardPayment to be
 * split on the field separator. Derived classes supply the outgoing side through the two abstract
 * methods, and Encode is the inverse of Decode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ca.renvolia.paymentprocessors.Ingenico
{
  /// <summary>
  /// Base class responsible for parsing data between Ingenico and renvolia messages.
  /// </summary>
  public abstract class IngenicoProcessorMessageBase
  {
    public enum MESSAGE_TYPES {
      GET_TABLES = 1,
      GET_DEPARTMENT_AND_TABLE = 2,
      APPLY_PAYMENT = 3,
      /// <summary>
      /// CLOSE_TABLE has its own value, 4, distinct from APPLY_PAYMENT.
      /// </summary>
      CLOSE_TABLE = 4,
      PRINT_CHECK = 5,
      SETTLEMENT = 6,
      POLLING = 7
    };

    public enum POS_TYPES {
      POS_TYPE1 = 1,
      POS_TYPE2 = 2,
      POS_TYPE3 = 3
    }

    public enum TYPES_OF_SERVICE
    {
        TABLE_SERVICE = 1,
        QUICK_SERVICE = 2,
        BAR_SERVICE = 3,
        CURB_SERVICE = 4,
        DELIVERY = 5
    }

    /// <summary>
    /// ACCOUNT_UNDEFINED has value 0, which is also the value of an unset field of this type.
    /// </summary>
    public enum ACCOUNT_TYPES
    {
        ACCOUNT_UNDEFINED,
        ACCOUNT_CHECKING,
        ACCOUNT_SAVINGS
    }

    /// <summary>
    /// No explicit values, so DEBIT is 0 and CUP is 10. These numbers do not line up with
    /// CardPayment.CardTypes, where VISA is 2.
    /// </summary>
    public enum CARD_TYPES
    {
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

    /// <summary>
    /// Numbered 1 to 18 and then 91 and 92, so the range has a gap.
    /// </summary>
    public enum REQUEST_TYPES
    {
        DEBIT_PURCHASE = 1,
        DEBIT_PURCHASE_CORR = 2,
        CREDIT_SALE = 3,
        CREDIT_VOID = 4,
        CREDIT_PREAUTH = 5,
        SETTLEMENT = 6,
        CREDIT_REFUND = 7,
        DEBIT_REFUND = 8,
        REFUND = 9,
        GIFT_SALE = 10,
        GIFT_VOID = 11,
        PREAUTH_COMPLETION = 12,
        CASH = 13,
        GIFT_REDEEEM_SECURE = 14,
        GIFT_LOAD = 15,
        GIFT_ACTIVATE = 16,
        GIFT_REDEEM_OTHER = 17,
        GIFT_REFUND = 18,
        SALE = 91,
        VOID = 92
    }

    #region Variables to Hold Response

    /// <summary>
    /// Every field starts as an empty string, so a tag missing from the message reads back as ""
    /// rather than null.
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
    /// Created up front so ParseMessage can hand the parts to PaymentResult as soon as the outer
    /// tags are set.
    /// </summary>
    private PaymentDetail _paymentDetail = new PaymentDetail();

      #endregion Variables to Hold Response

      #region Public Methods

    /// <summary>
    /// Empty constructor
    /// </summary>
    public IngenicoProcessorMessageBase() { }

    /// <summary>
    /// Construct a message by decoding the bytes received from the Ingenico terminal.
    /// </summary>
    /// <param name="msg">Encoded message bytes.</param>
    public IngenicoProcessorMessageBase(byte[] msg)
    {
      // Decode rewrites msg in place, so afterwards the caller's array holds the unscrambled bytes
      // rather than the received ones.
      ParseMessage(MessageTools.Decode(msg));
    }

    public abstract byte[] GetEncodedTerminalMessageBytes();
    public abstract string GetRawTerminalMessage();

    #endregion Public Methods

    #region Private Methods

    /// <summary>
    /// Requires at least eight characters whose first two four-character groups are numeric;
    /// otherwise Substring or Convert.ToInt32 throws. Both groups are read into length and cut off,
    /// and only the text after them is parsed.
    /// </summary>
    internal void ParseMessage(string msg)
    {
      var length = Convert.ToInt32(msg.Substring(0, 4));
      msg = msg.Substring(4);
      length = Convert.ToInt32(msg.Substring(0, 4));
      msg = msg.Substring(4);
      // Splitting on '<' and putting '<' back turns "<MTYPE>1<SRC>2" into "<MTYPE>1" and "<SRC>2".
      // Empty pieces are dropped. Any text before the first '<' becomes a part without '>', which
      // setVal then ignores.
      List<string> msgParts = msg.Split('<').Where(x => !String.IsNullOrEmpty(x)).Select(x => "<" + x).ToList();

      Action<string> setVal = (x) =>
      {
        // Exactly one '>' is needed. "MTYPE>1" gives tag MTYPE and value 1, "<TAG>" alone sets an
        // empty value, and a value containing '>' gives three pieces and is skipped. A
        // closing-style part such as "</MTYPE>" gives tag "/MTYPE", which matches no case. Tags
        // match in any case through ToUpper, and a repeated tag overwrites the earlier value.
        var vals = x.TrimStart('<').Split('>');
        if (vals.Length != 2) return;
        switch (vals[0].ToUpper())
        {
          case "MTYPE":
            MTYPE = vals[1];
            break;
          case "SRC":
            SRC = vals[1];
            break;
          case "DEST":
            DEST = vals[1];
            break;
          case "ACT":
            ACT = vals[1];
            break;
          case "VER":
            VER = vals[1];
            break;
          case "TTYPE":
            TTYPE = vals[1];
            break;
          case "TBLNO":
            TBLNO = vals[1];
            break;
          case "CHECK":
            CHECK = vals[1];
            break;
          case "DEPT":
            DEPT = vals[1];
            break;
          case "CLERK":
            // CLERK and TK2 share the clerk field and only fill it while it is blank or "0". With
            // <CLERK>0<TK2>77 the clerk becomes 77, but with <CLERK>12<TK2>77 it stays 12. The
            // field is written directly, not through the CLERK setter.
            if (String.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
              _clerk = vals[1];
            break;
          case "TK2":
            if (string.IsNullOrWhiteSpace(_clerk) || _clerk == "0")
              _clerk = vals[1];
            break;
          case "TSN":
            TSN = vals[1];
            break;
          case "POS":
            POS = vals[1];
            break;
          case "SEQ":
            SEQ = vals[1];
            break;
          case "MID":
            MID = vals[1];
            break;
          case "TID":
            TID = vals[1];
            break;
          case "TENAM":
            TENAM = vals[1];
            break;
          case "UTBID":
            UTBID = vals[1];
            break;
          case "BATCH":
            BATCH = vals[1];
            break;
          case "DATE":
            DATE = vals[1];
            break;
          case "TIME":
            TIME = vals[1];
            break;
        }
      };

      // Outer tags are set first, and then PaymentResult reads the same parts. As a result, tags
      // such as SEQ and TENAM are stored on both objects.
      msgParts.ForEach(x => { setVal(x); });
      PaymentResult.ParseMessage(msgParts);
    }

    #endregion Private Methods

    #region Message Tools

    internal static class MessageTools
    {
      #region Variables

      /// <summary>
      /// Field separator character, 0x1C. CardPayment.ParseMessage splits PINFO values on the same
      /// character.
      /// </summary>
      internal const char FS = (char)0x1C;

      #endregion Variables

      #region Methods

      /// <summary>
      /// Rotates each byte right by two bits. For example, encoded 0x05 becomes ((0x05 &amp; 0x03)
      /// &lt;&lt; 6) | ((0x05 &amp; 0xFC) &gt;&gt; 2) = 0x40 | 0x01 = 0x41, the letter A. The array
      /// is overwritten and then read as ASCII, where bytes above 0x7F come out as '?'.
      /// </summary>
      internal static string Decode(byte[] msgBytes)
      {
        for (int i = 0; i < msgBytes.Length; i++)
        {
          msgBytes[i] = (byte)(((msgBytes[i] & 0x03) << 6) | ((msgBytes[i] & 0xFC) >> 2));
        }
        return System.Text.Encoding.ASCII.GetString(msgBytes);
      }

      /// <summary>
      /// Rotates each byte left by two bits, which undoes Decode. For example, 'A' (0x41) becomes
      /// ((0x41 &gt;&gt; 6) &amp; 0x03) | ((0x41 &lt;&lt; 2) &amp; 0xFC) = 0x01 | 0x04 = 0x05.
      /// GetBytes turns non-ASCII characters into '?' before the rotation.
      /// </summary>
      internal static byte[] Encode(string msg)
      {
        var buf = System.Text.Encoding.ASCII.GetBytes(msg);
        for (int i = 0; i < buf.Length; i++)
        {
          buf[i] = (byte)((buf[i] >> 6 & 0x03) | ((buf[i] << 2) & 0xFC));
        }
        return buf;
      }

      #endregion Methods
    }

    #endregion Message Tools

    #region Public Properties

    /// <summary>
    /// Plain accessors over the response fields. ParseMessage fills them through these setters,
    /// except for the clerk.
    /// </summary>
    internal string MTYPE { get { return _mtype; } set { _mtype = value; } }
    internal string SRC { get { return _src; } set { _src = value; } }
    internal string DEST { get { return _dest; } set { _dest = value; } }
    internal string ACT { get { return _act; } set { _act = value; } }
    internal string VER { get { return _ver; } set { _ver = value; } }
    internal string TTYPE { get { return _ttype; } set { _ttype = value; } }
    internal string TBLNO { get { return _tblno; } set { _tblno = value; } }
    internal string CHECK { get { return _check; } set { _check = value; } }
    internal string DEPT { get { return _dept; } set { _dept = value; } }
    internal string CLERK { get { return _clerk; } set { _clerk = value; } }
    internal string TSN { get { return _tsn; } set { _tsn = value; } }
    internal string POS { get { return _pos; } set { _pos = value; } }
    internal string BATCH { get { return _batch; } set { _batch = value; } }
    internal string DATE { get { return _date; } set { _date = value; } }
    internal string TIME { get { return _time; } set { _time = value; } }
    internal string SEQ { get { return _seq; } set { _seq = value; } }
    internal string MID { get { return _mid; } set { _mid = value; } }
    internal string TID { get { return _tid; } set { _tid = value; } }
    internal string TENAM { get { return _tenam; } set { _tenam = value; } }
    internal string UTBID { get { return _utbid; } set { _utbid = value; } }

    internal PaymentDetail PaymentResult { get { return _paymentDetail; } set { _paymentDetail = value; } }

    #endregion Public Properties

    #region Nested Classes

    /// <summary>
    /// Holds the payment-result tags of a message, read from the same list of parts as the outer
    /// message.
    /// </summary>
    public class PaymentDetail
    {
      #region Variables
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
      #endregion Variables

      #region Nested Classes

      internal class CardPayment
      {
        #region Nested Objects

        /// <summary>
        /// Values are 0, 1, 2, 4, 5 and 8. A parsed number outside these is still cast and stored
        /// as it is.
        /// </summary>
        internal enum CardTypes
        {
            UNKNOWN = 0,
            MC = 1,
            VISA = 2,
            DISC = 4,
            AMEX = 5,
            CASH = 8
        }

        #endregion Nested Objects

        #region Variables

        private string _cardNumber = string.Empty;
        private string _expirationDate = string.Empty;
        /// <summary>
        /// The money fields are integers that start at 0 and are filled only from PINFO positions 5
        /// and 8.
        /// </summary>
        private int _amount = 0;
        private int _tip = 0;
        private int _surcharge = 0;
        private int _cashBack = 0;
        private string _approvalCode = string.Empty;
        private CardTypes _cardType;

        #endregion Variables

        #region Public Properties

        internal int CashBack { get { return _cashBack; } set { _cashBack = value; } }
        internal string CardNumber { get { return _cardNumber; } set { _cardNumber = value; } }
        internal string ExpirationDate { get { return _expirationDate; } set { _expirationDate = value; } }
        internal int Amount { get { return _amount; } set { _amount = value; } }
        internal int Tip { get { return _tip; } set { _tip = value; } }
        internal int Surcharge { get { return _surcharge; } set { _surcharge = value; } }
        internal string ApprovalCode { get { return _approvalCode; } set { _approvalCode = value; } }
        internal CardTypes CardType { get { return _cardType; } set { _cardType = value; } }

        #endregion Public Properties

        #region Methods

        /// <summary>
        /// Splits on 0x1C by position: 0 is the card number, 2 the expiration date, 3 the approval
        /// code, 4 the card type, 5 the amount and 8 the tip. Positions 1, 6 and 7 are not read.
        /// Take the fields 4111, "", 1225, A1, 2 and 1500 joined by 0x1C: they give card 4111,
        /// expiry 1225, approval A1, type VISA and amount 1500. Tip keeps its previous value
        /// because there are only six pieces.
        /// </summary>
        internal void ParseMessage(string cardPaymentDetails)
        {
          var vals = cardPaymentDetails.Split((char)0x1C);
          // Split always returns at least one element, so the card number is always set, even to
          // an empty string.
          if (vals.Length >= 1) { CardNumber = vals[0]; }
          if (vals.Length >= 3) { ExpirationDate = vals[2]; }
          if (vals.Length >= 4) { ApprovalCode = vals[3]; }
          // Non-numeric type text leaves cardType at 0, which maps to UNKNOWN.
          if (vals.Length >= 5) { int cardType; int.TryParse(vals[4], out cardType); CardType = (CardTypes)cardType; }
          // TryParse writes straight into the fields and sets them to 0 when the text is not an
          // integer, replacing any earlier value.
          if (vals.Length >= 6) { int.TryParse(vals[5], out _amount); }
          if (vals.Length >= 9) { int.TryParse(vals[8], out _tip); }
        }

        #endregion Methods
      }

      #endregion Nested Classes

      #region Constructors

      public PaymentDetail()
      {
      }

      #endregion Constructors

      #region Methods

      /// <summary>
      /// Uses the same exactly-one-'&gt;' rule as the outer parser, over the same parts, and lets a
      /// repeated tag overwrite the earlier value. The message was already split on '&lt;', so a
      /// PINFO value never contains '&lt;', and one containing '&gt;' is skipped.
      /// </summary>
      internal void ParseMessage(List<string> messageParts)
      {
        Action<string> setVal = (x) =>
        {
          var vals = x.TrimStart('<').Split('>');
          if (vals.Length != 2) return;
          switch (vals[0].ToUpper())
          {
            case "PTYPE":
              PTYPE = vals[1];
              break;
            case "PNUM":
              PNUM = vals[1];
              break;
            case "RRN":
              RRN = vals[1];
              break;
            case "PINFO":
              // Each PINFO part rewrites the card fields it reaches. A shorter one leaves the
              // later fields as they were.
              CardPaymentDetail.ParseMessage(vals[1]);
              break;
            case "SEQ":
              SEQ = vals[1];
              break;
            case "TRESP":
              TRESP = vals[1];
              break;
            case "HNAME":
              HNAME = vals[1];
              break;
            case "ACODE":
              ACODE = vals[1];
              break;
            case "BAISO":
              BAISO = vals[1];
              break;
            case "BARES":
              BARES = vals[1];
              break;
            case "HOREC":
              HOREC = vals[1];
              break;
            case "TENAM":
              TENAM = vals[1];
              break;
            case "BAT":
              BAT = vals[1];
              break;
            case "CUSNA":
              CUSNA = vals[1];
              break;
          }
        };

        messageParts.ForEach(x => { setVal(x); });
      }

      #endregion Methods

      #region Properties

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


      #endregion Properties
    }

    #endregion Nested Classes
  }
}
