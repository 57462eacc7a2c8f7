using System;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// Provides information about a Transaction/Payment Gateway.
    /// 
    /// <para>A tranction/payment gateway is the host of the resource, infrastructure, or service that processes payments and money transfers that cannot be done by regular means, i.e. swipe, cash, check, etc.</para>
    /// </summary>
    public class PaymentGateway
    {
        public const String __XMLROOTNODENAME = "PaymentGateway";

        private Guid _paymentGatewayId = Guid.Empty;
        private String _companyName = String.Empty;


        public String CompanyName
        {
            get { return this._companyName; }
            set { this._companyName = value.Trim(); }
        }

        /// <summary>
        /// A gateway counts as new until it has a non-empty id.
        /// </summary>
        public Boolean IsNew { get { return this._paymentGatewayId.Equals(Guid.Empty); } }

        public Guid PaymentGatewayId
        {
            get { return this._paymentGatewayId; }
            set { this._paymentGatewayId = value; }
        }

        /// <summary>
        /// Validates PaymentGateway properties, data integrity, etc.
        /// 
        /// </summary>
        /// <returns>Returns a ValidationResult object with all messages. TRUE if .IsSuccessful property is true, otherwose false</returns>
        public ValidationResult Validate()
        {
            ValidationResult result = new ValidationResult();

            // CHECK: Company Name
            if (String.IsNullOrWhiteSpace(this.CompanyName) || this.CompanyName.Length > 255)
            {
                result.AddError(__StandardErrors.PC102_0001);
            }

            return result;
        }
    }
}
