using System;

namespace ca.renvolia.SynoRex.Global
{
    /// <summary>
    /// This class is used to manage specific Global ENUM assignments of this project
    /// </summary>
    public class GlobalEnums
    {
        /// <summary>
        /// Used to specify the behavior of terminals.
        /// </summary>
        [Flags]
        public enum TerminalUsageTypes
        {
            /// <summary>
            /// Flags enum: CASHIER | TABLEPAY (3) marks a terminal used for both; zero means no
            /// usage set.
            /// </summary>
            UNDEFFINED = 0,
            CASHIER = 1,
            TABLEPAY = 2,
            /// <summary>
            /// The service's names: TablePay for table payments, Busy for a terminal taken by a
            /// cashier (CRDB) transaction.
            /// </summary>
            TablePay = TABLEPAY,
            Busy = CASHIER,
        }

        /// <summary>
        /// The acked state of a stored transaction response (tblResponse.acked); 0 is not yet
        /// acknowledged.
        /// </summary>
        public enum Acknowledge
        {
            Acknowledged = 1,
            Voided = 2,
            Reversed = 3,
            Failed = 4
        }
    }
}
