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
            CONFIGURATION_MODE = 5,
            /// <summary>
            /// The service's name for a technician working on the installation in configuration
            /// mode; it blocks transactions.
            /// </summary>
            TECHNICIAN = CONFIGURATION_MODE
        }

        /// <summary>
        /// Transaction levels under the name the updater writes them (stored as
        /// INSTALLATION_TRANSACTION_LEVELS).
        /// </summary>
        public enum LICENSE_TRANSACT_LEVELS
        {
            /// <summary>
            /// Written when the web service does not confirm the last connect date.
            /// </summary>
            PENDING_STANDALONE = (int)INSTALLATION_TRANSACTION_LEVELS.LAST_CONNECT_MISMATCH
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
            /// <summary>
            /// Configuration mode while printing or changing settings: no transactions.
            /// </summary>
            PRINT = 3,
            SETTINGS = 4,
            /// <summary>
            /// Installation managed by cloud services.
            /// </summary>
            CLOUD = 5,
            INVALID = 8,
            /// <summary>
            /// The names the service uses for the configured, working installation.
            /// </summary>
            OPERATIONAL = NORMAL,
            Complete = NORMAL,
            /// <summary>
            /// Set by the updater when the web service reports the installation inactive; read
            /// back as INVALID.
            /// </summary>
            DEACTIVATED = INVALID
        }
        #endregion
    }
    #endregion
}
