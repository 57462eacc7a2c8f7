/*
 * Exposes each location setting as a property whose setter sets the shared _hasChanges flag when
 * the incoming value differs from the stored one, trimming most strings as it stores them.
 * Validate and GetStruct in the other partial read these properties, and XmlData bridges to
 * GetXmlData and LoadXmlData, which push every loaded value through the same setters. Members
 * marked XmlIgnore are skipped by XmlSerializer, yet they still travel inside the XmlData string.
 * DeactivationDate, DeactivationNotes, IsActive and HasChanges are assigned without touching the
 * change flag.
 */
using System;
using System.Xml.Serialization;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    [Serializable]
    public partial class RenvoliaClientLocation
    {
        /// <summary>
        /// Name of the single root element that GetXmlData writes and LoadXmlData requires; a
        /// string with any other root element is ignored on load.
        /// </summary>
        public const String __XMLROOTNODENAME = "RenvoliaClientLocation";

        #region "      Data Properties      "

        /// <summary>
        /// XmlSerializer skips this property; the value still round-trips as an attribute inside
        /// the XmlData string.
        /// </summary>
        [XmlIgnore]
        public DateTime ApplicationVersionReleaseDate
        {
            get { return _applicationVersionReleaseDate; }
            set
            {
                if (_applicationVersionReleaseDate != value) { _hasChanges = true; }
                _applicationVersionReleaseDate = value;
            }
        }

        public String ClientId
        {
            get { return _clientId; }
            set
            {
                // The stored value, already trimmed, is compared with the incoming value before
                // trimming, so " X1" against a stored "X1" sets _hasChanges while the stored text
                // stays "X1". A null value throws on Trim.
                if (_clientId.Trim() != value) { _hasChanges = true; }
                _clientId = value.Trim();
            }
        }

        public String Contact
        {
            get { return _contact; }
            set
            {
                if (_contact.Trim() != value) { _hasChanges = true; }
                _contact = value.Trim();
            }
        }

        public Boolean CouponModuleEnabled
        {
            get { return _couponModuleEnabled; }
            set
            {
                if (_couponModuleEnabled != value) { _hasChanges = true; }
                _couponModuleEnabled = value;
            }
        }

        public Double CreditDebitPriceOverride
        {
            get { return _creditDebitPriceOverride; }
            set
            {
                if (_creditDebitPriceOverride != value) { _hasChanges = true; }
                _creditDebitPriceOverride = value;
            }
        }

        public DateTime? DeactivationDate
        {
            get { return _deactivationDate; }
            // This setter leaves _hasChanges untouched, as do the DeactivationNotes and IsActive
            // setters, so edits to these fields are not reported by HasChanges.
            set { _deactivationDate = value; }
        }

        public String DeactivationNotes
        {
            get { return _deactivationNotes; }
            // Trims on store; a null value throws.
            set { _deactivationNotes = value.Trim(); }
        }

        public String Description
        {
            get { return _description; }
            set
            {
                // Compared before trimming, so padding alone counts as a change; Validate's
                // 50-character limit applies to the trimmed text.
                if (_description != value) { _hasChanges = true; }
                _description = value.Trim();
            }
        }

        public Boolean GiftCardModuleEnabled
        {
            get { return _giftCardModuleEnabled; }
            set
            {
                if (_giftCardModuleEnabled != value) { _hasChanges = true; }
                _giftCardModuleEnabled = value;
            }
        }

        public Boolean GiftCardPremiumEnabled
        {
            get { return _giftCardPremiumEnabled; }
            set
            {
                if (_giftCardPremiumEnabled != value) { _hasChanges = true; }
                _giftCardPremiumEnabled = value;
            }
        }

        /// <summary>
        /// The public setter lets callers clear the flag, for example after assigning XmlData,
        /// since LoadXmlData assigns through the setters and sets the flag for every differing
        /// value.
        /// </summary>
        public Boolean HasChanges
        {
            get { return _hasChanges; }
            set { _hasChanges = value; }
        }

        public String IdAndDescription
        {
            get
            {
                // Passes the non-blank test of Description and a " - Description" suffix to
                // ToolBox.WriteIf and appends its result to LocationId.
                return LocationId + ToolBox.WriteIf(!String.IsNullOrWhiteSpace(Description), String.Format(" - {0}", Description));
            }
        }

        /// <summary>
        /// XmlSerializer builds objects through the parameterless constructor and this setter
        /// cannot raise the flag to true, so only the RenvoliaClientLocation(true) constructor
        /// makes a location new.
        /// </summary>
        public Boolean IsNew
        {
            get { return _isNew; }
            set
            {
                // NOTE - This can only be used to set this value to FALSE, not TRUE
                //        A unique Constructor is used to set this value to TRUE
                if (value == false) { _isNew = false; }
            }
        }

        public Boolean IsActive
        {
            get { return _isActive; }
            set { _isActive = value; }
        }

        public Boolean IsSeasonalLocation
        {
            get { return _isSeasonalLocation; }
            set
            {
                if (_isSeasonalLocation != value) { _hasChanges = true; }
                _isSeasonalLocation = value;
            }
        }

        public String LocationId
        {
            get { return _locationId; }
            set
            {
                if (_locationId != value) { _hasChanges = true; }
                _locationId = value.Trim();
            }
        }

        public Boolean LoyaltyCardModuleEnabled
        {
            get { return _loyaltyCardModuleEnabled; }
            set
            {
                if (_loyaltyCardModuleEnabled != value) { _hasChanges = true; }
                _loyaltyCardModuleEnabled = value;
            }
        }

        public Boolean RenvoliaGiftCardModuleEnabled
        {
            get { return _renvoliaGiftCardModuleEnabled; }
            set
            {
                if (_renvoliaGiftCardModuleEnabled != value) { _hasChanges = true; }
                _renvoliaGiftCardModuleEnabled = value;
            }
        }

        public String Phone
        {
            get { return _phone; }
            set
            {
                if (_phone.Trim() != value) { _hasChanges = true; }
                _phone = value.Trim();
            }
        }

        public Boolean PromoCardModuleEnabled
        {
            get { return _promoCardModuleEnabled; }
            set
            {
                if (_promoCardModuleEnabled != value) { _hasChanges = true; }
                _promoCardModuleEnabled = value;
            }
        }

        public DateTime? SeasonalEffectiveDate
        {
            get { return _seasonalEffectiveDate; }
            set
            {
                // The change test runs before the time is stripped, so assigning the stored date
                // with a time of day set counts as a change even though the stored date stays the
                // same; Validate compares the two seasonal dates after this truncation.
                if (_seasonalEffectiveDate != value) { _hasChanges = true; }

                // NOTE - Strip off Time
                if (value != null)
                {
                    _seasonalEffectiveDate = ((DateTime)value).Date;
                }
                else
                {
                    _seasonalEffectiveDate = null;
                }
            }
        }

        public DateTime? SeasonalExpirationDate
        {
            get { return _seasonalExpirationDate; }
            set
            {
                // Same truncation and change test as SeasonalEffectiveDate.
                if (_seasonalExpirationDate != value) { _hasChanges = true; }

                // NOTE - Strip off Time
                if (value != null)
                {
                    _seasonalExpirationDate = ((DateTime)value).Date;
                }
                else
                {
                    _seasonalExpirationDate = null;
                }
            }
        }

        /// <summary>
        /// Excluded from XmlSerializer output together with SeasonalNumberOfMonths, SoftwareVersion
        /// and both license counts; GetXmlData writes them into the XmlData string instead.
        /// </summary>
        [XmlIgnore]
        public Decimal SeasonalMonthlyPrice
        {
            get { return _seasonalMonthlyPrice; }
            set
            {
                if (_seasonalMonthlyPrice != value) { _hasChanges = true; }
                _seasonalMonthlyPrice = value;
            }
        }

        [XmlIgnore]
        public Int32 SeasonalNumberOfMonths
        {
            get { return _seasonalNumberOfMonths; }
            set
            {
                if (_seasonalNumberOfMonths != value) { _hasChanges = true; }
                _seasonalNumberOfMonths = value;
            }
        }

        [XmlIgnore]
        public String SoftwareVersion
        {
            get { return _softwareVersion; }
            set
            {
                if (_softwareVersion != value) { _hasChanges = true; }
                _softwareVersion = value;
            }
        }

        public Int32 SoftwareVersionBuild
        {
            get { return _softwareVersionBuild; }
            set
            {
                if (_softwareVersionBuild != value) { _hasChanges = true; }
                _softwareVersionBuild = value;
            }
        }

        public Int32 SoftwareVersionRelease
        {
            get { return _softwareVersionRelease; }
            set
            {
                if (_softwareVersionRelease != value) { _hasChanges = true; }
                _softwareVersionRelease = value;
            }
        }

        public String SoftwareVersionReleaseAndBuild
        {
            // Joins the three parts with dots, e.g. SoftwareVersion "A", release 2, build 17 gives
            // "A.2.17"; being read-only, it is left out by XmlSerializer.
            get { return String.Format("{0}.{1}.{2}", SoftwareVersion, SoftwareVersionRelease, SoftwareVersionBuild); }
        }

        [XmlIgnore]
        public Int32 TerminalLicenses
        {
            get { return _terminalLicenses; }
            set
            {
                if (_terminalLicenses != value) { _hasChanges = true; }
                _terminalLicenses = value;
            }
        }

        [XmlIgnore]
        public Int32 TerminalLicensesUsed
        {
            get { return _terminalLicensesUsed; }
            set
            {
                if (_terminalLicensesUsed != value) { _hasChanges = true; }
                _terminalLicensesUsed = value;
            }
        }

        public String XmlData
        {
            // Reading serializes the current values to a string and writing parses one back
            // through the setters, so assigning XmlData can set HasChanges and leaves values whose
            // attribute is absent as they were; a string that fails to parse is dropped without an
            // error.
            get { return GetXmlData(); }
            set { LoadXmlData(value); }
        }

        #endregion

    }
}
