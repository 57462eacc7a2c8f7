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
        }
    }
}
