namespace BeldeTra {
    /// <summary>A strongly typed resource class for the service's SQL statements.</summary>
    internal class __SQL_Statements {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("BeldeTra.__SQL_Statements", typeof(__SQL_Statements).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>Looks up a localized string similar to IF EXISTS (SELECT * FROM tblServicesExt WHERE s_name = &#x27;PT_P.</summary>
        internal static string CONFIG_SETPFADEVICEPROCESSOR {
            get { return ResourceManager.GetString("CONFIG_SETPFADEVICEPROCESSOR", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to IF EXISTS (SELECT * FROM tblServicesExt WHERE s_name = &#x27;PT_P.</summary>
        internal static string CONFIG_SETPFADEVICETYPE {
            get { return ResourceManager.GetString("CONFIG_SETPFADEVICETYPE", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to UPDATE tblTerminal SET taxiPayActivationCode = NULL, simNumb.</summary>
        internal static string TAXIPAY_ACTIVATEMOBILEAPP {
            get { return ResourceManager.GetString("TAXIPAY_ACTIVATEMOBILEAPP", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT name, driverNumber FROM tblTaxiPayDriver WHERE driver.</summary>
        internal static string TAXIPAY_AUTHENTICATEDRIVER {
            get { return ResourceManager.GetString("TAXIPAY_AUTHENTICATEDRIVER", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT r.integrationType, CASE WHEN CHARINDEX(&apos;SIGNINREQUIRE.</summary>
        internal static string TAXIPAY_GETMOBILEAPPCONFIGURATION {
            get { return ResourceManager.GetString("TAXIPAY_GETMOBILEAPPCONFIGURATION", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to INSERT INTO tblTerminal (terminal_id, ethernet_ip, port_numb.</summary>
        internal static string TERMINALS_ADDTERMINAL {
            get { return ResourceManager.GetString("TERMINALS_ADDTERMINAL", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to UPDATE tblTerminal SET lastUsedDate = GETDATE() WHERE termin.</summary>
        internal static string TERMINALS_SETLASTUSEDDATE {
            get { return ResourceManager.GetString("TERMINALS_SETLASTUSEDDATE", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to UPDATE tblTerminal SET usageType = @usageType WHERE terminal.</summary>
        internal static string TERMINALS_SETTERMINALUSAGETYPE {
            get { return ResourceManager.GetString("TERMINALS_SETTERMINALUSAGETYPE", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to DELETE FROM tblSuspendedPayment WHERE createdOn &lt; DATEADD(da.</summary>
        internal static string TRANSACTIONS_TABLEPAY_DELETESTALESUSPENDEDPAYMENTS {
            get { return ResourceManager.GetString("TRANSACTIONS_TABLEPAY_DELETESTALESUSPENDEDPAYMENTS", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to DELETE FROM tblSuspendedPayment WHERE [table] = @table AND [.</summary>
        internal static string TRANSACTIONS_TABLEPAY_DELETESUSPENDEDPAYMENT {
            get { return ResourceManager.GetString("TRANSACTIONS_TABLEPAY_DELETESUSPENDEDPAYMENT", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT paymentResponse FROM tblSuspendedPayment WHERE [table.</summary>
        internal static string TRANSACTIONS_TABLEPAY_GETSUSPENDEDPAYMENTS {
            get { return ResourceManager.GetString("TRANSACTIONS_TABLEPAY_GETSUSPENDEDPAYMENTS", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to INSERT INTO tblSuspendedPayment ([table], [check], paymentMe.</summary>
        internal static string TRANSACTIONS_TABLEPAY_SUSPENDEDPAYMENT {
            get { return ResourceManager.GetString("TRANSACTIONS_TABLEPAY_SUSPENDEDPAYMENT", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to INSERT INTO tblVoucher (amount, companyId, companyName, driv.</summary>
        internal static string TRANSACTIONS_TAXIPAY_CREATEVOUCHER {
            get { return ResourceManager.GetString("TRANSACTIONS_TAXIPAY_CREATEVOUCHER", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT ISNULL(MAX(voucherId), 0) + 1 FROM tblVoucher.</summary>
        internal static string TRANSACTIONS_TAXIPAY_GETVOUCHERAUTONUMBER {
            get { return ResourceManager.GetString("TRANSACTIONS_TAXIPAY_GETVOUCHERAUTONUMBER", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT COUNT(*) FROM tblVoucher WHERE number = @tripId.</summary>
        internal static string TRANSACTIONS_TAXIPAY_TRIPIDVALID {
            get { return ResourceManager.GetString("TRANSACTIONS_TAXIPAY_TRIPIDVALID", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to INSERT INTO tblRequest (payl_trans_id, request_type, action_.</summary>
        internal static string Transactions_CreateRequestEntry {
            get { return ResourceManager.GetString("Transactions_CreateRequestEntry", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to INSERT INTO tblResponseFail (payl_trans_id, request_type, ac.</summary>
        internal static string Transactions_CreateRequestFailEntry {
            get { return ResourceManager.GetString("Transactions_CreateRequestFailEntry", resourceCulture); }
        }
    }
}
