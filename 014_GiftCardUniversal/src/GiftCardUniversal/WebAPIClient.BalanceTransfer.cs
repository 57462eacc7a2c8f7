using ca.renvolia.platforms.promo;
using Newtonsoft.Json;
using System;
using System.Net.Http;

namespace GiftCardUniversal
{
	public partial class WebAPIClient
	{
		/// <summary>
		/// Moves the balance of the request's card to its target card; posted like the other
		/// operations, to the BalanceTransfer endpoint.
		/// </summary>
		private GiftCardResponse BalanceTransfer(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/BalanceTransfer", _apiUrl);
			StringContent content = new StringContent(JsonConvert.SerializeObject(request), System.Text.Encoding.UTF8, "application/json");

			using (HttpResponseMessage result = ApiClient.PostAsync(url, content).Result)
			{
				if (result.IsSuccessStatusCode)
				{
					response = JsonConvert.DeserializeObject<GiftCardResponse>(result.Content.ReadAsStringAsync().Result);
				}
				else
				{
					throw new Exception(result.ReasonPhrase);
				}
			}

			return response;
		}
	}
}
