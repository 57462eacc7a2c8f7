/*
 * Collects the fields of one transaction request and renders them as a flat TRANS XML string
 * through the read-only Xml property. Two lookup methods translate the request and action enums to
 * two-digit codes. The other fields are placed as text between fixed tags. Both enums start as
 * UNDEFINED, so each must be set before Xml is read.
 */
using System;

namespace Galvatro.POS.Plugin.Renvolia
{
    internal class RenvoliaTransRequest
    {
        public enum ACTIONTYPES
        {
            UNDEFINED,
            PURCHASE,
            REFUND,
            VOID,
            PREAUTH,
            PREAUTHCOMPLETE,
            TIPADJUST,
            GIFTCARD_ACTIVATE,
            TERMINAL_BATCHCLOSE,
            ACK
        }

        public enum REQUESTTYPES
        {
            UNDEFINED,
            CREDIT,
            GIFTCARD,
            EBT,
            LOYALTY,
            EBT_FOOD,
            EBT_CASH
        }

        public bool IsRefundMode { get; set; }

        public REQUESTTYPES RequestType { get; set; }
        public ACTIONTYPES ActionType { get; set; }

        public string ReqTransId { get; set; }
        public int Amount { get; set; }
        public string Location { get; set; }
        public string Register { get; set; }
        public string Cashier { get; set; }

        public string CardType { get; set; }

        /// <summary>
        /// Maps ActionType to its code; UNDEFINED or any unlisted value throws
        /// ArgumentOutOfRangeException, which surfaces when Xml is read.
        /// </summary>
        private string GetActionType()
        {
            switch (ActionType)
            {
                case ACTIONTYPES.GIFTCARD_ACTIVATE:
                    return "90";

                case ACTIONTYPES.PREAUTH:
                    return "17";

                case ACTIONTYPES.PREAUTHCOMPLETE:
                    return "18";

                case ACTIONTYPES.PURCHASE:
                    return "00";

                case ACTIONTYPES.REFUND:
                    return "10";

                case ACTIONTYPES.VOID:
                    return "30";

                case ACTIONTYPES.TERMINAL_BATCHCLOSE:
                    return "51";

                case ACTIONTYPES.ACK:
                    return "40";

                case ACTIONTYPES.TIPADJUST:
                    return "05";

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Maps RequestType the same way; UNDEFINED throws ArgumentOutOfRangeException.
        /// </summary>
        private string GetRequestType()
        {
            switch (RequestType)
            {
                    case REQUESTTYPES.CREDIT:
                    return "00";

                    case REQUESTTYPES.GIFTCARD:
                    return "10";

                    case REQUESTTYPES.EBT:
                    return "15";

                    case REQUESTTYPES.EBT_FOOD:
                    return "16";

                    case REQUESTTYPES.EBT_CASH:
                    return "17";
                    
                    case REQUESTTYPES.LOYALTY:
                    return "30";

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// The string is built anew on each read, so later changes to the properties appear in it.
        /// </summary>
        public string Xml
        {
            get { return GetXml(); }
        }

        public RenvoliaTransRequest()
        {
            RequestType = REQUESTTYPES.UNDEFINED;
            ActionType = ACTIONTYPES.UNDEFINED;
            ReqTransId = string.Empty;
            Amount = 0;
            Location = string.Empty;
            Register = string.Empty;
            Cashier = string.Empty;
            // CardType is the only text field with a non-empty default, so the CARDTYPE element
            // has text unless it is reassigned.
            CardType = "Card";
        }

        private string GetXml()
        {
            // Field values are inserted exactly as set, in a fixed order: request type, action
            // type, transaction id, amount, location, register, cashier, card type. Amount is
            // written as the plain decimal digits of the integer.
            return "<TRANS><REQUEST_TYPE>" + GetRequestType() + "</REQUEST_TYPE><ACTION_TYPE>" + GetActionType() + "</ACTION_TYPE><REQ_TRANS_ID>" + ReqTransId + "</REQ_TRANS_ID><AMOUNT>" + Amount.ToString() + "</AMOUNT><LOCATION>" + Location + "</LOCATION><REGISTER>" + Register + "</REGISTER><CASHIER>" + Cashier + "</CASHIER><CARDTYPE>" + CardType + "</CARDTYPE></TRANS>";
        }
    }
}
