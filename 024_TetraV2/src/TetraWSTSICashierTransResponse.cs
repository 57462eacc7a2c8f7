/*
 * Wraps a terminal event and turns its status strings into two flags. IsSuccess reads the status
 * of the first entry in the event's results, while IsTerminalError reads the status on the
 * resource itself. Because the two flags are computed independently, both can be true or both
 * false. Each one parses its string against the STATUSES names and yields false when any step of
 * the path is null or the name is not recognised.
 */
using Newtonsoft.Json;
using System;

namespace TetraV2
{
    internal class TetraWSTSICashierTransResponse
    {
        #region Enums
        public enum CARDENTRYMODES
        {
            magnetic_strip,
            insert,
            tap,
            manual_entry,
            chip_fallback_to_swipe,
            chip_fallback_to_manual,
            card_not_present_manual
        }
        public enum CARDTYPES
        {
            debit,
            visa,
            mastercard,
            amex,
            dinerclub,
            discover,
            jcb,
            unionpay,
            other_credit,
            gift,
            cash,
            ebt_food_stamp,
            ebt_cash_benifit,
            paypal
        }
        /// <summary>
        /// Member names must match the status text exactly, because the parsing below compares
        /// names case-sensitively, so "Approved" would not parse.
        /// </summary>
        public enum STATUSES
        {
            approved,
            batch_empty,
            battery_low,
            cancelled_by_user,
            cash_drawer_failed,
            cash_drawer_success,
            communication_error,
            completed,
            decline_by_host_or_card,
            declined_by_merchant,
            error,
            function_not_completed,
            init,
            invalid_ecr_parameter,
            last_message_not_available,
            partially_approved,
            progress,
            terminal_not_available,
            timeout_on_user_input,
            transaction_record_not_found
        }
        #endregion Enums

        #region Properties
        /// <summary>
        /// The verbatim @ lets the property be named event, which is a C# keyword.
        /// </summary>
        public classes.Event @event { get; set; }
        public bool IsSuccess
        {
            get
            {
                return this.GetIsSuccess();
            }
        }
        public bool IsTerminalError
        {
            get
            {
                return this.GetIsTerminalError();
            }
        }
        #endregion Properties

        #region Methods
        private bool GetIsSuccess()
        {
            // A null event, resource or results, or an empty results list, counts as not
            // successful. Only results[0] is examined, so later results never affect the flag.
            if (this.@event == null || this.@event.Resource == null || this.@event.Resource.results == null || this.@event.Resource.results.Count == 0)
            {
                return false;
            }

            // Enum.TryParse is case-sensitive here; a missing status or one not in STATUSES
            // returns false.
            STATUSES status;
            if (!Enum.TryParse(this.@event.Resource.results[0].status, out status))
            {
                return false;
            }
            // Enum.TryParse also accepts numeric text, so "0" parses as approved and returns true,
            // while "99" parses but matches no case and reaches the final false.
            switch (status)
            {
                case STATUSES.approved:
                case STATUSES.batch_empty:
                case STATUSES.cash_drawer_success:
                case STATUSES.completed:
                case STATUSES.init:
                case STATUSES.partially_approved:
                case STATUSES.progress: return true;

                case STATUSES.battery_low:
                case STATUSES.cash_drawer_failed:
                case STATUSES.communication_error:
                case STATUSES.decline_by_host_or_card:
                case STATUSES.error:
                case STATUSES.function_not_completed:
                case STATUSES.invalid_ecr_parameter:
                case STATUSES.last_message_not_available:
                case STATUSES.terminal_not_available:
                case STATUSES.transaction_record_not_found: return false;
            }

            // cancelled_by_user, declined_by_merchant and timeout_on_user_input appear in neither
            // list above, so they end here as false.
            return false;
        }
        private bool GetIsTerminalError()
        {
            // Only the resource-level status is read and results are ignored, so an approved first
            // result does not clear a resource status of "error".
            if (this.@event == null || this.@event.Resource == null || this.@event.Resource.status == null)
            {
                return false;
            }

            // Any status string outside STATUSES returns false.
            STATUSES status;
            if (!Enum.TryParse(this.@event.Resource.status, out status))
            {
                return false;
            }
            switch (status)
            {
                case STATUSES.communication_error:
                case STATUSES.error:
                case STATUSES.function_not_completed:
                case STATUSES.invalid_ecr_parameter:
                case STATUSES.terminal_not_available: return true;

                case STATUSES.approved:
                case STATUSES.battery_low:
                case STATUSES.cancelled_by_user:
                case STATUSES.cash_drawer_failed:
                case STATUSES.cash_drawer_success:
                case STATUSES.completed:
                case STATUSES.declined_by_merchant:
                case STATUSES.init:
                case STATUSES.last_message_not_available:
                case STATUSES.progress:
                case STATUSES.timeout_on_user_input:
                case STATUSES.transaction_record_not_found: return false;
            }

            // The unlisted statuses batch_empty, decline_by_host_or_card and partially_approved
            // arrive here, so none of them counts as a terminal error.
            return false;
        }
        #endregion Methods
    }
}
