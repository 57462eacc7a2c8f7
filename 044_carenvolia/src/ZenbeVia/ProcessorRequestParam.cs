/*
 * Converts payment-processor request parameters to and from XML text wrapped in a ReqInfo root
 * element. Each SerializeRequest builds its XML by string concatenation in a fixed element order.
 * Each DeSerializeXMLRequest fills the fields back by looking each tag up by name through MsgTool,
 * using the same tag names, so serialized values come back on deserialization.
 * ProcessorRequestParam is a general request. ProcessorRequestParamCrDB carries a
 * ProcessorRequestParamCrDBCustomParam struct, which in turn nests a ProcessorRequestParamMenu and
 * a ProcessorRequestParamInput; each nested type writes and reads its own fragment inside a
 * wrapper element supplied by its parent.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using ZenbeVia;
namespace ZenbeVia
{
    /// <summary>
    /// Request parameters held as strings, plus a list of order amounts. SerializeRequest and
    /// DeSerializeXMLRequest use matching tag names, so a value written by one is read back by the
    /// other.
    /// </summary>
    public class ProcessorRequestParam
    {
       
        /// <summary>
        /// Every string field starts as string.Empty rather than null, so a freshly built instance
        /// serializes to empty elements such as &lt;Amount&gt;&lt;/Amount&gt;.
        /// </summary>
        public string MessageIdentifier = string.Empty;
        public string AccountNumber = string.Empty;
        public string Amount = string.Empty;
        public string Action = string.Empty;
        public string Email = string.Empty;
        public string Token = string.Empty;
        public string IDB_MID = string.Empty;
        public string IDB_KEY = string.Empty;
        public string CardType = string.Empty;
        public string CardNumber = string.Empty;
        public string ClientRegisterID = string.Empty;
        public string ClientUID = string.Empty;
        public string ClientPwd = string.Empty;
        public string TransTO = string.Empty;
        public string CurrencyCode = string.Empty;
        public string Cashier = string.Empty;
        public string LocID = string.Empty;
        public string RegID = string.Empty;
        public string OriginalAuthCode = string.Empty;
        public string OriginalInvoiceNumber = string.Empty;
        public string VoidTransID = string.Empty;
        public string POSTransNo = string.Empty;
        public string POSTransNoOriginal = string.Empty;
        public string ExpirationDate = string.Empty;
        public string CustomerId = string.Empty;
        public string OrderId = string.Empty;
        public string Memo = string.Empty;
        /// <summary>
        /// Starts as an empty list, so SerializeRequest writes no Order element until at least one
        /// amount is added.
        /// </summary>
        public List<string> Order = new List<string>();
        public string Customer = string.Empty;
        public string PreAuthReference = string.Empty;
        public string PathwayId = string.Empty;
        public string TerminalId = string.Empty;
        public string TerminalIp = string.Empty;
        public string TerminalPort = string.Empty;

        /// <summary>
        /// The serializer writes the "&lt;ReqInfo&gt;" literal directly rather than building it
        /// from this constant, so changing one does not change the other.
        /// </summary>
        public const string __XMLROOTNODENAME = "ReqInfo";
        /// <summary>
        /// Builds the XML with repeated +=, creating a new string each time. Elements appear in a
        /// fixed order, and most are written even when empty. Email, Token, IDB_MID, IDB_KEY and
        /// Order are written only when they have content, and Customer is appended with no wrapper
        /// element.
        /// </summary>
        public string SerializeRequest()
        {
            string s;
            s = "<ReqInfo>";

            // The IsNullOrEmpty guard makes a null field produce an empty element instead of a
            // NullReferenceException from ToString.
            s += "<AccountNumber>" + (string.IsNullOrEmpty(AccountNumber) ? string.Empty : AccountNumber.ToString()) + "</AccountNumber>";
            s += "<Action>" + (string.IsNullOrEmpty(Action) ? string.Empty : Action.ToString()) + "</Action>";
            s += "<Amount>" + (string.IsNullOrEmpty(Amount) ? string.Empty : Amount.ToString()) + "</Amount>";
            s += "<CardType>" + (string.IsNullOrEmpty(CardType) ? string.Empty : CardType.ToString()) + "</CardType>";
            s += "<CardNumber>" + (string.IsNullOrEmpty(CardNumber) ? string.Empty : CardNumber.ToString()) + "</CardNumber>";
            s += "<Cashier>" + (string.IsNullOrEmpty(Cashier) ? string.Empty : Cashier.ToString()) + "</Cashier>";
            s += "<ClientPwd>" + (string.IsNullOrEmpty(ClientPwd) ? string.Empty : ClientPwd.ToString()) + "</ClientPwd>";
            s += "<ClientRegisterID>" + (string.IsNullOrEmpty(ClientRegisterID) ? string.Empty : ClientRegisterID.ToString()) + "</ClientRegisterID>";
            s += "<ClientUID>" + (string.IsNullOrEmpty(ClientUID) ? string.Empty : ClientUID.ToString()) + "</ClientUID>";
            s += "<CurrencyCode>" + (string.IsNullOrEmpty(CurrencyCode) ? string.Empty : CurrencyCode.ToString()) + "</CurrencyCode>";
            s += "<CustomerId>" + (string.IsNullOrEmpty(CustomerId) ? string.Empty : CustomerId.ToString()) + "</CustomerId>";
            s += "<ExpirationDate>" + (string.IsNullOrEmpty(ExpirationDate) ? string.Empty : ExpirationDate.ToString()) + "</ExpirationDate>";
            s += "<LocID>" + (string.IsNullOrEmpty(LocID) ? string.Empty : LocID.ToString()) + "</LocID>";
            s += "<Memo>" + (string.IsNullOrEmpty(Memo) ? string.Empty : Memo) + "</Memo>";
            s += "<MessageIdentifier>" + (string.IsNullOrEmpty(MessageIdentifier) ? string.Empty : MessageIdentifier.ToString()) + "</MessageIdentifier>";
            s += "<OrderId>" + (string.IsNullOrEmpty(OrderId) ? string.Empty : OrderId.ToString()) + "</OrderId>";
            s += "<OriginalInvoiceNumber>" + (string.IsNullOrEmpty(OriginalInvoiceNumber) ? string.Empty : OriginalInvoiceNumber) + "</OriginalInvoiceNumber>";
            s += "<OriginalAuthCode>" + (string.IsNullOrEmpty(OriginalAuthCode) ? string.Empty : OriginalAuthCode) + "</OriginalAuthCode>";
            s += "<POSTransNo>" + (string.IsNullOrEmpty(POSTransNo) ? string.Empty : POSTransNo.ToString()) + "</POSTransNo>";
            s += "<POSTransNoOriginal>" + (string.IsNullOrEmpty(POSTransNoOriginal) ? string.Empty : POSTransNoOriginal.ToString()) + "</POSTransNoOriginal>";
            s += "<PreAuthReference>" + (string.IsNullOrEmpty(PreAuthReference) ? string.Empty : PreAuthReference) + "</PreAuthReference>";
            s += "<RegID>" + (string.IsNullOrEmpty(RegID) ? string.Empty : RegID.ToString()) + "</RegID>";
            s += "<TransTO>" + (string.IsNullOrEmpty(TransTO) ? string.Empty : TransTO.ToString()) + "</TransTO>";
            s += "<VoidTransID>" + (string.IsNullOrEmpty(VoidTransID) ? string.Empty : VoidTransID.ToString()) + "</VoidTransID>";
            // These four are concatenated directly with no guard; string concatenation treats null
            // as empty, so a null value still gives an empty element.
            s += "<PathwayId>" + PathwayId + "</PathwayId>";
            s += "<TerminalId>" + TerminalId + "</TerminalId>";
            s += "<TerminalIp>" + TerminalIp + "</TerminalIp>";
            s += "<TerminalPort>" + TerminalPort + "</TerminalPort>";

            if (!string.IsNullOrWhiteSpace(Email))
            {
                s += string.Format("<Email>{0}</Email>", System.Web.HttpUtility.HtmlEncode(Email));
            }
            if (!string.IsNullOrWhiteSpace(Token))
            {
                s += string.Format("<Token>{0}</Token>", System.Web.HttpUtility.HtmlEncode(Token));
            }
            // IDB_MID and IDB_KEY are omitted when blank or whitespace and are written without any
            // encoding, unlike Email and Token above.
            if (!string.IsNullOrWhiteSpace(IDB_MID))
            {
                s += string.Format("<IDB_MID>{0}</IDB_MID>", IDB_MID);
            }
            if (!string.IsNullOrWhiteSpace(IDB_KEY))
            {
                s += string.Format("<IDB_KEY>{0}</IDB_KEY>", IDB_KEY);
            }
            // Each entry becomes its own AMOUNT child. For example, ["1.00", "2.50"] gives
            // <Order><AMOUNT>1.00</AMOUNT><AMOUNT>2.50</AMOUNT></Order>, and an empty list gives
            // no Order element at all.
            if(Order.Count>0)
            {
            s += "<Order>";
            foreach (var item in Order)
            {
                s += "<AMOUNT>" + item + "</AMOUNT>";
            }
            s += "</Order>";
            }
            // Customer is inserted as it stands with no wrapping tag, so whatever markup it holds
            // becomes part of ReqInfo directly. DeSerializeXMLRequest reads it back with
            // GetXMLNodeAndValue rather than GetXMLTagValue.
            s += (string.IsNullOrEmpty(Customer) ? string.Empty : Customer);
            s += "</ReqInfo>";

            return s;
        }
        /// <summary>
        /// Overwrites every scalar field with the value looked up by tag name in xml. Order is not
        /// cleared first, so calling this again on the same instance appends the new amounts after
        /// those already in the list.
        /// </summary>
        public void DeSerializeXMLRequest(string xml)
        {
            AccountNumber = MsgTool.GetXMLTagValue(xml, "AccountNumber", "");
            Action = MsgTool.GetXMLTagValue(xml, "Action", "");
            Amount = MsgTool.GetXMLTagValue(xml, "Amount", "");
            CardNumber = MsgTool.GetXMLTagValue(xml, "CardNumber", "");
            CardType = MsgTool.GetXMLTagValue(xml, "CardType", "");
            Cashier = MsgTool.GetXMLTagValue(xml, "Cashier", "");
            ClientPwd = MsgTool.GetXMLTagValue(xml, "ClientPwd", "");
            ClientRegisterID = MsgTool.GetXMLTagValue(xml, "ClientRegisterID", "");
            ClientUID = MsgTool.GetXMLTagValue(xml, "ClientUID", "");
            CurrencyCode = MsgTool.GetXMLTagValue(xml, "CurrencyCode", "");
            CustomerId = MsgTool.GetXMLTagValue(xml, "CustomerId", "");
            ExpirationDate = MsgTool.GetXMLTagValue(xml, "ExpirationDate", "");
            LocID = MsgTool.GetXMLTagValue(xml, "LocID", "");
            Memo = MsgTool.GetXMLTagValue(xml, "Memo", "");
            MessageIdentifier = MsgTool.GetXMLTagValue(xml, "MessageIdentifier", "");
            OrderId = MsgTool.GetXMLTagValue(xml, "OrderId", "");
            OriginalAuthCode = MsgTool.GetXMLTagValue(xml, "OriginalAuthCode", "");
            OriginalInvoiceNumber = MsgTool.GetXMLTagValue(xml, "OriginalInvoiceNumber", "");
            POSTransNo = MsgTool.GetXMLTagValue(xml, "POSTransNo", "");
            POSTransNoOriginal = MsgTool.GetXMLTagValue(xml, "POSTransNoOriginal", "");
            PreAuthReference = MsgTool.GetXMLTagValue(xml, "PreAuthReference", "");
            RegID = MsgTool.GetXMLTagValue(xml, "RegID", "");
            TransTO = MsgTool.GetXMLTagValue(xml, "TransTO", "");
            VoidTransID = MsgTool.GetXMLTagValue(xml, "VoidTransID", "");
            PathwayId = MsgTool.GetXMLTagValue(xml, "PathwayId", "");
            TerminalId = MsgTool.GetXMLTagValue(xml, "TerminalId", "");
            TerminalIp = MsgTool.GetXMLTagValue(xml, "TerminalIp", "");
            TerminalPort = MsgTool.GetXMLTagValue(xml, "TerminalPort", "");
            
            // Email and Token are HTML-decoded to reverse the HtmlEncode applied in
            // SerializeRequest; the other fields are stored as returned.
            Email = System.Web.HttpUtility.HtmlDecode(MsgTool.GetXMLTagValue(xml, "Email", ""));
            Token = System.Web.HttpUtility.HtmlDecode(MsgTool.GetXMLTagValue(xml, "Token", ""));
            IDB_MID = MsgTool.GetXMLTagValue(xml, "IDB_MID", "");
            IDB_KEY = MsgTool.GetXMLTagValue(xml, "IDB_KEY", "");
            //Order
            //<Order><AMOUNT>1.00</AMOUNT></Order>
            string o_order = MsgTool.GetXMLNodeAndValue(xml, "Order");
            // When no Order text is found, Order keeps its current contents and no parsing is
            // attempted.
            if (!string.IsNullOrWhiteSpace(o_order))
            {
                // The text is parsed as a full document. If it is not well-formed, XmlDocument
                // throws and the remaining steps, including Customer, do not run.
                XmlDocument doc = new XmlDocument();
                doc.InnerXml = o_order;
                // doc["Order"] requires the parsed root element to be named Order; any other root
                // gives null here, and the foreach then throws.
                foreach (XmlNode node in doc["Order"].ChildNodes)
                {
                    // Takes the text of every child node whatever its name, so an Order with
                    // children other than AMOUNT still adds their text.
                    Order.Add(node.InnerText);
                }
            }
            // Read last and stored as returned, matching the raw insertion in SerializeRequest.
            Customer = MsgTool.GetXMLNodeAndValue(xml, "Customer");
            
            
       
        }

    }


    /// <summary>
    /// Request parameters with typed fields (bool, int, Guid) alongside strings. String fields
    /// default to null, numeric fields to 0 and bools to false, except AllowSplit, which starts as
    /// true. CustomValue is a struct, so it always exists and can be serialized without a null
    /// check.
    /// </summary>
    public class ProcessorRequestParamCrDB
    {
        public string MessageIdentifier;
        /// <summary>
        /// Written with int.ToString and read back with int.TryParse. A missing or non-numeric
        /// value becomes 0.
        /// </summary>
        public int SplitNumber;
        public string Amount;
        public string Action;
        public string VoidOrigTransType;
        public string VoidOrigAthCode;
        public string VoidOrigInvoiceNo;
        public string VoidOrigTrxRefNumber;
        public string VoidOrigSeqNumber;
        public string VoidOrigTraceNumber;
        public string TransTO;
        public string SerialPort;
        public string CompType;
        public string LogComm;
        public string Version;
        /// <summary>
        /// A struct field, so calls on it such as CustomValue.DeSerializeXML change this field in
        /// place rather than a copy.
        /// </summary>
        public ProcessorRequestParamCrDBCustomParam CustomValue;
        public bool IsOnline;
        public bool IsTablePayTransaction;
        public bool UseManualCardEntry;
        public string OfflineAuthorizationNumber;
        public string TerminalId;
        public string PathwayId;
        public string TerminalIp;
        public string TerminalPort;
        public string TipAmount;
        public string OrigLast4;
        public string OrigInvNum;
        public string OrigRegID;
        public string CashierNumber;
        public string InvoiceNumber;
        /// <summary>
        /// Serialized through Guid.ToString. DeSerializeXMLRequest parses it back with
        /// Guid.TryParse, which leaves Guid.Empty when the text is not a valid GUID.
        /// </summary>
        public Guid TablePayTransactionToken;
        public string CardType;
        public string CardNumber;
        public string RenvoliaTransactionId;
        public string BatchNumber;
        public string TableNumber;
        public bool IsEBT;
        public string Country;
        public string UUIDTerminal;
        public string EBTType;
        public string Email;
        public string Token;
        public string IDB_MID;
        public string IDB_KEY;
        public string OrigTransId;
        /// <summary>
        /// Held as an int, unlike Amount and TipAmount, which are strings. It is written as plain
        /// digits and parsed back with int.TryParse.
        /// </summary>
        public int TaxAmount;
        /// <summary>
        /// Members take the default values 0 through 5 in declaration order; for example, VOID is 2
        /// and INQUIRY is 5.
        /// </summary>
        public enum Actions
        {
            PURCHASE,
            REDEEM,
            VOID,
            BALANCE,
            RESERVED_4,
            INQUIRY
        }
        /// <summary>
        /// Defaults to true. DeSerializeXMLRequest overwrites it through bool.TryParse, which
        /// yields false when the tag is missing or unparsable, so a deserialized instance defaults
        /// the other way.
        /// </summary>
        public bool AllowSplit = true;
        public const string __XMLROOTNODENAME = "ReqInfo";
        /// <summary>
        /// Writes every field as an element, including empty ones. Email, Token, IDB_MID and
        /// IDB_KEY are appended at the end only when they are not blank. The nested CustomValue
        /// fragment goes inside a CustomParam element.
        /// </summary>
        public string SerializeRequest()
        {
            string s;
            s = "<ReqInfo>";
            s += "<MessageIdentifier>" + (string.IsNullOrEmpty(MessageIdentifier) ? string.Empty : MessageIdentifier.ToString()) + "</MessageIdentifier>";
            s += "<Amount>" + (string.IsNullOrEmpty(Amount) ? string.Empty : Amount.ToString()) + "</Amount>";
            s += "<Action>" + (string.IsNullOrEmpty(Action) ? string.Empty : Action.ToString()) + "</Action>";
            s += "<TransTO>" + (string.IsNullOrEmpty(TransTO) ? string.Empty : TransTO.ToString()) + "</TransTO>";
            s += "<VoidOrigTransType>" + (string.IsNullOrEmpty(VoidOrigTransType) ? string.Empty : VoidOrigTransType.ToString()) + "</VoidOrigTransType>";
            s += "<VoidOrigAthCode>" + (string.IsNullOrEmpty(VoidOrigAthCode) ? string.Empty : VoidOrigAthCode.ToString()) + "</VoidOrigAthCode>";
            s += "<VoidOrigInvoiceNo>" + (string.IsNullOrEmpty(VoidOrigInvoiceNo) ? string.Empty : VoidOrigInvoiceNo.ToString()) + "</VoidOrigInvoiceNo>";
            s += "<VoidOrigTrxRefNumber>" + (string.IsNullOrEmpty(VoidOrigTrxRefNumber) ? string.Empty : VoidOrigTrxRefNumber.ToString()) + "</VoidOrigTrxRefNumber>";
            s += "<VoidOrigSeqNumber>" + (string.IsNullOrEmpty(VoidOrigSeqNumber) ? string.Empty : VoidOrigSeqNumber.ToString()) + "</VoidOrigSeqNumber>";
            // Written without the IsNullOrEmpty guard; a null value still concatenates as empty,
            // so the output matches the guarded lines.
            s += "<VoidOrigTraceNumber>" + VoidOrigTraceNumber + "</VoidOrigTraceNumber>";
            s += "<CompType>" + (string.IsNullOrEmpty(CompType) ? string.Empty : CompType.ToString()) + "</CompType>";
            s += "<LogComm>" + (string.IsNullOrEmpty(LogComm) ? string.Empty : LogComm.ToString()) + "</LogComm>";
            s += "<SerialPort>" + (string.IsNullOrEmpty(SerialPort) ? string.Empty : SerialPort.ToString()) + "</SerialPort>";
            s += "<Version>" + (string.IsNullOrEmpty(Version) ? string.Empty : Version.ToString()) + "</Version>";
            // SerializeToXML returns a fragment with no root element, so the CustomParam wrapper
            // added here is what DeSerializeXMLRequest looks up to get it back.
            s += "<CustomParam>" + CustomValue.SerializeToXML().ToString() + "</CustomParam>";
            // bool.ToString gives "True" or "False", while AllowSplit and IsTablePayTransaction
            // below are lowercased to "true" or "false". bool.TryParse ignores case, so both forms
            // read back correctly.
            s += "<IsOnline>" + IsOnline.ToString() + "</IsOnline>";
            s += "<UseManualCardEntry>" + UseManualCardEntry.ToString() + "</UseManualCardEntry>";
            s += "<OfflineAuthorizationNumber>" + OfflineAuthorizationNumber + "</OfflineAuthorizationNumber>";
            s += "<TerminalId>" + TerminalId + "</TerminalId>";
            s += "<PathwayId>" + PathwayId + "</PathwayId>";
            s += "<TerminalIp>" + TerminalIp + "</TerminalIp>";
            s += "<TerminalPort>" + TerminalPort + "</TerminalPort>";
            s += "<TipAmount>" + TipAmount + "</TipAmount>";
            s += "<OrigLast4>" + OrigLast4 + "</OrigLast4>";
            s += "<OrigInvNum>" + OrigInvNum + "</OrigInvNum>";
            s += "<OrigRegID>" + OrigRegID + "</OrigRegID>";
            s += "<CashierNumber>" + CashierNumber + "</CashierNumber>";
            s += "<InvoiceNumber>" + InvoiceNumber + "</InvoiceNumber>";
            s += "<TablePayTransactionToken>" + TablePayTransactionToken.ToString() + "</TablePayTransactionToken>";
            s += "<CardType>" + CardType + "</CardType>";
            s += "<RenvoliaTransactionId>" + RenvoliaTransactionId + "</RenvoliaTransactionId>";
            s += "<BatchNumber>" + BatchNumber + "</BatchNumber>";
            s += "<TableNumber>" + TableNumber + "</TableNumber>";
            s += "<IsEBT>" + IsEBT.ToString() + "</IsEBT>";
            s += "<EBTType>" + EBTType + "</EBTType>";
            s += "<Country>" + Country + "</Country>";
            s += "<UUIDTerminal>" + UUIDTerminal + "</UUIDTerminal>";
            // ToLower turns "True" into "true". The other bools in this method keep the
            // capitalised form.
            s += "<AllowSplit>" + AllowSplit.ToString().ToLower() + "</AllowSplit>";
            s += "<IsTablePayTransaction>" + IsTablePayTransaction.ToString().ToLower() + "</IsTablePayTransaction>";
            s += "<SplitNumber>" + SplitNumber.ToString().ToLower() + "</SplitNumber>";
            // Uses IsNullOrWhiteSpace, so a whitespace-only OrigTransId is written as an empty
            // element.
            s += "<OrigTransId>" + (string.IsNullOrWhiteSpace(OrigTransId) ? string.Empty : OrigTransId) + "</OrigTransId>";
            s += "<CardNumber>" + CardNumber + "</CardNumber>";
            s += "<TaxAmount>" + TaxAmount.ToString().ToLower() + "</TaxAmount>";

            // The same HtmlEncode/HtmlDecode pairing as in ProcessorRequestParam, so Email and
            // Token survive characters such as '&' and '<' on a round trip.
            if (!string.IsNullOrWhiteSpace(Email))
            {
                s += string.Format("<Email>{0}</Email>", System.Web.HttpUtility.HtmlEncode(Email));
            }
            if (!string.IsNullOrWhiteSpace(Token))
            {
                s += string.Format("<Token>{0}</Token>", System.Web.HttpUtility.HtmlEncode(Token));
            }
            if (!string.IsNullOrWhiteSpace(IDB_MID))
            {
                s += string.Format("<IDB_MID>{0}</IDB_MID>", IDB_MID);
            }
            if (!string.IsNullOrWhiteSpace(IDB_KEY))
            {
                s += string.Format("<IDB_KEY>{0}</IDB_KEY>",IDB_KEY);
            }

            s += "</ReqInfo>";
            return s;
        }
        /// <summary>
        /// Fills every field from xml by tag name. The string fields take what
        /// MsgTool.GetXMLTagValue returns. The typed fields are parsed with TryParse, so a bad or
        /// missing value resets them to false, 0 or Guid.Empty instead of throwing.
        /// </summary>
        public void DeSerializeXMLRequest(string xml)
        {
            MessageIdentifier = MsgTool.GetXMLTagValue(xml, "MessageIdentifier", "");
            Amount = MsgTool.GetXMLTagValue(xml, "Amount", "");
            Action = MsgTool.GetXMLTagValue(xml, "Action", "");
            VoidOrigTransType = MsgTool.GetXMLTagValue(xml, "VoidOrigTransType", "");
            VoidOrigAthCode = MsgTool.GetXMLTagValue(xml, "VoidOrigAthCode", "");
            VoidOrigInvoiceNo = MsgTool.GetXMLTagValue(xml, "VoidOrigInvoiceNo", "");
            VoidOrigTrxRefNumber = MsgTool.GetXMLTagValue(xml, "VoidOrigTrxRefNumber", "");
            VoidOrigSeqNumber = MsgTool.GetXMLTagValue(xml, "VoidOrigSeqNumber", "");
            CompType = MsgTool.GetXMLTagValue(xml, "CompType", ""); ;
            LogComm = MsgTool.GetXMLTagValue(xml, "LogComm", "");
            SerialPort = MsgTool.GetXMLTagValue(xml, "SerialPort", "");
            TransTO = MsgTool.GetXMLTagValue(xml, "TransTO", "");
            Version = MsgTool.GetXMLTagValue(xml, "Version", "");
            VoidOrigAthCode = MsgTool.GetXMLTagValue(xml, "VoidOrigAthCode", "");
            // Extracts the CustomParam element's content and hands it to the struct, which reads
            // its own tags. Because CustomValue is a field, the values land in this instance.
            CustomValue.DeSerializeXML(MsgTool.GetXMLTagValue(xml, "CustomParam", ""));

            OfflineAuthorizationNumber = MsgTool.GetXMLTagValue(xml, "OfflineAuthorizationNumber", "");
            TerminalId = MsgTool.GetXMLTagValue(xml, "TerminalId", "");
            PathwayId = MsgTool.GetXMLTagValue(xml, "PathwayId", "");
            TerminalIp = MsgTool.GetXMLTagValue(xml, "TerminalIp", "");
            TerminalPort = MsgTool.GetXMLTagValue(xml, "TerminalPort", "");
            TipAmount = MsgTool.GetXMLTagValue(xml, "TipAmount", "");
            OrigLast4 = MsgTool.GetXMLTagValue(xml, "OrigLast4", "");
            OrigInvNum = MsgTool.GetXMLTagValue(xml, "OrigInvNum", "");
            OrigRegID = MsgTool.GetXMLTagValue(xml, "OrigRegID", "");
            VoidOrigTraceNumber = MsgTool.GetXMLTagValue(xml, "VoidOrigTraceNumber", "");
            CashierNumber = MsgTool.GetXMLTagValue(xml, "CashierNumber", "");
            InvoiceNumber = MsgTool.GetXMLTagValue(xml, "InvoiceNumber", "");
            CardType = MsgTool.GetXMLTagValue(xml, "CardType", "");
            RenvoliaTransactionId = MsgTool.GetXMLTagValue(xml, "RenvoliaTransactionId", "");
            BatchNumber = MsgTool.GetXMLTagValue(xml, "BatchNumber", "");
            TableNumber = MsgTool.GetXMLTagValue(xml, "TableNumber", "");
            // The CustomParam fragment also contains a Country element and is written earlier in
            // ReqInfo, so which Country value this lookup returns depends on how
            // MsgTool.GetXMLTagValue chooses between matches.
            Country = MsgTool.GetXMLTagValue(xml, "Country", "");
            UUIDTerminal = MsgTool.GetXMLTagValue(xml, "UUIDTerminal", "");
            
            EBTType = MsgTool.GetXMLTagValue(xml, "EBTType", "");
            OrigTransId = MsgTool.GetXMLTagValue(xml, "OrigTransId", "");
            IDB_KEY = MsgTool.GetXMLTagValue(xml, "IDB_KEY", "");
            IDB_MID = MsgTool.GetXMLTagValue(xml, "IDB_MID", "");
            Email = System.Web.HttpUtility.HtmlDecode(MsgTool.GetXMLTagValue(xml, "Email", ""));
            Token = System.Web.HttpUtility.HtmlDecode(MsgTool.GetXMLTagValue(xml, "Token", ""));
            CardNumber = MsgTool.GetXMLTagValue(xml, "CardNumber", "");
            // A TaxAmount that is missing or not an integer, such as "1.50", leaves 0.
            int.TryParse(MsgTool.GetXMLTagValue(xml, "TaxAmount", ""), out TaxAmount);
            

            // A missing or malformed AllowSplit becomes false, not the field's initial true.
            bool.TryParse(MsgTool.GetXMLTagValue(xml, "AllowSplit", ""), out AllowSplit);
            bool.TryParse(MsgTool.GetXMLTagValue(xml, "IsEBT", ""), out IsEBT);
            bool.TryParse(MsgTool.GetXMLTagValue(xml, "IsOnline", ""), out IsOnline);
            bool.TryParse(MsgTool.GetXMLTagValue(xml, "IsTablePayTransaction", ""), out IsTablePayTransaction);
            
            bool.TryParse(MsgTool.GetXMLTagValue(xml, "UseManualCardEntry", ""), out UseManualCardEntry);
            // The text must be a valid GUID string for the token to be kept; anything else gives
            // Guid.Empty.
            Guid.TryParse(MsgTool.GetXMLTagValue(xml, "TablePayTransactionToken", ""), out TablePayTransactionToken);
            int.TryParse(MsgTool.GetXMLTagValue(xml, "SplitNumber", ""), out SplitNumber);
        }
    }
    /// <summary>
    /// Card, credentials and terminal settings serialized as a rootless XML fragment. The parent
    /// supplies the wrapping element. Menu and Input are nested structs written inside Menu and
    /// Input elements.
    /// </summary>
    public struct ProcessorRequestParamCrDBCustomParam
    {
        public string CardNum;
        public string ExpDate;
        public string Track2Data;
        public string CardMemberName;
        public string ChargeType;
        public string ProcessorID;
        public string ProcMerchantID;
        public string UserID;
        public string Password;
        public string RegisterID;
        public string TerminalUsageAuthKey;
        public string TerminalUsageAuthKey2;
        public string TerminalTransCounter;
        /// <summary>
        /// Menu and Input are struct fields, so they are never null and always serialize, producing
        /// empty child elements when unset.
        /// </summary>
        public ProcessorRequestParamMenu Menu;
        public ProcessorRequestParamInput Input;
        public string Receipt;
        public string Country;
        public string GprsID;
        public string TerminalAuthKey;
        public string MerchantTerminalId;
        public string TerminalProtocolType;
        /// <summary>
        /// Returns only child elements with no root, in a fixed order. A null or empty string field
        /// gives an empty element.
        /// </summary>
        public string SerializeToXML()
        {
            string str;
            str = "";
            str += "<" + "CardNum" + ">" + (string.IsNullOrEmpty(CardNum) ? string.Empty : CardNum.ToString()) + "</" + "CardNum" + ">";

            str += "<" + "ExpDate" + ">" + (string.IsNullOrEmpty(ExpDate) ? string.Empty : ExpDate.ToString()) + "</" + "ExpDate" + ">";

            str += "<" + "Track2Data" + ">" + (string.IsNullOrEmpty(Track2Data) ? string.Empty : Track2Data.ToString()) + "</" + "Track2Data" + ">";

            str += "<" + "CardMemberName" + ">" + (string.IsNullOrEmpty(CardMemberName) ? string.Empty : CardMemberName.ToString()) + "</" + "CardMemberName" + ">";

            str += "<" + "ChargeType" + ">" + (string.IsNullOrEmpty(ChargeType) ? string.Empty : ChargeType.ToString()) + "</" + "ChargeType" + ">";

            str += "<" + "ProcessorID" + ">" + (string.IsNullOrEmpty(ProcessorID) ? string.Empty : ProcessorID.ToString()) + "</" + "ProcessorID" + ">";

            str += "<" + "ProcMerchantID" + ">" + (string.IsNullOrEmpty(ProcMerchantID) ? string.Empty : ProcMerchantID.ToString()) + "</" + "ProcMerchantID" + ">";

            str += "<" + "UserID" + ">" + (string.IsNullOrEmpty(UserID) ? string.Empty : UserID.ToString()) + "</" + "UserID" + ">";

            str += "<" + "Password" + ">" + (string.IsNullOrEmpty(Password) ? string.Empty : Password.ToString()) + "</" + "Password" + ">";

            str += "<" + "RegisterID" + ">" + (string.IsNullOrEmpty(RegisterID) ? string.Empty : RegisterID.ToString()) + "</" + "RegisterID" + ">";

            str += "<" + "TerminalUsageAuthKey" + ">" + (string.IsNullOrEmpty(TerminalUsageAuthKey) ? string.Empty : TerminalUsageAuthKey.ToString()) + "</" + "TerminalUsageAuthKey" + ">";

            str += "<" + "TerminalUsageAuthKey2" + ">" + (string.IsNullOrEmpty(TerminalUsageAuthKey2) ? string.Empty : TerminalUsageAuthKey2.ToString()) + "</" + "TerminalUsageAuthKey2" + ">";

            str += "<" + "TerminalTransCounter" + ">" + (string.IsNullOrEmpty(TerminalTransCounter) ? string.Empty : TerminalTransCounter.ToString()) + "</" + "TerminalTransCounter" + ">";

            // Nests the menu's own fragment, for example
            // <Menu><Title></Title><Items></Items><ItemCount></ItemCount></Menu> when unset.
            str += "<" + "Menu" + ">" + Menu.SerializeToXML() + "</" + "Menu" + ">";

            str += "<" + "Input" + ">" + Input.SerializeToXML() + "</" + "Input" + ">";

            str += "<" + "Receipt" + ">" + (string.IsNullOrEmpty(Receipt) ? string.Empty : Receipt.ToString()) + "</" + "Receipt" + ">";

            str += "<" + "Country" + ">" + (string.IsNullOrEmpty(Country) ? string.Empty : Country.ToString()) + "</" + "Country" + ">";

            // The tag name GPRS_ID differs from the field name GprsID; DeSerializeXML reads the
            // same GPRS_ID tag, and the two must stay in step.
            str += "<" + "GPRS_ID" + ">" + (string.IsNullOrEmpty(GprsID) ? string.Empty : GprsID.ToString()) + "</" + "GPRS_ID" + ">";

            str += "<" + "TerminalAuthKey" + ">" + (string.IsNullOrEmpty(TerminalAuthKey) ? string.Empty : TerminalAuthKey.ToString()) + "</" + "TerminalAuthKey" + ">";

            // The last two fields are concatenated without the guard; null still yields an empty
            // element.
            str += "<" + "MerchantTerminalId" + ">" + MerchantTerminalId + "</" + "MerchantTerminalId" + ">";

            str += "<" + "TerminalProtocolType" + ">" + TerminalProtocolType + "</" + "TerminalProtocolType" + ">";

            return str;
        }
        /// <summary>
        /// Reads each field from the fragment by tag name. Param is the content of the parent's
        /// CustomParam element, not the whole request.
        /// </summary>
        public void DeSerializeXML(string Param)
        {
            CardNum = MsgTool.GetXMLTagValue(Param, "CardNum", "");
            ExpDate = MsgTool.GetXMLTagValue(Param, "ExpDate", "");
            Track2Data = MsgTool.GetXMLTagValue(Param, "Track2Data", "");
            CardMemberName = MsgTool.GetXMLTagValue(Param, "CardMemberName", "");
            ChargeType = MsgTool.GetXMLTagValue(Param, "ChargeType", "");
            ProcessorID = MsgTool.GetXMLTagValue(Param, "ProcessorID", "");
            ProcMerchantID = MsgTool.GetXMLTagValue(Param, "ProcMerchantID", "");
            UserID = MsgTool.GetXMLTagValue(Param, "UserID", "");
            Password = MsgTool.GetXMLTagValue(Param, "Password", "");
            RegisterID = MsgTool.GetXMLTagValue(Param, "RegisterID", "");
            TerminalUsageAuthKey = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey", "");
            TerminalUsageAuthKey2 = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey2", "");
            TerminalTransCounter = MsgTool.GetXMLTagValue(Param, "TerminalTransCounter", "");
            // Pulls the Menu and Input element contents and passes them to the nested structs.
            // Since Menu and Input are fields of this struct, the values are stored in place.
            Menu.DeSerializeXML(MsgTool.GetXMLTagValue(Param, "Menu", ""));
            Input.DeSerializeXML(MsgTool.GetXMLTagValue(Param, "Input", ""));
            Receipt = MsgTool.GetXMLTagValue(Param, "Receipt", "");
            Country = MsgTool.GetXMLTagValue(Param, "Country", "");
            // Read from the GPRS_ID tag to match what SerializeToXML writes.
            GprsID = MsgTool.GetXMLTagValue(Param, "GPRS_ID", "");
            TerminalAuthKey = MsgTool.GetXMLTagValue(Param, "TerminalAuthKey", "");
            MerchantTerminalId = MsgTool.GetXMLTagValue(Param, "MerchantTerminalId", "");
            TerminalProtocolType = MsgTool.GetXMLTagValue(Param, "TerminalProtocolType", "");
        }
    }
    /// <summary>
    /// Prompt settings for a terminal input, stored as strings and serialized as a rootless
    /// fragment that ProcessorRequestParamCrDBCustomParam wraps in an Input element.
    /// </summary>
    public struct ProcessorRequestParamInput
    {
        public string Prompt;
        public string Length;
        public string InputType;
        public string Mask;
        public string Default;
        /// <summary>
        /// Writes all five elements in a fixed order; null or empty fields become empty elements.
        /// </summary>
        public string SerializeToXML()
        {
            string str;
            str = "";
            str += "<" + "Prompt" + ">" + (string.IsNullOrEmpty(Prompt) ? string.Empty : Prompt.ToString()) + "</" + "Prompt" + ">";

            str += "<" + "Length" + ">" + (string.IsNullOrEmpty(Length) ? string.Empty : Length.ToString()) + "</" + "Length" + ">";

            str += "<" + "InputType" + ">" + (string.IsNullOrEmpty(InputType) ? string.Empty : InputType.ToString()) + "</" + "InputType" + ">";

            str += "<" + "Mask" + ">" + (string.IsNullOrEmpty(Mask) ? string.Empty : Mask.ToString()) + "</" + "Mask" + ">";

            str += "<" + "Default" + ">" + (string.IsNullOrEmpty(Default) ? string.Empty : Default.ToString()) + "</" + "Default" + ">";

            return str;
        }
        /// <summary>
        /// Expects the content of the Input element and reads the same five tag names that
        /// SerializeToXML writes.
        /// </summary>
        public void DeSerializeXML(string Param)
        {
            Prompt = MsgTool.GetXMLTagValue(Param, "Prompt", "");
            Length = MsgTool.GetXMLTagValue(Param, "Length", "");
            InputType = MsgTool.GetXMLTagValue(Param, "InputType", "");
            Mask = MsgTool.GetXMLTagValue(Param, "Mask", "");
            Default = MsgTool.GetXMLTagValue(Param, "Default", "");
        }

    }
    /// <summary>
    /// Menu settings stored as strings, including ItemCount, which is kept as text rather than a
    /// number. It serializes as a rootless fragment wrapped in a Menu element by the parent struct.
    /// </summary>
    public struct ProcessorRequestParamMenu
    {
        public string Title;
        public string Items;
        public string ItemCount;
        /// <summary>
        /// Writes Title, Items and ItemCount in that order; null or empty fields become empty
        /// elements.
        /// </summary>
        public string SerializeToXML()
        {
            string str;
            str = "";
            str += "<" + "Title" + ">" + (string.IsNullOrEmpty(Title) ? string.Empty : Title.ToString()) + "</" + "Title" + ">";

            str += "<" + "Items" + ">" + (string.IsNullOrEmpty(Items) ? string.Empty : Items.ToString()) + "</" + "Items" + ">";

            str += "<" + "ItemCount" + ">" + (string.IsNullOrEmpty(ItemCount) ? string.Empty : ItemCount.ToString()) + "</" + "ItemCount" + ">";

            return str;
        }
        /// <summary>
        /// Expects the content of the Menu element and reads back the three tags that
        /// SerializeToXML writes.
        /// </summary>
        public void DeSerializeXML(string Param)
        {
            Title = MsgTool.GetXMLTagValue(Param, "Title", "");
            Items = MsgTool.GetXMLTagValue(Param, "Items", "");
            ItemCount = MsgTool.GetXMLTagValue(Param, "ItemCount", "");
        }

    }
}
