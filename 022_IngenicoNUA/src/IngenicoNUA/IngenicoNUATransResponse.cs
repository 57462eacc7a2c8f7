/*
 * Describes a transaction reply as two Event properties plus string constants for event names,
 * card entry modes and card types. IsSuccess reads only the status string under @event.resource
 * and parses it into STATUSES by member name. It then reports whether that status falls in the
 * group treated as success. The response property plays no part in that check.
 */
using System;

using IngenicoNUA.classes;
using ZenbeVia;
using PayLTool;
using Newtonsoft.Json;


namespace IngenicoNUA
{
    internal class IngenicoNUATransResponse
    {

        /// <summary>
        /// The @ prefix lets the C# keyword event serve as the property name; this is the Event
        /// that IsSuccess inspects.
        /// </summary>
        public Event @event { get; set; }

        public Event response { get; set; }

        public const string EVENT_SUSPENDING_ENTER_LAST_4_DIGITS = "enter_last_4_digits";
        public const string EVENT_SUSPENDING_UPDATE_PURCHASE_CARD_DATA = "update_purchase_card_data";
        public const string EVENT_SUSPENDING_UPDATE_TRANSACTION_QUAL_DATA = "update_transaction_qual_data";
        public const string EVENT_SUSPENDING_MERCHANT_DECISION = "merchant_decision";
        public const string EVENT_SUSPENDING_ENTER_MOTO_DATA = "enter_moto_data";
        public const string EVENT_INFO_PRINT_RECEIPT = "print_receipt";
        public const string EVENT_INFO_NON_FATAL_ERROR = "non_fatal_error_info";
        public const string EVENT_FINAL_ERROR = "error";
        public const string EVENT_FINAL_COMPLETED = "completed";
        public const string EVENT_RESUME = "resume";

        public const string CARD_ENTRY_MODE_MANUAL = "MANUAL";
        public const string CARD_ENTRY_MODE_INSERT = "INSERT";
        public const string CARD_ENTRY_MODE_SWIPE = "SWIPE";
        public const string CARD_ENTRY_MODE_CLESS_EMV = "CLESS_EMV";
        public const string CARD_ENTRY_MODE_CLESS_MSD = "CLESS_MSD";
        public const string CARD_ENTRY_MODE_FALLBACK_SWIPE = "FALLBACK/SWIPE";
        public const string CARD_ENTRY_MODE_FALLBACK_MANUAL = "FALLBACK/MANUAL";

        public const string CARD_TYPE_VISA = "VISA";
        public const string CARD_TYPE_MASTERCARD = "MASTERCARD";
        public const string CARD_TYPE_UNIONPAY = "UNIONPAY";
        public const string CARD_TYPE_JCB = "JCB";
        public const string CARD_TYPE_AMEX = "AMEX";
        public const string CARD_TYPE_DISCOVER = "DISCOVER";
        public const string CARD_TYPE_DEBIT = "DEBIT";
        public const string CARD_TYPE_EBT = "EBT";
        public const string CARD_TYPE_PURE = "PURE";
        public const string CARD_TYPE_MIR = "MIR";
        public const string CARD_TYPE_RUPAY = "RUPAY";
        public const string CARD_TYPE_NSICC = "NSICC";
        public const string CARD_TYPE_CARNET = "CARNET";

        public enum CARDENTRYMODES
        {
            SWIPE = 0,
            INSERT = 1,
            CLESS_EMV = 2,
            MANUAL = 3
        }

        /// <summary>
        /// Member names must match the status strings exactly, because GetIsSuccess calls
        /// Enum.Parse without ignoreCase, so "Approved" would not match approved.
        /// </summary>
        public enum STATUSES
        {
            approved,
            partially_approved,
            completed,
            decline_by_host_or_card,
            communication_error,
            cancelled_by_user,
            timeout_on_user_input,
            function_not_completed,
            batch_empty,
            declined_by_merchant,
            transaction_record_not_found,
            invalid_ecr_parameter,
            battery_low,
            cash_drawer_success,
            cash_drawer_failed,
            init,
            progress,
            last_message_not_available,
            error
        }

        public bool IsSuccess
        {
            get { return GetIsSuccess(); }
        }

        private bool GetIsSuccess()
        {
            bool retVal = false;
            // Any null link in the chain @event, resource, status leaves the result false without
            // parsing.
            if (@event != null
                 && @event.resource != null
                 && @event.resource.status != null)
            {
                // A status string that names no STATUSES member makes Enum.Parse throw
                // ArgumentException, which propagates out of IsSuccess; a numeric string also
                // parses, so "0" becomes approved.
                switch ((STATUSES)Enum.Parse(typeof(STATUSES), @event.resource.status))
                {
                    case STATUSES.approved:
                    case STATUSES.partially_approved:
                    case STATUSES.completed:
                    case STATUSES.batch_empty:
                    case STATUSES.cash_drawer_success:
                    // init and progress also count as success, so a true result does not by itself
                    // mean the transaction has finished.
                    case STATUSES.init:
                    case STATUSES.progress:
                        retVal = true;
                        break;
                    case STATUSES.decline_by_host_or_card:
                    case STATUSES.cancelled_by_user:
                    case STATUSES.timeout_on_user_input:
                    case STATUSES.function_not_completed:
                    case STATUSES.declined_by_merchant:
                    case STATUSES.invalid_ecr_parameter:
                    case STATUSES.battery_low:
                    case STATUSES.cash_drawer_failed:
                    case STATUSES.last_message_not_available:
                    // The listed failure statuses, and any status not named in the switch such as
                    // communication_error, transaction_record_not_found or error, land here and
                    // leave the result false.
                    default:
                        break;
                }
            }

            return retVal;
        }
    }
}
