using System;
using System.ComponentModel;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex.Utility
{
    /// <summary>
    /// Classification class for email templates so that an email template 
    /// can be tailored for invoicing or licensing, and will be usually 
    /// managed in a drop-down combo boxes as a business decision.
    /// </summary>
    [Serializable]
    public class EmailTemplate
    {
        #region private members

        private EmailTemplate.Categories _category = Categories.Undefined;
        private EmailTemplate.Usages _usage = Usages.Undefined;

        /// <summary>
        /// Attachments are the qualified filename (Fully qualified path and filename) for attachments to be including with the notification email.
        /// </summary>
        private BindingList<string> _attachments = new BindingList<string>();
        private string _description = string.Empty;
        private string _forClientId = string.Empty;
        private Guid _guid = Guid.Empty;
        private Guid _productFilter = Guid.Empty;
        private string _subject = string.Empty;

        /// <summary>
        /// Template in the case of TemplateFormat = TemplateFormats.RichText.
        /// </summary>
        private byte[] _rtfTemplate = new byte[] { };

        /// <summary>
        /// Template in the case of TemplateFormat = TemplateFormats.Html or TemplateFormats.PlainText.
        /// </summary>
        private string _template = string.Empty;

        private EmailTemplate.TemplateFormats _templateFormat = TemplateFormats.PlainText;

        #endregion private members

        #region public constants

        /// <summary>
        /// Merge-field tokens that share a prefix, such as "$ClientName" and "$ClientId", can
        /// overlap when substituted. Replacing "$BillingName" before "$BillingNameX" would corrupt
        /// the longer token, so longer tokens should be replaced first.
        /// </summary>
        public const string __BillingCompanyName = "$BillingCompanyName";
        public const string __BillingClientId = "$BillingClientId";
        public const string __BillingFirstName = "$BillingFirstName";
        public const string __BillingLastName = "$BillingLastName";
        public const string __BillingName = "$BillingName";
        public const string __ClientCompanyName = "$ClientCompanyName";
        public const string __ClientFirstName = "$ClientFirstName";
        public const string __ClientId = "$ClientId";
        public const string __ClientName = "$ClientName";
        public const string __ClientLastName = "$ClientLastName";
        public const string __LicenseExpirationDate = "$LicenseExpirationDate";
        public const string __LocationIdList = "$LocationIdList";
        public const string __RenvoliaSoftwareLink = "$RenvoliaInstallationDownload";
        public const string __SoftwareVersion = "$SoftwareVersion";
        public const string __TimeOfDaySalutation = "$TimeOfDaySalutation";

        #endregion public constants

        #region public properties

        /// <summary>
        /// Attachments are the qualified filename (Fully qualified path and filename) for attachments to be including with the notification email.
        /// </summary>
        public BindingList<string> Attachments
        {
            get { return this._attachments; }
            // A null value is accepted, which would make later use of Attachments throw.
            set { this._attachments = value; }
        }

        public EmailTemplate.Categories Category
        {
            get { return this._category; }
            set { this._category = value; }
        }

        public string Description
        {
            get { return this._description; }
            // This setter does not trim, so Validate counts surrounding whitespace toward the
            // 50-character limit.
            set { this._description = value; }
        }

        /// <summary>
        /// Read only property returns formatted Description, Public or not, and for New Licenses or License Renewal purpose.
        /// </summary>
        public string DisplayName
        {
            get { return this.GetDisplayName(); }
        }

        public string ForClientId
        {
            get { return this._forClientId; }
            set { this._forClientId = value; }
        }

        public Guid Guid
        {
            get { return this._guid; }
            set { this._guid = value; }
        }

        /// <summary>
        /// Read-only property returns True if EmailTemplate has not been saved to database.
        /// </summary>
        public bool IsNew
        {
            get { return this._guid.Equals(Guid.Empty); }
        }

        /// <summary>
        /// Read-only property that is True if EmailTemplate was made available to all clients (ForClientId IsNullOrWhiteSpace == True)
        /// </summary>
        public bool IsPublic
        {
            get { return string.IsNullOrWhiteSpace(this.ForClientId); }
        }

        /// <summary>
        /// Product Guid as a Filter to filter by most appropriate templates if licensing
        /// </summary>
        public Guid ProductFilter
        {
            get { return this._productFilter; }
            set { this._productFilter = value; }
        }

        public string Subject
        {
            get { return this._subject; }
            // Trims, so the 255-character check in Validate applies to the trimmed text; a null
            // value throws.
            set { this._subject = value.Trim(); }
        }

        /// <summary>
        /// The main body of the email for TemplateFormats.Html and TemplateFormats.PlainText emails.
        /// </summary>
        public string Template
        {
            get { return this._template; }
            set { this._template = value; }
        }

        /// <summary>
        /// Indicates the practical format of the Template (TemplateFormat eHtml, ePlainText) when populating Template.
        /// </summary>
        public EmailTemplate.TemplateFormats TemplateFormat
        {
            get { return this._templateFormat; }
            set { this._templateFormat = value; }
        }

        /// <summary>
        /// The main body of the email as a .rtf document.
        /// </summary>
        public byte[] TemplateRtf
        {
            get { return this._rtfTemplate; }
            set { this._rtfTemplate = value; }
        }

        public EmailTemplate.Usages Usage
        {
            get { return _usage; }
            set { _usage = value; }
        }

        #endregion

        /// <summary>
        /// Validate email template for save to database requirements.
        /// </summary>
        public ValidationResult Validate()
        {
            ValidationResult result = new ValidationResult();
            if (this.Category == Categories.Undefined)
                result.AddError("Category is required");

            if (this.Usage == Usages.Undefined)
                result.AddError("Usage is required");

            // This is a warning, not an error, so one generic New License template with no product
            // can still be saved.
            if (this.Usage == Usages.NewLicense && this.ProductFilter == Guid.Empty)
                result.AddWarning("Product must be specified for New License templates (ONE generic New License template may be created)");

            if (string.IsNullOrWhiteSpace(this.Description) || this.Description.Length > 50)
                result.AddError("Description is required and may be up to 50 characters");

            if (string.IsNullOrWhiteSpace(this.Subject) || this.Subject.Length > 255)
                result.AddError("Subject is required and may be up to 255 characters");

            // Only the body that matches TemplateFormat is checked. An RTF template with an empty
            // Template string is valid, and a null TemplateRtf would throw here.
            if ((this.TemplateFormat == EmailTemplate.TemplateFormats.RichText && this.TemplateRtf.Length == 0)
                || (this.TemplateFormat != EmailTemplate.TemplateFormats.RichText && string.IsNullOrWhiteSpace(this.Template)))
                result.AddError("Template body is required");

            return result;
        }

        private string GetDisplayName()
        {
            // A null Description would throw here; an empty one shows as "--".
            if (this.Description.Length == 0)
                return "--";

            // Any usage other than LicenseRenewal, Undefined included, reads as NEW LICENSE.
            // Example: "Renewal notice (PUBLIC/RENEWAL)". The Trim removes the trailing slash
            // before the closing parenthesis.
            return (this.Description
                    + " ("
                    + (this.IsPublic ? "PUBLIC/" : "PRIVATE/")
                    + (this._usage == EmailTemplate.Usages.LicenseRenewal ? "RENEWAL/" : "NEW LICENSE/")).Trim('/')
                    + ")";
        }

        #region public enums

        public enum Categories
        {
            Undefined = 0,
            Invoicing,
            Licensing
        }

        public enum TemplateFormats
        {
            /// <summary>
            /// This starts at 1, so default(TemplateFormats) is 0, which is not a named value; the
            /// field initializer sets PlainText explicitly.
            /// </summary>
            PlainText = 1,
            Html,
            RichText
        }

        public enum Usages
        {
            Undefined = 0,
            NewLicense,
            LicenseRenewal
        }

        #endregion public enums
    }
}
