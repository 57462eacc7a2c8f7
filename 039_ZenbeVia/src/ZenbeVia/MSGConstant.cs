using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenbeVia
{
    /// <summary>
    /// Message Constant values
    /// 
    /// </summary>
    public class MSGConstant
    {
        #region Start / End char
        /// <summary>
        /// Set Message start indicator for Request and Response
        /// </summary>
        public const char MSG_START_INDICATOR = (char)2; //Start Of Text
        /// <summary>
        /// Set Message end indicator for Request and Response
        /// </summary>
        public const char MSG_END_INDICATOR = (char)3; //End Of Text
        #endregion

        #region Action
        #region Purchase
        #region Normal Purchase
        /// <summary>
        /// Purchase without Additional Amount
        /// </summary>
        public const string ACTION_PURCHASE = "00";
        /// <summary>
        /// Refund with cash back
        /// </summary>
        public const string ACTION_REFUND_CASHBACK = "12";
        /// <summary>
        /// Card Cash (Debit & Prepaid)
        /// </summary>
        public const string ACTION_CASH = "15";
        /// <summary>
        /// This is a credit card function that verifies whether a card account is valid for transaction and puts a maximum dollar amount onhold. 
        /// </summary>
        public const string ACTION_PURCHASE_PREAUTH = "17";
        /// <summary>
        /// This is a credit card function that completes a purchase after the preauthorization request has been approved.
        /// </summary>
        public const string ACTION_PURCHASE_PREAUTHCOMMIT = "18";
        /// <summary>
        /// This is a credit card function that cancels a valid preauthorization request.
        /// </summary>
        public const string ACTION_PURCHASE_PREAUTHCANCEL = "19";
        /// <summary>
        /// Add an additional amount on a previously approved purchase transaction or preauthorization completion.
        /// </summary>
        public const string ACTION_INCREMENT = "01";
        /// <summary>
        /// This is a credit card function that verifies the availability of the card holder’s line of credit, authorizes a purchase for that amount and completes the authorization.
        /// </summary>
        public const string ACTION_FORCEAUTH = "04";

        /// <summary>
        /// Add Tip amount
        /// </summary> 
        public const string ACTION_TIP_ADJUST = "05";
        /// <summary>
        /// Add the amount that should be refunded
        /// </summary>
        public const string ACTION_REFUND = "10";
        /// <summary>
        /// Forced refund
        /// </summary>
        public const string ACTION_REFUND_FORCE = "11";
        /// <summary>
        /// Tokenization is data protection solution that returns a Token that you may use later to complete a de-tokenized transaction.
        /// You do not need a token to complete a sale but can use it where elsewhere
        /// </summary>
        public const string ACTION_TOKENIZE = "09";
        #endregion

        #region POS Inquiry
        /// <summary>
        /// Querying card balance
        /// </summary>
        public const string ACTION_BALANCE_INQ = "20";
        /// <summary>
        /// Sending a request to look at all EBT /(Debit)/Gift Card transactions processed on the terminal
        /// </summary>
        public const string ACTION_HISTORY_INQ = "21";
        /// <summary>
        /// Sending a request to look for a particular transaction by clerk's transaction number only
        /// </summary>
        public const string ACTION_TRANS_INQ = "22";
        /// <summary>
        /// Add the POS transaction no to the last transaction
        /// </summary>
        public const string ACTION_TRANS_UPDATE_POS_TRNNO = "23";
        #endregion

        #region Terminal Function
        /// <summary>
        /// Configure MSG virtual terminal by using the Client ID, Client Password, Register ID(Terminal Number) and Location ID (Store Number) previously assigned to your store
        /// </summary>
        public const string ACTION_TERM_INIT = "24";
        /// <summary>
        /// Get the list of terminals to close
        /// </summary>
        public const string ACTION_CRDB_GET_TERM_CLOSE_LIST = "28";
        /// <summary>
        /// Ping the terminal
        /// </summary>
        public const string ACTION_TERM_PING = "29";
        /// <summary>
        /// Return the main log file as a text response
        /// </summary>
        public const string ACTION_TERM_GETTERMINALLOG = "31";
        /// <summary>
        /// ActionTVoid Transaction Voiding
        /// </summary>         
        public const string ACTION_VOID = "30";
        /// <summary>
        /// Reversal to remove the previously authorized transaction off the card holders account
        /// </summary>
        public const string ACTION_REVERSAL = "50";
        /// <summary>
        /// Do the acknowledgment of previous transaction
        /// </summary>
        public const string ACTION_ACK = "40";
        /// <summary>
        /// Sending a request to retrieve batch totals
        /// </summary>
        public const string ACTION_TERM_GET_BATCH_TOTALS = "55";
        #endregion

        #region Closing
        /// <summary>
        /// Sending a request to close Terminal after advice mode.
        /// Terminal is closed successfully when all transaction is batch closed. In the case does not all batch closed, then clean transaction log also require
        /// </summary>
        public const string ACTION_CLOSE_TERM = "51";
        /// <summary>
        /// Sending request to complete our current batch and roll the day 
        /// </summary>
        public const string ACTION_CLOSE_PROC = "52";
        /// <summary>
        /// Sending request to close the batch and calculate batch totals only for a specific transaction, but remain in advice mode. 
        /// </summary>
        public const string ACTION_CLOSE_BATCHCLOSE = "53";
        /// <summary>
        /// Sending a request to close batch for all type of card stored and calculate batch totals  for all transactions, but remain in advice mode.
        /// </summary>
        public const string ACTION_CLOSE_BATCHCLOSEALL = "54";
        #endregion

        #region Activation
        /// <summary>
        /// Returns a list of restricted Activation RangeLow and RangeHigh card number of 10 digits and available balance values
        /// </summary>
        public const string ACTION_ACTIVATE_MULTI = "34";
        /// <summary>
        /// Returns a list of restricted Activation RangeLow and RangeHigh card number of 10 digits and  available balance values.
        /// </summary> 
        public const string ACTION_ACTIVATE = "33";
        /// <summary>
        /// Will request the processor to query the connected host upon sending void command, to ensure that void command is aborted when auth has already been voided.
        /// </summary>
        public const string ACTION_VOID_LAST_TERMINAL_TRANS = "32";
        #endregion
        #endregion

        #region Promotion Card
        /// <summary>
        /// Cancel the current unsettled redemption 
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_CANCELREDEMPTION = "104";
        /// <summary>
        /// Cancel all local unsettled redemption 
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_CANCELTRANSACTIONS = "101";
        /// <summary>
        /// Query the local unsettled redemption 
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGREDEMPTION = "102";
        /// <summary>
        /// Query the local unsettled purchase 
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_QUERYPENDINGPURCHASE = "103";
        /// <summary>
        /// Redeem the amount 
        /// </summary>
        public const string ACTION_PROMOCARD_QUEUE_REDEEM = "100";
        #endregion

        #region VIP Card
        /// <summary>
        /// Subtract the VIP reward from the card amount based on the reward percentage
        /// </summary>
        public const string ACTION_VIPCARD_SUBTRACTREWARD = "81";
        /// <summary>
        /// Add the VIP reward into the card amount based on the reward percentage
        /// </summary>
        public const string ACTION_VIPCARD_ADDREWARD = "80";
        #endregion

        #region Gift Card

        #region Gift Queue
        /// <summary>
        /// Cancel the current unsettled redemption 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_CANCELREDEMPTION = "77";
        /// <summary>
        /// Query the local unsettled purchase 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGPURCHASE = "76";
        /// <summary>
        /// Query the local  unsettled redemption 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_QUERYPENDINGREDEMPTION = "75";
        /// <summary>
        /// Modify the unsettled transaction 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_MODIFYTRANSACTION = "74";
        /// <summary>
        /// Remove the unsettled transaction 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_REMOVETRANSACTION = "73";
        /// <summary>
        /// Cancel all local unsettled redemption 
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_CANCELTRANSACTIONS = "72";
        /// <summary>
        /// Purchase
        /// </summary> 
        public const string ACTION_GIFTCARD_QUEUE_PURCHASE = "70";
        /// <summary>
        /// Redeem
        /// </summary>
        public const string ACTION_GIFTCARD_QUEUE_REDEEM = "71";
        #endregion

        #region Optional
        /// <summary>
        /// Check the gift account number
        /// </summary>
        public const string ACTION_GIFTCARD_PARSECARD = "85";
        /// <summary>
        /// Order a virtual gift card 
        /// </summary>
        public const string ACTION_GIFTCARD_ORDER = "90";
        /// <summary>
        /// Complete the gift card order
        /// </summary>
        public const string ACTION_GIFTCARD_ORDERCOMMIT = "91";
        #endregion
        #endregion

        #region Table Pay

        /// <summary>
        /// Get Tables and Table Status
        /// </summary>
        public const string ACTION_TABLEPAY_GET_TABLES = "20";
        /// <summary>
        /// Get Terminal List - Terminals with Send Output enabled in Terminal setting
        /// </summary>
        public const string ACTION_TABLEPAY_GET_TERMINALS = "21";
        /// <summary>
        /// Get All Terminals and Use Terminals - For future features
        /// </summary>
        public const string ACTION_TABLEPAY_GET_USE_TERMINALS = "22";
        /// <summary>
        /// Cashier Terminal Authentication
        /// </summary>
        public const string ACTION_TABLEPAY_CASHIER_TERMINAL = "31";
        /// <summary>
        /// ZenbeVia will return an XML Response with an MIME type of Menu
        /// </summary>
        public const string ACTION_TABLEPAY_MENU = "41";
        /// <summary>
        /// ZenbeVia will return an XML Response with an MIME type of Text Input
        /// </summary>
        public const string ACTION_TABLEPAY_USER_INPUT = "42";
        /// <summary>
        /// To Get Receipt - Optional if the information is not fully supplied via normal response.
        /// </summary>
        public const string ACTION_TABLEPAY_RECEIPT = "43";
        /// <summary>
        /// Checkout a table or receipt and case should not apply the payment based on the amount give by table pay user. e.g. The received amount is more the bill amount.
        /// </summary>
        public const string ACTION_TABLEPAY_CHECKOUT = "61";
        /// <summary>
        /// Cashier UI terminal will prompt for input from Tablepay UI terminal.
        /// </summary>
        public const string ACTION_TABLEPAY_PREPAY = "60";
        #endregion

        #region Setting
        /// <summary>
        /// Get list of payment provider
        /// </summary>
        public const string ACTION_SETTING_GET_PROVIDER_LIST = "00";
        /// <summary>
        /// Get Posting mode for ZenbeVia
        /// </summary>
        public const string ACTION_SETTING_GET_POSTING_MODE = "01";
        /// <summary>
        /// Register DLL
        /// </summary>
        public const string ACTION_SETTING_DLL_REGISTER = "02";
        /// <summary>
        /// Assign a terminal to a cashier and a client
        /// </summary>
        public const string ACTION_SETTING_DEDICATE_TERM_CSHIER = "03";
        /// <summary>
        /// Get transaction time out from ZenbeVia setting
        /// </summary>
        public const string ACTION_SETTING_GET_TRANS_TO = "04";
        #endregion

        #region Other Call
        /// <summary>
        /// Send a request to close the terminal after normal mode 
        /// </summary>
        public const string ACTION_CLOSE_BATCH_AUTO = "58";
        /// <summary>
        /// Sending a request to return only the transaction number, authorization code, and amount of the last transaction completed on the terminal
        /// </summary>
        public const string ACTION_GET_LAST_TRANS = "56";
        /// <summary>
        /// Sending a request to return only the transaction number, authorization code, amount, and ProviderTransID of the last transaction from ZenbeVia database corresponding to the Register ID and Location ID provided
        /// </summary>
        public const string ACTION_GET_LAST_RENVOLIA_TRANS = "57";
        #endregion
        #endregion

        #region EMV Constant
        /// <summary>
        /// No cardholder verification required
        /// </summary>
        public const string CVMRESULT_NOCVMREQUIRED = "0";
        /// <summary>
        /// Pin Number when transaction is using EMV Card with Contact or Contactless method
        /// </summary>
        public const string CVMRESULT_PIN = "1";
        /// <summary>
        /// Signature when transaction is using EMV Card with Contact or Contactless method
        /// </summary>
        public const string CVMRESULT_SIGNATURE = "2";
        /// <summary>
        /// Both Signature and Pin Number when transaction is using EMV Card with Contact or Contactless method
        /// </summary>
        public const string CVMRESULT_PINSIGNATURE = "3";
        #endregion

        #region EBT
        #region EBT Type
        /// <summary>
        /// No EBT Service
        /// </summary>
        public const string EBT_TYPE_NONE = "0";
        /// <summary>
        /// EBT Service - EBT - Cash
        /// </summary>
        public const string EBT_TYPE_EBT_CASH = "3";
        /// <summary>
        /// EBT Service - EBT - Food
        /// </summary>
        public const string EBT_TYPE_EBT = "1";
        /// <summary>
        /// EBT Service - EBT - Cash and EBT - Food
        /// </summary>
        public const string EBT_TYPE_EBT_FOOD = "2";
        #endregion

        #region Request Type
        /// <summary>
        /// Gift Card and Loyalty Virtual - These transaction are handled by ZenbeVia side only (e.g. Query Balance)
        /// </summary>
        public const string REQ_TYPE_GIFT_VIR = "11";
        /// <summary>
        /// Gift Card - Gift card transaction
        /// </summary>
        public const string REQ_TYPE_GIFT = "10";
        /// <summary>
        /// Credit and Debit Card - Normal MSG Transaction Request
        /// </summary>
        public const string REQ_TYPE_CRDB = "00";
        /// <summary>
        /// EBT - EBT Non-Food (Allow Debit)
        /// </summary>
        public const string REQ_TYPE_EBT_CASH = "17";
        /// <summary>
        /// EBT - EBT-Food
        /// </summary>
        public const string REQ_TYPE_EBT_FOOD = "16";
        /// <summary>
        /// EBT - EBT Food and EBT Non-Food
        /// </summary>
        public const string REQ_TYPE_EBT = "15";
        /// <summary>
        /// Loyalty Card Transaction
        /// </summary>
        public const string REQ_TYPE_LOYALTY = "20";
        /// <summary>
        /// VIP Reward 
        /// </summary>
        public const string REQ_TYPE_VIPREWARDS = "25";
        /// <summary>
        /// Promotion Card Reward
        /// </summary>
        public const string REQ_TYPE_PROMO = "40";
        /// <summary>
        /// Table Pay Transaction
        /// </summary>
        public const string REQ_TYPE_TABLEPAY = "30";
        /// <summary>
        /// Zenbevia/POS Setting Transaction
        /// </summary>
        public const string REQ_TYPE_SETTING = "99";
        /// <summary>
        /// Others Call
        /// </summary>
        public const string REQ_TYPE_OTHER = "98";
        /// <summary>
        /// Tablepay(UI Terminal) Setting Transaction
        /// </summary>
        public const string REQ_TYPE_TERMINAL = "97";
        #endregion
        #endregion

        #region Response Event
        /// <summary>
        /// Response acknowledgment result - Done
        /// </summary> 
        public const int ACK_DONE = 1;
        /// <summary>
        /// Response acknowledgment result - Not Done
        /// </summary>
        public const int ACK_NOT_DONE = 0;
        /// <summary>
        /// Response acknowledgment result - Done - Transaction has cancelled
        /// </summary>
        public const int ACK_CANCELLED = 6;
        /// <summary>
        /// Response acknowledgment result - Done - User has pressed the void button 
        /// </summary>
        public const int ACK_USER_VOIDED = 2;
        /// <summary>
        /// Response acknowledgment result - Void Success - Auto Auth
        /// </summary>
        public const int ACK_AUTO_VOID_DONE = 3;
        /// <summary>
        /// Response acknowledgment result - Void Success - Normal transaction
        /// </summary>
        public const int ACK_VOID_REVERSAL_DONE = 5;
        /// <summary>
        /// Response acknowledgment result - Void - Show Authorized
        /// </summary>
        public const int ACK_VOID_TO_BE_REVERSE = 4;
        #endregion

    }
}
