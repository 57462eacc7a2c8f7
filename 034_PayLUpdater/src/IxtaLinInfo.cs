/*
 * Holds one shared SQL Server connection and an optional transaction for the updater. Reads
 * installation settings from tblAppInfo, tblServicesExt, tblTerminal and tblPlatform, and facts
 * about the local machine and the install folder. _cnnDB must be assigned before any database
 * method runs. Each of those methods opens the connection only when it is not already open, and
 * closes it again only in that case, so a caller that opens it first can chain many reads over one
 * connection. GetRenvoliaInstallationProfile relies on this: it opens the connection once, then
 * calls many of the other getters to fill one profile object. Writes go through RunSQLCommand,
 * optionally inside a transaction started by BeginSQLTrans and finished by CommitSQLTrans.
 */
using ca.renvolia.EvriBex.extensions;
using ca.renvolia.SynoRex;
using PayLUpdater.Properties;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml;

namespace PayLUpdater
{
    internal static class IxtaLinInfo
    {
        #region Attributes
        /// <summary>
        /// Transaction that RunSQLCommand and most readers here attach to their commands. Null
        /// means those commands run without a transaction. It is set by BeginSQLTrans.
        /// </summary>
        internal static SqlTransaction _sqlTransaction = null;
        /// <summary>
        /// Shared connection used by every database method in this class. It must be assigned
        /// before any of them is called, because none of them creates it.
        /// </summary>
        internal static SqlConnection _cnnDB = null;
        /// <summary>
        /// Filled by ReadGlobalInstallParam. An empty value makes the service and database name
        /// properties fall back to their names without a suffix.
        /// </summary>
        internal static string ClientId = "";
        internal static VersionInfomation CurrentVersionInfo = new VersionInfomation();
        internal static string UpdatedVersion = string.Empty;
        internal static string UpdateLog = string.Empty;

        /// <summary>
        /// Plain value holder for version and location fields. Because it is a struct, assigning
        /// CurrentVersionInfo to another variable copies every field rather than sharing them.
        /// </summary>
        public struct VersionInfomation
        {
            public string DllVersion;
            public string LastUpdTime;
            public string TeldaRaVersion;
            public int MajorVersion;
            public int MinorVersion;
            public int Release;
            public int Build;
            public string CompID;
            public string LocCode;
            public string RegisterCode;
        }
        #endregion
        /// <summary>
        /// Gets the name of the Windows Service hosting the Renvolia app
        /// </summary>
        internal static string RenvoliaServiceName
        {
            // For a ClientId of 7 this yields Renvolia_7; with no client id the bare name is used.
            get { return !string.IsNullOrEmpty(ClientId) ? string.Format("Renvolia_{0}", ClientId) : "Renvolia"; }
        }

        /// <summary>
        /// Gets the name of the Database for Paylinq and Renvolia
        /// </summary>
        internal static string RenvoliaDBName
        {
            // For a ClientId of 7 this yields PayLinqDB_7, matching the suffix rule of
            // RenvoliaServiceName.
            get { return !string.IsNullOrEmpty(ClientId) ? string.Format("PayLinqDB_{0}", ClientId) : "PayLinqDB"; }
        }

        /// <summary>
        /// Starts a transaction only when none is held, so repeated calls keep using the first one.
        /// SqlConnection.BeginTransaction needs an open connection, so _cnnDB must be opened by the
        /// caller first and stay open until the commit.
        /// </summary>
        internal static void BeginSQLTrans()
        {
            if (_sqlTransaction == null)
            {
                _sqlTransaction = _cnnDB.BeginTransaction();
            }
        }

        /// <summary>
        /// Executes a statement that returns no rows, inside the current transaction if there is
        /// one.
        /// </summary>
        internal static void RunSQLCommand(string strSQLStmt)
        {
            // Records whether the caller already had the connection open, so the finally block
            // closes only a connection this method opened itself.
            bool blnRete = (_cnnDB.State == ConnectionState.Open);

            try
            {
                if (!blnRete)
                {
                    _cnnDB.Open();
                }

                var objSqlCmd = _cnnDB.CreateCommand();
                // SqlClient refuses to run a command on a connection with a pending local
                // transaction unless the command carries that transaction. Assigning null when no
                // transaction is held is accepted.
                objSqlCmd.Transaction = _sqlTransaction;
                objSqlCmd.CommandText = strSQLStmt;
                objSqlCmd.ExecuteNonQuery();
            }
            finally
            {
                // This runs even when ExecuteNonQuery throws, so a connection opened here never
                // stays open after a failure.
                if (!blnRete)
                {
                    _cnnDB.Close();
                }
            }
        }

        /// <summary>
        /// Same flow as the overload above, but the statement text refers to named parameters
        /// supplied in the list. Those names must match the placeholders in the text.
        /// </summary>
        internal static void RunSQLCommand(string sqlCommandText, List<SqlParameter> parameters)
        {
            bool blnRete = (_cnnDB.State == ConnectionState.Open);

            try
            {
                if (!blnRete)
                {
                    _cnnDB.Open();
                }

                using (var objSqlCmd = _cnnDB.CreateCommand())
                {
                    objSqlCmd.Transaction = _sqlTransaction;
                    objSqlCmd.CommandText = sqlCommandText;
                    // All parameters are attached before execution, so a placeholder with no
                    // matching entry makes the server reject the statement.
                    objSqlCmd.Parameters.AddRange(parameters.ToArray());
                    objSqlCmd.ExecuteNonQuery();
                }
            }
            finally
            {
                if (!blnRete)
                {
                    _cnnDB.Close();
                }
            }
        }

        /// <summary>
        /// Returns the value of one column, named by key, from the first row of tblAppInfo as text.
        /// It returns an empty string when the table has no rows or the value is NULL.
        /// </summary>
        internal static string GetAppInfoValue(string key)
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    // The key names a column rather than a value, so it cannot be sent as a
                    // parameter. Doubling each ']' keeps the key inside one bracketed identifier;
                    // for example, the key a]b becomes [a]]b]. A key that names no existing column
                    // makes the server raise an error when the command runs.
                    command.CommandText = string.Format("SELECT [{0}] FROM [tblAppInfo]", (key ?? string.Empty).Replace("]", "]]"));
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            // Only the first row is read. Every tblAppInfo getter in this class
                            // treats that table as holding a single settings row.
                            result.Read();

                            // The lookup uses the unescaped key, because the column keeps its real
                            // name in the result.
                            if (result[key] != DBNull.Value)
                                destVal = result[key].ToString();
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Returns the S_VALUE of the PL_COMP row in tblServicesExt, or an empty string when no
        /// such row exists.
        /// </summary>
        internal static string GetClientId()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [S_VALUE] FROM [tblServicesExt] WHERE [S_NAME]='PL_COMP'";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            // With duplicate PL_COMP rows, whichever row the server returns first
                            // wins, since the query has no ORDER BY.
                            destVal = (string)result["S_VALUE"];
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Same lookup as GetClientId, but for the PL_CNAME row.
        /// </summary>
        internal static string GetClientName()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [S_VALUE] FROM [tblServicesExt] WHERE [S_NAME]='PL_CNAME'";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            destVal = (string)result["S_VALUE"];
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Always returns an empty string. The installation profile stores this value as its
        /// converter configuration.
        /// </summary>
        internal static string GetConverterConfiguration()
        {
            return string.Empty;
        }

        /// <summary>
        /// Same lookup as GetClientId, but for the PL_LOC row.
        /// </summary>
        internal static string GetLocationId()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [S_VALUE] FROM [tblServicesExt] WHERE [S_NAME]='PL_LOC'";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            destVal = (string)result["S_VALUE"];
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Lists the IPv4 addresses that DNS returns for this machine's own host name. They are
        /// joined by single commas with no spaces, so two addresses come back as "first,second".
        /// </summary>
        internal static string GetLocalIP4Addresses()
        {
            var destValue = new List<string>();

            var localIPs = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
            // IPv6 entries are skipped. When no IPv4 address remains, string.Join returns an empty
            // string.
            foreach (var localIP in localIPs.Where(localIP => localIP.AddressFamily == AddressFamily.InterNetwork))
            {
                destValue.Add(localIP.ToString());
            }
            return string.Join(",", destValue);
        }

        /// <summary>
        /// Runs the query stored in the SQL_MerchantIds resource and reads its merchantIds column
        /// from the first row. This command is not given _sqlTransaction.
        /// </summary>
        internal static string GetMerchantIds()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.CommandText = Resources.SQL_MerchantIds;
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();
                            // The value is used only when ColumnExistsNotNull accepts the column.
                            // Otherwise the empty default is returned.
                            if (result.ColumnExistsNotNull("merchantIds"))
                            {
                                // Trim removes spaces and commas only at both ends. For example,
                                // ", 12,34, " becomes "12,34", and the separators inside are kept.
                                destVal = ((string)result["merchantIds"]).Trim(' ', ',');
                            }
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Builds the full installation profile from the database, the machine and the install
        /// folder. It opens the connection up front, so every getter called below finds it open and
        /// leaves it open. The connection is closed at the end only if this method opened it.
        /// </summary>
        internal static RenvoliaInstallationProfile GetRenvoliaInstallationProfile()
        {

            var destVal = new RenvoliaInstallationProfile();
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            if (_cnnDB.State != ConnectionState.Open)
            {
                _cnnDB.Open();
            }

            // These calls see an open connection, so none of them closes it between steps.
            destVal.ClientId = GetClientId();
            destVal.ClientName = GetClientName();
            // The password hashes, the backup fields and the end-of-day run time are always sent
            // as empty strings.
            destVal.InstallationDetail.AdminPasswordHash = string.Empty;
            destVal.InstallationDetail.BackupLastDateTime = string.Empty;
            destVal.InstallationDetail.BackupLocation = string.Empty;
            destVal.InstallationDetail.ComputerIpAddresses = GetLocalIP4Addresses();
            // Combines the COMPUTERNAME environment variable with the DNS host name, separated by
            // " / ". For example, the two values PC01 and pc01 give "PC01 / pc01".
            destVal.InstallationDetail.ComputerName = string.Format("{0} / {1}",
                Environment.GetEnvironmentVariable("COMPUTERNAME"), Dns.GetHostName());
            destVal.InstallationDetail.ConfigurationLevel = GetAppInfoValue("configurationLevel");
            destVal.InstallationDetail.ConverterConfiguration = GetConverterConfiguration();
            destVal.InstallationDetail.Country = GetServicesExtValue("PT_COUNTRY");
            destVal.InstallationDetail.Currency = GetServicesExtValue("PL_CURRENCY");
            destVal.InstallationDetail.EnableRenvoliaLogging = GetServicesExtValue("PT_LOG_PTREE");
            destVal.InstallationDetail.EnableProcessorLogging = GetServicesExtValue("PT_LOG_COMM");
            destVal.InstallationDetail.EODLastRun = string.Empty;

            // The install date is the creation time of Data\PayLinqDB.MDF under this assembly's
            // folder, formatted as year/month/day with a 24-hour clock.
            destVal.InstallationDetail.InstallationDate =
                new FileInfo(Path.Combine(GetInstallPath(), "Data", "PayLinqDB.MDF")).CreationTime.ToString("yyyy/MM/dd HH:mm:ss");

            // Adds up the byte lengths of every file in the install folder and all of its
            // subfolders as a long, stored as plain digits. For example, files of 100 and 250
            // bytes give "350".
            destVal.InstallationDetail.InstallationFolderSize = Directory.GetFiles(GetInstallPath(), "*", SearchOption.AllDirectories).Sum(t => (new FileInfo(t).Length)).ToString();
            destVal.InstallationDetail.InstallationId = GetAppInfoValue("installationId");
            destVal.InstallationDetail.InstallationLocationId = GetAppInfoValue("installationLocationId");
            destVal.InstallationDetail.InstallationNickname = GetAppInfoValue("installationNickname");
            destVal.InstallationDetail.Language = GetServicesExtValue("PL_LANG");

            // GetLastConnectDate is queried twice: once to test for a value and once to format it.
            // No row or a NULL date gives an empty string.
            destVal.InstallationDetail.LastConnectDate = GetLastConnectDate().HasValue ? GetLastConnectDate().Value.ToString("yyyy/MM/dd HH:mm:ss") : string.Empty;
            destVal.InstallationDetail.MaintenanceTime = GetServicesExtValue("PL_MAINT_TIME");
            destVal.InstallationDetail.MerchantIds = GetMerchantIds();
            // This call can block for up to 60 seconds while the external lookup runs.
            destVal.InstallationDetail.NetworkGatewayIp = GetPublicIpAddress();
            destVal.InstallationDetail.DeviceProcessor = GetPFADeviceProcessor();
            destVal.InstallationDetail.DeviceType = GetPFADeviceType();
            destVal.InstallationDetail.SoftwareVersion = GetRenvoliaVersion();
            destVal.InstallationDetail.TransactionLevel = GetAppInfoValue("transactionLevel");
            destVal.InstallationDetail.UserPasswordHash = string.Empty;

            // Stores the XML text built from the first enabled tblPlatform row.
            destVal.InstallationDetail.PlatformDetail.PlatformValues = GetPlatformValues();

            destVal.InstallationDetail.TablePayDetail.InterfaceSubtype = GetServicesExtValue("PT_INTERFACE_SUB");
            destVal.InstallationDetail.TablePayDetail.InterfaceType = GetServicesExtValue("PT_INTERFACE");
            destVal.InstallationDetail.TablePayDetail.POSConnectIpAddress = GetServicesExtValue("PT_POSCONNECT_IP");
            destVal.InstallationDetail.TablePayDetail.POSConnectIpPort = GetServicesExtValue("PT_POSCONNECT_PORT");
            destVal.InstallationDetail.TablePayDetail.RequestByCheck = GetServicesExtValue("PT_REQ_CHECK");
            destVal.InstallationDetail.TablePayDetail.RequestByServer = GetServicesExtValue("PT_REQ_CASHIER");
            destVal.InstallationDetail.TablePayDetail.RequestByTable = GetServicesExtValue("PT_REQ_TABLE");
            destVal.InstallationDetail.TablePayDetail.RestaurantIpAddress = GetServicesExtValue("PT_INT_IP");
            destVal.InstallationDetail.TablePayDetail.RestaurantIpPort = GetServicesExtValue("PT_INT_PORT");
            destVal.InstallationDetail.TablePayDetail.ShowTableDetail = GetServicesExtValue("TP_SHOW_TABLE_DETAIL");
            destVal.InstallationDetail.TablePayDetail.ShowTableName = GetServicesExtValue("TP_SHOW_TABLE_NAME");

            // Runs over the connection opened above, without _sqlTransaction. It adds one terminal
            // entry per row of tblTerminal. No filter is applied, so rows marked as deleted are
            // included, with isDeleted passed on as text.
            using (var command = new SqlCommand("SELECT * FROM tblTerminal", _cnnDB))
            {
                using (var result = command.ExecuteReader())
                {
                    while (result.Read())
                    {
                        // Both LastTransDate and LastUsed are read from the lastUsed column. A
                        // NULL value becomes DateTime.MinValue in both.
                        destVal.InstallationDetail.TerminalDetail.Add(new RenvoliaInstallationProfile.Detail_Installation.Detail_TerminalConfiguration()
                        {
                            IsDeleted = result["isDeleted"].ToString(),
                            TerminalId = result["terminal_id"].ToString(),
                            TerminalIpAddress = result["ethernet_ip"].ToString(),
                            TerminalPort = result["port_number"].ToString(),
                            TerminalSerial = result["serialNumber"].ToString(),
                            TerminalType = result["terminal_type"].ToString(),
                            LastTransDate =
                                result["lastUsed"] != DBNull.Value ? (DateTime)result["lastUsed"] : DateTime.MinValue,
                            LastUsed =
                                result["lastUsed"] != DBNull.Value ? (DateTime)result["lastUsed"] : DateTime.MinValue

                        });
                    }
                }
            }

            // The summary query comes from the SQL_TransactionSummary resource. Each row
            // overwrites the same fields, so when several rows come back, the last row's values
            // remain.
            using (var command = new SqlCommand(Resources.SQL_TransactionSummary, _cnnDB))
            {
                using (var result = command.ExecuteReader())
                {
                    while (result.Read())
                    {
                        // A column that fails ColumnExistsNotNull leaves its field at whatever
                        // value it already held. The last transaction date is written with dashes,
                        // unlike the slash format used for the other dates above.
                        if (result.ColumnExistsNotNull("LastTransDate"))
                            destVal.InstallationDetail.TransactionDetail.LastTransactionDate = ((DateTime)result["LastTransDate"]).ToString("yyyy-MM-dd HH:mm:ss");
                        if (result.ColumnExistsNotNull("TotalNumberOfCashierTransactions"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfCashierTransactions = (result[
                                "TotalNumberOfCashierTransactions"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfFailedTransactions"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfFailedTransactions = (result[
                                "TotalNumberOfFailedTransactions"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfPurchases"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfPurchases = (result[
                                "TotalNumberOfPurchases"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfRefunds"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfRefunds = (result[
                                "TotalNumberOfRefunds"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfTablePayTransactions"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfTablePayTransactions = (result[
                                "TotalNumberOfTablePayTransactions"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfTipAdjustments"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfTipAdjustments = (result[
                                "TotalNumberOfTipAdjustments"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfTransactions"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfTransactions = (result[
                                "TotalNumberOfTransactions"]).ToString();
                        if (result.ColumnExistsNotNull("TotalNumberOfVoids"))
                            destVal.InstallationDetail.TransactionDetail.TotalNumberOfVoids = (result[
                                "TotalNumberOfVoids"]).ToString();
                        if (result.ColumnExistsNotNull("TransactionTotals_Refunds"))
                            destVal.InstallationDetail.TransactionDetail.TransactionTotals_Refunds = (result[
                                "TransactionTotals_Refunds"]).ToString();
                        if (result.ColumnExistsNotNull("TransactionTotals_Sales"))
                            destVal.InstallationDetail.TransactionDetail.TransactionTotals_Sales = (result[
                                "TransactionTotals_Sales"]).ToString();
                        if (result.ColumnExistsNotNull("TransactionTotals_TipAdjusts"))
                            destVal.InstallationDetail.TransactionDetail.TransactionTotals_TipAdjusts = (result[
                                "TransactionTotals_TipAdjusts"]).ToString();
                        if (result.ColumnExistsNotNull("TransactionTotals_Voids"))
                            destVal.InstallationDetail.TransactionDetail.TransactionTotals_Voids = (result[
                                "TransactionTotals_Voids"]).ToString();
                    }
                }
            }

            // Closes the connection only when this method opened it, so a caller that passed in an
            // open connection still has it open afterwards.
            if (!blnOpen)
            {
                _cnnDB.Close();
            }
            return destVal;
        }

        /// <summary>
        /// Reports the file version of beldetra.exe in the install folder. If it cannot be read, the
        /// result is an error text rather than an exception.
        /// </summary>
        internal static string GetRenvoliaVersion()
        {
            string destVal = string.Empty;
            string renvoliaServicePath = Path.Combine(GetInstallPath(), "beldetra.exe");
            try
            {
                // FileVersionInfo.GetVersionInfo throws when the file is missing, and the catch
                // below turns that into the error text. A file without version information yields
                // a null FileVersion, which is returned as is.
                destVal = FileVersionInfo.GetVersionInfo(renvoliaServicePath).FileVersion;
            }
            catch
            {
                destVal = "Error retrieving File Version from => " + renvoliaServicePath;
            }
            return destVal;
        }

        /// <summary>
        /// Returns the s_value of the PT_PFADEVTYPE row in tblServicesExt. Unlike the other
        /// getters, any exception, including a failure to open the connection, is caught and gives
        /// an empty string; the finally block still runs.
        /// </summary>
        internal static string GetPFADeviceType()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.CommandText = "SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]='PT_PFADEVTYPE'";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            // Returning from inside the using blocks disposes the reader and the
                            // command before the finally block closes the connection.
                            return (string)result["s_value"];
                        }

                        return string.Empty;
                    }
                }
            }
            catch (Exception)
            {

                return string.Empty;
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }
        }

        /// <summary>
        /// Same flow as GetPFADeviceType, but for the PT_PFADEVPROCESSOR row.
        /// </summary>
        internal static string GetPFADeviceProcessor()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.CommandText = "SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]='PT_PFADEVPROCESSOR'";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            return (string)result["s_value"];
                        }

                        return string.Empty;
                    }
                }
            }
            catch (Exception)
            {

                return string.Empty;
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }
        }

        /// <summary>
        /// Turns the first tblPlatform row with platform_enable = 1 into XML. Each column that is
        /// non-NULL and not blank becomes a child element named after the column, holding its value
        /// as text. For example, a row with a = 1 and b blank gives
        /// &lt;PLATFORMCONFIGURATION&gt;&lt;a&gt;1&lt;/a&gt;&lt;/PLATFORMCONFIGURATION&gt;. With no
        /// enabled row, the result is &lt;PLATFORMCONFIGURATION /&gt;.
        /// </summary>
        internal static string GetPlatformValues()
        {
            XmlDocument xmlConfiguration = new XmlDocument();
            xmlConfiguration.AppendChild(xmlConfiguration.CreateElement("PLATFORMCONFIGURATION"));

            bool blnOpen = (_cnnDB.State == ConnectionState.Open);

            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.CommandText = "SELECT * FROM [tblPlatform] WHERE [platform_enable]=1";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            // Only one row is used. Without ORDER BY, when several platforms are
                            // enabled the row taken is whichever the server returns first.
                            result.Read();

                            //build up platforms here
                            for (var index = 0; index < result.FieldCount; index++)
                            {
                                if (result.ColumnExistsNotNull(result.GetName(index)))
                                {
                                    // Whitespace-only values are dropped as well as NULLs, so an
                                    // element is written only when it has visible text.
                                    if (!string.IsNullOrWhiteSpace(result[index].ToString()))
                                    {
                                        XmlNode platformNode =
                                            xmlConfiguration.CreateElement(result.GetName(index));
                                        platformNode.InnerText = result[index].ToString();
                                        xmlConfiguration["PLATFORMCONFIGURATION"].AppendChild(platformNode);

                                    }
                                }

                            }
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }
            // InnerXml of the document is the serialized root element with no XML declaration in
            // front.
            return xmlConfiguration.InnerXml;



        }

        /// <summary>
        /// Finds the machine's public IPv4 address by downloading a page from an external service
        /// on a separate task and taking the first dotted-quad match in it. It returns "TIMEOUT"
        /// when no result arrives within 60 seconds, and a fixed error text when the lookup throws.
        /// </summary>
        internal static string GetPublicIpAddress()
        {
            try
            {
                var externalIP = string.Empty;

                // The lambda captures externalIP, so the task and this method share that variable.
                // It stays empty until the download has returned.
                var t = new Task(() =>
                {
                    externalIP = new WebClient().DownloadString("http://checkip.dyndns.org/");

                    // If the page contains no dotted-quad text, indexing match [0] throws. That
                    // exception faults the task.
                    externalIP = (new Regex(@"\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}"))
                        .Matches(externalIP)[0].ToString();
                }
                );

                t.Start();
                // Wait returns false after 60 seconds without stopping the task. A task that
                // faults before then makes Wait throw an AggregateException, which the catch below
                // turns into the fallback text.
                t.Wait(TimeSpan.FromSeconds(60));
                if (string.IsNullOrEmpty(externalIP))
                    externalIP = "TIMEOUT";
                return externalIP;
            }
            catch
            {
                return "Unable to get Public IP";
            }

        }

        /// <summary>
        /// Reads hasTerminalChanges from the first tblAppInfo row. Convert.ToBoolean turns a stored
        /// 1 into true, and no row or a NULL value gives false.
        /// </summary>
        internal static bool HasTerminalConfigurationChanges()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            bool destVal = false;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [hasTerminalChanges] FROM [tblAppInfo]";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            if (result["hasTerminalChanges"] != DBNull.Value)
                                destVal = Convert.ToBoolean(result["hasTerminalChanges"]);
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Returns installationId from the first tblAppInfo row as an int. No row or a NULL value
        /// gives 0.
        /// </summary>
        internal static int GetInstallationId()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            int destVal = 0;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [installationId] FROM [tblAppInfo]";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            if (result["installationId"] != DBNull.Value)
                                destVal = Convert.ToInt32(result["installationId"]);
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Returns the folder holding this assembly's file. The data file path, the version file
        /// path and the folder size in the installation profile are all built from it.
        /// </summary>
        internal static string GetInstallPath()
        {
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// Returns lastConnectDate from the first tblAppInfo row, or null when there is no row or
        /// the value is NULL.
        /// </summary>
        internal static DateTime? GetLastConnectDate()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            DateTime? destVal = null;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [lastConnectDate] FROM [tblAppInfo]";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            if (result["lastConnectDate"] != DBNull.Value)
                                destVal = (DateTime)result["lastConnectDate"];
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }

        /// <summary>
        /// Returns licenseExpirationDate from the first tblAppInfo row. It returns
        /// DateTime.MinValue when there is no row or the value is NULL. Both returns leave through
        /// the finally block, so a connection opened here is still closed.
        /// </summary>
        internal static DateTime GetLicenseExpirationDate()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);


            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [licenseExpirationDate] FROM [tblAppInfo]";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            return result["licenseExpirationDate"] == DBNull.Value
                                ? DateTime.MinValue
                                : (DateTime)result["licenseExpirationDate"];
                        }
                        return DateTime.MinValue;
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }
        }

        /// <summary>
        /// Returns the s_value of the tblServicesExt row whose s_name equals key, as text. It
        /// returns an empty string when no row matches or the value is NULL.
        /// </summary>
        internal static string GetServicesExtValue(string key)
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);

            string destVal = string.Empty;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]=@key";
                    // The key travels as a parameter rather than as text inside the SQL. A null
                    // key is sent as an empty string and matches only a row whose name is empty.
                    command.Parameters.AddWithValue("@key", key ?? string.Empty);
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            // The value is read by position, so renaming s_value in the query does
                            // not change the lookup. With duplicate names, the first row the
                            // server returns wins.
                            if (result[0] != DBNull.Value)
                                destVal = result[0].ToString();
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;

        }

        /// <summary>
        /// Reads configurationLevel from the first tblAppInfo row as an enum value. The default is
        /// INSTALL when there is no row or the value is NULL.
        /// </summary>
        internal static GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS GetConfigurationLevel()
        {
            bool blnOpen = (_cnnDB.State == ConnectionState.Open);
            var destVal = GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS.INSTALL;
            try
            {
                if (!blnOpen)
                {
                    _cnnDB.Open();
                }

                using (var command = _cnnDB.CreateCommand())
                {
                    command.Transaction = _sqlTransaction;
                    command.CommandText = "SELECT [configurationLevel] FROM [tblAppInfo]";
                    using (var result = command.ExecuteReader())
                    {
                        if (result.HasRows)
                        {
                            result.Read();

                            // An integer is cast to the enum without a range check, so a stored
                            // number that has no named member is returned unchanged.
                            if (result["configurationLevel"] != DBNull.Value)
                                destVal = (GlobalProperties.INSTALLATION_CONFIGURATION_LEVELS)Convert.ToInt32(result["configurationLevel"]);
                        }
                    }
                }
            }
            finally
            {
                if (!blnOpen)
                {
                    _cnnDB.Close();
                }
            }

            return destVal;
        }


        /// <summary>
        /// Commits the held transaction. It does nothing when no transaction was started.
        /// </summary>
        internal static void CommitSQLTrans()
        {
            if (_sqlTransaction != null)
            {
                _sqlTransaction.Commit();
            }
        }

        /// <summary>
        /// Reads clientno from AppConfig.mireno beside the assembly. If the file is missing, ClientId
        /// keeps its current value.
        /// </summary>
        internal static void ReadGlobalInstallParam()
        {
            // AppConfig.mireno is looked up in the same folder GetInstallPath returns.
            string iniFile = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "AppConfig.mireno");

            if (File.Exists(iniFile))
            {
                //Read Installaion File
                XmlDocument _iniDoc = new XmlDocument();
                _iniDoc.Load(iniFile);
                // Only the children of the document's first child node are scanned. Names are
                // compared in lower case, so ClientNo and CLIENTNO both match; if several match,
                // the last one wins.
                XmlNodeList _nodeList = _iniDoc.ChildNodes[0].ChildNodes;
                foreach (XmlNode _node in _nodeList)
                {
                    switch (_node.Name.ToLower())
                    {
                        case "clientno":
                            {
                                ClientId = _node.InnerText;
                                break;
                            }
                        default:
                            break;
                    }
                }
            }

        }
    }
}
