namespace ca.renvolia.SynoRex
{
    #region Shared Classes
    public static class GlobalProperties
    {
        #region Enums
        /// <summary>
        /// Installation transaction levels
        /// </summary>
        public enum INSTALLATION_TRANSACTION_LEVELS
        {
            /// <summary>
            /// Zero is the value an uninitialized field of this type holds, so an unset level reads
            /// as NORMAL.
            /// </summary>
            NORMAL = 0,
            NO_COMMUNICATION = 1,
            LAST_CONNECT_MISMATCH = 2,
            INSTALL_INVALID = 3,
            LICENSE_EXPIRED = 4,
            CONFIGURATION_MODE = 5
        }

        /// <summary>
        /// Installation configuration levels
        /// </summary>
        public enum INSTALLATION_CONFIGURATION_LEVELS
        {
            /// <summary>
            /// Zero is the default for a field of this type, so an unset configuration level reads
            /// as NORMAL.
            /// </summary>
            NORMAL = 0,
            INSTALL = 1,
            OFFLINEINSTALL = 2,
            INVALID = 8
        }
        #endregion
    }
    #endregion
}
