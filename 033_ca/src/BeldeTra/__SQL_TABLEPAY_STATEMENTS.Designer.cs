namespace BeldeTra {
    /// <summary>A strongly typed resource class for the service's SQL statements.</summary>
    internal class __SQL_TABLEPAY_STATEMENTS {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("BeldeTra.__SQL_TABLEPAY_STATEMENTS", typeof(__SQL_TABLEPAY_STATEMENTS).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>Looks up a localized string similar to SELECT receipt_data FROM tblReceipt WHERE payl_trans_id = @r.</summary>
        internal static string TRANSACTIONS_PAYMENTRECEIPTBYRENVOLIATRANSID {
            get { return ResourceManager.GetString("TRANSACTIONS_PAYMENTRECEIPTBYRENVOLIATRANSID", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to SELECT payl_trans_id AS renvoliaTransId, provider_trans_id A.</summary>
        internal static string TRANSACTIONS_UNPAID {
            get { return ResourceManager.GetString("TRANSACTIONS_UNPAID", resourceCulture); }
        }
    }
}
