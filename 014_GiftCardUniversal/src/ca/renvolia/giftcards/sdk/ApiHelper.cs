using System.Net.Http;
using System.Net.Http.Headers;

namespace ca.renvolia.giftcards.sdk
{
    /// <summary>
    /// API Helper structure to run the web index and access the API through the client
    /// </summary>
    public static class ApiHelper
    {
        /// <summary>
        /// This is the HTTP Client to the web server at the provided base address
        /// </summary>
        public static HttpClient ApiClient { get; set; }

        /// <summary>
        /// Initialization of the web API from the base web address with authentication
        /// </summary>
        public static void InitializeClient()
        {
            // Every call replaces the shared client with a new one and does not dispose the one it
            // replaces; the only header set is the JSON Accept header.
            ApiClient = new HttpClient();
            ApiClient.DefaultRequestHeaders.Accept.Clear();
            ApiClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        }
    }
}
