using BeldeTra;

namespace ca.renvolia.TablePay
{
    internal static partial class TablePayProcessor
    {
        /// <summary>
        /// TRANSACTION_COMPLETE: the terminal reports a finished payment, which is posted to the
        /// POS the same way as postPayment.
        /// </summary>
        static TablePayResponse TransactionComplete(TablePayRequest request)
        {
            return PostPayment(request);
        }
    }
}
