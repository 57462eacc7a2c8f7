/*
 * Defines the request object RenteDex receives, together with enums for language and transaction
 * type. The defaults set at construction decide which checks an unconfigured request fails.
 */
using System;

namespace ca.renvolia.platforms.promo
{
	/// <summary>
	/// Carries every field any transaction type might need. Which fields are required depends on
	/// TransactionType, as enforced in RenteDex.ValidateRequest.
	/// </summary>
	public class GiftCardRequest
	{
		public enum LANGUAGES
		{
			EN = 0,
			FR = 1
		}

		/// <summary>
		/// RenteDex dispatches the 15 values from ACTIVATE to VOID. UNDEFINED is rejected by
		/// validation, while REVERSAL and both GIFT_CARD_ORDER values reach its default branch,
		/// which returns null.
		/// </summary>
		public enum TransactionTypes
		{
			UNDEFINED = 0,
			ACTIVATE = 1,
			BALANCE = 2,
			BALANCE_TRANSFER = 3,
			COMMIT = 4,
			CREDIT_ACTIVATE = 5,
			CREDIT_REFUND = 6,
			EMPTY_CARD = 7,
			FUND = 8,
			PREAUTH = 9,
			PREAUTH_CANCEL = 10,
			PREAUTH_COMPLETE = 11,
			REDEEM = 12,
			REDEEM_FORCED = 13,
			TRANSACTION_HISTORY = 14,
			VOID = 15,
			REVERSAL = 16,
			GIFT_CARD_ORDER_CREATE = 17,
			GIFT_CARD_ORDER_COMMIT = 18
		}

		public SERVICEPROVIDERS ServiceProvider { get; set; }

		/// <summary>
		/// Must be above zero for FUND, PREAUTH and REDEEM.
		/// </summary>
		public int Amount { get; set; }

		public string Currency { get; set; }

		public string CardNumber { get; set; }

		public string CardPin { get; set; }

		public string CashierId { get; set; }

		public string DAT { get; set; }

		public bool Force { get; set; }

		public string GiftCardOrder { get; set; }

		public LANGUAGES Language { get; set; }

		public string LocationId { get; set; }

		public string Memo { get; set; }

		public string RegisterId { get; set; }

		/// <summary>
		/// Marked obsolete as an error, so any code that reads or writes this property fails to
		/// compile.
		/// </summary>
		[Obsolete("Use OriginalAuthCode", true)]
		public string PreAuthRef { get; set; }

		public string ProviderAccountId { get; set; }

		public string ProviderAccountPassword { get; set; }

		public string OriginalAuthCode { get; set; }

		public string OriginalInvoiceNumber { get; set; }

		public string OriginalPOSTransId { get; set; }

		/// <summary>
		/// Must be non-blank for COMMIT, PREAUTH_COMPLETE, PREAUTH_CANCEL and VOID.
		/// </summary>
		public string OriginalTransRef { get; set; }

		public DateTime OriginalTransDate { get; set; }

		public string POSTransId { get; set; }

		public string InvoiceNumber { get; set; }

		public string TargetCardNumber { get; set; }

		public string TargetCardPin { get; set; }

		public string TargetAccountNumber { get; set; }

		/// <summary>
		/// Defaults to UNDEFINED, so a request whose type is never set fails validation.
		/// </summary>
		public TransactionTypes TransactionType { get; set; }

		public string TransRef { get; set; }

		public bool UseWebStoreCardAlias { get; set; }

		public string VoidTransId { get; set; }

		public string CartToken { get; set; }

		public int TransactionId { get; set; }

		public string ShopifyGiftCardId { get; set; }

		public long WebStoreOrderId { get; set; }

		/// <summary>
		/// Defaults to an empty string, which fails the Client Id check unless the caller sets it.
		/// </summary>
		public string ClientId { get; set; } = "";

		public bool ReceiptIncludeBalance { get; set; } = true;

		/// <summary>
		/// Captured from the local clock when the object is constructed, not when the request is
		/// sent.
		/// </summary>
		public DateTime TransDate { get; set; } = DateTime.Now;
	}
}
