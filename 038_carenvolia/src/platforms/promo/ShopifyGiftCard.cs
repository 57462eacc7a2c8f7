/*
 * Holds a gift card record with lowercase, underscore-separated property names. Its balance and
 * initial_value are doubles, while the request and response classes keep amounts as ints.
 */
using System;

namespace ca.renvolia.platforms.promo
{
	public class ShopifyGiftCard
	{
		public string id { get; set; }

		public double balance { get; set; }

		public DateTime created_at { get; set; }

		public DateTime updated_at { get; set; }

		public string currency { get; set; }

		public double initial_value { get; set; }

		/// <summary>
		/// disabled_at and expires_on are strings rather than DateTime, so an absent value stays
		/// null.
		/// </summary>
		public string disabled_at { get; set; }

		public string line_item_id { get; set; }

		public string api_client_id { get; set; }

		public string user_id { get; set; }

		public string customer_id { get; set; }

		public string note { get; set; }

		public string expires_on { get; set; }

		public string template_suffix { get; set; }

		public string last_characters { get; set; }

		public string order_id { get; set; }

		public string code { get; set; }
	}
}
