/*
 * Serializable per-mode terminal options, which TerminalSettings keeps in a dictionary keyed by
 * operation mode. They cover card entry methods, payment types, gift card options and connection
 * identifiers. By default chip, NFC and swipe entry are allowed, credit/debit is the only payment
 * type, tips are off and partial approval is on.
 */
using System;

namespace ca.renvolia.core.renvoliaforandroid
{
	[Serializable]
	public class OperationModeSettings
	{
		public OperationModeSettings()
		{
		}

		// Card Entry Methods
		public Boolean CardEntryMethods_Chip { get; set; } = true;
		public Boolean CardEntryMethods_Manual { get; set; } = false;
		public Boolean CardEntryMethods_NFC { get; set; } = true;
		public Boolean CardEntryMethods_Swipe { get; set; } = true;

		public String DefaultCashierId { get; set; } = String.Empty;

		/// <summary>
		/// Unlike its neighbours, this is a public field rather than a property.
		/// </summary>
		public Boolean EnableCustomerGiftCardBalanceCheck = false;

		public Boolean EnableTip { get; set; } = false;

		public Boolean ExpressPay { get; set; } = false;

		public String IPAddress { get; set; } = String.Empty;

		/// <summary>
		/// Zero until configured, just as IPAddress above it starts empty.
		/// </summary>
		public Int32 IPPort { get; set; } = 0;

		public String LocationId { get; set; } = String.Empty;

		public Boolean OtherOptions_GiftCards_CheckBalance { get; set; } = false;
		public Boolean OtherOptions_GiftCards_FundGiftCard { get; set; } = false;
		public Boolean OtherOptions_GiftCards_SellGiftCard { get; set; } = false;

		// Payment Types
		public Boolean PaymentTypes_Cash { get; set; } = false;
		public Boolean PaymentTypes_CreditDebit { get; set; } = true;
		public Boolean PaymentTypes_GiftCard { get; set; } = false;
		public Boolean PaymentTypes_OnAccount { get; set; } = false;

		public String RegisterId { get; set; } = String.Empty;

		// Server ID
		public Boolean RequireServerId { get; set; } = false;

		// Partial Approval
		public Boolean SupportPartialApproval { get; set; } = true;

		// Starting TransId for TESTING PURPOSE ONLY!
		public Int32 StartingTransId { get; set; }

		public String TerminalId { get; set; } = String.Empty;
	}
}
