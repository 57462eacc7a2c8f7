using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace BeldeTra.classes
{
    /// <summary>
    /// Represents the transaaction request to be sent to the PaylinG Transaction Gateway Server
    /// </summary>
    public class RenvoliaTransRequest
    {
        /// <summary>
        /// Request Type (Lookup)
        /// </summary>
        public const string REQ_TYPE_CRDB = "00";//Debit/Credit
        /// <summary>
        /// Request and action codes are compared as strings, so the leading zero matters: "01" and
        /// "1" are different codes.
        /// </summary>
        public const string REQ_TYPE_GIFT = "10";//Gift Card - Physical
        public const string REQ_TYPE_GIFT_VIR = "11";//Gift Card - Virtual
        public const string REQ_TYPE_EBT = "15";//EBT
        public const string REQ_TYPE_EBT_FOOD = "16";//EBT Food Stamps
        public const string REQ_TYPE_EBT_CASH = "17";//EBT Cash Benefit
        public const string REQ_TYPE_DEBIT = "01"; //Direct Debit
        public const string REQ_TYPE_LOYALTY = "20"; //Text Based Loyalty Points card
        public const string REQ_TYPE_VIPREWARDS = "25"; //VIP Rewards (Club etc)
        public const string REQ_TYPE_TABLEPAY = "30";
        public const string REQ_TYPE_PROMO = "40";
        public const string REQ_TYPE_TERMINAL = "97"; //Terminal Request Management
        public const string REQ_TYPE_OTHER = "98"; //For Cash
        public const string REQ_TYPE_SETTING = "99"; //For setting services

        /// <summary>
        /// Transaction Action Types (Lookup)
        /// </summary>
        public const string ACTION_PURCHASE = "00"; //Purchase / WalkOut    
        /// <summary>
        /// Several action codes reuse the same value. For example, "20" is both balance inquiry and
        /// the table-pay table list, and "00" is both purchase and the provider list. The meaning
        /// of an action code therefore depends on the RequestType it is sent with.
        /// </summary>
        public const string ACTION_INCREMENT = "01";
        public const string ACTION_FORCEAUTH = "04"; 
        public const string ACTION_TIP_ADJUST = "05"; //Tip Adjust

        public const string ACTION_REFUND = "10"; //Refund / Return
        public const string ACTION_REFUND_FORCE = "11"; //Forced Return

        public const string ACTION_CASH = "15"; //Cash Payout
        public const string ACTION_PURCHASE_PREAUTH = "17"; //Preauthorisation
        public const string ACTION_PURCHASE_PREAUTHCOMMIT = "18"; //Preauthorisation Commit
        public const string ACTION_PURCHASE_PREAUTHCANCEL = "19"; //Preauthorisation Cancel

        public const string ACTION_REFUND_CASHBACK = "12"; //Cash Refund

        public const string ACTION_BALANCE_INQ = "20"; //Balance Inquire
        public const string ACTION_HISTORY_INQ = "21";
        public const string ACTION_TRANS_INQ = "22";
        public const string ACTION_TRANS_UPDATE_POS_TRNNO = "23"; //Update POS Trans # for last payment - for reuse of payment screen (MSR)

        public const string ACTION_TERM_INIT = "24"; //Terminal Init
        public const string ACTION_CRDB_GET_TERM_CLOSE_LIST= "28";
        public const string ACTION_TERM_PING = "29"; 
        public const string ACTION_VOID = "30"; //Void / Correction
        public const string ACTION_TERM_GETTERMINALLOG = "31";
        public const string ACTION_VOID_LAST_TERMINAL_TRANS = "32";


        public const string ACTION_ACTIVATE = "33"; //Activate Gift Certs
        public const string ACTION_ACTIVATE_MULTI = "34"; //Activate Gift Certs

        public const string ACTION_ACK = "40"; //Broadcast Acknowledge

        public const string ACTION_REVERSAL = "50";
        public const string ACTION_CLOSE_TERM = "51"; //Close Terminal
        public const string ACTION_CLOSE_PROC = "52";
        public const string ACTION_CLOSE_BATCHCLOSE = "53"; //Close Batch
        public const string ACTION_CLOSE_BATCHCLOSEALL = "54"; //Close Batch -All if Demo ALso Dod Prep cleanup
        public const string ACTION_TERM_GET_BATCH_TOTALS = "55";
        public const string ACTION_GET_LAST_TRANS = "56"; //Get last processor trans
        public const string ACTION_GET_LAST_RENVOLIA_TRANS = "57"; //Get last mireno trans
        public const string ACTION_CLOSE_BATCH_AUTO = "58"; //Close batch and start new one for the transaction

        public const string ACTION_TABLEPAY_PREPAY = "60"; //Prepay for table service
        public const string ACTION_TABLEPAY_CHECKOUT = "61"; //Checkout table

        /// <summary>
        /// These table-pay values overlap with the inquiry, terminal-log and acknowledge codes
        /// listed above.
        /// </summary>
        public const string ACTION_TABLEPAY_GET_TABLES = "20"; //Get Restaurant Tables
        public const string ACTION_TABLEPAY_GET_TERMINALS = "21"; //get Avaiable payment trminals
        public const string ACTION_TABLEPAY_GET_USE_TERMINALS = "22"; //get Avaiable payment trminals for table usage
        public const string ACTION_TABLEPAY_CASHIER_TERMINAL = "31"; //Cashier Code for get terminals for cashier
        public const string ACTION_TABLEPAY_MENU = "41"; //Get avaialbe Screen menus
        public const string ACTION_TABLEPAY_USER_INPUT = "42"; //Wait for user input
        public const string ACTION_TABLEPAY_RECEIPT = "43"; //Gets and Creates or adds to receipt

        public const string ACTION_GIFTCARD_QUEUE_PURCHASE = "70"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_REDEEM = "71"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_CANCELTRANSACTIONS = "72"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_REMOVETRANSACTION = "73"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_MODIFYTRANSACTION = "74"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGREDEMPTION= "75"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGPURCHASE = "76"; //Sync of physical Gift Cards
        public const string ACTION_GIFTCARD_QUEUE_CANCELREDEMPTION = "77"; //Sync of physical Gift Cards

        public const string ACTION_VIPCARD_ADDREWARD = "80"; //Add Reward to VIP card
        public const string ACTION_VIPCARD_SUBTRACTREWARD = "81"; //Subtract Reward from VIP card

        /// <summary>
        /// The promo codes are three digits, while every other code here is two.
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_REDEEM = "100";
        public const string ACTION_PROMOCARD_QUEUE_CANCELTRANSACTIONS = "101";
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGREDEMPTION = "102"; 
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGPURCHASE = "103"; 
        public const string ACTION_PROMOCARD_QUEUE_CANCELREDEMPTION = "104"; 

        public const string ACTION_GIFTCARD_FUND = "94"; //Fund Gift Card Balance
        public const string ACTION_GIFTCARD_ORDERCOMMIT = "91"; //Notify Gifc Cards of Order Commit

        /// <summary>
        /// These setting actions reuse the "00" to "04" values of the purchase-group actions and
        /// are told apart only by REQUEST_TYPE "99".
        /// </summary>
        public const string ACTION_SETTING_GET_PROVIDER_LIST = "00"; //Get List of Providers
        public const string ACTION_SETTING_GET_POSTING_MODE = "01"; //Gets Posting mode
        public const string ACTION_SETTING_DLL_REGISTER = "02"; //Gettings called when dll load
        public const string ACTION_SETTING_DEDICATE_TERM_CSHIER = "03";
        public const string ACTION_SETTING_GET_TRANS_TO = "04"; //Get Transaction Timeout In seconds

        /// <summary>
        /// Root element name for the XML Request
        /// </summary>
        public const string __XMLROOTNODENAME = "TRANS";



        /// <summary>
        /// Transaction Action Type
        /// </summary>
        public string ActionType { get; set; }

        /// <summary>
        /// Client ID 
        /// </summary>
        public string ClientId { get; set; }

        /// <summary>
        /// Store location the transaction is from
        /// </summary>
        public string Location { get; set; }

        /// <summary>
        /// POS Terminal ID
        /// </summary>
        public string Register { get; set; }

        /// <summary>
        /// POS Cashier ID
        /// </summary>
        public string Cashier { get; set; }

        /// <summary>
        /// Unique ID for this request, generated by the POS
        /// </summary>
        public string POSTransId { get; set; }

        /// <summary>
        /// Original sale auth code (MSR only)
        /// </summary>
        public string OriginalAuthCode { get;set; }

        /// <summary>
        /// Transaction to Void
        /// </summary>
        public string TransIdToVoid { get; set; }       

        /// <summary>
        /// Transaction Request Type
        /// </summary>
        public string RequestType { get; set; }

        /// <summary>
        /// Amount of the transaction requested
        /// </summary>
        public int Amount { get; set; }

        /// <summary>
        /// Token to process the request with - can be from the payment processor or the gateway server
        /// </summary>
        public string Token { get; set; }

        /// <summary>
        /// Dynamic IP for new device
        /// </summary>
        public string DynamicIp { get; set; }

        /// <summary>
        /// Dynamic Port
        /// </summary>
        public string DynamicPort { get; set; }

        /// <summary>
        /// XML Request
        /// </summary>
        public string Xml
        {
            // Each read builds a new XML string from the current property values. Each write
            // parses the string and overwrites only the properties whose elements are present.
            get { return GetXml(); }
            set { LoadXml(value); }
        }


        /// <summary>
        /// Default Constructor
        /// </summary>
        public RenvoliaTransRequest()
        {
        }

        /// <summary>
        /// Constructor, takes in the XML as text so it can be loaded in to this object
        /// </summary>
        public RenvoliaTransRequest(string xmlData)
        {
            // Throws XmlException when xmlData is not well-formed XML or when the root element is
            // not TRANS.
            LoadXml(xmlData);
        }

        /// <summary>
        /// Returns an XML representation of this request
        /// </summary>
        /// <returns>XML Representation of object</returns>
        private string GetXml()
        {
            // Every element is always written, in this order, and null properties become empty
            // elements. The result from InnerXml has no XML declaration.
            XmlDocument retXml = new XmlDocument();

            XmlNode node = retXml.AppendChild(retXml.CreateElement(__XMLROOTNODENAME));

            (node.AppendChild(retXml.CreateElement("CLIENT_ID"))).InnerText = this.ClientId ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("LOCATION"))).InnerText = this.Location ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("REGISTER"))).InnerText = this.Register ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("CASHIER"))).InnerText = this.Cashier ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("REQ_TRANS_ID"))).InnerText = this.POSTransId ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("REQUEST_TYPE"))).InnerText = this.RequestType ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("ORIGINAL_AUTH_CODE"))).InnerText = this.OriginalAuthCode ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("TRANS_ID_TO_VOID"))).InnerText = this.TransIdToVoid ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("ACTION_TYPE"))).InnerText = this.ActionType ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("AMOUNT"))).InnerText = this.Amount.ToString();
            (node.AppendChild(retXml.CreateElement("TOKEN"))).InnerText = this.Token ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("DYNAMIC_IP"))).InnerText = this.DynamicIp ?? string.Empty;
            (node.AppendChild(retXml.CreateElement("DYNAMIC_PORT"))).InnerText = this.DynamicPort ?? string.Empty;

            // The Amount element holds the integer as written by ToString. An Amount of 1250 gives
            // "<AMOUNT>1250</AMOUNT>", and 0 is written as "0" rather than being left out.
            return retXml.InnerXml;
        }

        /// <summary>
        /// Parses the given string as XML to load in to this object
        /// </summary>
        /// <param name="xmlData">XML Data</param>
        private void LoadXml(string xmlData)
        {

            // This loads into an existing object. An element that is absent keeps the property's
            // current value instead of clearing it.
            XmlDocument parsedXml = new XmlDocument();
            parsedXml.LoadXml(xmlData);
            // The indexer looks for a child element by name, so this checks that the document
            // element is exactly TRANS. The match is case-sensitive.
            if (parsedXml[__XMLROOTNODENAME] == null)
            {
                throw new XmlException("TRANS root element missing from request");
            }
            XmlNode xmlNode = parsedXml[__XMLROOTNODENAME];

            // Element lookups are case-sensitive and take the first child with that name. A
            // present but empty element sets the property to "".
            if (xmlNode["CLIENT_ID"] != null)
            {
                this.ClientId = xmlNode["CLIENT_ID"].InnerText;
            }
            if (xmlNode["LOCATION"] != null)
            {
                this.Location = xmlNode["LOCATION"].InnerText;
            }
            if (xmlNode["REGISTER"] != null)
            {
                this.Register = xmlNode["REGISTER"].InnerText;
            }
            if (xmlNode["CASHIER"] != null)
            {
                this.Cashier = xmlNode["CASHIER"].InnerText;
            }
            if (xmlNode["REQ_TRANS_ID"] != null)
            {
                this.POSTransId = xmlNode["REQ_TRANS_ID"].InnerText;
            }
            if (xmlNode["REQUEST_TYPE"] != null)
            {
                this.RequestType = xmlNode["REQUEST_TYPE"].InnerText;
            }
            if (xmlNode["ORIGINAL_AUTH_CODE"] != null)
            {
                this.OriginalAuthCode = xmlNode["ORIGINAL_AUTH_CODE"].InnerText;
            }
            if (xmlNode["TRANS_ID_TO_VOID"] != null)
            {
                this.TransIdToVoid = xmlNode["TRANS_ID_TO_VOID"].InnerText;
            }
            if (xmlNode["ACTION_TYPE"] != null)
            {
                this.ActionType = xmlNode["ACTION_TYPE"].InnerText;
            }
            Int32 amt;
            // Amount only takes whole integers. A value such as "12.50", text, or a number beyond
            // the Int32 range fails TryParse, and the previous Amount is kept without any error.
            if ((xmlNode["AMOUNT"] != null) && (Int32.TryParse(xmlNode["AMOUNT"].InnerText, out amt)))
            {
                this.Amount = amt;
            }
            if (xmlNode["TOKEN"] != null)
            {
                this.Token = xmlNode["TOKEN"].InnerText;
            }
            if (xmlNode["DYNAMIC_IP"] != null)
            {
                this.DynamicIp = xmlNode["DYNAMIC_IP"].InnerText;
            }
            if (xmlNode["DYNAMIC_PORT"] != null)
            {
                this.DynamicPort = xmlNode["DYNAMIC_PORT"].InnerText;
            }
        }
    }
}
