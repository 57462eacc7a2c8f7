namespace BeldeTra.Properties {
    /// <summary>Strongly typed access to the service's resources (receipt templates, the Ingenico PAT certificate).</summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("BeldeTra.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_CUSTOMER_ECR receipt template.</summary>
        internal static string RECEIPTS_CRDB_CUSTOMER_ECR {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_CUSTOMER_ECR", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_MERCHANT_ECR receipt template.</summary>
        internal static string RECEIPTS_CRDB_MERCHANT_ECR {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_MERCHANT_ECR", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_CUSTOMER_SHARP receipt template.</summary>
        internal static string RECEIPTS_CRDB_CUSTOMER_SHARP {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_CUSTOMER_SHARP", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_MERCHANT_SHARP receipt template.</summary>
        internal static string RECEIPTS_CRDB_MERCHANT_SHARP {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_MERCHANT_SHARP", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_CUSTOMER_TD receipt template.</summary>
        internal static string RECEIPTS_CRDB_CUSTOMER_TD {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_CUSTOMER_TD", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_MERCHANT_TD receipt template.</summary>
        internal static string RECEIPTS_CRDB_MERCHANT_TD {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_MERCHANT_TD", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_CUSTOMER_TERMINAL receipt template.</summary>
        internal static string RECEIPTS_CRDB_CUSTOMER_TERMINAL {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_CUSTOMER_TERMINAL", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_CRDB_MERCHANT_TERMINAL receipt template.</summary>
        internal static string RECEIPTS_CRDB_MERCHANT_TERMINAL {
            get { return ResourceManager.GetString("RECEIPTS_CRDB_MERCHANT_TERMINAL", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_TABLEPAY_CASH_EN receipt template.</summary>
        internal static string RECEIPTS_TABLEPAY_CASH_EN {
            get { return ResourceManager.GetString("RECEIPTS_TABLEPAY_CASH_EN", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to the RECEIPTS_TABLEPAY_CASH_FR receipt template.</summary>
        internal static string RECEIPTS_TABLEPAY_CASH_FR {
            get { return ResourceManager.GetString("RECEIPTS_TABLEPAY_CASH_FR", resourceCulture); }
        }

        /// <summary>The Ingenico PAT client certificate (PKCS#12).</summary>
        internal static byte[] ingenicopat {
            get { return (byte[])ResourceManager.GetObject("ingenicopat", resourceCulture); }
        }
    }
}
