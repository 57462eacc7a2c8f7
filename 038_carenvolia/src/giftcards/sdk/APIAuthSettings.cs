/*
 * Holds the API key and user checked by RenteDex; each setter trims surrounding whitespace before
 * storing.
 */
namespace ca.renvolia.giftcards.sdk
{
	public class APIAuthSettings
	{
		private string _apiKey = string.Empty;

		private string _apiUser = string.Empty;

		public string APIKey
		{
			get { return _apiKey; }
			set { _apiKey = value.Trim(); }
		}

		public string APIUser
		{
			get { return _apiUser; }
			set { _apiUser = value.Trim(); }
		}
	}
}
