/*
 * Static helpers that store and read payment data in SQL Server: two single-value writes for the
 * PFA device processor and type, a suspended-payment cycle (save a payment response under a table
 * and check, list those responses, delete one, purge stale ones), and reading a voucher number and
 * inserting a voucher. Each call builds its own connection and command, binds arguments by name to
 * statement text from __SQL_Statements and runs it once, so the methods share no state and none
 * needs another to run first. Apart from SuspendPayment's rethrow, callers see failure only as an
 * empty or partial list, a null number or false.
 */
namespace BeldeTra {
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    using ca.renvolia.EvriBex.extensions;
    using ca.renvolia.TaxiPayCore.Accounting;

    /// <summary>
    /// Every method opens its connection from DBServer.DBCnn inside a using block, and logs any
    /// exception. All methods but SuspendPayment swallow it instead of passing it to the caller.
    /// </summary>
    internal class DBConnector {

        /// <summary>
        /// A null, empty or whitespace-only processor returns before any connection is made, so
        /// this method never writes a blank value to the database.
        /// </summary>
        public static void SetPFADeviceProcessor(string deviceProcessor) {
            
            if(string.IsNullOrWhiteSpace(deviceProcessor)) {
                return;
            }

            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    // The state check lets DBCnn hand back a connection that is already open,
                    // since calling Open on an open SqlConnection throws
                    // InvalidOperationException; each method below repeats it for the same reason.
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.CONFIG_SETPFADEVICEPROCESSOR, connection)) {
                        command.Parameters.AddWithValue("@pfaDevProcessor", deviceProcessor);
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.SetPFADeviceProcessor: Exception => " + ex.ToString());
            }
        }

        /// <summary>
        /// Same guard as SetPFADeviceProcessor: a blank device type is ignored without touching the
        /// database.
        /// </summary>
        public static void SetPFADeviceType(string deviceType) {
            
            if (string.IsNullOrWhiteSpace(deviceType)) {
                return;
            }

            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.CONFIG_SETPFADEVICETYPE, connection)) {
                        command.Parameters.AddWithValue("@pfaDevType", deviceType);
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.SetPFADeviceType: Exception => " + ex.ToString());
            }
        }

        /// <summary>
        /// Takes no arguments, so which suspended payments count as stale is decided entirely by
        /// the SQL text.
        /// </summary>
        public static void DeleteStaleSuspendedPayments() {
            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TABLEPAY_DELETESTALESUSPENDEDPAYMENTS, connection)) {
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch(Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.DeleteStaleSuspendedPayments => " + ex.ToString());
            }
        }

        /// <summary>
        /// Unlike the two setters, no argument is checked here, so null or blank table, check or
        /// authcode values go straight into the command.
        /// </summary>
        public static void DeleteSuspendedPayment(string table, string check, string authcode) {
            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TABLEPAY_DELETESUSPENDEDPAYMENT, connection)) {
                        command.Parameters.AddWithValue("@table", table);
                        command.Parameters.AddWithValue("@check", check);
                        command.Parameters.AddWithValue("@authcode", authcode);
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch(Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.DeleteSuspendedPayments => " + ex.ToString());
            }
        }

        /// <summary>
        /// Returns one paymentResponse string per row, in the order the reader yields them; the
        /// list is empty when no row matches or when the query fails before the first row.
        /// </summary>
        public static List<string> GetSuspendedPayments(string table, string check) {
            // The list is created before the try so the caller never receives null, even when
            // opening the connection fails.
            List<string> response = new List<string>();

            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TABLEPAY_GETSUSPENDEDPAYMENTS, connection)) {
                        command.Parameters.AddWithValue("@table", table);
                        command.Parameters.AddWithValue("@check", check);
                        command.Parameters.FixValues();

                        using (SqlDataReader reader = command.ExecuteReader()) {
                            while (reader.Read()) {
                                // The cast throws on a NULL column value; reading then stops and
                                // the exception is logged, and the rows already added are still
                                // returned, so the result can be partial.
                                response.Add((string)reader["paymentResponse"]);
                            }
                        }
                    }
                }
            }
            catch (Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.GetSuspendedPayments => " + ex.ToString());
            }

            return response;
        }

        public static void SuspendPayment(string table, string check, string paymentMethod, string cardType, string cardNumber, string approvedAmount, string tip, string tipAuto, string tipCustomer, string donation, string authCode, string paymentResponse) {
            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TABLEPAY_SUSPENDEDPAYMENT, connection)) {
                        command.Parameters.AddWithValue("@table", table);
                        command.Parameters.AddWithValue("@check", check);
                        command.Parameters.AddWithValue("@paymentMethod", paymentMethod);
                        command.Parameters.AddWithValue("@cardType", cardType);
                        command.Parameters.AddWithValue("@cardNumber", cardNumber);
                        command.Parameters.AddWithValue("@amount", approvedAmount);
                        command.Parameters.AddWithValue("@tip", tip);
                        command.Parameters.AddWithValue("@tipAuto", tipAuto);
                        command.Parameters.AddWithValue("@tipCustomer", tipCustomer);
                        command.Parameters.AddWithValue("@donation", donation);
                        command.Parameters.AddWithValue("@authCode", authCode);
                        command.Parameters.AddWithValue("@paymentResponse", paymentResponse);
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch(Exception ex) {
                // A failed insert is logged and then passed on to the caller, so the payment is
                // not taken as suspended.
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.SuspendPayment => " + ex.ToString());
                throw;
            }
        }

        /// <summary>
        /// Returns the voucher number from the database, padded with leading zeros to eight
        /// characters. For example, 42 becomes "00000042", and values of eight or more characters
        /// are returned unchanged. When no number can be read, null is returned.
        /// </summary>
        internal static string GetVoucherAutoNumber() {
            // Starting empty means any exception leaves the result empty, which the final line
            // turns into null.
            string response = string.Empty;

            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TAXIPAY_GETVOUCHERAUTONUMBER, connection)) {
                        // If the query returns no row, ExecuteScalar yields null and ToString
                        // throws. That failure and any other is logged, and null is returned
                        // instead of a number.
                        response = command.ExecuteScalar().ToString();
                    }
                }
            }
            catch (Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.GetVoucherAutoNumber => " + ex.ToString());
            }

            // DBNull.ToString returns an empty string, so a NULL number from the query also ends
            // here as null rather than being padded to eight zeros.
            return string.IsNullOrEmpty(response) ? null : response.PadLeft(8, '0');
        }

        /// <summary>
        /// Returns true when ExecuteNonQuery completes without throwing, whatever number of rows it
        /// reports, and false after any logged exception.
        /// </summary>
        internal static bool SaveVoucher(Voucher voucher) {
            // Only the catch block clears this flag, so every path that reaches the return without
            // an exception reports success.
            bool response = true; 
            try {
                using (SqlConnection connection = DBServer.DBCnn) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    using (SqlCommand command = new SqlCommand(__SQL_Statements.TRANSACTIONS_TAXIPAY_CREATEVOUCHER, connection)) {
                        command.Parameters.AddWithValue("@amount", voucher.Amount);
                        command.Parameters.AddWithValue("@companyId", voucher.CompanyId);
                        command.Parameters.AddWithValue("@companyName", voucher.CompanyName);
                        command.Parameters.AddWithValue("@driverId", voucher.DriverId);
                        command.Parameters.AddWithValue("@dropoffAddress", voucher.DropoffAddress);
                        command.Parameters.AddWithValue("@fleetId", voucher.FleetId);
                        // The invoice date, invoice id and payout id are bound to null here rather
                        // than taken from the voucher.
                        command.Parameters.AddWithValue("@invoiceDate", null);
                        command.Parameters.AddWithValue("@invoiceId", null);
                        command.Parameters.AddWithValue("@meterAmount", voucher.MeterAmount);
                        command.Parameters.AddWithValue("@number", voucher.Number);
                        command.Parameters.AddWithValue("@passengerName", voucher.PassengerName);
                        command.Parameters.AddWithValue("@passengerPhone", voucher.PassengerPhone);
                        command.Parameters.AddWithValue("@renvoliaTransId", voucher.RenvoliaTransId);
                        command.Parameters.AddWithValue("@payoutId", null);
                        command.Parameters.AddWithValue("@pickupAddress", voucher.PickupAddress);
                        command.Parameters.AddWithValue("@plateId", voucher.PlateId);
                        command.Parameters.AddWithValue("@tripDate", voucher.TripDate);
                        // FixValues runs after every parameter has been added, so it sees all of
                        // them, including the three bound to null, before the insert executes.
                        command.Parameters.FixValues();

                        command.ExecuteNonQuery();
                    }
                }
            }
            catch(Exception ex) {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, "DBConnector.SaveVoucher => " + ex.ToString());
                response = false;
            }

            return response;
        }
    }
}
