// =================================================================================
// 
//	FILE :		RenvoliaTransRequest.cs
// =================================================================================

using System;
using System.Xml;

namespace BeldeTra.classes
{
    /// <summary>
    /// Request to the Renvolia process
    /// </summary>
    public class RenvoliaTransRequest
    {
        // Request Types
        /// <summary> 00 Credit/Debit </summary>
        public const string REQ_TYPE_CRDB                                       = "00";
        /// <summary> 10 Gift card </summary>
        public const string REQ_TYPE_GIFT                                       = "10";
        /// <summary> 11 Gift card virtual </summary>
        public const string REQ_TYPE_GIFT_VIR                                   = "11";
        /// <summary> 15 EBT </summary>
        public const string REQ_TYPE_EBT                                        = "15";
        /// <summary> 16 EBT food </summary>
        public const string REQ_TYPE_EBT_FOOD                                   = "16";
        /// <summary> 17 EBT cash </summary>
        public const string REQ_TYPE_EBT_CASH                                   = "17";
        /// <summary> 01 Debit type </summary>
        public const string REQ_TYPE_DEBIT                                      = "01";
        /// <summary> 20 Loyalty </summary>
        public const string REQ_TYPE_LOYALTY                                    = "20";
        /// <summary> 25 Vip Rewards </summary>
        public const string REQ_TYPE_VIPREWARDS                                 = "25";
        /// <summary> 30 Tablepay </summary>
        public const string REQ_TYPE_TABLEPAY                                   = "30";
        /// <summary> 40 Promo </summary>
        public const string REQ_TYPE_PROMO                                      = "40";
        /// <summary> 97 Terminal </summary>
        public const string REQ_TYPE_TERMINAL                                   = "97";
        /// <summary> 98 Other </summary>
        public const string REQ_TYPE_OTHER                                      = "98";
        /// <summary> 99 Setting </summary>
        public const string REQ_TYPE_SETTING                                    = "99";

        // Actions
        /// <summary> 00 - Purchase </summary>
        public const string ACTION_PURCHASE                                     = "00";
        /// <summary> 01 - Increment </summary>
        public const string ACTION_INCREMENT                                    = "01";
        /// <summary> 04 - Forced authorisation </summary>
        public const string ACTION_FORCEAUTH                                    = "04";
        /// <summary> 05 - Tip adjust </summary>
        public const string ACTION_TIP_ADJUST                                   = "05";
        /// <summary> 10 - Refund (Credit transaction) </summary>
        public const string ACTION_REFUND                                       = "10";
        /// <summary> 11 - Refund with Force authorisation </summary>
        public const string ACTION_REFUND_FORCE                                 = "11";
        /// <summary> 15 - Cash </summary>
        public const string ACTION_CASH                                         = "15";
        /// <summary> 17 - Purchase with preauthorisation </summary>
        public const string ACTION_PURCHASE_PREAUTH                             = "17";
        /// <summary> 18 - Purchase with preauthorisation commit </summary>
        public const string ACTION_PURCHASE_PREAUTHCOMMIT                       = "18";
        /// <summary> 19 - Purchase with preauthorisation cancel </summary>
        public const string ACTION_PURCHASE_PREAUTHCANCEL                       = "19";
        /// <summary> 12 - Refund/cashback </summary>
        public const string ACTION_REFUND_CASHBACK                              = "12";
        /// <summary> 20 - Balance inquiry </summary>
        public const string ACTION_BALANCE_INQ                                  = "20";
        /// <summary> 21 - Get history of the card </summary>
        public const string ACTION_HISTORY_INQ                                  = "21";
        /// <summary> 22 - Get specific transaction </summary>
        public const string ACTION_TRANS_INQ                                    = "22";
        /// <summary> 23 - Record the POS transaction number </summary>
        public const string ACTION_TRANS_UPDATE_POS_TRNNO                       = "23";
        /// <summary> 24 - terminal initialize the request </summary>
        public const string ACTION_TERM_INIT                                    = "24";
        /// <summary> 28 - Get a list of the terminals up to close </summary>
        public const string ACTION_CRDB_GET_TERM_CLOSE_LIST                     = "28";
        /// <summary> 29 - Ping the terminal only </summary>
        public const string ACTION_TERM_PING                                    = "29";
        /// <summary> 30 - Void (Reversal) </summary>
        public const string ACTION_VOID                                         = "30";
        /// <summary> 31 - Get the terminal log or status </summary>
        public const string ACTION_TERM_GETTERMINALLOG                          = "31";
        /// <summary> 32 - Void the last only if it came from this PC </summary>
        public const string ACTION_VOID_LAST_TERMINAL_TRANS                     = "32";
        /// <summary> 33 - Activate the gift card </summary>
        public const string ACTION_ACTIVATE                                     = "33";
        /// <summary> 34 - Multiple card activation (Only concord works with this) </summary>
        public const string ACTION_ACTIVATE_MULTI                               = "34";
        /// <summary> 40 - Acknolwdging that the POS has reveived the tranaction </summary>
        public const string ACTION_ACK                                          = "40";
        /// <summary> 50 - Reversal </summary>
        public const string ACTION_REVERSAL                                     = "50";
        /// <summary> 51 - Close terminal </summary>
        public const string ACTION_CLOSE_TERM                                   = "51";
        /// <summary> 52 - Close process </summary>
        public const string ACTION_CLOSE_PROC                                   = "52";
        /// <summary> 53 - Close batch close </summary>
        public const string ACTION_CLOSE_BATCHCLOSE                             = "53";
        /// <summary> 54 - Close batch but close all terminals </summary>
        public const string ACTION_CLOSE_BATCHCLOSEALL                          = "54";
        /// <summary> 55 - Close send terminal batch total </summary>
        public const string ACTION_TERM_GET_BATCH_TOTALS                        = "55";
        /// <summary> 56 - Get last transaction of terminal </summary>
        public const string ACTION_GET_LAST_TRANS                               = "56";
        /// <summary> 57 - Get last Renvolia Transaction Data </summary>
        public const string ACTION_GET_LAST_RENVOLIA_TRANS                    = "57";
        /// <summary> 58 - Close batch close without prompt </summary>
        public const string ACTION_CLOSE_BATCH_AUTO                             = "58";
        #region TablePay Actions
        /// <summary> 60 - Prepay transaction </summary>
        public const string ACTION_TABLEPAY_PREPAY                              = "60";
        /// <summary> 61 - Checkout transaction </summary>
        public const string ACTION_TABLEPAY_CHECKOUT                            = "61";

        // TablePay Queries
        /// <summary> 20 - Get all the tables </summary>
        public const string ACTION_TABLEPAY_GET_TABLES                          = "20";
        /// <summary> 21 - Get all the terminals </summary>
        public const string ACTION_TABLEPAY_GET_TERMINALS                       = "21";
        /// <summary> 22 - Get the active terminals </summary>
        public const string ACTION_TABLEPAY_GET_USE_TERMINALS                   = "22";
        /// <summary> 31 - Register the terminal to this server </summary>
        public const string ACTION_TABLEPAY_CASHIER_TERMINAL                    = "31";
        /// <summary> 41 - Get the menu of the server </summary>
        public const string ACTION_TABLEPAY_MENU                                = "41";
        /// <summary> 42 - Send an input request to the client </summary>
        public const string ACTION_TABLEPAY_USER_INPUT                          = "42";
        /// <summary> 43 - Send the receipt of the transaction to the table order client </summary>
        public const string ACTION_TABLEPAY_RECEIPT                             = "43";
        #endregion
        #region Giftcard queue Actions
        /// <summary> 70 - Add the gift card/voucher transaction to the queue </summary>
        public const string ACTION_GIFTCARD_QUEUE_PURCHASE                                      = "70";
        /// <summary> 71 - Add a redempion or a debit transaction for the card </summary>
        public const string ACTION_GIFTCARD_QUEUE_REDEEM                                        = "71";
        /// <summary> 72 - Cancel all the giftcard transaction in the queue </summary>
        public const string ACTION_GIFTCARD_QUEUE_CANCELTRANSACTIONS                            = "72";
        /// <summary> 73 - Remove the transaction from the queue </summary>
        public const string ACTION_GIFTCARD_QUEUE_REMOVETRANSACTION                             = "73";
        /// <summary> 74 - modify the transaction amount </summary>
        public const string ACTION_GIFTCARD_QUEUE_MODIFYTRANSACTION                             = "74";
        /// <summary> 75 - Query the pending transaction that is waiting to be push to the 
        ///     gift card system </summary>
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGREDEMPTION                        = "75";
        /// <summary> 76 - Query the pending transaction that is waiting to be push to the 
        ///     gift card system </summary>
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGPURCHASE                          = "76";
        /// <summary> 77 - Cancel the redemption of the card </summary>
        public const string ACTION_GIFTCARD_QUEUE_CANCELREDEMPTION                              = "77";
        #endregion
        #region VIP Action
        /// <summary> 80 - Add rewards to the VIP card </summary>
        public const string ACTION_VIPCARD_ADDREWARD                                            = "80";
        /// <summary> 81 - Subtract rewards from the VIP card </summary>
        public const string ACTION_VIPCARD_SUBTRACTREWARD                                       = "81";
        #endregion
        #region Promo Card Action
        /// <summary> 100 - Add a redempion or a debit transaction for the card </summary>
        public const string ACTION_PROMOCARD_QUEUE_REDEEM                                       = "100";
        /// <summary> 101 - Cancel all the PROMO transaction in the queue </summary>
        public const string ACTION_PROMOCARD_QUEUE_CANCELTRANSACTIONS                           = "101";
        /// <summary> 102 - Query the pending transaction that is waiting to be push to the 
        ///     gift card system </summary>
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGREDEMPTION                       = "102";
        /// <summary> 103 - Query the pending transaction that is waiting to be push to the 
        ///     gift card system </summary>
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGPURCHASE                         = "103";
        /// <summary> 104 - Cancel the redemption of the card </summary>
        public const string ACTION_PROMOCARD_QUEUE_CANCELREDEMPTION                             = "104";
        #endregion
        #region Gfit Card Offline Action
        /// <summary> 94 - Add funds to a virtual gift card </summary>
        public const string ACTION_GIFTCARD_FUND                                = "94";
        /// <summary> 91 - Offline buy commit  </summary>
        public const string ACTION_GIFTCARD_ORDERCOMMIT                         = "91";
        #endregion
        #region Setting Action
        /// <summary> 00 - Getting a list of supported providers </summary>
        public const string ACTION_SETTING_GET_PROVIDER_LIST                    = "00";
        /// <summary> 01 - Getting the posting mode of the system </summary>
        public const string ACTION_SETTING_GET_POSTING_MODE                     = "01";
        /// <summary> 02 - Register for this machine listening port </summary>
        public const string ACTION_SETTING_DLL_REGISTER                         = "02";
        /// <summary> 03 - Register for one of the dedicate terminal for this cashier </summary>
        public const string ACTION_SETTING_DEDICATE_TERM_CSHIER                 = "03";
        /// <summary> 04 - Getting the terminal timeout setting </summary>
        public const string ACTION_SETTING_GET_TRANS_TO                         = "04";
        #endregion

        // Establish REQ Xml Root Node Name
        public const string __XMLROOTNODENAME									= "TRANS";

        #region Request parameters
        /// <summary>Gets or sets the type of the action.</summary>
        /// <value>The type of the action.</value>
        public string ActionType
        {
            // Action codes overlap between request types. For example, "20" is both a balance
            // inquiry and a TablePay table list, and "00" is both a purchase and a settings
            // provider list. Always read this value together with RequestType.
            get;
            set;
        }

        /// <summary>Gets or sets the client id.</summary>
        /// <value>The client id.</value>
        public string ClientId
        {
            get;
            set;
        }

        /// <summary>Gets or sets the location.</summary>
        /// <value>The location.</value>
        public string Location
        {
            get;
            set;
        }

        /// <summary>Gets or sets the register.</summary>
        /// <value>The register.</value>
        public string Register
        {
            get;
            set;
        }

        /// <summary>Gets or sets the cashier.</summary>
        /// <value>The cashier.</value>
        public string Cashier
        {
            get;
            set;
        }

        /// <summary>Gets or sets the POS transaction id.</summary>
        /// <value>The POS transaction id.</value>
        public string POSTransId
        {
            get;
            set;
        }

        /// <summary>Gets or sets the original auth code.</summary>
        /// <value>The original auth code.</value>
        public string OriginalAuthCode
        {
            get;
            set;
        }

        /// <summary>Gets or sets the transaction id to void.</summary>
        /// <value>The transaction id to void.</value>
        public string TransIdToVoid
        {
            get;
            set;
        }

        /// <summary>Gets or sets the type of the request.</summary>
        /// <value>The type of the request.</value>
        public string RequestType
        {
            // This holds one of the request type codes and decides how ActionType is understood.
            get;
            set;
        }

        /// <summary>Gets or sets the amount.</summary>
        /// <value>The amount.</value>
        public int Amount
        {
            // The amount is a whole number, so it carries no decimal separator in the XML. An
            // unset amount is written as 0.
            get;
            set;
        }

        /// <summary>Gets or sets the token.</summary>
        /// <value>The token.</value>
        public string Token
        {
            get;
            set;
        }

        /// <summary>Gets or sets the dynamic ip.</summary>
        /// <value>The dynamic ip.</value>
        public string DynamicIp
        {
            get;
            set;
        }

        /// <summary>Gets or sets the dynamic port.</summary>
        /// <value>The dynamic port.</value>
        public string DynamicPort
        {
            get;
            set;
        }
        
        /// <summary>Gets or sets the Xml.</summary>
        /// <value>The Xml.</value>
        public string Xml
        {
            // Each read builds a new document from the current values. Each write parses the XML
            // into this same instance, so elements missing from the new XML keep their earlier
            // values.
            get { return GetXml(); }
            set { LoadXml(value); }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="RenvoliaTransRequest"/> class.
        /// </summary>
        public RenvoliaTransRequest()
        {}

        /// <summary>
        /// Initializes a new instance of the <see cref="RenvoliaTransRequest"/> class.
        /// </summary>
        /// <param name="xmlData">The XML data.</param>
        public RenvoliaTransRequest(string xmlData)
        {
            // Malformed XML or a missing TRANS root throws from the constructor, so no partly
            // loaded instance is returned.
            LoadXml(xmlData);
        }
        #endregion

        // =============================================================================
        #region Get/Set Internal Functions

        private string GetXml()
        {
            // Every element is always written, even for unset values, so the reader on the other
            // side can rely on all thirteen elements being present.
            XmlDocument xDoc;
            XmlNode newNode;

            xDoc = new XmlDocument();
            // The root name must match the one LoadXml checks, or a request written here cannot be
            // read back.
            newNode = xDoc.AppendChild(xDoc.CreateElement(__XMLROOTNODENAME));
            // Null strings are written as empty elements, so loading the result back gives empty
            // strings, not null.
            newNode.AppendChild(xDoc.CreateElement("CLIENT_ID")).InnerText = this.ClientId ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("LOCATION")).InnerText = this.Location ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("REGISTER")).InnerText = this.Register ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("CASHIER")).InnerText = this.Cashier ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("REQ_TRANS_ID")).InnerText = this.POSTransId ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("REQUEST_TYPE")).InnerText = this.RequestType ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("ORIGINAL_AUTH_CODE")).InnerText = this.OriginalAuthCode ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("TRANS_ID_TO_VOID")).InnerText = this.TransIdToVoid ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("ACTION_TYPE")).InnerText = this.ActionType ?? string.Empty;
            // Amount uses the current culture's integer formatting.
            newNode.AppendChild(xDoc.CreateElement("AMOUNT")).InnerText = this.Amount.ToString();
            newNode.AppendChild(xDoc.CreateElement("TOKEN")).InnerText = this.Token ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("DYNAMIC_IP")).InnerText = this.DynamicIp ?? string.Empty;
            newNode.AppendChild(xDoc.CreateElement("DYNAMIC_PORT")).InnerText = this.DynamicPort ?? string.Empty;
            
            // Return the XML data
            return xDoc.InnerXml;
        }

        /// <summary>
        /// Reads a TRANS document into this instance. Only the elements that are present overwrite
        /// properties; absent ones leave the current values unchanged.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            XmlDocument xDoc;
            XmlNode newNode;
            int i;

            xDoc = new XmlDocument();
            // With no resolver, external DTDs and entities are not fetched while the text is
            // parsed.
            xDoc.XmlResolver = null;
            // Text that is not well-formed XML throws XmlException here, before any property is
            // changed.
            xDoc.LoadXml(xmlData);

            // Validate the file
            if(xDoc[__XMLROOTNODENAME] == null)
                throw new XmlException("TRANS root element missing from request");

            // The indexer returns the first child element named TRANS. The check just above
            // guarantees it is not null here.
            newNode = xDoc[__XMLROOTNODENAME];

            // Retrieve the data
            if(newNode["CLIENT_ID"] != null)
                this.ClientId = newNode["CLIENT_ID"].InnerText;
            // Each element is optional; a missing element is skipped, not cleared.
            if(newNode["LOCATION"] != null)
                this.Location = newNode["LOCATION"].InnerText;
            if(newNode["REGISTER"] != null)
                this.Register = newNode["REGISTER"].InnerText;
            if(newNode["CASHIER"] != null)
                this.Cashier = newNode["CASHIER"].InnerText;
            if(newNode["REQ_TRANS_ID"] != null)
                this.POSTransId = newNode["REQ_TRANS_ID"].InnerText;
            if(newNode["REQUEST_TYPE"] != null)
                this.RequestType = newNode["REQUEST_TYPE"].InnerText;
            if(newNode["ORIGINAL_AUTH_CODE"] != null)
                this.OriginalAuthCode = newNode["ORIGINAL_AUTH_CODE"].InnerText;
            if(newNode["TRANS_ID_TO_VOID"] != null)
                this.TransIdToVoid = newNode["TRANS_ID_TO_VOID"].InnerText;
            if(newNode["ACTION_TYPE"] != null)
                this.ActionType = newNode["ACTION_TYPE"].InnerText;
            // An AMOUNT that does not parse as an integer is ignored, and the previous amount
            // stays. For example, "1250" loads as 1250, while "12.50" or an empty element leaves
            // Amount unchanged.
            if(newNode["AMOUNT"] != null)
                if(int.TryParse(newNode["AMOUNT"].InnerText, out i))
                    this.Amount = i;
            if(newNode["TOKEN"] != null)
                this.Token = newNode["TOKEN"].InnerText;
            // The dynamic IP and port are kept as raw strings, so no address or range check
            // happens here.
            if(newNode["DYNAMIC_IP"] != null)
                this.DynamicIp = newNode["DYNAMIC_IP"].InnerText;
            if(newNode["DYNAMIC_PORT"] != null)
                this.DynamicPort = newNode["DYNAMIC_PORT"].InnerText;
        }
        #endregion
    }
}
