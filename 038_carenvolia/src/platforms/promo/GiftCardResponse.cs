/*
 * Defines the result object RenteDex returns, holding balances, identifiers, a response code and,
 * for history lookups, a list of past transactions. The list and string members set at the end
 * start non-null, so they can be read without null checks.
 */
using System;
using System.Collections.Generic;

namespace ca.renvolia.platforms.promo
{
	public class GiftCardResponse
	{
		/// <summary>
		/// One row of TransactionHistory; TransType is a plain string rather than the request's
		/// TransactionTypes enum.
		/// </summary>
		public class TransactionHistoryEntry
		{
			public int Amount { get; set; }

			public string AuthCode { get; set; }

			public string CashierId { get; set; }

			public bool IsVoided { get; set; }

			public string LocationId { get; set; }

			public string POSTransId { get; set; }

			public string RegisterId { get; set; }

			public DateTime TransDate { get; set; }

			public string TransType { get; set; }
		}

		/// <summary>
		/// Values 90 and 91 can be produced locally by RenteDex without contacting the gateway. The
		/// other codes come from the response.
		/// </summary>
		public enum ResponseCodes
		{
			/// <summary>
			/// UNDEFINED is -1, which is not the default value. A response built without setting
			/// ResponseCode reads SUCCESS, because an unset enum field is 0.
			/// </summary>
			UNDEFINED = -1,
			SUCCESS = 0,
			FAILED = 1,
			CARD_NOT_ACTIVATED = 10,
			CARD_NUMBER_INVALID = 11,
			INSUFFICIENT_FUNDS = 12,
			CARD_EXPIRED = 13,
			ON_HOLD = 14,
			NOT_FOUND = 70,
			COMPLETE_PREAUTH_EXPIRED = 80,
			COMPLETE_PREAUTH_INVALID = 81,
			TRANSACTION_INCOMPLETE = 89,
			INVALID_API_CREDENTIALS = 90,
			INVALID_REQUEST = 91,
			ACCESS_DENIED = 95,
			UNAUTHORIZED = 99
		}

		public SERVICEPROVIDERS ServiceProvider { get; set; }

		public int AccountTypeNumber { get; set; }

		public int ApprovedAmount { get; set; }

		public string AuthCode { get; set; }

		public int Balance { get; set; }

		public string CardNumber { get; set; }

		public DateTime CardStartDate { get; set; }

		public string CardType { get; set; }

		public string Currency { get; set; }

		public DateTime ExpirationDate { get; set; }

		public string InvoiceNumber { get; set; }

		/// <summary>
		/// Null unless whoever builds the response sets it; the same holds for shopifyGiftCard.
		/// </summary>
		public GiftCardTransaction giftCardTransaction { get; set; }

		public int GiftCardStatus { get; set; }

		public int CashierId { get; set; }

		public int CertificateBalance { get; set; }

		public string RegisterId { get; set; }

		public ResponseCodes ResponseCode { get; set; }

		public string ResponseDetail { get; set; }

		public ShopifyGiftCard shopifyGiftCard { get; set; }

		public DateTime TransDate { get; set; }

		public int TransactionRemainingAmount { get; set; }

		public string TargetAccountNumber { get; set; }

		public int TargetCardBalance { get; set; }

		public string TargetCardNumber { get; set; }

		public string TransID { get; set; }

		public int VIPRewardPercentage { get; set; }

		public string AccountNumber { get; set; } = "";

		/// <summary>
		/// Defaults to true, so a response that never sets it reports the card as active.
		/// </summary>
		public bool CardActive { get; set; } = true;

		/// <summary>
		/// RenteDex replaces this list with its validation messages for INVALID_REQUEST; otherwise
		/// it starts empty.
		/// </summary>
		public List<string> Errors { get; set; } = new List<string>();

		public string Receipt { get; set; } = string.Empty;

		public List<TransactionHistoryEntry> TransactionHistory { get; set; } = new List<TransactionHistoryEntry>();
	}
}
