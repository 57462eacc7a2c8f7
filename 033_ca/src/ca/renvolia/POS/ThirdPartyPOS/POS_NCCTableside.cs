/*
 * Turns the application's POS requests into XML messages for a tableside POS, sends them over TCP
 * and turns the XML replies back into POSResponse objects. ProcessRequest hands off to
 * SendRequestToPOS. For a payment, SendRequestToPOS first runs a recall of the same check through
 * a separate instance and keeps the outcome in _lockSuccess. It then builds the XML with
 * POSRequestToNativeFormat, sends it as ASCII and reads until the peer closes or the reply is
 * complete XML. ParseResponse then chooses a parser by transaction code, and for queries by
 * whether check, table or server is filled, converting result codes and turning decimal amounts
 * into integer cents.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
  /// <summary>
  /// Each instance keeps per-call state (_request, _lockSuccess, Exceptions), so a payment's lock
  /// outcome is only seen by the ParseResponse_Payment call made by the same instance.
  /// </summary>
  class POS_NCCTableside : AbstractPOS, IPOS
  {

    #region Commercial Constants

    #region '<PAYMENTTYPE>' element constants

    /// <summary>
    /// ParsePaymentType returns these same literal values rather than the constants; "1" (credit)
    /// is its fallback for any unrecognised code.
    /// </summary>
    private const string __PAYMENTTYPE_CASH    = "0";
    private const string __PAYMENTTYPE_CREDIT  = "1";
    private const string __PAYMENTTYPE_DEBIT   = "2";
    private const string __PAYMENTTYPE_GIFT    = "3";
    private const string __PAYMENTTYPE_EBT_CARD = "4";
    private const string __PAYMENTTYPE_EBT_CASH = "5";

    #endregion

    #region '<CARDTYPE>' element constants

    /// <summary>
    /// ParseCardBrand returns these same literal values; only __CARDTYPE_OTHER is referenced by
    /// name, as the result for "UNKNOWN" and any unrecognised brand.
    /// </summary>
    private const string __CARDTYPE_VISA       = "1";
    private const string __CARDTYPE_MASTERCARD = "2";
    private const string __CARDTYPE_AMEX       = "3";
    private const string __CARDTYPE_DISCOVER   = "4";
    private const string __CARDTYPE_DINERS     = "5";
    private const string __CARDTYPE_JCB        = "6";
    private const string __CARDTYPE_OTHER      = "99";

    #endregion
    #endregion

    #region Object Classes

    #region Requests
    public class NCCRequest
    {


      /// <summary>
      /// StringEnumConverter makes Newtonsoft write Operation as the enum name, e.g. "RecallCheck",
      /// instead of its number.
      /// </summary>
      [Newtonsoft.Json.JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
      public RequestTypes Operation { get; set; }
      public string Check { get; set; }
      public string CheckNumber { get; set; }
      public string Table { get; set; }
      public string OperatorId { get; set; }
      public List<PaymentDetail> Payments { get; set; }


      /// <summary>
      /// POSRequestToNativeFormat writes these names through ToString() as the text of the
      /// Operation element, so renaming a member changes what goes to the POS; Payment,
      /// RecallCheck, RecallTable and ListTables are the ones it uses.
      /// </summary>
      public enum RequestTypes
      {
        ListChecks,
        ListTables,
        RecallCheck,
        RecallTable,
        Payment,
        PrintCheck
      }
    }
    #endregion

    #region Responses
    public abstract class NCCResponse
    {
      /// <summary>
      /// These values match the ResultCode strings that ParseResponseCode switches on: "0" through
      /// "-4".
      /// </summary>
      public enum ResultCodes
      {
        OK = 0,
        USER_INVALID = -1,
        CHECK_TABLE_NOT_FOUND = -2,
        CHECK_TABLE_RECALLED_ON_OTHER_DEVICE = -3,
        INVALID_OPERATION = -4
      }
    }
    public class NCCResponse_CheckList : NCCResponse
    {
      public string Result { get; set; }
      public ResultCodes ResultCode { get; set; }
      public List<CheckItem> List { get; set; }
    }
    public class NCCResponse_TableList : NCCResponse
    {
      public string Result { get; set; }
      public ResultCodes ResultCode { get; set; }
      public List<TableItem> List { get; set; }
    }
    public class NCCResponse_RecallCheck : NCCResponse
    {
      public string Result { get; set; }
      public ResultCodes ResultCode { get; set; }
      public List<CheckItem> List { get; set; }
    }
    public class NCCResponse_RecallTable : NCCResponse
    {
      public string Result { get; set; }
      public ResultCodes ResultCode { get; set; }
      public List<TableItem> List { get; set; }
    }
    public class NCCResponse_Payment : NCCResponse
    {
      public decimal BalanceDue { get; set; }
      public string Result { get; set; }
      public ResultCodes ResultCode { get; set; }
    }
    #endregion

    public class PaymentDetail
    {
     
      public string AcctNum { get; set; }
      public decimal Amount { get; set; }
      public string AuthNum { get; set; }
      public int CardBrand { get; set; }
      public int EntryMode { get; set; }
      public decimal Gratuity { get; set; }
      public string RefNum { get; set; }
      public int TransId { get; set; }
      public string TransType { get; set; }
      public int Type { get; set; }
    }

    public class CheckItem
    {
      public decimal Amount { get; set; }
      public string Check { get; set; }
      public string CustomerName { get; set; }
      public string SeatNum { get; set; }
    }

    public class TableItem
    {
      public decimal Amount { get; set; }
      public string Check { get; set; }
      public string Table { get; set; }
    }

    public class Seat
    {
      public string SeatNum { get; set; }
      public decimal Amount { get; set; }
    }
    #endregion

    public string NativeRequest { get; set; }
    public string NativeResponse { get; set; }

    POSRequest          _request     = null;
    

    /// <summary>
    /// Exceptions is never cleared, so it collects every exception caught by SendRequestToPOS over
    /// the instance's life.
    /// </summary>
    public List<Exception> Exceptions { get; set; } = new List<Exception>();
    /// <summary>
    /// Set only for PostPaymentToPOS, before the payment is sent; ParseResponse_Payment reads it to
    /// downgrade an accepted payment when the lock failed.
    /// </summary>
    bool _lockSuccess = false;

    public POS_NCCTableside() 
    {
      

      
    }

    /// <summary>
    /// Storing the request comes before sending; everything else, locking and parsing included,
    /// happens inside SendRequestToPOS.
    /// </summary>
    public POSResponse ProcessRequest(POSRequest request)
    {
      _request = request;
      return SendRequestToPOS(request);
    }

    #region Private Methods

    /// <summary>
    /// Returns false when the lock round trip reports anything other than SUCCESS, and the failure
    /// is logged with the check number. The payment is still sent afterwards; the false result only
    /// changes how an accepted payment is reported.
    /// </summary>
    private bool LockCheckForPayment(POSRequest request)
    {
      var lockSuccess = true;
      // The copy carries only server, table and check, so POSRequestToNativeFormat builds a
      // recall-style request from it rather than a payment.
      POSRequest postReq = new POSRequest()
      {
        Server = request.Server,
        Table = request.Table,
        Check = request.Check

      };
      // A fresh instance is used so the nested call cannot overwrite this instance's _request or
      // _lockSuccess while the payment is in progress.
      POS_NCCTableside pos_NCCTableside = new POS_NCCTableside();

      POSResponse lockResp = pos_NCCTableside.ProcessRequest(postReq);
      if (lockResp.ErrorCode != ResultCodes.SUCCESS)
      {
        //Couldn't lock for some reason... force the repost on unlock
        RaiseAnnounceLogging(LogType.CommLog, string.Format("Failed to lock check {0}, repost will be required ({1}) for Check #{2}", postReq.Check, lockResp.ErrorCode.ToString(), request.Check) );
        lockSuccess = false;
      }
      // Leaves a 100 ms gap between the lock exchange's connection closing and the payment's
      // connection opening.
      Thread.Sleep(100);
      return lockSuccess;
    }

    /// <summary>
    /// Requests with transaction codes other than Query and PostPaymentToPOS return the blank
    /// POSResponse created here.
    /// </summary>
    protected override POSResponse ParseResponse(POSRequest request, object posResponseData)
    {
      POSResponse response = new POSResponse();

      // The bytes are decoded as UTF-8 although the log line decodes them as ASCII; for pure ASCII
      // replies both give the same text.
      string responseData = System.Text.Encoding.UTF8.GetString((byte[])posResponseData);

      switch (request.TransactionCode)
      {
        case POSRequest.TransactionCodes.Query:
          {
            try
            {

              // The precedence check, then table, then server matches the operation picked by
              // POSRequestToNativeFormat: RecallCheck, RecallTable or ListTables. With none of
              // them set, the blank response is returned.
              if (!string.IsNullOrWhiteSpace(request.Check))
              {
                response = ParseResponse_QueryByCheck(request, responseData);
              }
              else if (!string.IsNullOrWhiteSpace(request.Table))
              {
                response = ParseResponse_QueryByTable(request, responseData);
              }
              else if (!string.IsNullOrWhiteSpace(request.Server))
              {
                response = ParseResponse_QueryByServer(request, responseData);
              }
            }
            catch (Exception ex)
            {
              // Missing XML elements surface here as NullReferenceException; the response is still
              // the blank one, so only ErrorCode is set and no message.
              RaiseAnnounceLogging(LogType.ErrorLog, "POS_NCCTableside.ParseResponse: Exception => " + ex.ToString());
              response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }
            break;
          }
        case POSRequest.TransactionCodes.PostPaymentToPOS:
          {
            try
            {
              response = ParseResponse_Payment(request, responseData);
            }
            catch (Exception ex)
            {
              RaiseAnnounceLogging(LogType.ErrorLog, "POS_NCCTableside.ParseResponse: Exception => " + ex.ToString());
              response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
            }
            break;
          }
      }

      return response;
    }

    /// <summary>
    /// Only the ResultCode element is read. The BalanceDue the POS may send is not used.
    /// </summary>
    private POSResponse ParseResponse_Payment(POSRequest request, object posResponseData)
    {
      POSResponse response = new POSResponse();

      //Get the Return code
      var xRespDoc = new XmlDocument();
      xRespDoc.XmlResolver = null;
      xRespDoc.LoadXml((string)posResponseData);
      var respNode = xRespDoc["RESPONSE"];
      ParseResponseCode(ref response, respNode["ResultCode"].InnerText);
      // A POS failure code is kept as it is. A payment the POS accepted is still returned as
      // ERROR_CHECKLOCKED when the lock failed, so the caller knows to repost it after unlock.
      if (!_lockSuccess && response.ErrorCode == ResultCodes.SUCCESS)
      {
        response.ErrorCode = ResultCodes.ERROR_CHECKLOCKED;
        response.ErrorMessage = "PAYMENT SUCCESS BUT CHECK LOCKED - REPOST REQUIRED AFTER UNLOCK";
      }
      return response;
    }

    /// <summary>
    /// Handles the ListTables reply. Each LIST child is one check, and checks are grouped into
    /// POSTable entries by their Table text. A reply with items for tables 5, 7 and 5 yields two
    /// tables, with table 5 holding two checks.
    /// </summary>
    private POSResponse ParseResponse_QueryByServer(POSRequest request, object posResponseData)
    {
      POSResponse response = new POSResponse();

      //Get the Return code
      var xRespDoc = new XmlDocument();
      xRespDoc.XmlResolver = null;
      xRespDoc.LoadXml((string)posResponseData);
      var respNode = xRespDoc["RESPONSE"];

      ParseResponseCode(ref response, respNode["ResultCode"].InnerText);

      if (response.ErrorCode == ResultCodes.SUCCESS)
      {
        var checkList = respNode["LIST"];

        foreach (XmlNode checkNode in checkList.ChildNodes)
        {
          // Table, Check and Amount are required in every item; a missing one throws and
          // ParseResponse reports ERROR_UNSPECIFIED.
          var table = response.Tables.FirstOrDefault(t => t.tableNumber.Equals(checkNode["Table"].InnerText));
          if (table == null)
          {
            table = new POSTable();
            table.server = request.Server;
            table.tableNumber = checkNode["Table"].InnerText;
            response.Tables.Add(table);
          }

          var check = new POSCheck();
          check.server = request.Server;
          check.number = checkNode["Check"].InnerText;
          decimal val;
          // Amounts become integer cents: "12.34" gives 1234. Convert.ToInt32 rounds a half cent
          // to even, so 12.345 gives 1234. If the text doesn't parse under the current culture,
          // amount keeps its default.
          if (decimal.TryParse(checkNode["Amount"].InnerText, out val))
          {
            check.amount = Convert.ToInt32(val * 100);
          }

          // CustomerName is optional; when present it becomes the check's label.
          if (checkNode["CustomerName"] != null)
          {
            check.label = checkNode["CustomerName"].InnerText;
          }

          table.checks.Add(check);
        }

      }

      return response;
    }

    /// <summary>
    /// Handles the RecallTable reply. Every returned check goes into a single POSTable numbered
    /// with the requested table, not with any table value in the reply. An empty LIST adds no table
    /// at all.
    /// </summary>
    private POSResponse ParseResponse_QueryByTable(POSRequest request, object posResponseData)
    {
      POSResponse response = new POSResponse();

      //Get the Return code
      var xRespDoc = new XmlDocument();
      xRespDoc.XmlResolver = null;
      xRespDoc.LoadXml((string)posResponseData);
      var respNode = xRespDoc["RESPONSE"];

      ParseResponseCode(ref response, respNode["ResultCode"].InnerText);

      if (response.ErrorCode == ResultCodes.SUCCESS)
      {
        var checkList = respNode["LIST"];

        foreach (XmlNode checkNode in checkList.ChildNodes)
        {
          // The table created on the first pass is found here on each later pass, so only one
          // table is added.
          var table = response.Tables.FirstOrDefault(t => t.tableNumber.Equals(request.Table));
          if (table == null)
          {
            table = new POSTable();
            table.server = request.Server;
            table.tableNumber = request.Table;
            response.Tables.Add(table);
          }

          var check = new POSCheck();
          check.server = request.Server;
          // Unlike the by-server parser, each check here also records its table number.
          check.tableNumber = table.tableNumber;
          check.number = checkNode["Check"].InnerText;
          decimal val;
          if (decimal.TryParse(checkNode["Amount"].InnerText, out val))
          {
            check.amount = Convert.ToInt32(val * 100);
          }

          if (checkNode["CustomerName"] != null)
          {
            check.label = checkNode["CustomerName"].InnerText;
          }

          table.checks.Add(check);
        }

      }

      return response;
    }

    /// <summary>
    /// Handles the RecallCheck reply, which carries one Amount directly under RESPONSE rather than
    /// a LIST. The result is one table containing one check numbered as requested.
    /// </summary>
    private POSResponse ParseResponse_QueryByCheck(POSRequest request, object posResponseData)
    {

      POSResponse response = new POSResponse();

      //Get the Return code
      var xRespDoc = new XmlDocument();
      xRespDoc.XmlResolver = null;
      xRespDoc.LoadXml((string)posResponseData);
      var respNode = xRespDoc["RESPONSE"];

      ParseResponseCode(ref response, respNode["ResultCode"].InnerText);

      if (response.ErrorCode == ResultCodes.SUCCESS)
      {
        POSTable table;
        if (!string.IsNullOrWhiteSpace(request.Table))
        {
          table = new POSTable() { server = request.Server, tableNumber = request.Table };
        }
        else
        {
          // With no table in the request, the check is filed under table "0".
          table = new POSTable() { server = request.Server, tableNumber = "0" };
        }


        var check = new POSCheck();
        check.number = request.Check;
        check.server = request.Server;
        decimal val;
        if (decimal.TryParse(respNode["Amount"].InnerText, out val))
        {
          check.amount = Convert.ToInt32(val * 100);
        }
        table.checks.Add(check);
        response.Tables.Add(table);
      }

      return response;
    }

    private string ParseCardEntryMethod(string cardEntryMode)
    {
      switch (cardEntryMode)
      {
        case "S":
          {
            //Magnetic Swipe
            return "0";
          }
        case "I":
          {
            //Chip
            return "1";
          }
        case "C":
          {
            //Contactless
            return "2";
          }
        case "M":
          {
            //Manual
            return "3";
          }
        case "N":
          {
            //Card On File/Will Fail
            return "6";
          }
        // Any other letter, including null, is reported as a swipe ("0").
        default:
          {
            return "0";
          }
      }
    }

    /// <summary>
    /// Turns the terminal's brand name, such as "VISA" or "M/C", into the POS CARDTYPE code.
    /// Matching is exact and case-sensitive, so "Visa" falls through to "99".
    /// </summary>
    private string ParseCardBrand(string renvoliaCardCode)
    {
      switch (renvoliaCardCode)
      {
        case "AMEX":
          {
            return "3";
          }
        case "DINERS":
          {
            return "5";
          }
        case "DISCOVER":
          {
            return "4";
          }
        case "JCB":
          {
            return "6";
          }
        case "M/C":
          {
            return "2";
          }
        case "UNKNOWN":
          {
            return __CARDTYPE_OTHER;
          }
        case "VISA":
          {
            return "1";
          }
        default:
          {
            return __CARDTYPE_OTHER;
          }
      }
    }

    /// <summary>
    /// Picks the POS PAYMENTTYPE. Only the listed non-card names are recognised; any other value, a
    /// card brand like "VISA" included, is sent as credit ("1").
    /// </summary>
    private string ParsePaymentType(string renvoliaCardCode)
    {
      switch (renvoliaCardCode)
      {
        case "DEBIT":
          {
            return "2";
          }
        case "GIFT":
          {
            return "3";
          }
        case "CASH":
          {
            return "0";
          }
        case "EBTFOODSTAMP":
          {
            return "4";
          }
        case "EBTCASH":
          {
            return "5";
          }
        default:
          {
            return "1";
          }
      }
    }

    /// <summary>
    /// Fills ErrorCode and ErrorMessage from the POS result string. The same "PAYMENT POSTED"
    /// message is set for a successful query too. An unlisted code leaves the response exactly as
    /// it came in.
    /// </summary>
    private void ParseResponseCode(ref POSResponse response, string innerText)
    {
      switch (innerText)
      {
        case "0":
          {
            //Success/OK
            response.ErrorCode = ResultCodes.SUCCESS;
            response.ErrorMessage = "PAYMENT POSTED";
            break;
          }
        case "-1":
          {
            //USER_INVALID
            response.ErrorCode = ResultCodes.ERROR_SERVERNOTFOUND;
            response.ErrorMessage = "INVALID USER";
            break;
          }
        case "-2":
          {
            //CHECK_TABLE_NOT_FOUND
            response.ErrorCode = ResultCodes.ERROR_CHECKNOTFOUND;
            response.ErrorMessage = "CHECK/TABLE NOT FOUND";
            break;
          }
        case "-3":
          {
            //CHECK_TABLE_RECALLED_ON_OTHER_DEVICE
            response.ErrorCode = ResultCodes.ERROR_CHECKLOCKED;
            response.ErrorMessage = "CHECK LOCKED ON ANOTHER TERMINAL";
            break;
          }
        case "-4":
          {
            //INVALID_OPERATION
            response.ErrorCode = ResultCodes.ERROR_TRANSACTIONFAILED;
            response.ErrorMessage = "INVALID OEPRATION";
            break;
          }
        default:
          {
            break;
          }
      }
    }

    /// <summary>
    /// Used only to build the log line. Every AcctNum keeps its last four characters:
    /// "4111111111111111" becomes twelve asterisks followed by "1111". Values of four characters or
    /// fewer are left as they are. Unparseable XML throws.
    /// </summary>
    private static string MaskAccountNumbers(string nativeRequest)
    {
      var doc = new XmlDocument();
      doc.XmlResolver = null;
      doc.LoadXml(nativeRequest);
      foreach (XmlNode node in doc.GetElementsByTagName("AcctNum"))
      {
        var acct = node.InnerText;
        node.InnerText = acct.Length > 4 ? new string('*', acct.Length - 4) + acct.Substring(acct.Length - 4) : acct;
      }
      return doc.InnerXml;
    }

    /// <summary>
    /// Returns "03" (refund) when the approved amount has a minus sign or either receipt mentions
    /// REFUND, matched without regard to case, and "00" otherwise.
    /// </summary>
    private string ParseTransType(POSRequest posRequest)
    {
      //This is a little problematic as we have receipts from each side
      //first do a bullet proof check if we have a negative sign in the reported amount
      if (posRequest.PaymentResponse.ApprovedAmount.Contains('-')
        || posRequest.PaymentResponse.TerminalReceipt.IndexOf("REFUND", StringComparison.InvariantCultureIgnoreCase) > 0
        || posRequest.PaymentResponse.MerchantReceipt.IndexOf("REFUND", StringComparison.InvariantCultureIgnoreCase) > 0)
      {
        return "03";
      }

      return "00";

    }

    /// <summary>
    /// Builds &lt;REQUEST&gt; with OperatorID and Operation. A payment adds CheckNumber and one
    /// LIST/ITEM. A query adds only what selects the recall: CheckNumber, Table or nothing. The XML
    /// string returned is exactly what SendRequestToPOS sends.
    /// </summary>
    protected override object POSRequestToNativeFormat(POSRequest request)
    {
      XmlDocument xRequest = new XmlDocument();
      xRequest.AppendChild(xRequest.CreateElement("REQUEST"));
      var REQUEST = xRequest["REQUEST"];
      REQUEST.AppendChild(xRequest.CreateElement("OperatorID")).InnerText = request.Server;
      if (request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
      {


        REQUEST.AppendChild(xRequest.CreateElement("Operation")).InnerText = NCCRequest.RequestTypes.Payment.ToString();
        REQUEST.AppendChild(xRequest.CreateElement("CheckNumber")).InnerText = request.Check;
        var LIST = REQUEST.AppendChild(xRequest.CreateElement("LIST"));
        //details
        decimal amount = Convert.ToDecimal(request.PaymentResponse.ApprovedAmount) / 100;
        decimal gratuity = Convert.ToDecimal(request.PaymentResponse.Tip) / 100;
        var item = LIST.AppendChild(xRequest.CreateElement("ITEM"));

        item.AppendChild(xRequest.CreateElement("Type")).InnerText = ParsePaymentType(request.PaymentResponse.CardTypePT);
        item.AppendChild(xRequest.CreateElement("Amount")).InnerText = amount.ToString("F");
        item.AppendChild(xRequest.CreateElement("TransType")).InnerText = ParseTransType(request);
        // The authorisation code fills both TransID and AuthNum.
        item.AppendChild(xRequest.CreateElement("TransID")).InnerText = request.PaymentResponse.AuthCode;
        // Spaces inside the card number are removed before sending.
        item.AppendChild(xRequest.CreateElement("AcctNum")).InnerText = request.PaymentResponse.CardNumber.Replace(" ", string.Empty);
        item.AppendChild(xRequest.CreateElement("EntryMode")).InnerText = ParseCardEntryMethod(request.PaymentResponse.CardEntryMode);
        item.AppendChild(xRequest.CreateElement("AuthNum")).InnerText = request.PaymentResponse.AuthCode;
        item.AppendChild(xRequest.CreateElement("RefNo")).InnerText = request.PaymentResponse.TermRefNo;
        // CardTypePT drives both Type and CardBrand. Only when it is blank does CardBrand fall
        // back to CardType, which Type doesn't.
        if (!string.IsNullOrWhiteSpace(request.PaymentResponse.CardTypePT))
        {
          item.AppendChild(xRequest.CreateElement("CardBrand")).InnerText = ParseCardBrand(request.PaymentResponse.CardTypePT);
        }
        else
        {
          item.AppendChild(xRequest.CreateElement("CardBrand")).InnerText = ParseCardBrand(request.PaymentResponse.CardType);
        }
        item.AppendChild(xRequest.CreateElement("Gratuity")).InnerText = gratuity.ToString("F");
        LIST.AppendChild(item);
      }
      else
      {
        // Same check, table, server precedence that ParseResponse uses to pick its parser.
        if (!string.IsNullOrWhiteSpace(request.Check))
        {
          REQUEST.AppendChild(xRequest.CreateElement("Operation")).InnerText = NCCRequest.RequestTypes.RecallCheck.ToString();
          REQUEST.AppendChild(xRequest.CreateElement("CheckNumber")).InnerText = request.Check;
        }
        else if (!string.IsNullOrWhiteSpace(request.Table))
        {
          REQUEST.AppendChild(xRequest.CreateElement("Operation")).InnerText = NCCRequest.RequestTypes.RecallTable.ToString();
          REQUEST.AppendChild(xRequest.CreateElement("Table")).InnerText = request.Table;
        }
        else
        {
          // With only the server set, the POS is asked for its table list, which
          // ParseResponse_QueryByServer reads.
          REQUEST.AppendChild(xRequest.CreateElement("Operation")).InnerText = NCCRequest.RequestTypes.ListTables.ToString();
        }
      }
      return xRequest.InnerXml;
    }

    /// <summary>
    /// Runs one request on its own connection: lock if paying, build, send, read, parse. Every
    /// exception is turned into an error response, so callers always get a POSResponse.
    /// </summary>
    protected override POSResponse SendRequestToPOS(POSRequest request)
    {

      try
      {
        //First, we need to lock our table/check...
        POSResponse response = new POSResponse();

        // The lock exchange runs to completion on its own connection before this request is even
        // built.
        if (request.TransactionCode == POSRequest.TransactionCodes.PostPaymentToPOS)
        {
          _lockSuccess = LockCheckForPayment(request);
        }

        string strRequest = (string)POSRequestToNativeFormat(request);
        // Only the log gets the masked copy; strRequest, which is sent, still holds the full
        // account number.
        RaiseAnnounceLogging(LogType.CommLog, string.Format("Native response to POS => {0}", MaskAccountNumbers(strRequest)));
        //OK, we've locked, whether we have <null> selected or the matching table speciffically...
        using (var client = new TcpClient())
        {
          RaiseAnnounceLogging(LogType.CommLog, "POS_NCCTableside.SendRequestToPOS: Connecting to host");
          client.SendTimeout = _sendTimeout;
          client.ReceiveTimeout = _receiveTimeout;
          // The connect gets one second. A refused connection comes out of Wait as an
          // AggregateException and ends in the general catch, not the SocketException one.
          if (!client.ConnectAsync(BeldeTra.GlobalParams.TABLEPAYSetup.PosIP, BeldeTra.GlobalParams.TABLEPAYSetup.PosPort).Wait(1000))
          {
            RaiseAnnounceLogging(LogType.CommLog, "POS_NCCTableside.SendRequestToPOS: Timeout connecting");
            response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
            response.ErrorMessage = "Timeout communicating with POS (connect)";
            return response;
          }
          else
          {
            RaiseAnnounceLogging(LogType.CommLog, "POS_NCCTableside.SendRequestToPOS: Connected to host");
            byte[] data = System.Text.Encoding.ASCII.GetBytes(strRequest);
            // The request is encoded as ASCII, so any non-ASCII character in names or numbers is
            // replaced before sending.
            client.Client.Send(data);
            RaiseAnnounceLogging(LogType.CommLog, "POS_NCCTableside.SendRequestToPOS: Request sent successfully");
            if (request.ResponseRequired)
            {

              var ms = new MemoryStream();
              int read = 0;
              // Reads 1 KB chunks. It stops when the POS closes the connection (read is 0) or
              // IsCompleteXml accepts all the bytes gathered so far. If neither happens, Receive
              // waits until ReceiveTimeout and then throws.
              do
              {
                byte[] resp = new byte[1024];
                read = client.Client.Receive(resp);


                ms.Write(resp, 0, read);

              }
              while (read != 0 && !IsCompleteXml(ms.ToArray()));

              string strResponse = System.Text.Encoding.ASCII.GetString(ms.ToArray()).Trim();
              //Parse response from string to object
              RaiseAnnounceLogging(LogType.CommLog, "Native response from POS: " + strResponse);
              // The raw bytes, not the trimmed log string, go to ParseResponse.
              response = ParseResponse(request, ms.ToArray());

            }
            else
            {
              // When no reply is expected, sending alone counts as success.
              response = POSResponse.SUCCESS;
            }

          }
          
        }
        return response;
      }
      catch (IOException ioex)
      {
        // The log text names ParseResponse although the failure happened while sending or
        // receiving.
        RaiseAnnounceLogging(LogType.ErrorLog, "POS_NCCTableside.ParseResponse: Connection Exception " + ioex.Message);
        Exceptions.Add(ioex);
        var response = new POSResponse();
        response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
        response.ErrorMessage = "Unable to communicate with POS";
        return response;
      }
      catch (System.Net.Sockets.SocketException sex)
      {
        // A Receive that exceeds ReceiveTimeout lands here as a SocketException and is reported as
        // a communication error.
        RaiseAnnounceLogging(LogType.ErrorLog, "POS_NCCTableside.ParseResponse: Connection Exception " + sex.Message);
        Exceptions.Add(sex);
        var response = new POSResponse();
        response.ErrorCode = ResultCodes.ERROR_COMMUNICATION;
        response.ErrorMessage = "Unable to communicate with POS";
        return response;
      }
      catch (Exception ex)
      {
        // Everything else, parse failures of the outgoing XML and connect faults wrapped by Wait
        // included, is reported as ERROR_UNSPECIFIED.
        RaiseAnnounceLogging(LogType.ErrorLog, "POS_NCCTableside.ParseResponse: Exception " + ex.Message);
        Exceptions.Add(ex);
        var response = new POSResponse();
        response.ErrorCode = ResultCodes.ERROR_UNSPECIFIED;
        response.ErrorMessage = "Unknown error encountered";
        return response;
      }
    }

    #endregion


  }
}
