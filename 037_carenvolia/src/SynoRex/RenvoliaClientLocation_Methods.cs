using System;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    public partial class RenvoliaClientLocation
    {

        #region "      Private Data Members      "

        /// <summary>
        /// Defaults apply whenever a value is absent from the XML; strings start empty so the Trim
        /// calls in the setters do not fail.
        /// </summary>
        private DateTime _applicationVersionReleaseDate = DateTime.MinValue;
        private Boolean _couponModuleEnabled = false;
        private String _clientId = String.Empty;
        private String _contact = String.Empty;
        private Double _creditDebitPriceOverride = 0;
        private DateTime? _deactivationDate = null;
        private String _deactivationNotes = String.Empty;
        private String _description = String.Empty;
        private Boolean _giftCardModuleEnabled = false;
        private Boolean _giftCardPremiumEnabled = false;
        private Boolean _hasChanges = false;
        private Boolean _isActive = true;
        private Boolean _isSeasonalLocation = false;
        private Boolean _isNew = false;
        private String _locationId = String.Empty;
        private Boolean _loyaltyCardModuleEnabled = false;
        private Boolean _renvoliaGiftCardModuleEnabled = false;
        private String _phone = String.Empty;
        private Boolean _promoCardModuleEnabled = false;
        private DateTime? _seasonalEffectiveDate = null;
        private DateTime? _seasonalExpirationDate = null;
        private Decimal _seasonalMonthlyPrice = Decimal.Zero;
        private Int32 _seasonalNumberOfMonths = 0;
        private String _softwareVersion = String.Empty;
        private Int32 _softwareVersionBuild = 0;
        private Int32 _softwareVersionRelease = 0;
        private Int32 _terminalLicenses = 0;
        private Int32 _terminalLicensesUsed = 0;

        #endregion

        #region "      Constructors      "

        public RenvoliaClientLocation() { }

        /// <summary>
        /// The only way to make IsNew true, since the IsNew setter accepts only false.
        /// </summary>
        public RenvoliaClientLocation(Boolean isNew)
            : this()
        {
            _isNew = isNew;
        }

        #endregion

        #region "      Public Methods      "

        public RenvoliaClientLocationStruct GetStruct()
        {
            // Carries only the identifying and seasonal-date fields; licence, module and contact
            // data are left out.
            return new RenvoliaClientLocationStruct
            {
                ClientId = ClientId,
                Description = Description,
                IsSeasonalLocation = IsSeasonalLocation,
                LocationId = LocationId,
                SeasonalEffectiveDate = SeasonalEffectiveDate,
                SeasonalExpirationDate = SeasonalExpirationDate
            };
        }

        /// <summary>
        /// Collects every problem rather than stopping at the first one; a zero seasonal price
        /// gives only a warning, everything else listed is an error.
        /// </summary>
        public ValidationResult Validate()
        {
            ValidationResult result = new ValidationResult();

            // Client Location ID is required, and should be 1-6 characters long
            if (String.IsNullOrWhiteSpace(LocationId))
            {
                result.AddError("Location ID is required, and is 1-6 characters");
            }
            else if (LocationId.Length > 6)
            {
                result.AddError(String.Format("Location cannot be more than 6 characters (current length: {0})", LocationId.Length));
            }

            // Client Location Description is required, and should be 50 characters long or less
            if (String.IsNullOrWhiteSpace(Description))
            {
                result.AddError("Description is required, and is 50 characters or less");
            }
            else if (Description.Length > 50)
            {
                result.AddError(String.Format("Description cannot be more than 50 (current length: {0})", Description.Length));
            }

            // Client Location MUST have at least ONE (1) License,
            //  except if we are using the Gift Card module, which uses the Data-Entry license
            if (TerminalLicenses <= 0 && GiftCardModuleEnabled == false && RenvoliaGiftCardModuleEnabled == false)
            {
                result.AddError("Location must have at least ONE (1) License");
            }

            // Software Version Release and Build are required for all Client Locations
            if (String.IsNullOrWhiteSpace(SoftwareVersion))
            {
                result.AddError("Software Version, Release and Build are required");
            }

            // Seasonal Location Related Rules
            if (IsSeasonalLocation == true)
            {
                // NOTE - We'll let the System Manager decide if we have a Monthly Price of $0.00 for valid reason
                if (SeasonalMonthlyPrice == Decimal.Zero)
                {
                    result.AddWarning("Monthly Price set to $0.00 (ZERO)");
                }

                // Seasonal Locations MUST have an Effective and Expiration Date
                if (SeasonalEffectiveDate == null || SeasonalExpirationDate == null)
                {
                    result.AddError("Effective and Expiration Date is required for Seasonal Location");
                }
                // Seasonal Locations MUST have and Effective Date that occurs BEFORE the Expiration Date
                else if (SeasonalEffectiveDate > SeasonalExpirationDate)
                {
                    result.AddError("Expiration Date must occur AFTER Effective Date");
                }

                // Seasonal Locations MUST be valid for at least 1 Month
                if (SeasonalNumberOfMonths <= 0)
                {
                    result.AddError("License must be valid for a minimum of 1 month");
                }
            }

            return result;
        }

        #endregion


    }
}
