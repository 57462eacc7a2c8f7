/*
 * Describes a payment processor company with its country and supported terminal types, and checks
 * that the name and country are filled in.
 */
using System;
using System.Collections.Generic;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    [Serializable]
	public class PaymentProcessor
	{
        private string _companyName = string.Empty;
        private string _country = string.Empty;

        private bool _isPlaceholder;
        private Guid _paymentProcessorId = Guid.Empty;

        private List<PaymentTerminalType> _supportedTerminals = new List<PaymentTerminalType>();

        #region Properties
        /// <summary>
        /// The setters trim the value, so a null throws NullReferenceException, and Validate's
        /// blank and length checks see the trimmed text.
        /// </summary>
        public string CompanyName { get { return _companyName; } set { _companyName = value.Trim(); } }

        public string Country { get { return _country; } set { _country = value.Trim(); } }

        /// <summary>
        /// A processor counts as new until it has a non-empty id.
        /// </summary>
        public bool IsNew { get { return _paymentProcessorId.Equals(Guid.Empty); } }

        public bool IsPlaceholder { get { return _isPlaceholder; } set { _isPlaceholder = value; } }

        public Guid PaymentProcessorId { get { return _paymentProcessorId; } set { _paymentProcessorId = value; } }

        public List<PaymentTerminalType> SupportedTerminals { get { return _supportedTerminals; } set { _supportedTerminals = value; } }

        #endregion

        public ValidationResult Validate()
        {
            var result = new ValidationResult();

            // The checks run independently, so a 51-character name together with a blank country
            // yields both errors.
            if (string.IsNullOrWhiteSpace(CompanyName) || CompanyName.Length > 50)
            {
                result.AddError(__StandardErrors.PC103_0001);
            }

            if (string.IsNullOrWhiteSpace(Country))
            {
                result.AddError(__StandardErrors.PC103_0002);
            }

            return result;
        }
    }
}
