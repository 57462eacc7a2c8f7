/*
 * Holds the outgoing transaction Event together with the transaction endpoint path and the
 * currency, tender-type and transaction-type enums. Program picks a CURRENCIES value from its
 * countrycode launch setting.
 */
using IngenicoNUA.classes;
using ZenbeVia;
using PayLTool;
using Newtonsoft.Json;

namespace IngenicoNUA
{
    // ReSharper disable IdentifierTypo, InconsistentNaming
    internal class IngenicoNUATransRequest
    {

        public Event request { get; set; } = new Event();

        public const string TRANSACTION_ENDPOINT = "/NAR/v1/transaction";

        public enum CURRENCIES
        {
            /// <summary>
            /// The values are the ISO 4217 numeric codes for each currency.
            /// </summary>
            CAD = 124,
            USD = 840
        }
        public enum TENDERTYPES
        {
            UNDEFINED,
            CREDIT,
            DEBIT
        }
        public enum TXN_TYPES
        {
            UNDEFINED,
            SALE,
            PREAUTH,
            PREAUTH_COMPLETION,
            REFUND,
            VOID,
            SETTLEMENT,
        }
    }
        // ReSharper restore all
}
