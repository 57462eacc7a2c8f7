using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using ca.renvolia.SynoRex;
using static ca.renvolia.SynoRex.GlobalProperties;
using ca.renvolia.EvriBex.extensions;
using ca.renvolia.torsanor;

namespace ca.renvolia.TorsaNor
{
    /// <summary>
    /// Holds one installation's runtime settings as read from the local database. Building an
    /// instance opens a database connection at once.
    /// </summary>
    [Serializable]
    public class RenvoliaRuntimeConfiguration
    {
        #region Private Members

        private INSTALLATION_CONFIGURATION_LEVELS _configurationLevel;
        private bool _forceManualCardEntry = false;
        private bool _hasTerminalConfigurationChanges;
        private int _installationId;
        private bool _isOffline;
        private DateTime? _lastConnectDate;
        private bool _performMajorUpdate = false;
        private INSTALLATION_TRANSACTION_LEVELS _transactionLevel;
        private decimal _tipAmount = 0;

        private string _offlineAuthorizationNumber = string.Empty;

        #endregion Private Members


        #region Constructors

        public RenvoliaRuntimeConfiguration()
        {
            // Load failures are logged, not thrown, so a new instance with no database keeps the
            // field defaults: empty strings, MinValue expiry, zero id.
            LoadRuntimeConfiguration();
        }

        #endregion Constructors


        #region Public Properties

        /// <summary>
        /// Gets the license client id
        /// </summary>
        public string ClientId
        {
            get { return _clientId; }
            private set { _clientId = value; }
        }
        private string _clientId = string.Empty;


        /// <summary>
        /// Gets the license client name
        /// </summary>
        public string ClientName
        {
            get { return _clientName; }
            private set { _clientName = value; }
        }
        private string _clientName = string.Empty;


        /// <summary>
        /// Gets the configuration level of the installation
        /// </summary>
        public INSTALLATION_CONFIGURATION_LEVELS ConfigurationLevel
        {
            get { return _configurationLevel; }
            private set { _configurationLevel = value; }
        }

        
        /// <summary>
        /// Gets and sets whether to force manual card entry
        /// </summary>
        public bool ForceManualCardEntry
        {
            get { return _forceManualCardEntry; }
            set { _forceManualCardEntry = value; }
        }


        /// <summary>
        /// Gets whether the installation configuration was changed by the system manager
        /// </summary>
        public bool HasTerminalConfigurationChanges
        {
            get { return _hasTerminalConfigurationChanges; }
            private set { _hasTerminalConfigurationChanges = value; }
        }


        /// <summary>
        /// Gets the installation id for cloud clients
        /// </summary>
        public int InstallationId
        {
            get { return _installationId; }
            private set { _installationId = value; }
        }


        /// <summary>
        /// Gets the associated location id for cloud clients
        /// </summary>
        public string InstallationLocationId
        {
            get { return _installationLocationId; }
            private set { _installationLocationId = value; }
        }
        private string _installationLocationId = string.Empty;


        /// <summary>
        /// Gets and sets the nickname of the installation
        /// </summary>
        public string InstallationNickname
        {
            get { return _installationNickname; }
            // A null value throws here, because Trim is called before the assignment.
            set { _installationNickname = value.Trim(); }
        }
        private string _installationNickname = string.Empty;


        /// <summary>
        /// Gets whether the license is expired
        /// </summary>
        public bool IsLicenseExpired
        {
            // Computed on each read and never cached, so it follows the current configuration
            // level and expiry date.
            get { return GetIsLicenseExpired(); }
        }


        /// <summary>
        /// Gets and sets whether the machine is in offline mode
        /// </summary>
        public bool IsOffline
        {
            get { return _isOffline; }
            set { _isOffline = value; }
        }


        /// <summary>
        /// Gets the date and time of the last successful connection to cloud services
        /// </summary>
        public DateTime? LastConnectDate
        {
            get { return _lastConnectDate; }
            private set { _lastConnectDate = value; }
        }


        /// <summary>
        /// Gets the date of expiration of the set license
        /// </summary>
        public DateTime LicenseExpirationDate
        {
            get { return _licenseExpirationDate; }
            private set { _licenseExpirationDate = value; }
        }
        private DateTime _licenseExpirationDate = DateTime.MinValue;


        /// <summary>
        /// Gets a list of all locations currently created on SDM and connected to cloud services
        /// </summary>
        public List<string> LocationsInUse
        {
            // Each read runs a query. Unlike the other members, a database failure here is not
            // caught and reaches the caller.
            get { return GetLocationsInUse(); }
        }


        /// <summary>
        /// Gets and sets the authorization number of a device operating in offline mode
        /// </summary>
        public string OfflineAuthorizationNumber
        {
            get { return _offlineAuthorizationNumber; }
            set { _offlineAuthorizationNumber = value; }
        }


        /// <summary>
        /// Gets an indication of whether to perform a major version upgrade
        /// </summary>
        public bool PerformMajorUpdate
        {
            get { return _performMajorUpdate; }
            private set { _performMajorUpdate = value; }
        }


        /// <summary>
        /// Gets and sets the refund authorization number of an offline payment terminal
        /// </summary>
        public string RefundAuthorizationNumber
        {
            get { return _refundAuthorizationNumber; }
            // A null value throws here, because Trim is called before the assignment.
            set { _refundAuthorizationNumber = value.Trim(); }
        }
        private string _refundAuthorizationNumber = string.Empty;


        /// <summary>
        /// Gets the transaction level of the installation
        /// </summary>
        public INSTALLATION_TRANSACTION_LEVELS TransactionLevel
        {
            get { return _transactionLevel; }
            private set { _transactionLevel = value; }
        }


        /// <summary>
        /// Gets and sets the tip amount due after a transaction is completed
        /// </summary>
        public decimal TipAmount
        {
            get { return _tipAmount; }
            set { _tipAmount = value; }
        }

        #endregion Public Properties


        #region Public Methods

        /// <summary>
        /// Returns a license validation token.
        /// </summary>
        /// <returns>A license validation token</returns>
        public ClientInstallationValidationToken GetLicenseValidationToken()
        {
            // License is set with a nested object initializer, which writes ClientId into the
            // object the token already holds and does not create a new one.
            return new ClientInstallationValidationToken()
            {
                ConfigurationLevel = this.ConfigurationLevel,
                InstallationId = this.InstallationId,
                LastConnectDate = this.LastConnectDate,
                License = 
                {
                    ClientId = this.ClientId
                }
            };
        }


        /// <summary>
        /// Sets the configuration level.
        /// </summary>
        /// <param name="configurationLevel">The configuration level to set</param>
        /// <returns>True if the configuration level was set succesfully; false otherwise</returns>
        public bool SetConfigurationLevel(INSTALLATION_CONFIGURATION_LEVELS configurationLevel)
        {
            // The in-memory level changes before the write, so after a false return the object
            // holds a level that the database does not have.
            ConfigurationLevel = configurationLevel;

            try
            {
                // Each call opens its own connection and the using block disposes it.
                // DB.DBConnection throws if the database is unreachable, and that exception lands
                // in the catch below.
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetConfigurationLevel", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;

                    // The enum goes to the database as its integer value, which is what
                    // LoadRuntimeConfiguration casts back.
                    command.Parameters.AddWithValue("@configurationLevel", (int)configurationLevel);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            return true;
        }
        

        /// <summary>
        /// Sets the expiration date for the current install of PayLinq.
        /// </summary>
        /// <param name="expirationDate">The new expiration date</param>
        /// <returns>True if the expiration date was set successfully; false otherwise</returns>
        public bool SetLicenseExpirationDate(DateTime expirationDate)
        {
            try
            {
                // Only the database is written here; LicenseExpirationDate in memory stays
                // unchanged until Refresh is called.
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetExpirationDate", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.AddWithValue("@expirationDate", expirationDate);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Sets the flag whether a terminal configuration has been created by the system manager.
        /// </summary>
        public void SetHasTerminalChanges()
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("UPDATE [tblAppInfo] SET [hasTerminalChanges]=1", dbConnection))
                {
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
            }
        }


        /// <summary>
        /// Sets the cloud installation id of the current installation.
        /// </summary>
        /// <param name="installationId">The installation id associated with the current location of this installation</param>
        /// <returns>True if the id was set successfully; false otherwise</returns>
        public bool SetInstallationId(int installationId)
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetInstallationId", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.AddWithValue("@installationId", installationId);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            // Memory is updated only after the write succeeds, so a failed call leaves the
            // previous id in place.
            InstallationId = installationId;

            return true;
        }


        /// <summary>
        /// Sets the location id of the current installation.
        /// </summary>
        /// <param name="installationLocationId">The location id</param>
        /// <returns>True if the id was set successfully; otherwise false</returns>
        public bool SetInstallationLocationId(string installationLocationId)
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetInstallationLocationId", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.AddWithValue("@installationLocationId", installationLocationId);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            // Memory is updated only after the write succeeds, so a failed call leaves the
            // previous location id in place.
            InstallationLocationId = installationLocationId;

            return true;
        }


        /// <summary>
        /// Sets the date and time of the last successful connection to cloud services.
        /// </summary>
        /// <param name="date">The date of the last successful connection</param>
        /// <returns>True if the date was set successfully; otherwise false</returns>
        public bool SetLastConnectDate(DateTime date)
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetLastConnectDate", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.AddWithValue("@lastConnectDate", date);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            // Memory is updated only after the write succeeds, so a failed call leaves the
            // previous date in place.
            LastConnectDate = date;

            return true;
        }


        /// <summary>
        /// Clears the flag that the installation has to perform a major update.
        /// </summary>
        public void SetMajorUpdateComplete()
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("UPDATE [tblAppInfo] SET [performMajorUpdate]=0", dbConnection))
                {
                    command.ExecuteNonQuery();

                    // Reached only when the update did not throw, so the in-memory flag stays set
                    // after a failed write.
                    this.PerformMajorUpdate = false;
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
            }
        }


        /// <summary>
        /// Sets a temporary configuration level. 
        /// </summary>
        /// <param name="configurationLevel">The configuration level to use temporarily</param>
        public void SetTemporaryConfigurationLevel(INSTALLATION_CONFIGURATION_LEVELS configurationLevel)
        {
            // Changes memory only. The next Refresh restores the stored level.
            ConfigurationLevel = configurationLevel;
        }


        /// <summary>
        /// Sets a temporary transaction level.
        /// </summary>
        /// <param name="transactionLevel">The transaction level to use temporarily</param>
        public void SetTemporaryTransactionLevel(INSTALLATION_TRANSACTION_LEVELS transactionLevel)
        {
            // Changes memory only. The next Refresh restores the stored level.
            TransactionLevel = transactionLevel;
        }


        /// <summary>
        /// Sets the transaction level.
        /// </summary>
        /// <param name="transactionLevel">The transaction level to set</param>
        /// <returns>True if the transaction level was set successfully; false otherwise</returns>
        public bool SetTransactionLevel(INSTALLATION_TRANSACTION_LEVELS transactionLevel)
        {
            // The in-memory level changes before the write, so after a false return the object
            // holds a level that the database does not have.
            TransactionLevel = transactionLevel;

            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_SetTransactionLevel", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;

                    command.Parameters.AddWithValue("@transactionLevel", (int)transactionLevel);

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Refreshes all variables in the class with the runtime configuration currently stored in the database.
        /// </summary>
        public void Refresh()
        {
            // Fields whose columns are missing or NULL keep their current values rather than being
            // reset. If the procedure returns no rows, nothing changes.
            LoadRuntimeConfiguration();
        }

        #endregion Public Methods


        #region Private Methods

        /// <summary>
        /// Returns whether the software has expired.
        /// </summary>
        /// <returns>True if the software has expired; false otherwise</returns>
        private bool GetIsLicenseExpired()
        {
            // CLOUD installations never report expiry, whatever date is stored.
            if (this.ConfigurationLevel == INSTALLATION_CONFIGURATION_LEVELS.CLOUD)
            {
                return false;
            }
            else
            {
                // Allows 30 days' grace and compares calendar dates only. For example, an expiry
                // of 1 March first counts as expired on 1 April. The default MinValue counts as
                // expired.
                if (this.LicenseExpirationDate.AddDays(30).Date < DateTime.Now.Date)
                {
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Get all locations currently under use
        /// 1) in SDM
        /// 2) in the net layer that were previously validated with cloud services
        /// </summary>
        /// <returns>A collection of string location ids</returns>
        private List<string> GetLocationsInUse()
        {
            List<string> locationIdList = new List<string>();

            using (SqlConnection dbConnection = DB.DBConnection)
            using (SqlCommand command = new SqlCommand(String.Empty, dbConnection))
            {
                // UNION already removes duplicates, so DISTINCT adds nothing. NULL location ids
                // from either table are skipped below.
                command.CommandText = @"WITH source (locationId)
                                        AS
                                        (SELECT
                                            [locationId] AS [locationId]
                                         FROM [tblTerminal]
                                         UNION
                                         SELECT
                                            [loc_id] AS [locationId]
                                         FROM tblRegister)
                                        SELECT DISTINCT
                                            [locationId]
                                        FROM source";

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        if (reader["locationId"] != DBNull.Value)
                        {
                            // The cast assumes both columns are character types; any other type
                            // throws InvalidCastException.
                            locationIdList.Add((string)reader["locationId"]);
                        }
                    }
                }
            }

            return locationIdList;
        }


        /// <summary>
        /// Loads the runtime configuration of the installation.
        /// </summary>
        private void LoadRuntimeConfiguration()
        {
            try
            {
                using (SqlConnection dbConnection = DB.DBConnection)
                using (SqlCommand command = new SqlCommand("Configuration_GetRuntimeConfiguration", dbConnection))
                {
                    command.CommandType = CommandType.StoredProcedure;

                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        // With no rows returned, every property keeps its previous value.
                        if (!reader.HasRows)
                        {
                            return;
                        }

                        // Only the first row is read; any further rows are ignored.
                        reader.Read();
                        // Each column is optional and may be NULL, so a procedure that returns
                        // fewer columns still loads the rest.
                        if (reader.HasColumn("configurationLevel") && reader["configurationLevel"] != DBNull.Value)
                        {
                            // The integer is cast to the enum without a range check, so an unknown
                            // value is kept as it is.
                            this.ConfigurationLevel = (INSTALLATION_CONFIGURATION_LEVELS)Convert.ToInt32(reader["configurationLevel"]);
                        }
                        if (reader.HasColumn("clientId") && reader["clientId"] != DBNull.Value)
                        {
                            this.ClientId = (string)reader["clientId"];
                        }
                        if (reader.HasColumn("clientName") && reader["clientName"] != DBNull.Value)
                        {
                            this.ClientName = (string)reader["clientName"];
                        }
                        if (reader.HasColumn("installationId") && reader["installationId"] != DBNull.Value)
                        {
                            this.InstallationId = Convert.ToInt32(reader["installationId"]);
                        }
                        if (reader.HasColumn("installationLocationId") && reader["installationLocationId"] != DBNull.Value)
                        {
                            this.InstallationLocationId = (string)reader["installationLocationId"];
                        }
                        if (reader.HasColumn("lastConnectDate") && reader["lastConnectDate"] != DBNull.Value)
                        {
                            // The cast requires the column to come back as a DateTime.
                            this.LastConnectDate = (DateTime?)reader["lastConnectDate"];
                        }
                        if (reader.HasColumn("installationNickname") && reader["installationNickname"] != DBNull.Value)
                        {
                            // Goes through the property setter, so the stored nickname is trimmed.
                            this.InstallationNickname = (string)reader["installationNickname"];
                        }
                        if (reader.HasColumn("performMajorUpdate") && reader["performMajorUpdate"] != DBNull.Value)
                        {
                            this.PerformMajorUpdate = Convert.ToBoolean(reader["performMajorUpdate"]);
                        }
                        if (reader.HasColumn("transactionLevel") && reader["transactionLevel"] != DBNull.Value)
                        {
                            this.TransactionLevel = (INSTALLATION_TRANSACTION_LEVELS)Convert.ToInt32(reader["transactionLevel"]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so callers cannot tell a failed load from a
                // successful one.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
            }
        }

        #endregion Private Methods
    }
}
