/*
 * Records a single gift card transaction with customer and order details. ServiceProvider and
 * WebStoreOrderId are strings here, unlike the enum and long used on GiftCardRequest.
 */
using System;

namespace ca.renvolia.platforms.promo
{
	public class GiftCardTransaction
	{
		public int Id { get; set; }

		public string CardNumber { get; set; }

		public string AliasCardNumber { get; set; }

		public string AliasCardString { get; set; }

		public int Amount { get; set; }

		public string ServiceProvider { get; set; }

		public string CartToken { get; set; }

		public string AuthCode { get; set; }

		public string CustomerName { get; set; }

		public string CustomerPhone { get; set; }

		public string CustomerEmail { get; set; }

		public string TransId { get; set; }

		public string ClientId { get; set; }

		public string SiteId { get; set; }

		public string TransactionStatus { get; set; }

		public string InvoiceNumber { get; set; }

		/// <summary>
		/// Set from the local clock when the object is constructed.
		/// </summary>
		public DateTime TransDate { get; set; } = DateTime.Now;

		public string WebStoreOrderId { get; set; } = "";
	}
}
