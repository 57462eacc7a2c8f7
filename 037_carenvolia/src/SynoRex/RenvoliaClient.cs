/*
 * Holds one client account record (identity, address, client-type flags, licence and pricing data,
 * software versions and nested collections) and converts it to and from an XML string through the
 * XmlData property. GetXmlData writes scalar values as attributes on one root element and appends
 * the XML that each nested collection produces for itself. LoadXmlData reads that shape back
 * through the public setters, so trimming, the one-time CreatedBy rule and version-baseline
 * capture all apply while loading. The version setters record their first value as a baseline;
 * SoftwareVersionChanged compares against it until CommitChanges moves it. Static helpers compute
 * licence expiry dates, licence periods and client numbers from a billing cycle's numeric value.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using ca.renvolia.SynoRex.Finance;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// A mutable client record. The parameterless constructor plus field initializers give it a
    /// full set of defaults, and XmlData loads into or writes out every persisted field. Validation
    /// methods report problems as a ValidationResult instead of throwing, and the date helpers
    /// treat (int)BillingCycle as a count of months.
    /// </summary>
    [Serializable]
    public class RenvoliaClient
    {
        /// <summary>
        /// Shared by GetXmlData, which writes it as the root element name, and LoadXmlData, which
        /// returns without changing anything when the document's root element has a different name.
        /// </summary>
        public const string __XMLROOTNODENAME = "RenvoliaClient";

        /// <summary>
        /// IsActive is true only for Active. The status is written to XML by name and parsed back
        /// with Enum.Parse.
        /// </summary>
        public enum ActiveStatuses
        {
            Active = 0,
            Inactive = 1
        }
        /// <summary>
        /// A bit-flag set, so one client can carry several types; for example, Dealer | ISO is
        /// 0x0A. Undefined is zero, which HasClientType always reports as present.
        /// ValidateClientDetails rejects Undefined and rejects Client combined with any other flag.
        /// </summary>
        [Flags]
        public enum ClientTypes
        {
            Undefined = 0x00,
            Client = 0x01,
            Dealer = 0x02,
            SoftwareDeveloper = 0x04,
            ISO = 0x08,
            Processor = 0x10,
            Support = 0x20
        }
        /// <summary>
        /// Flags that can combine: Direct | DealerNetwork is 0x03. Enum.ToString writes such a
        /// value as "Direct, DealerNetwork", and Enum.Parse in LoadXmlData accepts that
        /// comma-separated form.
        /// </summary>
        [Flags]
        public enum DeveloperProductsSalesChannels
        {
            Undefined = 0x00,
            Direct = 0x01,
            DealerNetwork = 0x02
        }

        /// <summary>
        /// A small value type that bundles a client's id, name and type flags so they can be passed
        /// around without the full record.
        /// </summary>
        public struct ClientIdentificationToken
        {
            public string ClientId { get; set; }
            public string ClientName { get; set; }
            public RenvoliaClient.ClientTypes ClientType { get; set; }
        }

        /// <summary>
        /// Maps a client name to a discount value. All additions are routed through AddDiscount, so
        /// a zero discount for a name already present removes that entry instead of storing it.
        /// Also has its own XML form, which RenvoliaClient embeds as a child element.
        /// </summary>
        [Serializable]
        public class VolumeDiscountMatrix : Dictionary<string, double>
        {
            /// <summary>
            /// Name of this matrix's root element. RenvoliaClient.LoadXmlData also looks for a
            /// child element with this name to find the matrix.
            /// </summary>
            public const string __XMLROOTNODENAME = "VolumeDiscountMatrix";

            /// <summary>
            /// Hides Dictionary.Add, so the AddDiscount rules apply only to calls made through a
            /// VolumeDiscountMatrix-typed reference; calls through the base type or a dictionary
            /// interface reach the base Add directly. LoadXmlData calls this method.
            /// </summary>
            public new void Add(string key, double value)
            {
                AddDiscount(key, value);
            }

            /// <summary>
            /// A null, empty or whitespace name is ignored without error. For an existing name,
            /// zero removes the entry and any other value overwrites it. For example,
            /// AddDiscount("North", 0.1) adds the entry, AddDiscount("North", 0.15) replaces it,
            /// and AddDiscount("North", 0) removes it.
            /// </summary>
            public void AddDiscount(string clientName, double discount)
            {
                if (string.IsNullOrWhiteSpace(clientName))
                    return;

                if (ContainsKey(clientName))
                {
                    if (discount == 0d)
                        Remove(clientName);
                    else
                        this[clientName] = discount;
                }
                else
                    base.Add(clientName, discount);
            }

            /// <summary>
            /// Reading serializes the current entries. Writing merges the parsed entries into the
            /// existing ones, since nothing clears the dictionary first: names already present are
            /// overwritten or removed by AddDiscount, and other entries stay.
            /// </summary>
            public string XmlData
            {
                get { return GetXmlData(); }
                set { LoadXmlData(value); }
            }

            /// <summary>
            /// Builds a VolumeDiscountMatrix root element with one VolumeDiscount child per entry,
            /// each carrying ClientName and Discount attributes. InnerXml of the document is
            /// returned, so the text has no XML declaration and can be appended straight into
            /// another element's InnerXml.
            /// </summary>
            private string GetXmlData()
            {
                XmlDocument xmlDoc = new XmlDocument();

                xmlDoc.AppendChild(xmlDoc.CreateElement(VolumeDiscountMatrix.__XMLROOTNODENAME));

                // Children appear in the dictionary's enumeration order. LoadXmlData does not
                // depend on that order.
                foreach (KeyValuePair<string, double> vmr in this)
                {
                    XmlNode vmrNode = xmlDoc.CreateElement("VolumeDiscount");

                    vmrNode.Attributes.Append(xmlDoc.CreateAttribute("ClientName"));
                    vmrNode.Attributes["ClientName"].Value = vmr.Key;

                    vmrNode.Attributes.Append(xmlDoc.CreateAttribute("Discount"));
                    vmrNode.Attributes["Discount"].Value = vmr.Value.ToString();

                    xmlDoc[__XMLROOTNODENAME].AppendChild(vmrNode);
                }

                return xmlDoc.InnerXml;
            }

            /// <summary>
            /// Parses the text. It does nothing when the root element is not VolumeDiscountMatrix,
            /// and adds each child whose ClientName and Discount attributes are both present and
            /// non-blank. The inner catch skips a single entry whose discount does not convert, so
            /// later entries still load. The outer catch absorbs parse errors and leaves whatever
            /// was loaded up to that point.
            /// </summary>
            private void LoadXmlData(string xmlData)
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    // Assigning InnerXml parses the whole string. Malformed text throws here, the
                    // outer catch takes it, and the matrix is left as it was.
                    xmlDoc.InnerXml = xmlData;

                    if (xmlDoc[__XMLROOTNODENAME] == null)
                        return;

                    foreach (XmlNode xmlNode in xmlDoc[__XMLROOTNODENAME].ChildNodes)
                    {
                        if (xmlNode.Attributes["ClientName"] != null && !string.IsNullOrWhiteSpace(xmlNode.Attributes["ClientName"].Value) &&
                            xmlNode.Attributes["Discount"] != null && !string.IsNullOrWhiteSpace(xmlNode.Attributes["Discount"].Value))
                        {
                            try
                            {
                                // Goes through the hiding Add and so through AddDiscount. A "0"
                                // discount for a name already held removes that name.
                                Add(xmlNode.Attributes["ClientName"].Value, Convert.ToDouble(xmlNode.Attributes["Discount"].Value));
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Zero is ActiveStatuses.Active, so a new client starts active.
        /// </summary>
        private ActiveStatuses _activeStatus = 0;
        private string _address = string.Empty;
        private string _address2 = string.Empty;
        /// <summary>
        /// Starts as Annual. The date helpers add (int)BillingCycle months, so this default also
        /// sets the step size they use.
        /// </summary>
        private FinanceGlobal.BillingCycles _billingCycle = FinanceGlobal.BillingCycles.Annual;
        private string _billToClientId = string.Empty;
        private string _city = string.Empty;
        private string _clientId = string.Empty;
        private string _clientName = string.Empty;
        private string _clientSoftwareVersion = string.Empty;
        private int _clientSoftwareVersionBuild = 0;
        private int _clientSoftwareVersionRelease = 0;
        /// <summary>
        /// Zero is Undefined, which ValidateClientDetails reports as an error. The legacy indicator
        /// field stays empty until the ClientType setter runs.
        /// </summary>
        private ClientTypes _clientType = 0;
        private string _cloudManagedByClientId = string.Empty;
        private DateTime? _commissionEndDate = null;
        private string _commissionSalesAssociate = string.Empty;
        private DateTime? _commissionStartDate = null;
        private string _contact = string.Empty;
        private RenvoliaContacts _contacts = new RenvoliaContacts();
        private string _country = string.Empty;
        private decimal _couponLicensePrice = 0m;
        private string _createdBy = string.Empty;
        /// <summary>
        /// Takes the construction time. LoadXmlData replaces it when the XML carries a non-blank
        /// CreatedOn attribute.
        /// </summary>
        private DateTime _createdOn = DateTime.Now;
        private string _currencyType = string.Empty;
        private string _customDisplayName = string.Empty;
        private string _deactivationNotes = string.Empty;
        private string _dealerClientId = string.Empty;
        private string _dealerClientName = string.Empty;
        private DealerPOSProducts _dealerPOSProducts = new DealerPOSProducts();
        private decimal _debitCreditLicensePrice = 0m;
        private bool _deferredBilling = false;
        private DeveloperProductsSalesChannels _developerProductsSoldVia = 0;
        private bool _directBilling = false;
        private Guid _emailTemplateNewLicense = Guid.Empty;
        private Guid _emailTemplateRenewal = Guid.Empty;
        private string _emailAddress = string.Empty;
        private bool _excludeFromBulkUpdates = false;
        private bool _excludeFromStatistics = false;
        private int _expirationGracePeriod = 0;
        private int _expirationMonth = 0;
        private decimal _giftCardLicensePrice = 0m;
        private POSProducts _installedPOSProducts = new POSProducts();
        private string _installedTerminalTypes = string.Empty;
        private bool _isTestAccount = false;
        private string _legacyClientTypeIndicator = string.Empty;
        /// <summary>
        /// MinValue until it is set or loaded. ValidateLicenseDetails then warns, because the value
        /// is far more than 30 days in the past.
        /// </summary>
        private DateTime _licenseExpirationDate = DateTime.MinValue;
        private int _licensePeriod = 0;
        private List<RenvoliaClientLocation> _locations = new List<RenvoliaClientLocation>();
        private decimal _loyaltyLicensePrice = 0m;
        private DateTime? _nextBillingDate = null;
        private string _notes = string.Empty;
        private PaymentGateways _paymentGateways = new PaymentGateways();
        private PaymentProcessors _paymentProcessors = new PaymentProcessors();
        private decimal _renvoliaGiftCardLicensePrice = 0m;
        private PaymentTerminalTypes _paymentTerminalTypes = new PaymentTerminalTypes();
        private string _paymentTerms = string.Empty;
        private string _phoneNumber = string.Empty;
        private List<string> _platformRestrictions = new List<string>();
        private string _poNumber = string.Empty;
        private string _postalCode = string.Empty;
        /// <summary>
        /// Empty means no baseline has been captured yet. The first assignment to
        /// ClientSoftwareVersion fills it.
        /// </summary>
        private string _previousClientSoftwareVersion = string.Empty;
        /// <summary>
        /// -1 marks "not yet captured" for the previous client build and release numbers. The first
        /// assignment to the matching property replaces it.
        /// </summary>
        private int _previousClientSoftwareVersionBuild = -1;
        private int _previousClientSoftwareVersionRelease = -1;
        /// <summary>
        /// Baseline that SoftwareVersionChanged compares SoftwareVersion against. It is filled on
        /// the first assignment and moved by CommitChanges.
        /// </summary>
        private string _previousSoftwareVersion = string.Empty;
        /// <summary>
        /// -1 marks "not yet captured" for the previous software build and release. The first
        /// assignment replaces it, and CommitChanges moves the release baseline.
        /// </summary>
        private int _previousSoftwareVersionBuild = -1;
        private int _previousSoftwareVersionRelease = -1;
        private string _processorMerchantId = string.Empty;
        private decimal _promoCardLicensePrice = 0m;
        private string _province = string.Empty;
        private string _quickBooksGLAccount = string.Empty;
        private string _softwareVersion = string.Empty;
        private int _softwareVersionBuild = 0;
        private int _softwareVersionRelease = 0;
        private int _terminalLicenses = 0;
        private int _terminalLicensesUsed = 0;
        private VolumeDiscountMatrix _volumeDiscounts = new VolumeDiscountMatrix();

        /// <summary>
        /// Does nothing beyond the field initializers. Each collection field starts as its own
        /// empty instance, so LoadXmlData can fill DealerPOSProducts, Contacts and the other
        /// collections through their getters.
        /// </summary>
        public RenvoliaClient()
        {
        }

        public ActiveStatuses ActiveStatus
        {
            get { return _activeStatus; }
            set { _activeStatus = value; }
        }

        /// <summary>
        /// Like most string setters here, it stores the trimmed value. A null value throws
        /// NullReferenceException, because Trim is called on it.
        /// </summary>
        public string Address
        {
            get { return _address; }
            set { _address = value.Trim(); }
        }

        public string Address2
        {
            get { return _address2; }
            set { _address2 = value.Trim(); }
        }

        public string BillToClientId
        {
            get { return _billToClientId; }
            set { _billToClientId = value.Trim(); }
        }

        public FinanceGlobal.BillingCycles BillingCycle
        {
            get { return _billingCycle; }
            set { _billingCycle = value; }
        }

        public string City
        {
            get { return _city; }
            set { _city = value.Trim(); }
        }

        public string ClientId
        {
            get { return _clientId; }
            set { _clientId = value.Trim(); }
        }

        public string ClientName
        {
            get { return _clientName; }
            set { _clientName = value.Trim(); }
        }

        /// <summary>
        /// Gives an empty string while ClientName is blank; otherwise the name followed by the id
        /// in parentheses. For example, name "North Shop" with id "R000000042" gives "North Shop
        /// (R000000042)".
        /// </summary>
        public string ClientNameAndId
        {
            get
            {
                if (string.IsNullOrWhiteSpace(ClientName))
                    return string.Empty;

                return $"{ClientName} ({ClientId})";
            }
        }

        /// <summary>
        /// Stores the trimmed value. While the previous client version is still empty, the same
        /// assignment also records it as that baseline. Once set to something non-empty, the
        /// baseline is not changed by later assignments, and nothing in this class moves it
        /// afterwards.
        /// </summary>
        public string ClientSoftwareVersion
        {
            get { return _clientSoftwareVersion; }
            set
            {
                _clientSoftwareVersion = value.Trim();

                if (_previousClientSoftwareVersion.Equals(string.Empty))
                {
                    _previousClientSoftwareVersion = value;
                }
            }
        }

        /// <summary>
        /// The first assignment, while the previous build is still at its -1 sentinel, also records
        /// that value as the previous client build.
        /// </summary>
        public int ClientSoftwareVersionBuild
        {
            get { return _clientSoftwareVersionBuild; }
            set
            {
                _clientSoftwareVersionBuild = value;

                if (_previousClientSoftwareVersionBuild == -1)
                {
                    _previousClientSoftwareVersionBuild = value;
                }
            }
        }

        /// <summary>
        /// Same first-assignment capture as the build, using the previous client release sentinel.
        /// </summary>
        public int ClientSoftwareVersionRelease
        {
            get { return _clientSoftwareVersionRelease; }
            set
            {
                _clientSoftwareVersionRelease = value;

                if (_previousClientSoftwareVersionRelease == -1)
                {
                    _previousClientSoftwareVersionRelease = value;
                }
            }
        }

        public string ClientSoftwareVersionReleaseAndBuild
        {
            get { return $"{ClientSoftwareVersion}.{ClientSoftwareVersionRelease}.{ClientSoftwareVersionBuild}"; }
        }

        /// <summary>
        /// Also recomputes the legacy indicator: "R" only when the value is exactly Client, and "D"
        /// for every other value, including combinations such as Client | Dealer. This is the only
        /// place that indicator changes.
        /// </summary>
        public ClientTypes ClientType
        {
            get { return _clientType; }
            set
            {
                _clientType = value;
                _legacyClientTypeIndicator = _clientType == ClientTypes.Client ? "R" : "D";
            }
        }

        /// <summary>
        /// Recomputed on every read from the current flags by GetClientTypeDisplayString.
        /// </summary>
        public string ClientTypeDisplayString 
        { 
            get { return GetClientTypeDisplayString(); } 
        }

        /// <summary>
        /// Upper-cases with the current culture, then trims, so ids compare case-insensitively once
        /// stored. A null value throws.
        /// </summary>
        public string CloudManagedByClientId
        {
            get { return _cloudManagedByClientId; }
            set { _cloudManagedByClientId = value.ToUpper().Trim(); }
        }

        public DateTime? CommissionEndDate
        {
            get { return _commissionEndDate; }
            set { _commissionEndDate = value; }
        }

        public string CommissionSalesAssociate
        {
            get { return _commissionSalesAssociate; }
            set { _commissionSalesAssociate = value; }
        }

        public DateTime? CommissionStartDate
        {
            get { return _commissionStartDate; }
            set { _commissionStartDate = value; }
        }

        public string Contact
        {
            get { return _contact; }
            set { _contact = value.Trim(); }
        }

        public RenvoliaContacts Contacts
        {
            get { return _contacts; }
            set { _contacts = value; }
        }

        public string Country
        {
            get { return _country; }
            set { _country = value.Trim(); }
        }

        public decimal CouponLicensePrice
        {
            get { return _couponLicensePrice; }
            set { _couponLicensePrice = value; }
        }

        /// <summary>
        /// A value that trims to empty leaves the field blank, so a later assignment can still set
        /// it. Because LoadXmlData assigns through this setter, a CreatedBy already set before
        /// loading survives a load.
        /// </summary>
        public string CreatedBy
        {
            get { return _createdBy; }
            set
            {
                //  CreatedBy cannot be changed after it gets set once
                if (string.IsNullOrWhiteSpace(_createdBy))
                    _createdBy = value.Trim();
            }
        }

        /// <summary>
        /// Freely settable, unlike CreatedBy. LoadXmlData overwrites the construction-time default
        /// from the CreatedOn attribute.
        /// </summary>
        public DateTime CreatedOn
        {
            get { return _createdOn; }
            set { _createdOn = value; }
        }

        public string CurrencyType
        {
            get { return _currencyType; }
            set { _currencyType = value; }
        }

        public string CustomDisplayName
        {
            get { return _customDisplayName; }
            set { _customDisplayName = value.Trim(); }
        }

        public string DeactivationNotes
        {
            get { return _deactivationNotes; }
            set { _deactivationNotes = value.Trim(); }
        }

        /// <summary>
        /// Still written and read under the DealerClientId XML attribute, so existing XML keeps
        /// round-tripping. Any use raises an obsolete warning at compile time.
        /// </summary>
        [Obsolete("Use 'ClientId_Dealer'")]
        public string DealerClientId
        {
            get { return _dealerClientId; }
            set { _dealerClientId = value.Trim(); }
        }

        public string DealerClientName
        {
            get { return _dealerClientName; }
            set { _dealerClientName = value.Trim(); }
        }

        /// <summary>
        /// Get-only, so the instance made by the field initializer stays in place. LoadXmlData
        /// fills it through its XmlData property instead of replacing it.
        /// </summary>
        public DealerPOSProducts DealerPOSProducts
        {
            get { return _dealerPOSProducts; }
        }

        public decimal DebitCreditLicensePrice
        {
            get { return _debitCreditLicensePrice; }
            set { _debitCreditLicensePrice = value; }
        }

        public bool DeferredBilling
        {
            get { return _deferredBilling; }
            set { _deferredBilling = value; }
        }

        public DeveloperProductsSalesChannels DeveloperProductsSoldVia
        {
            get { return _developerProductsSoldVia; }
            set { _developerProductsSoldVia = value; }
        }

        public bool DirectBilling
        {
            get { return _directBilling; }
            set { _directBilling = value; }
        }

        public Guid EmailTemplateNewLicense
        {
            get { return _emailTemplateNewLicense; }
            set { _emailTemplateNewLicense = value; }
        }

        public Guid EmailTemplateRenewal
        {
            get { return _emailTemplateRenewal; }
            set { _emailTemplateRenewal = value; }
        }

        public string EmailAddress
        {
            get { return _emailAddress; }
            set { _emailAddress = value.Trim(); }
        }

        public bool ExcludeFromBulkUpdates
        {
            get { return _excludeFromBulkUpdates; }
            set { _excludeFromBulkUpdates = value; }
        }

        public bool ExcludeFromStatistics
        {
            get { return _excludeFromStatistics; }
            set { _excludeFromStatistics = value; }
        }

        public int ExpirationGracePeriod
        {
            get { return _expirationGracePeriod; }
            set { _expirationGracePeriod = value; }
        }

        public int ExpirationMonth
        {
            get { return _expirationMonth; }
            set { _expirationMonth = value; }
        }

        public decimal GiftCardLicensePrice
        {
            get { return _giftCardLicensePrice; }
            set { _giftCardLicensePrice = value; }
        }

        /// <summary>
        /// Guid.Empty stands for "no template assigned"; any other Guid counts as assigned.
        /// </summary>
        public bool HasEmailTemplateNewLicense
        {
            get { return (_emailTemplateNewLicense != Guid.Empty); }
        }

        public bool HasEmailTemplateRenewal
        {
            get { return (_emailTemplateRenewal != Guid.Empty); }
        }

        /// <summary>
        /// Serialized through the collection's XMLData property, not XmlData, and only when it
        /// holds entries.
        /// </summary>
        public POSProducts InstalledPOSProducts
        {
            get { return _installedPOSProducts; }
            set { _installedPOSProducts = value; }
        }

        /// <summary>
        /// Stored without trimming. ValidateClientDetails limits it to 500 characters.
        /// </summary>
        public string InstalledTerminalTypes
        {
            get { return _installedTerminalTypes; }
            set { _installedTerminalTypes = value; }
        }

        /// <summary>
        /// Derived from ActiveStatus. GetXmlData writes it as an attribute, but LoadXmlData
        /// restores state from ActiveStatus only.
        /// </summary>
        public bool IsActive
        {
            get { return _activeStatus == ActiveStatuses.Active; }
        }

        /// <summary>
        /// True while ClientId is empty. The setter trims, so an id made only of whitespace also
        /// leaves the record counted as new.
        /// </summary>
        public bool IsNew
        {
            get { return _clientId.Equals(string.Empty); }
        }

        public bool IsTestAccount
        {
            get { return _isTestAccount; }
            set { _isTestAccount = value; }
        }

        /// <summary>
        /// Read-only. It is recalculated only by the ClientType setter, so it is empty on a record
        /// whose type has never been assigned.
        /// </summary>
        public string LegacyClientTypeIndicator
        {
            get { return _legacyClientTypeIndicator; }
        }

        public DateTime LicenseExpirationDate
        {
            get { return _licenseExpirationDate; }
            set { _licenseExpirationDate = value; }
        }

        public int LicensePeriod
        {
            get { return _licensePeriod; }
            set { _licensePeriod = value; }
        }

        /// <summary>
        /// The setter replaces the whole list. LoadXmlData instead appends parsed locations to
        /// whatever list is present at that time.
        /// </summary>
        public List<RenvoliaClientLocation> Locations
        {
            get { return _locations; }
            set { _locations = value; }
        }

        public decimal LoyaltyLicensePrice
        {
            get { return _loyaltyLicensePrice; }
            set { _loyaltyLicensePrice = value; }
        }

        public DateTime? NextBillingDate
        {
            get { return _nextBillingDate; }
            set { _nextBillingDate = value; }
        }

        public PaymentGateways PaymentGateways
        {
            get { return _paymentGateways; }
            set { _paymentGateways = value; }
        }

        public PaymentProcessors PaymentProcessors
        {
            get { return _paymentProcessors; }
            set { _paymentProcessors = value; }
        }

        public decimal RenvoliaGiftCardLicensePrice
        {
            get { return _renvoliaGiftCardLicensePrice; }
            set { _renvoliaGiftCardLicensePrice = value; }
        }

        public PaymentTerminalTypes PaymentTerminalTypes
        {
            get { return _paymentTerminalTypes; }
            set { _paymentTerminalTypes = value; }
        }

        public string PaymentTerms
        {
            get { return _paymentTerms; }
            set { _paymentTerms = value; }
        }

        public string PhoneNumber
        {
            get { return _phoneNumber; }
            set { _phoneNumber = value.Trim(); }
        }

        /// <summary>
        /// Exposes the live list: callers that add to it change this record directly.
        /// </summary>
        public List<string> PlatformRestrictions
        {
            get { return _platformRestrictions; }
            set { _platformRestrictions = value; }
        }

        public string PONumber
        {
            get { return _poNumber; }
            set { _poNumber = value.Trim(); }
        }

        public string PostalCode
        {
            get { return _postalCode; }
            set { _postalCode = value.Trim(); }
        }

        public string ProcessorMerchantId
        {
            get { return _processorMerchantId; }
            set { _processorMerchantId = value.Trim(); }
        }

        public decimal PromoCardLicensePrice
        {
            get { return _promoCardLicensePrice; }
            set { _promoCardLicensePrice = value; }
        }

        public string Province
        {
            get { return _province; }
            set { _province = value.Trim(); }
        }

        public string Notes
        {
            get { return _notes; }
            set { _notes = value.Trim(); }
        }

        public string QuickBooksGLAccount
        {
            get { return _quickBooksGLAccount; }
            set { _quickBooksGLAccount = value.Trim(); }
        }

        /// <summary>
        /// Stores the trimmed value. The first assignment, while the baseline is empty, also
        /// becomes the previous software version that SoftwareVersionChanged and CommitChanges work
        /// with.
        /// </summary>
        public string SoftwareVersion
        {
            get { return _softwareVersion; }
            set 
            { 
                _softwareVersion = value.Trim();

                if (_previousSoftwareVersion.Equals(string.Empty))
                {
                    _previousSoftwareVersion = value;
                }
            }
        }

        /// <summary>
        /// Compares the version string and the release number against their baselines; the build
        /// number is not part of the test. For example, with baseline "4.2" release 3, moving to
        /// release 4 gives true, while changing only the build from 17 to 18 gives false.
        /// </summary>
        public bool SoftwareVersionChanged
        {
            get => !_softwareVersion.Equals(_previousSoftwareVersion) || !_softwareVersionRelease.Equals(_previousSoftwareVersionRelease);
        }

        /// <summary>
        /// The first assignment, while the previous build is at -1, records that value as the
        /// previous software build.
        /// </summary>
        public int SoftwareVersionBuild
        {
            get { return _softwareVersionBuild; }
            set 
            { 
                _softwareVersionBuild = value;

                if (_previousSoftwareVersionBuild == -1)
                {
                    _previousSoftwareVersionBuild = value;
                }
            }
        }

        /// <summary>
        /// The first assignment also fills the release baseline. Later assignments leave the
        /// baseline alone until CommitChanges copies the current release into it.
        /// </summary>
        public int SoftwareVersionRelease
        {
            get { return _softwareVersionRelease; }
            set 
            { 
                _softwareVersionRelease = value;

                if (_previousSoftwareVersionRelease == -1)
                {
                    _previousSoftwareVersionRelease = value;
                }
            }
        }

        public string SoftwareVersionReleaseAndBuild
        {
            get { return $"{SoftwareVersion}.{SoftwareVersionRelease}.{SoftwareVersionBuild}"; }
        }

        public int TerminalLicenses
        {
            get { return _terminalLicenses; }
            set { _terminalLicenses = value; }
        }

        /// <summary>
        /// True only when more terminals are used than licensed. With 5 licensed, 6 used gives -1
        /// and so true, while 5 used gives 0 and so false.
        /// </summary>
        public bool TerminalLicensesExceeded
        {
            get { return TerminalLicensesAvailable < 0; }
        }

        public int TerminalLicensesUsed
        {
            get { return _terminalLicensesUsed; }
            set { _terminalLicensesUsed = value; }
        }

        /// <summary>
        /// Can be negative; TerminalLicensesExceeded relies on that.
        /// </summary>
        public int TerminalLicensesAvailable
        {
            get { return _terminalLicenses - _terminalLicensesUsed; }
        }

        public VolumeDiscountMatrix VolumeDiscounts
        {
            get { return _volumeDiscounts; }
            set { _volumeDiscounts = value; }
        }

        /// <summary>
        /// Reading builds a fresh XML string. Writing loads into this existing instance, so values
        /// not present in the XML keep their current state.
        /// </summary>
        public string XmlData
        {
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }

        /// <summary>
        /// Copies the current version string and release into their baselines, so
        /// SoftwareVersionChanged reads false until one of them changes again. The build baselines
        /// and the client-version baselines are not touched.
        /// </summary>
        public void CommitChanges()
        {
            _previousSoftwareVersion = _softwareVersion;
            _previousSoftwareVersionRelease = _softwareVersionRelease;
        }

        public static RenvoliaClient.ClientTypes GetClientTypeByClientTypeIndicator(string clientTypeIndicator)
        {
            switch (clientTypeIndicator)
            {
                case "R":
                    return RenvoliaClient.ClientTypes.Client;

                case "D":
                    return RenvoliaClient.ClientTypes.Dealer;

                case "I":
                    return RenvoliaClient.ClientTypes.ISO;

                case "S":
                    return RenvoliaClient.ClientTypes.SoftwareDeveloper;

                default:
                    return RenvoliaClient.ClientTypes.Undefined;
            }
        }

        /// <summary>
        /// Produces only two indicators: "R" when the type is exactly Client, and "D" for any other
        /// value, including combined flags. This is the same rule the ClientType setter uses.
        /// </summary>
        public static string GetClientTypeIndicatorByClientType(ClientTypes clientType)
        {
            if (clientType == ClientTypes.Client)
                return "R";
            else
                return "D";
        }

        /// <summary>
        /// Each matching flag is joined onto the running string with ", ". Starting from empty, the
        /// first join yields a leading ", ", and the final Trim removes it. For example, Dealer |
        /// ISO goes "" → ", Dealer" → ", Dealer, ISO" → "Dealer, ISO". Flags other than these four
        /// add nothing, and Undefined yields "".
        /// </summary>
        public string GetClientTypeDisplayString()
        {
            var displayString = string.Empty;

            if (HasClientType(ClientTypes.Client))
                displayString = string.Join(", ", displayString, "Client");

            if (HasClientType(ClientTypes.SoftwareDeveloper))
                displayString = string.Join(", ", displayString, "Developer");

            if (HasClientType(ClientTypes.Dealer))
                displayString = string.Join(", ", displayString, "Dealer");

            if (HasClientType(ClientTypes.ISO))
                displayString = string.Join(", ", displayString, "ISO");

            return displayString.Trim(' ', ',');
        }

        /// <summary>
        /// True when every bit of the argument is set. With ClientType Dealer | ISO (0x0A),
        /// HasClientType(Dealer) tests 0x0A &amp; 0x02 == 0x02 and gives true. An argument of
        /// Undefined (0) always gives true, and a combined argument needs all of its bits.
        /// </summary>
        public bool HasClientType(RenvoliaClient.ClientTypes clientType)
        {
            return (ClientType & clientType) == clientType;
        }

        /// <summary>
        /// Runs both checks every time and passes both results to the ValidationResult constructor
        /// that takes an array, so errors and warnings from each part end up in one result.
        /// </summary>
        public ValidationResult Validate()
        {
            return new ValidationResult(new ValidationResult[] { ValidateClientDetails(), ValidateLicenseDetails() });
        }

        /// <summary>
        /// The three client-type checks form an else-if chain, so at most one type error is
        /// reported. For example, Client | Dealer fails the second test, because
        /// HasClientType(Client) is true but the type is not exactly Client. A Dealer with a blank
        /// ClientSoftwareVersion fails the third test.
        /// </summary>
        public ValidationResult ValidateClientDetails()
        {
            ValidationResult result = new ValidationResult();

            if (ClientType == ClientTypes.Undefined)
                result.AddError("At least one Client Type must be selected");
            else if (HasClientType(ClientTypes.Client) && ClientType != ClientTypes.Client)
                result.AddError("Client Type of Client/Retailer cannot have Dealer/Developer/ISO types selected");
            else if (HasClientType(ClientTypes.Dealer) && string.IsNullOrWhiteSpace(ClientSoftwareVersion))
                result.AddError("Dealer must have a default Client Software Version");

            // The required-field checks below are independent of each other, so every blank field
            // adds its own error.
            if (string.IsNullOrWhiteSpace(ClientName))
                result.AddError("Client Name is required and cannot be blank");

            if (string.IsNullOrWhiteSpace(Address))
                result.AddError("Address is required and cannot be blank");

            if (string.IsNullOrWhiteSpace(City))
                result.AddError("City is required and cannot be blank");

            if (string.IsNullOrWhiteSpace(Country))
                result.AddError("Country is required and cannot be blank");

            if (string.IsNullOrWhiteSpace(Province))
                result.AddError("Province is required and cannot be blank");

            if (string.IsNullOrWhiteSpace(PostalCode))
                result.AddError("Postal/Zip Code is required and cannot be blank");

            // Only the version string is tested, even though the message also names release and
            // build, which are integers that are always present.
            if (string.IsNullOrWhiteSpace(SoftwareVersion))
                result.AddError("Software Version, Release and Build are required");

            if (InstalledTerminalTypes.Length > 500)
                result.AddError("Installed Terminal Types cannot exceed 500 characters");

            return result;
        }

        /// <summary>
        /// Expiry-date problems are added as warnings. The direct-billing rules are added as
        /// errors.
        /// </summary>
        public ValidationResult ValidateLicenseDetails()
        {
            ValidationResult result = new ValidationResult();

            // A date more than 30 days before today gets the "not valid" warning, including the
            // MinValue default. For example, if today is the 15th of June, an expiry on the 15th
            // of May is before the 16th of May and warns here.
            if (LicenseExpirationDate.Date < DateTime.Now.Date.AddDays(-30))
                result.AddWarning($"License Expiration Date is not valid {LicenseExpirationDate.ToShortDateString()}");
            else
            {
                // Both dates are moved to 23:59:59 of their own day, so the comparison works on
                // calendar days and ignores time of day. An expiry on an earlier day within the
                // 30-day window therefore gets the second warning.
                DateTime licenseDate = new DateTime(LicenseExpirationDate.Date.AddDays(1).AddSeconds(-1).Ticks); //  last second of the day
                DateTime actualDate = new DateTime(DateTime.Now.Date.AddDays(1).AddSeconds(-1).Ticks); //  last second of the day

                if (licenseDate < actualDate)
                    result.AddWarning("License Expiration Date is before, or equal, to todays date");
            }

            // Applies to any record with the Client flag set and direct billing on. Both checks
            // can fail together.
            if (HasClientType(ClientTypes.Client) && DirectBilling)
            {
                if (DebitCreditLicensePrice == 0m)
                    result.AddError("Clients marked as Direct Billing must have a valid Credit/Debit license price (cannot be zero)");

                if (string.IsNullOrWhiteSpace(QuickBooksGLAccount))
                    result.AddError("Clients marked as Direct Billing must have a GL Account assigned");
            }

            return result;
        }

        /// <summary>
        /// Leaves the record alone when both ExpirationMonth and LicensePeriod are already
        /// positive. Otherwise it sets the month after the expiry date's month, a 12-month period
        /// and a 30-day grace period. For example, an expiry in March gives ExpirationMonth 4, and
        /// December wraps to 1. The MinValue default, which is in January, gives 2.
        /// </summary>
        public void TransitionExpirationDate()
        {
            if (ExpirationMonth > 0 && LicensePeriod > 0)
                return;

            DateTime newDate = LicenseExpirationDate.AddMonths(1);

            ExpirationMonth = newDate.Month;
            LicensePeriod = 12;
            ExpirationGracePeriod = 30;
        }

        /// <summary>
        /// Parses the client's "major.minor" SoftwareVersion into a RenvoliaSoftwareVersionRelease
        /// together with its release and build. If that fails, it records an exception and an error
        /// and returns before touching any location. Each location is parsed the same way; a
        /// location that fails is skipped with its own error, and one that compares lower than the
        /// client is given the client's version, release and build. Locations with equal or higher
        /// versions are not changed.
        /// </summary>
        public ValidationResult SyncLocationSoftwareVersions()
        {
            ValidationResult result = new ValidationResult();
            RenvoliaSoftwareVersionRelease customerVersion = new RenvoliaSoftwareVersionRelease();
            string[] components;

            // Only the first two dot-separated parts are used. For example, "4" has no second part
            // and throws IndexOutOfRangeException, an empty string fails Convert.ToInt32 with
            // FormatException, and "4.2.9" reads as 4 and 2.
            components = SoftwareVersion.Split('.');

            try
            {
                customerVersion.MajorVersion = Convert.ToInt32(components[0]);
                customerVersion.MinorVersion = Convert.ToInt32(components[1]);
                customerVersion.ReleaseNumber = SoftwareVersionRelease;
                customerVersion.BuildNumber = SoftwareVersionBuild;
            }
            catch (Exception ex)
            {
                result.AddException(ex);
                result.AddError("An error occured updating Location Software Versions");
                return result;
            }

            foreach (RenvoliaClientLocation loc in Locations)
            {
                RenvoliaSoftwareVersionRelease locationVersion = new RenvoliaSoftwareVersionRelease();

                // The same two-part parse as for the client, applied to this location's own
                // version string.
                components = loc.SoftwareVersion.Split('.');

                try
                {
                    locationVersion.MajorVersion = Convert.ToInt32(components[0]);
                    locationVersion.MinorVersion = Convert.ToInt32(components[1]);
                    locationVersion.ReleaseNumber = loc.SoftwareVersionRelease;
                    locationVersion.BuildNumber = loc.SoftwareVersionBuild;
                }
                catch (Exception ex)
                {
                    result.AddException(ex);
                    result.AddError($"An error occured updating Location Software Version for Location {loc.LocationId}");
                    continue;
                }

                // Written as !(>=) so that only the >= operator of RenvoliaSoftwareVersionRelease
                // is relied on. Equal versions leave the location untouched.
                if (!(locationVersion >= customerVersion))
                {
                    // Copies all three parts, so the location then matches the client exactly.
                    loc.SoftwareVersion = SoftwareVersion;
                    loc.SoftwareVersionRelease = SoftwareVersionRelease;
                    loc.SoftwareVersionBuild = SoftwareVersionBuild;
                }
            }

            // Holds one error, plus its exception, per location that could not be parsed. It is
            // empty when everything parsed, whether or not any location changed.
            return result;
        }

        /// <summary>
        /// Starts at 23:59:59 on the last day of startingMonth in the current year, then adds
        /// (int)billingCycle months at a time until the result is no longer before now. For
        /// example, with startingMonth 3 and a cycle whose value is 3, viewed in August: 31 March
        /// is past, so it steps to 30 June and then to 30 September. A startingMonth outside 1–12
        /// makes the DateTime constructor throw.
        /// </summary>
        public static DateTime GetLicenseExpirationDate(
            SynoRex.Finance.FinanceGlobal.BillingCycles billingCycle,
            int startingMonth,
            bool exendFromToday)
        {
            DateTime result;

            result = DateTime.Now;
            result = new DateTime(result.Year, startingMonth, 1);
            // Moves to the first of the following month. The next line then steps back one second
            // into the last moment of the chosen month.
            result = result.AddMonths(1); //  get the date,after the month that has been stipulated
            result = result.AddSeconds(-1); //  subtract a second to get the last second of the previous month

            //  check to see if today's date is after the calculated cycle, if it is, then advance to next cycle
            if (result < DateTime.Now)
            {
                while (result < DateTime.Now)
                {
                    result = result.AddMonths((int)billingCycle);
                }
            }

            return result;
        }

        /// <summary>
        /// For Annual, it counts how many one-month steps from startingDate it takes to reach or
        /// pass expirationDate. Because the loop is a do-while, the count is at least 1. For
        /// example, from the 15th of January to the 14th of April at 23:59:59 the steps reach the
        /// 15th of February, March and April, giving 3. Any other cycle returns its numeric value
        /// and ignores both dates.
        /// </summary>
        public static int GetLicensePeriodInMonths(
            SynoRex.Finance.FinanceGlobal.BillingCycles billingCycle,
            DateTime startingDate,
            DateTime expirationDate)
        {
            int result = 0;

            if (billingCycle == FinanceGlobal.BillingCycles.Annual)
            {
                do
                {
                    result++;
                    startingDate = startingDate.AddMonths(1);
                } while (startingDate < expirationDate);
            }
            else
            {
                result = (int)(SynoRex.Finance.FinanceGlobal.BillingCycles)billingCycle;
            }

            return result;
        }

        /// <summary>
        /// Moves LicenseExpirationDate forward and returns it. The new value is the last second of
        /// the month that lies (int)BillingCycle months after the current expiry month; the day and
        /// time of the old value do not matter. For example, an expiry in March with a cycle value
        /// of 12 becomes 23:59:59 on the 31st of March one year later.
        /// </summary>
        public DateTime RenewLicenseExpirationDate()
        {
            DateTime dt;

            dt = new DateTime(LicenseExpirationDate.Year, LicenseExpirationDate.Month, 1, 0, 0, 0);
            dt = dt.AddMonths(1);
            dt = dt.AddMonths((int)BillingCycle);
            dt = dt.AddSeconds(-1); //  subtract a second to get the last second of the previous month
            LicenseExpirationDate = dt;

            return LicenseExpirationDate;
        }
        /// <summary>
        /// Annual returns the current month. Monthly, Quarterly and SemiAnnual return the month
        /// reached by adding the cycle's value to now; for example, November plus 3 gives 2. Any
        /// other cycle, Undefined included, returns 0.
        /// </summary>
        public static int GetNewLicenseExpirationMonthByBillingCycle(SynoRex.Finance.FinanceGlobal.BillingCycles billingCycle)
        {
            DateTime dateNow;

            switch (billingCycle)
            {
                case FinanceGlobal.BillingCycles.Annual:
                    dateNow = DateTime.Now;
                    return dateNow.Month;

                case FinanceGlobal.BillingCycles.Monthly:
                    dateNow = DateTime.Now;
                    dateNow = dateNow.AddMonths((int)billingCycle);
                    return dateNow.Month;

                case FinanceGlobal.BillingCycles.Quarterly:
                    dateNow = DateTime.Now;
                    dateNow = dateNow.AddMonths((int)billingCycle);
                    return dateNow.Month;

                case FinanceGlobal.BillingCycles.SemiAnnual:
                    dateNow = DateTime.Now;
                    dateNow = dateNow.AddMonths((int)billingCycle);
                    return dateNow.Month;
            }

            return 0;
        }

        /// <summary>
        /// Prefixes the next number, zero-padded to 9 digits, with the indicator from
        /// GetClientTypeIndicatorByClientType. For example, lastClientNumber 41 with type Client
        /// gives "R000000042", and any non-Client type gives a "D" prefix. PadLeft never truncates,
        /// so larger numbers produce longer ids. Undefined throws a plain Exception.
        /// </summary>
        public static string AssignNextClientNumber(int lastClientNumber, ClientTypes clientType)
        {
            if (clientType == ClientTypes.Undefined)
                throw new Exception("RenvoliaCustomer.AssignNextClientNumber: clientType cannot be Undefined");
            else
                return GetClientTypeIndicatorByClientType(clientType) + (lastClientNumber + 1).ToString().PadLeft(9, '0');
        }

        /// <summary>
        /// Undefined returns MinValue. Otherwise it takes the last second of the given month in the
        /// current year, and for Annual it also adds (int)billingCycle months. Other cycles return
        /// that month end as it is, even if it is already past. A month outside 1–12 makes the
        /// constructor throw, the catch turns that into MinValue, so month 13 gives MinValue.
        /// </summary>
        public static DateTime GetNewLicenseExpirationDate(SynoRex.Finance.FinanceGlobal.BillingCycles billingCycle, int month)
        {
            DateTime dt;

            try
            {
                if ((billingCycle == FinanceGlobal.BillingCycles.Undefined))
                    return DateTime.MinValue;

                dt = DateTime.Now;
                dt = new DateTime(dt.Year, month, 1);
                dt = dt.AddMonths(1); ;
                dt = dt.AddSeconds(-1); //  subtract a second to get the last second of the previous month

                if ((billingCycle == FinanceGlobal.BillingCycles.Annual))
                    dt = dt.AddMonths((int)billingCycle);

                return dt;
            }
            catch (Exception)
            {
                return DateTime.MinValue;
            }
        }

        private void LoadXmlData(string xmlData)
        {
            try
            {
                // A single try wraps the whole load. Any failure, such as malformed XML, a bad
                // number or an unknown enum name, stops loading at that point. Fields assigned
                // before the failure keep their new values and later ones keep their old values;
                // the exception is discarded.
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.InnerXml = xmlData;

                // XML whose root element is not RenvoliaClient leaves the record unchanged.
                if (xmlDoc[__XMLROOTNODENAME] == null)
                    return;

                // Enum.Parse accepts the names GetXmlData writes, and also numeric strings.
                // Throughout this method, an attribute that is missing, or blank for the parsed
                // types, leaves the current value in place.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["ActiveStatus"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ActiveStatus"].Value))
                    this.ActiveStatus = (ActiveStatuses)Enum.Parse(typeof(ActiveStatuses), xmlDoc[__XMLROOTNODENAME].Attributes["ActiveStatus"].Value);

                // Plain string attributes are copied even when empty. Each goes through its
                // setter, so it is trimmed the same way as a direct assignment.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["Address"] != null)
                    this.Address = xmlDoc[__XMLROOTNODENAME].Attributes["Address"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Address2"] != null)
                    this.Address2 = xmlDoc[__XMLROOTNODENAME].Attributes["Address2"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["BillingCycle"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["BillingCycle"].Value))
                    this.BillingCycle = (FinanceGlobal.BillingCycles)Enum.Parse(typeof(FinanceGlobal.BillingCycles), xmlDoc[__XMLROOTNODENAME].Attributes["BillingCycle"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["BillToClientId"] != null)
                    this.BillToClientId = xmlDoc[__XMLROOTNODENAME].Attributes["BillToClientId"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["City"] != null)
                    this.City = xmlDoc[__XMLROOTNODENAME].Attributes["City"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"] != null)
                    this.ClientId = xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientName"] != null)
                    this.ClientName = xmlDoc[__XMLROOTNODENAME].Attributes["ClientName"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersion"] != null)
                    this.ClientSoftwareVersion = xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersion"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionBuild"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionBuild"].Value))
                    this.ClientSoftwareVersionBuild = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionBuild"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionRelease"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionRelease"].Value))
                    this.ClientSoftwareVersionRelease = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionRelease"].Value);

                // Goes through the ClientType setter, which recomputes the legacy indicator. The
                // LegacyClientTypeIndicator attribute in the XML is never read.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["ClientType"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ClientType"].Value))
                    this.ClientType = (ClientTypes)Enum.Parse(typeof(ClientTypes), xmlDoc[__XMLROOTNODENAME].Attributes["ClientType"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Contact"] != null)
                    this.Contact = xmlDoc[__XMLROOTNODENAME].Attributes["Contact"].Value;

                // Nested collections are child elements. Each one receives its element's OuterXml
                // through its own XmlData, and this class parses nothing inside them.
                if (xmlDoc[__XMLROOTNODENAME]["RenvoliaContacts"] != null)
                    Contacts.XmlData = xmlDoc[__XMLROOTNODENAME]["RenvoliaContacts"].OuterXml;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Country"] != null)
                    this.Country = xmlDoc[__XMLROOTNODENAME].Attributes["Country"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["CouponLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["CouponLicensePrice"].Value))
                    this.CouponLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["CouponLicensePrice"].Value);

                // The CreatedBy setter accepts a value only while the field is blank, so a value
                // already present is kept.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["CreatedBy"] != null)
                    this.CreatedBy = xmlDoc[__XMLROOTNODENAME].Attributes["CreatedBy"].Value;

                // DateTime.Parse uses the current culture, as does the CreatedOn.ToString call in
                // GetXmlData, so a round trip expects the same culture. LicenseExpirationDate and
                // NextBillingDate follow the same pattern.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["CreatedOn"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["CreatedOn"].Value))
                    this.CreatedOn = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["CreatedOn"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["CurrencyType"] != null)
                    this.CurrencyType = xmlDoc[__XMLROOTNODENAME].Attributes["CurrencyType"].Value;

                // Read back with InnerText, matching how GetXmlData writes these notes.
                if (xmlDoc[__XMLROOTNODENAME]["DeactivationNotes"] != null)
                    this.DeactivationNotes = xmlDoc[__XMLROOTNODENAME]["DeactivationNotes"].InnerText;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientId"] != null)
                    this.DealerClientId = xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientId"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientName"] != null)
                    this.DealerClientName = xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientName"].Value;

                if (xmlDoc[__XMLROOTNODENAME]["DealerPOSProducts"] != null)
                    this.DealerPOSProducts.XmlData = xmlDoc[__XMLROOTNODENAME]["DealerPOSProducts"].OuterXml;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DebitCreditLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["DebitCreditLicensePrice"].Value))
                    this.DebitCreditLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["DebitCreditLicensePrice"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DeferredBilling"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["DeferredBilling"].Value))
                    this.DeferredBilling = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["DeferredBilling"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DeveloperProductsSoldVia"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["DeveloperProductsSoldVia"].Value))
                    this.DeveloperProductsSoldVia = (DeveloperProductsSalesChannels)Enum.Parse(typeof(DeveloperProductsSalesChannels), xmlDoc[__XMLROOTNODENAME].Attributes["DeveloperProductsSoldVia"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["DirectBilling"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["DirectBilling"].Value))
                    this.DirectBilling = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["DirectBilling"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["EmailAddress"] != null)
                    this.EmailAddress = xmlDoc[__XMLROOTNODENAME].Attributes["EmailAddress"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateNewLicense"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateNewLicense"].Value))
                    this.EmailTemplateNewLicense = new Guid(xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateNewLicense"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateRenewal"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateRenewal"].Value))
                    this.EmailTemplateRenewal = new Guid(xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateRenewal"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromBulkUpdates"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromBulkUpdates"].Value))
                    this.ExcludeFromBulkUpdates = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromBulkUpdates"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromStatistics"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromStatistics"].Value))
                    this.ExcludeFromStatistics = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromStatistics"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationGracePeriod"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationGracePeriod"].Value))
                    this.ExpirationGracePeriod = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationGracePeriod"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationMonth"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationMonth"].Value))
                    this.ExpirationMonth = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationMonth"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardLicensePrice"].Value))
                    this.GiftCardLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardLicensePrice"].Value);

                // This collection exposes XMLData, with a different casing from the other
                // collections' XmlData.
                if (xmlDoc[__XMLROOTNODENAME]["POSProducts"] != null)
                    this.InstalledPOSProducts.XMLData = xmlDoc[__XMLROOTNODENAME]["POSProducts"].OuterXml;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["InstalledTerminalTypes"] != null)
                    this.InstalledTerminalTypes = xmlDoc[__XMLROOTNODENAME].Attributes["InstalledTerminalTypes"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["IsTestAccount"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["IsTestAccount"].Value))
                    this.IsTestAccount = Convert.ToBoolean(xmlDoc[__XMLROOTNODENAME].Attributes["IsTestAccount"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["LicenseExpirationDate"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["LicenseExpirationDate"].Value))
                    this.LicenseExpirationDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["LicenseExpirationDate"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["LicensePeriod"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["LicensePeriod"].Value))
                    this.LicensePeriod = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["LicensePeriod"].Value);

                // Each child node of the Locations element becomes a new RenvoliaClientLocation
                // loaded from its own OuterXml. Entries already in the list are kept, and the new
                // ones are added after them.
                if (xmlDoc[__XMLROOTNODENAME]["Locations"] != null)
                {
                    foreach (XmlNode locNode in xmlDoc[__XMLROOTNODENAME]["Locations"])
                    {
                        Locations.Add(new RenvoliaClientLocation { XmlData = locNode.OuterXml });
                    }
                }

                if (xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyLicensePrice"].Value))
                    this.LoyaltyLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyLicensePrice"].Value);

                // Read only when non-blank. GetXmlData writes this attribute only when it has a
                // value.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["ProcessorMerchantId"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["ProcessorMerchantId"].Value))
                    this.ProcessorMerchantId = xmlDoc[__XMLROOTNODENAME].Attributes["ProcessorMerchantId"].Value;

                // GetXmlData writes an empty string for a null NextBillingDate. The blank check
                // here skips it, so the value stays null.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["NextBillingDate"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["NextBillingDate"].Value))
                    this.NextBillingDate = DateTime.Parse(xmlDoc[__XMLROOTNODENAME].Attributes["NextBillingDate"].Value);

                // Stored as a child element's text, not as an attribute, and set through the
                // trimming setter.
                if (xmlDoc[__XMLROOTNODENAME]["Notes"] != null)
                    this.Notes = xmlDoc[__XMLROOTNODENAME]["Notes"].InnerText;

                if (xmlDoc[__XMLROOTNODENAME]["PaymentProcessors"] != null)
                    this.PaymentProcessors.XmlData = xmlDoc[__XMLROOTNODENAME]["PaymentProcessors"].OuterXml;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardLicensePrice"].Value))
                    this.RenvoliaGiftCardLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardLicensePrice"].Value);

                if (xmlDoc[__XMLROOTNODENAME]["PaymentTerminalTypes"] != null)
                    this.PaymentTerminalTypes.XmlData = xmlDoc[__XMLROOTNODENAME]["PaymentTerminalTypes"].OuterXml;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PaymentTerms"] != null)
                    this.PaymentTerms = xmlDoc[__XMLROOTNODENAME].Attributes["PaymentTerms"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PhoneNumber"] != null)
                    this.PhoneNumber = xmlDoc[__XMLROOTNODENAME].Attributes["PhoneNumber"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PONumber"] != null)
                    this.PONumber = xmlDoc[__XMLROOTNODENAME].Attributes["PONumber"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PostalCode"] != null)
                    this.PostalCode = xmlDoc[__XMLROOTNODENAME].Attributes["PostalCode"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardLicensePrice"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardLicensePrice"].Value))
                    this.PromoCardLicensePrice = Convert.ToDecimal(xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardLicensePrice"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["Province"] != null)
                    this.Province = xmlDoc[__XMLROOTNODENAME].Attributes["Province"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["QuickBooksGLAccount"] != null)
                    this.QuickBooksGLAccount = xmlDoc[__XMLROOTNODENAME].Attributes["QuickBooksGLAccount"].Value;

                // On a fresh instance, these assignments also capture the baselines, so
                // SoftwareVersionChanged is false right after loading. On an instance whose
                // baselines are already set, the loaded values are compared against the older
                // baselines.
                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"] != null)
                    this.SoftwareVersion = xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"].Value;

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value))
                    this.SoftwareVersionBuild = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value))
                    this.SoftwareVersionRelease = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value))
                    this.TerminalLicenses = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value);

                if (xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"] != null &&
                    !string.IsNullOrWhiteSpace(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value))
                    this.TerminalLicensesUsed = Convert.ToInt32(xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value);

                // Merges into the existing matrix through its XmlData setter, following the same
                // AddDiscount rules.
                if (xmlDoc[__XMLROOTNODENAME]["VolumeDiscountMatrix"] != null)
                    this.VolumeDiscounts.XmlData = xmlDoc[__XMLROOTNODENAME]["VolumeDiscountMatrix"].OuterXml;
            }
            catch (Exception)
            {
            }
        }

        private string GetXmlData()
        {
            // Builds one RenvoliaClient root element. Scalar values become attributes, written
            // with ToString in the current culture, and notes become child elements. Each nested
            // collection is appended as XML text, and only when it has entries. Several attributes
            // are written only when set: DeferredBilling and DirectBilling when true,
            // GiftCardLicensePrice and PromoCardLicensePrice when non-zero, and
            // ProcessorMerchantId when non-blank. On load, a missing attribute leaves the default
            // in place.
            XmlDocument xmlDoc = new XmlDocument();

            xmlDoc.AppendChild(xmlDoc.CreateElement(__XMLROOTNODENAME));

            // Each attribute is first appended and then looked up by name to set its value.
            // Attributes appear in the XML in the order of these calls.
            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ActiveStatus"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ActiveStatus"].Value = ActiveStatus.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Address"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Address"].Value = Address.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Address2"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Address2"].Value = Address2.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("BillingCycle"));
            xmlDoc[__XMLROOTNODENAME].Attributes["BillingCycle"].Value = BillingCycle.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("BillToClientId"));
            xmlDoc[__XMLROOTNODENAME].Attributes["BillToClientId"].Value = BillToClientId.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("City"));
            xmlDoc[__XMLROOTNODENAME].Attributes["City"].Value = City.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientId"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientId"].Value = ClientId.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientName"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientName"].Value = ClientName.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientSoftwareVersion"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersion"].Value = ClientSoftwareVersion.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientSoftwareVersionBuild"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionBuild"].Value = ClientSoftwareVersionBuild.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientSoftwareVersionRelease"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientSoftwareVersionRelease"].Value = ClientSoftwareVersionRelease.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ClientType"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ClientType"].Value = ClientType.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Contact"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Contact"].Value = Contact.ToString();

            // Adding to InnerXml reparses the root's existing child markup together with the new
            // text. Earlier children survive, and the root's attributes are not affected because
            // InnerXml covers only child content.
            if (Contacts.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += Contacts.XmlData;

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Country"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Country"].Value = Country.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CouponLicensePrice"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CouponLicensePrice"].Value = CouponLicensePrice.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CreatedBy"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CreatedBy"].Value = CreatedBy.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CreatedOn"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CreatedOn"].Value = CreatedOn.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("CurrencyType"));
            xmlDoc[__XMLROOTNODENAME].Attributes["CurrencyType"].Value = CurrencyType.ToString();

            // Written as a child element and read back with InnerText. It is left out entirely
            // when blank.
            if (!string.IsNullOrWhiteSpace(DeactivationNotes))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("DeactivationNotes"));
                xmlDoc[__XMLROOTNODENAME]["DeactivationNotes"].InnerText = DeactivationNotes.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DealerClientId"));
            xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientId"].Value = DealerClientId.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DealerClientName"));
            xmlDoc[__XMLROOTNODENAME].Attributes["DealerClientName"].Value = DealerClientName.ToString();

            if (DealerPOSProducts.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += DealerPOSProducts.XmlData;

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DebitCreditLicensePrice"));
            xmlDoc[__XMLROOTNODENAME].Attributes["DebitCreditLicensePrice"].Value = DebitCreditLicensePrice.ToString();

            // Written only when true. On load, a missing attribute leaves the default false.
            if (_deferredBilling)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DeferredBilling"));
                xmlDoc[__XMLROOTNODENAME].Attributes["DeferredBilling"].Value = DeferredBilling.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DeveloperProductsSoldVia"));
            xmlDoc[__XMLROOTNODENAME].Attributes["DeveloperProductsSoldVia"].Value = DeveloperProductsSoldVia.ToString();

            // Same rule as DeferredBilling: present only when true.
            if (DirectBilling)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("DirectBilling"));
                xmlDoc[__XMLROOTNODENAME].Attributes["DirectBilling"].Value = DirectBilling.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("EmailAddress"));
            xmlDoc[__XMLROOTNODENAME].Attributes["EmailAddress"].Value = EmailAddress.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("EmailTemplateNewLicense"));
            xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateNewLicense"].Value = EmailTemplateNewLicense.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("EmailTemplateRenewal"));
            xmlDoc[__XMLROOTNODENAME].Attributes["EmailTemplateRenewal"].Value = EmailTemplateRenewal.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ExcludeFromStatistics"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromStatistics"].Value = ExcludeFromStatistics.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ExcludeFromBulkUpdates"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ExcludeFromBulkUpdates"].Value = ExcludeFromBulkUpdates.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ExpirationGracePeriod"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationGracePeriod"].Value = ExpirationGracePeriod.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ExpirationMonth"));
            xmlDoc[__XMLROOTNODENAME].Attributes["ExpirationMonth"].Value = ExpirationMonth.ToString();

            // Zero prices are not written, so loading leaves the field at its zero default.
            if (GiftCardLicensePrice != 0m)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("GiftCardLicensePrice"));
                xmlDoc[__XMLROOTNODENAME].Attributes["GiftCardLicensePrice"].Value = GiftCardLicensePrice.ToString();
            }

            if (InstalledPOSProducts.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += InstalledPOSProducts.XMLData;

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("InstalledTerminalTypes"));
            xmlDoc[__XMLROOTNODENAME].Attributes["InstalledTerminalTypes"].Value = InstalledTerminalTypes;

            // A derived value written for readers of the XML. LoadXmlData does not read it back,
            // and nor does it read LegacyClientTypeIndicator or SoftwareVersionChanged.
            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("IsActive"));
            xmlDoc[__XMLROOTNODENAME].Attributes["IsActive"].Value = IsActive.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("IsTestAccount"));
            xmlDoc[__XMLROOTNODENAME].Attributes["IsTestAccount"].Value = IsTestAccount.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LegacyClientTypeIndicator"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LegacyClientTypeIndicator"].Value = LegacyClientTypeIndicator.ToString(); 

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LicenseExpirationDate"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LicenseExpirationDate"].Value = LicenseExpirationDate.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LicensePeriod"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LicensePeriod"].Value = LicensePeriod.ToString();

            // Adds a Locations wrapper, then appends each location's XmlData as a child.
            // LoadXmlData walks this wrapper's children to rebuild the list.
            if (Locations.Count > 0)
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Locations"));

                foreach (var loc in Locations)
                {
                    xmlDoc[__XMLROOTNODENAME]["Locations"].InnerXml += loc.XmlData;
                }
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("LoyaltyLicensePrice"));
            xmlDoc[__XMLROOTNODENAME].Attributes["LoyaltyLicensePrice"].Value = LoyaltyLicensePrice.ToString();

            if (!string.IsNullOrWhiteSpace(ProcessorMerchantId))
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("ProcessorMerchantId"));
                xmlDoc[__XMLROOTNODENAME].Attributes["ProcessorMerchantId"].Value = ProcessorMerchantId;
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("NextBillingDate"));
            // Nullable ToString yields an empty string when no date is set, and LoadXmlData skips
            // that blank value.
            xmlDoc[__XMLROOTNODENAME].Attributes["NextBillingDate"].Value = NextBillingDate.ToString();

            if (!string.IsNullOrWhiteSpace(Notes))
            {
                xmlDoc[__XMLROOTNODENAME].AppendChild(xmlDoc.CreateElement("Notes"));
                xmlDoc[__XMLROOTNODENAME]["Notes"].InnerText = Notes.ToString();
            }

            if (PaymentProcessors.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += PaymentProcessors.XmlData;

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("RenvoliaGiftCardLicensePrice"));
            xmlDoc[__XMLROOTNODENAME].Attributes["RenvoliaGiftCardLicensePrice"].Value = RenvoliaGiftCardLicensePrice.ToString();

            if (PaymentTerminalTypes.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += PaymentTerminalTypes.XmlData;

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PaymentTerms"));
            xmlDoc[__XMLROOTNODENAME].Attributes["PaymentTerms"].Value = PaymentTerms.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PhoneNumber"));
            xmlDoc[__XMLROOTNODENAME].Attributes["PhoneNumber"].Value = PhoneNumber.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PONumber"));
            xmlDoc[__XMLROOTNODENAME].Attributes["PONumber"].Value = PONumber.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PostalCode"));
            xmlDoc[__XMLROOTNODENAME].Attributes["PostalCode"].Value = PostalCode.ToString();

            if (PromoCardLicensePrice != 0m)
            {
                xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("PromoCardLicensePrice"));
                xmlDoc[__XMLROOTNODENAME].Attributes["PromoCardLicensePrice"].Value = PromoCardLicensePrice.ToString();
            }

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("Province"));
            xmlDoc[__XMLROOTNODENAME].Attributes["Province"].Value = Province.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("QuickBooksGLAccount"));
            xmlDoc[__XMLROOTNODENAME].Attributes["QuickBooksGLAccount"].Value = QuickBooksGLAccount.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersion"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersion"].Value = SoftwareVersion.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersionBuild"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionBuild"].Value = SoftwareVersionBuild.ToString();

            // Reflects the comparison with the baselines at the moment of serialization.
            // CommitChanges resets it to false.
            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersionChanged"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionChanged"].Value = SoftwareVersionChanged.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("SoftwareVersionRelease"));
            xmlDoc[__XMLROOTNODENAME].Attributes["SoftwareVersionRelease"].Value = SoftwareVersionRelease.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("TerminalLicenses"));
            xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicenses"].Value = TerminalLicenses.ToString();

            xmlDoc[__XMLROOTNODENAME].Attributes.Append(xmlDoc.CreateAttribute("TerminalLicensesUsed"));
            xmlDoc[__XMLROOTNODENAME].Attributes["TerminalLicensesUsed"].Value = TerminalLicensesUsed.ToString();

            // Adds the matrix only when it has entries. LoadXmlData looks for its root name,
            // VolumeDiscountMatrix.
            if (VolumeDiscounts.Count > 0)
                xmlDoc[__XMLROOTNODENAME].InnerXml += VolumeDiscounts.XmlData;

            // Returns the document's InnerXml, so the string has no XML declaration. The XmlData
            // setter accepts this text back directly.
            return xmlDoc.InnerXml;
        }
    }
}
