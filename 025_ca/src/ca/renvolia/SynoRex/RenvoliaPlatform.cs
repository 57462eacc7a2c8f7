/*
 * Holds the settings of one payment platform: identity, ports, gift-card host, merchant and
 * terminal options, and two sets of feature flags. Flags arrive as 64-bit masks through
 * SetPlatformAvailable and SetPlatformEnabled, and the nested platform struct decodes each bit
 * position into a bool. PlatformOptions names those same bit positions, and GetEnableValue packs
 * part of the enabled set back into a mask. Most setters validate their input, store it and then
 * raise the shared _change flag, which callers read and reset through Changed. Enabled reports
 * whether any of the four product flags is on in the enabled set.
 */
using System;

using PayLTool;

namespace ca.renvolia.SynoRex
{
    public class RenvoliaPlatform
    {
        #region Public Declarations
        /// <summary>
        /// Decoded view of a 64-bit option mask, one bool per bit. Its field order does not follow
        /// bit order: Bermuda is bit 35 but is declared among the countries. Being a struct, it is
        /// copied on assignment and on every property read.
        /// </summary>
        public struct platform
        {
            public bool CashierPay;
            public bool TablePay;
            public bool GiftCard;
            public bool UNIO;

            public bool Canada;
            public bool USA;
            public bool Bermuda;

            public bool InitializeAddress;
            public bool TerminalPair;
            public bool APIAuthKey;
            public bool ProtocolTypes;
            public bool ManualEntry;
            public bool PromptForTip;
            public bool TelephoneMailOrder;


            /// <summary>
            /// Only for Bank Unio
            /// </summary>
            public bool CreditDebit;
            /// <summary>
            /// Only for Bank Unio
            /// </summary>
            public bool SupportInitialization;
            /// <summary>
            /// Only for Bank Unio
            /// </summary>
            public bool StatusRetrieval;


            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool MerchantID;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool CompanyID;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool MerchantTerminalNo;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool BatchClose;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool BatchTotals;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool GCConversionNo;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool GCClientID;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool OldTablePay;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool APIAuthKeyTerminal;
            /// <summary>
            /// Only for Fendazo
            /// </summary>
            public bool AllowCashBack;

            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool RetrieveSerial;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool UseSuppliedTrans;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool AddInSupport;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool DisableReceiptPrinting;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool UseInvoiceNumberForTransactions;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool SendAutoClose;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool DelayInterval;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool UserID;
            /// <summary>
            /// Only for Elavon
            /// </summary>
            public bool UUIDTerminal;


            /// <summary>
            /// Sets each field when its bit in Options is on. For example, Options = 35 (32 + 2 +
            /// 1) sets CashierPay (bit 0), TablePay (bit 1) and USA (bit 5) and leaves the rest
            /// false. Math.Pow returns a double, so each mask is converted to Int64 for the AND,
            /// and the long result is compared with the double power; powers of two up to 2^35 are
            /// exact in a double. Being internal, it cannot be called from outside the assembly; in
            /// this class SetPlatformAvailable and SetPlatformEnabled use it.
            /// </summary>
            internal platform(Int64 Options)
            {

                CashierPay = ((Options & Convert.ToInt64(Math.Pow(2, 0))) == Math.Pow(2, 0));
                TablePay = ((Options & Convert.ToInt64(Math.Pow(2, 1))) == Math.Pow(2, 1));
                GiftCard = ((Options & Convert.ToInt64(Math.Pow(2, 2))) == Math.Pow(2, 2));
                UNIO = ((Options & Convert.ToInt64(Math.Pow(2, 3))) == Math.Pow(2, 3));

                Canada = ((Options & Convert.ToInt64(Math.Pow(2, 4))) == Math.Pow(2, 4));
                USA = ((Options & Convert.ToInt64(Math.Pow(2, 5))) == Math.Pow(2, 5));
                // Bit 35 lies past the Elavon bits 26 to 34, so the mask needs Int64 to carry it;
                // Options = 34359738368 (2^35) sets only Bermuda.
                Bermuda = ((Options & Convert.ToInt64(Math.Pow(2, 35))) == Math.Pow(2, 35));

                InitializeAddress = ((Options & Convert.ToInt64(Math.Pow(2, 6))) == Math.Pow(2, 6));
                TerminalPair = ((Options & Convert.ToInt64(Math.Pow(2, 7))) == Math.Pow(2, 7));
                APIAuthKey = ((Options & Convert.ToInt64(Math.Pow(2, 8))) == Math.Pow(2, 8));
                ProtocolTypes = ((Options & Convert.ToInt64(Math.Pow(2, 9))) == Math.Pow(2, 9));
                ManualEntry = ((Options & Convert.ToInt64(Math.Pow(2, 10))) == Math.Pow(2, 10));
                PromptForTip = ((Options & Convert.ToInt64(Math.Pow(2, 11))) == Math.Pow(2, 11));
                TelephoneMailOrder = ((Options & Convert.ToInt64(Math.Pow(2, 12))) == Math.Pow(2, 12));
                CreditDebit = ((Options & Convert.ToInt64(Math.Pow(2, 13))) == Math.Pow(2, 13));
                SupportInitialization = ((Options & Convert.ToInt64(Math.Pow(2, 14))) == Math.Pow(2, 14));
                StatusRetrieval = ((Options & Convert.ToInt64(Math.Pow(2, 15))) == Math.Pow(2, 15));
                MerchantID = ((Options & Convert.ToInt64(Math.Pow(2, 16))) == Math.Pow(2, 16));
                CompanyID = ((Options & Convert.ToInt64(Math.Pow(2, 17))) == Math.Pow(2, 17));
                MerchantTerminalNo = ((Options & Convert.ToInt64(Math.Pow(2, 18))) == Math.Pow(2, 18));
                BatchClose = ((Options & Convert.ToInt64(Math.Pow(2, 19))) == Math.Pow(2, 19));
                BatchTotals = ((Options & Convert.ToInt64(Math.Pow(2, 20))) == Math.Pow(2, 20));
                GCConversionNo = ((Options & Convert.ToInt64(Math.Pow(2, 21))) == Math.Pow(2, 21));
                GCClientID = ((Options & Convert.ToInt64(Math.Pow(2, 22))) == Math.Pow(2, 22));
                OldTablePay = ((Options & Convert.ToInt64(Math.Pow(2, 23))) == Math.Pow(2, 23));
                APIAuthKeyTerminal = ((Options & Convert.ToInt64(Math.Pow(2, 24))) == Math.Pow(2, 24));
                AllowCashBack = ((Options & Convert.ToInt64(Math.Pow(2, 25))) == Math.Pow(2, 25));
                RetrieveSerial = ((Options & Convert.ToInt64(Math.Pow(2, 26))) == Math.Pow(2, 26));
                UseSuppliedTrans = ((Options & Convert.ToInt64(Math.Pow(2, 27))) == Math.Pow(2, 27));
                AddInSupport = ((Options & Convert.ToInt64(Math.Pow(2, 28))) == Math.Pow(2, 28));
                DisableReceiptPrinting = ((Options & Convert.ToInt64(Math.Pow(2, 29))) == Math.Pow(2, 29));
                UseInvoiceNumberForTransactions = ((Options & Convert.ToInt64(Math.Pow(2, 30))) == Math.Pow(2, 30));
                SendAutoClose = ((Options & Convert.ToInt64(Math.Pow(2, 31))) == Math.Pow(2, 31));
                DelayInterval = ((Options & Convert.ToInt64(Math.Pow(2, 32))) == Math.Pow(2, 32));
                UserID = ((Options & Convert.ToInt64(Math.Pow(2, 33))) == Math.Pow(2, 33));
                UUIDTerminal = ((Options & Convert.ToInt64(Math.Pow(2, 34))) == Math.Pow(2, 34));
            }
        }

        public enum CardEntryMethods
        {
            MANUAL = 0,
            SWIPE = 1,
            CHIP = 2,
            NFC = 3,
        }

        /// <summary>
        /// Each member is a bit position, not a mask. An option's mask is 2 to the power of its
        /// value, the same positions the platform constructor tests, so TablePay = 1 is mask 2 and
        /// Bermuda = 35 is mask 2^35. ManaulEntry = 10 lines up with the struct's ManualEntry
        /// field.
        /// </summary>
        public enum PlatformOptions : long
        {
            CashierPay = 0,
            TablePay = 1,
            GiftCard = 2,
            UNIO = 3,

            Canada = 4,
            USA = 5,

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
            UUIDTerminal = 34,
            Bermuda = 35
        }

        /// <summary>
        /// TablePayHostLocale holds one of these; LOCAL = 0 is what a new instance reports because
        /// the field has no initializer.
        /// </summary>
        public enum TablePayHostLocales
        {
            LOCAL = 0,
            CLOUD = 1
        }
        #endregion

        #region RenvoliaPlatform Declarations
        public const string __XMLROOTNODENAME = "PaymentProcessors";

        private String _platformID;
        private String _platformName;
        /// <summary>
        /// Decoded from the mask given to SetPlatformAvailable and kept separate from the enabled
        /// set, which SetPlatformEnabled, the PlatformEnabled setter and SetEnabledValue change.
        /// </summary>
        private platform _platformOptionsAvailable;
        private platform _platformOptionsEnabled;
        private String _platformFileName;
        private int _platformPort;
        private int _tablePayPort;
        private int _terminalPort;

        private String _ralnefenConversionNumber;
        private String _gcClientID;

        private String _gcHostUser;
        private String _gcHostPassword;
        private String _gcHostServer;
        private int _gcHostPort;

        private String _merchantID;
        private String _companyID;

        private String _initializeAddress;
        private int _initializePort;
        private String _authKey;

        private String _protocolTypes;

        private bool _manualEntry;
        private bool _promptForTip;
        private bool _telephoneMailOrder;
        private bool _allowCredit;
        private bool _allowDebit;
        private bool _allowCashback;
        /// <summary>
        /// Starts as true, unlike the other bool fields, which start false.
        /// </summary>
        private bool _useSSLForTerminals = true;

        private String _initType;
        private bool _pattCashier;
        private bool _pattTable;
        private bool _pattCheck;

        private String _gcHostBackup;

        private bool _useSuppliedTrans;

        private bool _disableReceiptPrinting;

        private bool _showTableName;

        private bool _showTableDetail;

        private bool _printMerchantReceipt;

        private bool _expressPrompts;

        private bool _autoPrintCashReceipt;

        private int _cardEntry;

        private bool _useInvoiceNumberForTransactions = false;
        private bool _send_auto_close = false;
        private int _Delay_Interval = 0;
        private bool _user_id = false;
        private bool _uuidTerminal = false;

        private TablePayHostLocales _tablePayHostLocale;
        #endregion

        /// <summary>
        /// Dirty flag shared by the setters: most of them raise it after storing a value, and
        /// within this class only the Changed setter can set it back to false.
        /// </summary>
        bool _change;
        public String ID
        {
            get { return _platformID; }
            set
            {
                _platformID = value;
                _change = true;
            }
        }

        public String DisplayName
        {
            get { return _platformName; }
            set
            {
                _platformName = value;
                _change = true;
            }
        }

        public String FileName
        {
            get { return _platformFileName; }
            set
            {
                _platformFileName = value;
                _change = true;
            }
        }

        /// <summary>
        /// Values above 65535 throw before anything is stored, so a rejected port leaves both the
        /// old value and _change untouched; 65535 and below, including 0, are accepted.
        /// </summary>
        public int PlatformPort
        {
            get
            {
                return _platformPort;
            }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("Platform port is not a valid port");
                }
                _platformPort = value;
                _change = true;
            }
        }

        /// <summary>
        /// Same 65535 check as PlatformPort, with its own message.
        /// </summary>
        public int TablePayPort
        {
            get
            {
                return _tablePayPort;
            }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("TablePay port is not a valid port");
                }
                _tablePayPort = value;
                _change = true;
            }
        }


        /// <summary>
        /// The getter returns a copy of the struct, so changing a field on the returned value does
        /// not alter the stored set.
        /// </summary>
        public platform PlatformAvailable { get { return _platformOptionsAvailable; } }

        /// <summary>
        /// Replacing the whole set here does not raise _change, unlike SetPlatformEnabled and
        /// SetEnabledValue; the getter hands back a copy.
        /// </summary>
        public platform PlatformEnabled { get { return _platformOptionsEnabled; } set { _platformOptionsEnabled = value; } }

        /// <summary>
        /// Write-only; decodes the mask into a fresh platform value and leaves _change as it was.
        /// </summary>
        public Int64 SetPlatformAvailable { set { _platformOptionsAvailable = new platform(value); } }

        /// <summary>
        /// Decodes the mask like SetPlatformAvailable but counts as a change; for example, 4 leaves
        /// only GiftCard on, which makes Enabled true.
        /// </summary>
        public Int64 SetPlatformEnabled { set { _platformOptionsEnabled = new platform(value); _change = true; } }

        /// <summary>
        /// Same 65535 check as the other port setters.
        /// </summary>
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
                _change = true;
            }
        }

        /// <summary>
        /// Null or empty is stored as given, which clears the value; anything else must be exactly
        /// 4 characters long, so "1234" is stored and "123" throws without touching the field.
        /// </summary>
        public String RalnefenConversionNumber
        {
            get { return _ralnefenConversionNumber; }
            set
            {
                if (!String.IsNullOrEmpty(value) && value.Length != 4)
                {
                    throw new Exception("Renvolia conversion # must be 4 digits");
                }

                _ralnefenConversionNumber = value;
                _change = true;
            }
        }

        public String GCClientID
        {
            get { return _gcClientID; }
            set
            {
                _gcClientID = value;
                _change = true;
            }
        }

        public String GCHostUser
        {
            get { return _gcHostUser; }
            set
            {
                _gcHostUser = value;
                _change = true;
            }
        }

        public String GCHostPassword
        {
            get { return _gcHostPassword; }
            set
            {
                _gcHostPassword = value;
                _change = true;
            }
        }

        public String GCHostServer
        {
            get { return _gcHostServer; }
            set
            {
                _gcHostServer = value;
                _change = true;
            }
        }

        /// <summary>
        /// Takes any int, without the 65535 check the other port setters apply.
        /// </summary>
        public int GCHostPort
        {
            get
            {
                return _gcHostPort;
            }
            set
            {
                _gcHostPort = value;
                _change = true;
            }
        }

        public String MerchantID
        {
            get { return _merchantID; }
            set
            {
                _merchantID = value;
                _change = true;
            }
        }

        public String CompanyID
        {
            get { return _companyID; }
            set
            {
                _companyID = value;
                _change = true;
            }
        }

        public String InitializeAddress
        {
            get { return _initializeAddress; }
            set
            {
                if (!String.IsNullOrEmpty(value) && !System.Text.RegularExpressions.Regex.IsMatch(value, @"^((25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"))
                {
                    throw new Exception("Initialize address is not a valid IP address");
                }

                _initializeAddress = value;
                _change = true;
            }
        }

        /// <summary>
        /// Same 65535 check as the other port setters.
        /// </summary>
        public int InitializePort
        {
            get
            {
                return _initializePort;
            }
            set
            {
                if (value > 65535)
                {
                    throw new Exception("Initialize port is not a valid port");
                }
                _initializePort = value;
                _change = true;
            }
        }

        public String AuthKey
        {
            get { return _authKey; }
            set
            {
                _authKey = value;
                _change = true;
            }
        }

        public String ProtocolTypes
        {
            get { return _protocolTypes; }
            set
            {
                _protocolTypes = value;
                _change = true;
            }
        }

        public bool ManualEntry
        {
            get { return _manualEntry; }
            set
            {
                _manualEntry = value;
                _change = true;
            }
        }

        public bool PromptForTip
        {
            get { return _promptForTip; }
            set
            {
                _promptForTip = value;
                _change = true;
            }
        }

        public bool TelephoneMailOrder
        {
            get { return _telephoneMailOrder; }
            set
            {
                _telephoneMailOrder = value;
                _change = true;
            }
        }

        public bool AllowCredit
        {
            get { return _allowCredit; }
            set
            {
                _allowCredit = value;
                _change = true;
            }
        }

        public bool AllowDebit
        {
            get { return _allowDebit; }
            set
            {
                _allowDebit = value;
                _change = true;
            }
        }

        public bool AllowCashback
        {
            get { return _allowCashback; }
            set
            {
                _allowCashback = value;
                _change = true;
            }
        }

        public String initType
        {
            get { return _initType; }
            set
            {
                _initType = value;
                _change = true;
            }
        }

        public bool PATTCashier
        {
            get { return _pattCashier; }
            set
            {
                _pattCashier = value;
                _change = true;
            }
        }

        public bool PATTTable
        {
            get { return _pattTable; }
            set
            {
                _pattTable = value;
                _change = true;
            }
        }

        public bool PATTCheck
        {
            get { return _pattCheck; }
            set
            {
                _pattCheck = value;
                _change = true;
            }
        }

        public String GCHostBackup
        {
            get
            {
                return _gcHostBackup;
            }
            set
            {
                _gcHostBackup = value;
                _change = true;
            }
        }

        public bool UseSuppliedTrans
        {
            get { return _useSuppliedTrans; }
            set
            {
                _useSuppliedTrans = value;
                _change = true;
            }
        }

        public bool DisableReceiptPrinting
        {
            get { return _disableReceiptPrinting; }
            set
            {
                _disableReceiptPrinting = value;
                _change = true;
            }
        }

        public bool ShowTableName
        {
            get { return _showTableName; }
            set
            {
                _showTableName = value;
                _change = true;
            }
        }

        public bool ShowTableDetail
        {
            get { return _showTableDetail; }
            set
            {
                _showTableDetail = value;
                _change = true;
            }
        }

        public bool PrintMerchantReceipt
        {
            get { return _printMerchantReceipt; }
            set
            {
                _printMerchantReceipt = value;
                _change = true;
            }
        }

        public bool ExpressPrompts
        {
            get { return _expressPrompts; }
            set
            {
                _expressPrompts = value;
                _change = true;
            }
        }

        public bool AutoPrintCashReceipt
        {
            get { return _autoPrintCashReceipt; }
            set
            {
                _autoPrintCashReceipt = value;
                _change = true;
            }
        }

        /// <summary>
        /// Plain int with no validation; CardEntryMethods gives names to 0 through 3.
        /// </summary>
        public int CardEntry
        {
            get
            {
                return _cardEntry;
            }
            set
            {
                _cardEntry = value;
                _change = true;
            }
        }

        /// <summary>
        /// This setter and the next four (SendAutoClose, DelayInterval, UserID, UUIDTerminal) store
        /// the value without raising _change, so Changed keeps whatever it held before.
        /// </summary>
        public bool UseInvoiceNumberForTransactions
        {
            get { return _useInvoiceNumberForTransactions; }
            set
            {
                _useInvoiceNumberForTransactions = value;
            }
        }

        public bool SendAutoClose
        {
            get
            {
                return _send_auto_close;
            }
            set
            {
                _send_auto_close = value;
            }
        }

        /// <summary>
        /// A millisecond-free int value here, while the platform struct's DelayInterval is only the
        /// bool for bit 32.
        /// </summary>
        public int DelayInterval
        {
            get
            {
                return _Delay_Interval;
            }
            set
            {
                _Delay_Interval = value;
            }

        }
        public bool UserID
        {
            get
            {
                return _user_id;
            }
            set
            {
                _user_id = value;
            }

        }
        public bool UUIDTerminal
        {
            get
            {
                return _uuidTerminal;
            }
            set
            {
                _uuidTerminal = value;
            }
        }

        /// <summary>
        /// True when any of CashierPay, GiftCard, TablePay or UNIO is on in the enabled set.
        /// Country and settings bits do not count, so a mask of 16 (Canada only) reports false.
        /// </summary>
        public bool Enabled
        {
            get { return (_platformOptionsEnabled.CashierPay || _platformOptionsEnabled.GiftCard || _platformOptionsEnabled.TablePay || _platformOptionsEnabled.UNIO); }
        }

        /// <summary>
        /// Not tracked by _change; starts true from its field.
        /// </summary>
        public bool UseSSLForTerminals
        {
            get
            {
                return _useSSLForTerminals;
            }
            set
            {
                _useSSLForTerminals = value;
            }
        }

        /// <summary>
        /// Exposes the shared dirty flag; its setter is the way to reset it to false.
        /// </summary>
        public bool Changed
        {
            get { return _change; }
            set { _change = value; }
        }

        /// <summary>
        /// Packs a platform value into a long by adding each set bit's power of two; addition
        /// equals OR here because each bit is added at most once. Only bits 0 to 5 and bit 35 are
        /// read, so GetEnableValue(new platform(mask)) returns mask with bits 6 to 34 cleared. For
        /// example, CashierPay and USA on give 1 + 32 = 33.
        /// </summary>
        public long GetEnableValue(platform objPlatform)
        {
            long iValue = 0;

            if (objPlatform.CashierPay) iValue += Convert.ToInt32(Math.Pow(2, 0));
            if (objPlatform.TablePay) iValue += Convert.ToInt32(Math.Pow(2, 1));
            if (objPlatform.GiftCard) iValue += Convert.ToInt32(Math.Pow(2, 2));
            if (objPlatform.UNIO) iValue += Convert.ToInt32(Math.Pow(2, 3));

            if (objPlatform.Canada) iValue += Convert.ToInt32(Math.Pow(2, 4));
            if (objPlatform.USA) iValue += Convert.ToInt32(Math.Pow(2, 5));
            // 2^35 does not fit in Int32, so the mask is an Int64, like the stored platform_enable.
            if (objPlatform.Bermuda) iValue += Convert.ToInt64(Math.Pow(2, 35));

            return iValue;
        }

        /// <summary>
        /// Changes one flag of the stored enabled set in place, which a caller cannot do through
        /// PlatformEnabled because that getter returns a copy. Only CashierPay, TablePay, GiftCard
        /// and UNIO are handled; any other option reaches default, changes nothing and leaves
        /// _change as it was.
        /// </summary>
        public void SetEnabledValue(PlatformOptions Option, bool Value)
        {
            switch (Option)
            {
                case PlatformOptions.CashierPay:
                    _platformOptionsEnabled.CashierPay = Value;
                    _change = true;
                    break;
                case PlatformOptions.TablePay:
                    _platformOptionsEnabled.TablePay = Value;
                    _change = true;
                    break;
                case PlatformOptions.GiftCard:
                    _platformOptionsEnabled.GiftCard = Value;
                    _change = true;
                    break;
                case PlatformOptions.UNIO:
                    _platformOptionsEnabled.UNIO = Value;
                    _change = true;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Not tracked by _change; reads LOCAL until set.
        /// </summary>
        public TablePayHostLocales TablePayHostLocale
        {
            get
            {
                return _tablePayHostLocale;
            }
            set
            {
                _tablePayHostLocale = value;
            }
        }


    }
}
