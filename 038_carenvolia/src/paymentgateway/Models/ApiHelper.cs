/*
 * Builds one static HttpClient that asks for JSON and sends Basic credentials read from
 * RenteDex.AuthSettings; InitializeClient must run before ApiClient is used, and each call
 * replaces the client.
 */
using ca.renvolia.giftcards.sdk;
using Newtonsoft.Json;
using System;
using System.Text;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;

namespace ca.renvolia.paymentgateway.Models
{
    public static class ApiHelper
    {
        public static HttpClient ApiClient { get; set; }

        public static void InitializeClient()
        {
            ApiClient = new HttpClient();
            ApiClient.DefaultRequestHeaders.Accept.Clear();
            ApiClient.DefaultRequestHeaders.Accept.Add(
              new MediaTypeWithQualityHeaderValue("application/json"));

            ApiClient.DefaultRequestHeaders.Authorization = GetAuthentication();
        }


        static AuthenticationHeaderValue GetAuthentication()
        {
            // Joins user and key as "user:key", then UTF-8 encodes and Base64s it; for example,
            // "a" and "b" give "a:b", which becomes "YTpi".
            var values = Convert.ToBase64String(Encoding.UTF8.GetBytes(string.Format("{0}{1}{2}", RenteDex.AuthSettings.APIUser, ":", RenteDex.AuthSettings.APIKey)));
            return new AuthenticationHeaderValue("Basic", values);
        }
    }
}
