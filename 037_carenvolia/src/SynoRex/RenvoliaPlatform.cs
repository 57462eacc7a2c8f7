/*
 * Holds the settings for one payment platform: identity, ports, gift card host credentials,
 * terminal pairing values and a set of behaviour switches. Two option sets, the available ones and
 * the enabled ones, are kept as nested platform structs decoded from a 64-bit mask in which each
 * bool is one bit, numbered as in PlatformOptions; GetEnableValue packs part of a struct back into
 * a mask. A caller fills the sets through SetPlatformAvailable and SetPlatformEnabled. Until then
 * both structs are all false, so Enabled reads false. Most setters check their value and set a
 * shared change flag that callers read and reset through Changed.
 */
using System;
using System.Xml.XPath;
using System.Text.RegularExpressions;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// A mutable settings object whose only logic is the checks in a few setters, the mask decoding
    /// and encoding, and the change flag kept in _change.
    /// </summary>
    public class RenvoliaPlatform
    {
        public const string __XMLROOTNODENAME = "PaymentProcessors";

        /// <summary>
        /// This structure defines the platform options 
        /// </summary>
        public struct platform
        {
            /// <summary>
            /// Each field mirrors one bit of the options mask, and its bit number is the value of
            /// the PlatformOptions member of the same name, so CashierPay is bit 0 and UUIDTerminal
            /// is bit 34.
            /// </summary>
            public bool CashierPay;
            public bool TablePay;
            public bool GiftCard;
            public bool UNIO;
            public bool Canada;
            public bool USA;
			/// <summary>
			/// Bermuda sits with the region flags but uses bit 35, the highest bit decoded, which
			/// comes after UUIDTerminal rather than between USA and InitializeAddress.
			/// </summary>
			public bool Bermuda;
            public bool InitializeAddress;
            public bool TerminalPair;
            public bool APIAuthKey;

            public bool ProtocolTypes;
            public bool ManualEntry;
            public bool PromptForTip;
            public bool TelephoneMailOrder;
            public bool CreditDebit;
            public bool SupportInitialization;

            public bool StatusRetrieval;
            public bool MerchantID;
            public bool CompanyID;
            public bool MerchantTerminalNo;
            public bool BatchClose;
            public bool BatchTotals;

            public bool GCConversionNo;
            public bool GCClientID;
            public bool OldTablePay;

            public bool APIAuthKeyTerminal;
            public bool AllowCashBack;
            public bool RetrieveSerial;
            public bool UseSuppliedTrans;
            public bool AddInSupport;
            public bool DisableReceiptPrinting;
            
            public bool UseInvoiceNumberForTransactions;

            public bool SendAutoClose;
            public bool DelayInterval;
            public bool UserID;

            public bool UUIDTerminal;


            /// <summary>
            /// This constructor takes an Int64 storing the current platform option settings and builds an instance of a platform structure
            /// </summary>
            /// <param name="Options"></param>
            internal platform(Int64 Options)
            {
                // Each flag is tested by masking Options with 2 to the power of its bit number and
                // comparing the result to that power. The long result is widened to double for the
                // comparison, which is exact for powers of two this small. Example: Options 19
                // (binary 10011) sets bits 0, 1 and 4, so CashierPay, TablePay and Canada are true
                // and every other flag is false.
                this.CashierPay = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)0)))) == Math.Pow((double)2, (double)0));
                this.TablePay = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)1)))) == Math.Pow((double)2, (double)1));
                this.GiftCard = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)2)))) == Math.Pow((double)2, (double)2));
                this.UNIO = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)3)))) == Math.Pow((double)2, (double)3));
                this.Canada = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)4)))) == Math.Pow((double)2, (double)4));
                this.USA = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)5)))) == Math.Pow((double)2, (double)5));
				// 2 to the 35th is 34359738368, beyond the int range, so this mask must stay a
				// long; an Options value equal to that number alone sets only Bermuda.
				this.Bermuda = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)35)))) == Math.Pow((double)2, (double)35));
                // Numbering resumes at bit 6 here, so from this line down the bit order follows
                // the field order again.
                this.InitializeAddress = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)6)))) == Math.Pow((double)2, (double)6));
                this.TerminalPair = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)7)))) == Math.Pow((double)2, (double)7));
                this.APIAuthKey = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)8)))) == Math.Pow((double)2, (double)8));
                this.ProtocolTypes = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)9)))) == Math.Pow((double)2, (double)9));
                this.ManualEntry = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)10)))) == Math.Pow((double)2, (double)10));
                this.PromptForTip = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)11)))) == Math.Pow((double)2, (double)11));
                this.TelephoneMailOrder = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)12)))) == Math.Pow((double)2, (double)12));
                this.CreditDebit = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)13)))) == Math.Pow((double)2, (double)13));
                this.SupportInitialization = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)14)))) == Math.Pow((double)2, (double)14));
                this.StatusRetrieval = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)15)))) == Math.Pow((double)2, (double)15));
                this.MerchantID = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)16)))) == Math.Pow((double)2, (double)16));
                this.CompanyID = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)17)))) == Math.Pow((double)2, (double)17));
                this.MerchantTerminalNo = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)18)))) == Math.Pow((double)2, (double)18));
                this.BatchClose = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)19)))) == Math.Pow((double)2, (double)19));
                this.BatchTotals = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)20)))) == Math.Pow((double)2, (double)20));
                this.GCConversionNo = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)21)))) == Math.Pow((double)2, (double)21));
                this.GCClientID = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)22)))) == Math.Pow((double)2, (double)22));
                this.OldTablePay = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)23)))) == Math.Pow((double)2, (double)23));
                this.APIAuthKeyTerminal = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)24)))) == Math.Pow((double)2, (double)24));
                this.AllowCashBack = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)25)))) == Math.Pow((double)2, (double)25));
                this.RetrieveSerial = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)26)))) == Math.Pow((double)2, (double)26));
                this.UseSuppliedTrans = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)27)))) == Math.Pow((double)2, (double)27));
                this.AddInSupport = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)28)))) == Math.Pow((double)2, (double)28));
                this.DisableReceiptPrinting = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)29)))) == Math.Pow((double)2, (double)29));

                // Bits 30 to 34 run in order up to UUIDTerminal; bit 35 was already read above for
                // Bermuda.
                this.UseInvoiceNumberForTransactions = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)30)))) == Math.Pow((double)2, (double)30));
                this.SendAutoClose = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)31)))) == Math.Pow((double)2, (double)31));
                this.DelayInterval = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)32)))) == Math.Pow((double)2, (double)32));
                this.UserID = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)33)))) == Math.Pow((double)2, (double)33));

                this.UUIDTerminal = ((Options & (Convert.ToInt64(Math.Pow((double)2, (double)34)))) == Math.Pow((double)2, (double)34));
            }
        }

        /// <summary>
        /// Backing field for ID; it is written only through its property, so the change flag is
        /// raised with every assignment.
        /// </summary>
        private string _platformID;
        public string ID
        {
            get { return _platformID; }
            set { _platformID = value; this._change = true; }
        }

        private string _platformName;
        public string DisplayName
        {
            get { return _platformName; }
            set { _platformName = value; this._change = true; }
        }

        private string _platformFileName;
        public string FileName
        {
            get { return _platformFileName; }
            set { _platformFileName = value; this._change = true; }
        }

        private int _platformPort;
        /// <summary>
        /// This port is the port the Renvolia Platform communicates on
        /// </summary>
        public int PlatformPort
        {
            get { return _platformPort; }
            set 
            {
                // Values above 65535 throw before the field or the change flag is touched, so a
                // rejected port leaves the object as it was; the same check guards TablePayPort,
                // TerminalPort and InitializePort.
                if (value > 65535)
                {
                    throw new Exception("Platform port is not a valid port");
                }
                _platformPort = value;
                this._change = true;
            }
        }

        private int _tablePayPort;
        /// <summary>
        /// This port is the port TablePay communicates on
        /// </summary>
        public int TablePayPort
        {
            get { return _tablePayPort; }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("TablePay port is not a valid port");
                }
                _tablePayPort = value;
                this._change = true;
            }
        }

        
        /// <summary>
        /// Options the platform offers, decoded from a mask by SetPlatformAvailable; all false
        /// until that runs.
        /// </summary>
        private RenvoliaPlatform.platform _platformOptionsAvailable;
        /// <summary>
        /// Read-only, and because platform is a struct the getter hands back a copy, so flags can't
        /// be changed through this property.
        /// </summary>
        public RenvoliaPlatform.platform PlatformAvailable
        {
            get { return _platformOptionsAvailable; }
        }

        private RenvoliaPlatform.platform _platformOptionsEnabled;
        /// <summary>
        /// Returns a copy of the struct, so changing one flag means assigning a whole struct here
        /// or calling SetEnabledValue.
        /// </summary>
        public RenvoliaPlatform.platform PlatformEnabled
        {
            get { return _platformOptionsEnabled; }
            // Assigning a struct here leaves the change flag as it was, unlike SetPlatformEnabled
            // and SetEnabledValue.
            set 
            { 
                _platformOptionsEnabled = value;
            }
        }

        /// <summary>
        /// Write-only entry point that decodes a mask into the available options; unlike
        /// SetPlatformEnabled it does not mark the object changed.
        /// </summary>
        public long SetPlatformAvailable
        {
            set
            {
                this._platformOptionsAvailable = new RenvoliaPlatform.platform(value);
            }
        }

        /// <summary>
        /// Write-only counterpart for the enabled options; decoding replaces every flag at once and
        /// raises the change flag.
        /// </summary>
        public long SetPlatformEnabled
        {
            set
            {
                this._platformOptionsEnabled = new RenvoliaPlatform.platform(value);
                this._change = true;
            }
        }

        private int _terminalPort;
        public int TerminalPort
        {
            get { return _terminalPort; }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("Terminal port is not a valid port");
                }
                _terminalPort = value;
                this._change = true;
            }
        }


        /// <summary>
        /// Builds a mask from only seven flags: CashierPay, TablePay, GiftCard, UNIO, Canada, USA
        /// (bits 0 to 5) and Bermuda (bit 35). Every other flag in the struct is ignored, so
        /// feeding the result back through SetPlatformEnabled keeps those seven and clears the
        /// rest.
        /// </summary>
        public long GetEnableValue(RenvoliaPlatform.platform objPlatform)
        {
            // Each set flag adds its power of two, and since each bit is added at most once the
            // sum equals a bitwise OR.
            long Value = 0;
            if (objPlatform.CashierPay)
            {
                // Int32 is wide enough for bits 0 to 5; the int is widened to long when added.
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)0));
            }

            if (objPlatform.TablePay)
            {
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)1));
            }

            if (objPlatform.GiftCard)
            {
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)2));
            }

            if (objPlatform.UNIO)
            {
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)3));
            }

            if (objPlatform.Canada)
            {
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)4));
            }

            if (objPlatform.USA)
            {
                Value = Value + Convert.ToInt32(Math.Pow((double)2, (double)5));
            }

            if (objPlatform.Bermuda)
            {
                // Bit 35 is 34359738368, which does not fit an int, so this one is converted to
                // Int64.
                Value = Value + Convert.ToInt64(Math.Pow((double)2, (double)35));
            }
            // Example: with CashierPay and USA set the result is 1 + 32 = 33; adding Bermuda gives
            // 34359738401.
            return Value;
        }

        /// <summary>
        /// Members hold bit numbers, not masks: Canada is 4, so its mask is 2 to the 4th, 16. The
        /// numbers match the bit each platform field is read from.
        /// </summary>
        public enum PlatformOptions : Int64
        {
            CashierPay = 0,
            TablePay = 1,
            GiftCard = 2,
            UNIO = 3,
            Canada = 4,
            USA = 5,
			Bermuda = 35,
            InitializeAddress = 6,
            TerminalPair = 7,
            APIAuthKey = 8,
            ProtocolTypes = 9,
            ManaulEntry = 10,
            PromptForTip = 11,
            TelephoneMailOrder = 12,
            CreditDebit = 13,
            SupportInitialization = 14,
            StatusRetrieval = 15,
            MerchantID = 16,
            CompanyID = 17,
            MerchantTerminalNo = 18,
            BatchClose = 19,
            BatchTotals = 20,
            GCConversionNo = 21,
            GCClientID = 22,
            OldTablePay = 23,
            APIAuthKeyTerminal = 24,
            AllowCashBack = 25,
            RetrieveSerial = 26,
            UseSuppliedTrans = 27,
            AddInSupport = 28,
            DisableReceiptPrinting = 29,
            UseInvoiceNumberForTransactions = 30,
            SendAutoClose = 31,
            DelayInterval = 32,
            UserID = 33,
            UUIDTerminal = 34
        }

        /// <summary>
        /// Sets one enabled flag by option and raises the change flag. Only CashierPay, TablePay,
        /// GiftCard and UNIO are handled; any other option falls to the default branch, which
        /// changes nothing and leaves Changed as it was.
        /// </summary>
        public void SetEnabledValue(PlatformOptions Option, bool Value)
        {
            switch (Option)
            {
                case PlatformOptions.CashierPay:
                    // Writing the private field rather than the PlatformEnabled property updates
                    // the stored struct in place; going through the getter would only change a
                    // copy.
                    this._platformOptionsEnabled.CashierPay = Value;
                    this._change = true;
                    break;
                case PlatformOptions.TablePay:
                    this._platformOptionsEnabled.TablePay = Value;
                    this._change = true;
                    break;
                case PlatformOptions.GiftCard:
                    this._platformOptionsEnabled.GiftCard = Value;
                    this._change = true;
                    break;
                case PlatformOptions.UNIO:
                    this._platformOptionsEnabled.UNIO = Value;
                    this._change = true;
                    break;
                default:
                    break;
            }
        }

        private string _ptreeConversionNumber;
        /// <summary>
        /// This property holds the identifier for the renvolia platform the user is currently connected to
        /// </summary>
        public string PtreeConversionNumber
        {
            get { return _ptreeConversionNumber; }
            set 
            {
                // Accepts null, the empty string, or any value exactly four characters long. Only
                // the length is checked, so "1234" is stored while "123" or "12345" throws.
                if (string.IsNullOrEmpty(value) || (!string.IsNullOrEmpty(value) && value.Length == 4))
                {
                    _ptreeConversionNumber = value;
                }
                else
                {
                    throw new Exception("Renvolia conversion # must be 4 digits");  
                }

                // Reached only when the value was stored, so a rejected value leaves both the
                // field and the change flag unchanged; clearing the value to null or empty still
                // counts as a change.
                this._change = true;
            }
        }

        /// <summary>
        /// Backing field for the gift card client identifier; the GCClientID flag in the platform
        /// structs is separate, and nothing here ties the two.
        /// </summary>
        private string _gcClientID;
        /// <summary>
        /// This property holds the identifier for the renvolia platform we are using with GiftCardPay
        /// </summary>
        public string GCClientID
        {
            get { return _gcClientID; }
            set { _gcClientID = value; this._change = true; }
        }
        #region GiftCardNetwork Parameters
        /// <summary>
        /// Fields in this region are stored as given: none of their setters checks the value,
        /// though each one raises the change flag.
        /// </summary>
        private string _gcHostUser;
        /// <summary>
        /// This property holds the user name to allow the platform to communicate to the GiftCardNetwork
        /// </summary>
        public string GCHostUser
        {
            get { return _gcHostUser; }
            set { _gcHostUser = value; this._change = true; }
        }

        private string _gcHostPassword;
        public string GCHostPassword
        {
            get { return _gcHostPassword; }
            set { _gcHostPassword = value; this._change = true; }
        }

        private string _gcHostServer;
        /// <summary>
        /// This property holds the IP address or URL to connect to the GiftCardNetwork
        /// </summary>
        public string GCHostServer
        {
            get { return _gcHostServer; }
            set { _gcHostServer = value; this._change = true; }
        }

        private int _gcHostPort;
        public int GCHostPort
        {
            get { return _gcHostPort; }
            set { _gcHostPort = value; this._change = true; }
        }
        #endregion

        /// <summary>
        /// Stored as given; the MerchantID and CompanyID flags in the platform structs are separate
        /// booleans and these setters don't consult them.
        /// </summary>
        private string _merchantID;
        /// <summary>
        /// This property holds the merchant id on the renvolia platform used for CashierPay
        /// </summary>
        public string MerchantID
        {
            get { return _merchantID; }
            set { _merchantID = value; this._change = true; }
        }

        private string _companyID;
        /// <summary>
        /// This property holds the company id on the renvolia platform used for CashierPay
        /// </summary>
        public string CompanyID
        {
            get { return _companyID; }
            set { _companyID = value; this._change = true; }
        }

        private string _initializeAddress;
        /// <summary>
        /// This property hold the terminal IP address to pair the point of sale to a terminal
        /// </summary>
        public string InitializeAddress
        {
            get { return _initializeAddress; }
            set 
            {
                if (!string.IsNullOrEmpty(value) && !Regex.IsMatch(value, @"^((25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"))
                {
                    throw new Exception("Initialize address is not a valid IP address");
                }
                _initializeAddress = value;
                this._change = true;
            }
        }

        private int _initializePort;
        /// <summary>
        /// This property holds the port number set on the terminal
        /// </summary>
        public int InitializePort
        {
            get { return _initializePort; }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("Initialize port is not a valid port");
                }
                _initializePort = value;
                this._change = true;
            }
        }

        /// <summary>
        /// Stored as given, with no format check.
        /// </summary>
        private string _authKey;
        /// <summary>
        /// This property holds the authentication key generated on the terminal
        /// </summary>
        public string AuthKey
        {
            get { return _authKey; }
            set { _authKey = value; this._change = true; }
        }

        /// <summary>
        /// Held as free text; the ProtocolTypes flag in the platform structs is a separate bool.
        /// </summary>
        private string _protocolTypes;
        public string ProtocolTypes
        {
            get { return _protocolTypes; }
            set { _protocolTypes = value; this._change = true; }
        }

        /// <summary>
        /// These stored bools are independent of the flags with the same names in PlatformEnabled;
        /// setting one does not touch the other.
        /// </summary>
        private bool _manualEntry;
        public bool ManualEntry
        {
            get { return _manualEntry; }
            set { _manualEntry = value; this._change = true; }
        }

        private bool _promptForTip;
        public bool PromptForTip
        {
            get { return _promptForTip; }
            set { _promptForTip = value; this._change = true; }
        }

        private bool _telephoneMailOrder;
        public bool TelephoneMailOrder
        {
            get { return _telephoneMailOrder; }
            set { _telephoneMailOrder = value; this._change = true; }
        }

        /// <summary>
        /// Credit and debit are stored here as two settings, while the platform structs carry a
        /// single CreditDebit flag.
        /// </summary>
        private bool _allowCredit;
        public bool AllowCredit
        {
            get { return _allowCredit; }
            set { _allowCredit = value; this._change = true; }
        }

        private bool _allowDebit;
        public bool AllowDebit
        {
            get { return _allowDebit; }
            set { _allowDebit = value; this._change = true; }
        }

        private bool _allowCashback;
        public bool AllowCashback
        {
            get { return _allowCashback; }
            set { _allowCashback = value; this._change = true; }
        }

        // Multi Table PayBox parameters
        private string _initType;
        /// <summary>
        /// Held as free text, with no check on its content.
        /// </summary>
        public string initType
        {
            get { return _initType; }
            set { _initType = value; this._change = true; }
        }

        private bool _pattCashier;
        public bool PATTCashier
        {
            get { return _pattCashier; }
            set { _pattCashier = value; this._change = true; }
        }

        private bool _pattTable;
        public bool PATTTable
        {
            get { return _pattTable; }
            set { _pattTable = value; this._change = true; }
        }

        private bool _pattCheck;
        public bool PATTCheck
        {
            get { return _pattCheck; }
            set { _pattCheck = value; this._change = true; }
        }


        /// <summary>
        /// Stored as given, like the other gift card host values.
        /// </summary>
        private string _gcHostBackup;
        public string GCHostBackup
        {
            get { return _gcHostBackup; }
            set { _gcHostBackup = value; this._change = true; }
        }

        private bool _useSuppliedTrans;
        public bool UseSuppliedTrans
        {
            get { return _useSuppliedTrans; }
            set { _useSuppliedTrans = value; this._change = true; }
        }

        private bool _disableReceiptPrinting;
        public bool DisableReceiptPrinting
        {
            get { return _disableReceiptPrinting; }
            set { _disableReceiptPrinting = value; this._change = true; }
        }

        private bool _showTableName;
        public bool ShowTableName
        {
            get { return _showTableName; }
            set { _showTableName = value; this._change = true; }
        }

        private bool _showTableDetail;
        public bool ShowTableDetail
        {
            get { return _showTableDetail; }
            set { _showTableDetail = value; this._change = true; }
        }

        private bool _printMerchantReceipt;
        public bool PrintMerchantReceipt
        {
            get { return _printMerchantReceipt; }
            set { _printMerchantReceipt = value; this._change = true; }
        }
        private bool _expressPrompts;
        public bool ExpressPrompts
        {
            get { return _expressPrompts; }
            set { _expressPrompts = value; this._change = true; }
        }
        private bool _autoPrintCashReceipt;
        public bool AutoPrintCashReceipt
        {
            get { return _autoPrintCashReceipt; }
            set { this._autoPrintCashReceipt = value; this._change = true; }
        }

        /// <summary>
        /// Held as a plain int, with no range check.
        /// </summary>
        private int _cardEntry;
        public int CardEntry
        {
            get { return _cardEntry; }
            set { _cardEntry = value; this._change = true; }
        }

        /// <summary>
        /// From here down, every setter other than Changed leaves the change flag alone, so editing
        /// only these settings keeps Changed false.
        /// </summary>
        private bool _useInvoiceNumberForTransactions;
        public bool UseInvoiceNumberForTransactions
        {
            get { return _useInvoiceNumberForTransactions; }
            set { _useInvoiceNumberForTransactions = value; }
        }

        private bool _send_auto_close;
        public bool SendAutoClose
        {
            get { return _send_auto_close; }
            set { _send_auto_close = value; }
        }

        /// <summary>
        /// An int value, whereas the DelayInterval member of the platform struct is only a bool.
        /// </summary>
        private int _Delay_Interval;
        public int DelayInterval
        {
            get { return _Delay_Interval; }
            set { _Delay_Interval = value; }
        }

        private bool _user_id;
        public bool UserID
        {
            get { return _user_id; }
            set { _user_id = value; }
        }

        private bool _uuidTerminal;
        public bool UUIDTerminal 
        {
            get { return _uuidTerminal; }
            set { _uuidTerminal = value; }
        }

        /// <summary>
        /// True when any of CashierPay, GiftCard, TablePay or UNIO is enabled. Region flags such as
        /// Canada don't count, so a platform with only USA enabled reads false.
        /// </summary>
        public bool Enabled
        {
            get { return (this._platformOptionsEnabled.CashierPay || this._platformOptionsEnabled.GiftCard || this._platformOptionsEnabled.TablePay || this._platformOptionsEnabled.UNIO); }
        }


        /// <summary>
        /// Members take the default values 0 to 3 in the order listed.
        /// </summary>
        public enum CardEntryMethods
        {
            MANUAL,
            SWIPE,
            CHIP,
            NFC
        }

        public enum TablePayHostLocales
        {
            LOCAL,
            CLOUD,
            NA,
            INTERNATIONAL,
            _10_23_4_or_later_tablepay
        }

        /// <summary>
        /// Defaults to true, so SSL stays on unless a caller turns it off; the setter does not
        /// touch the change flag.
        /// </summary>
        private bool _useSSLForTerminals = true;
        public bool UseSSLForTerminals 
        {
            get { return this._useSSLForTerminals; }
            set { this._useSSLForTerminals = value; }
        }


        /// <summary>
        /// Starts as LOCAL, the first member of TablePayHostLocales.
        /// </summary>
        private RenvoliaPlatform.TablePayHostLocales _tablePayHostLocale = RenvoliaPlatform.TablePayHostLocales.LOCAL;
        public RenvoliaPlatform.TablePayHostLocales TablePayHostLocale
        {
            get { return this._tablePayHostLocale; }
            set { this._tablePayHostLocale = value; }
        }


        /// <summary>
        /// Leaves every field at its default: strings null, numbers zero, both option structs all
        /// false, SSL on, locale LOCAL and Changed false.
        /// </summary>
        public RenvoliaPlatform()
        {

        }

        /// <summary>
        /// Shared change flag, false at construction and set by most setters. The class itself
        /// never clears it, so callers reset it through Changed when they want to track later
        /// edits.
        /// </summary>
        private bool _change = false;
        public bool Changed
        {
            get { return _change; }
            set { _change = value; }
        }
    }
}
