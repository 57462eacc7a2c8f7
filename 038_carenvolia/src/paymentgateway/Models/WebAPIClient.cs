using System;
using System.IO;
using ca.renvolia.platforms.promo;

using System.Net.Http;
using System.Net.Http.Headers;
using Newtonsoft.Json;
using System.Text;
using System.Reflection;
using System.Linq;

namespace ca.renvolia.paymentgateway.Models
{
    /// <summary>
    /// Thin synchronous wrapper that posts each gift card operation as JSON to a fixed path under
    /// _apiUrl, using the shared client from ApiHelper.
    /// </summary>
    public class WebAPIClient
    {
        /// <summary>
        /// Default service address, replaced only when the preferences file holds a matching line.
        /// Endpoint paths are appended directly, so this value must have no trailing slash.
        /// </summary>
        private string _apiUrl = "https://paymentgateway.giftcards.example";

        public WebAPIClient()
        {
            // Preferences must load before any request builds its URL from _apiUrl. The shared
            // client does not depend on the address, because every call passes an absolute URL.
            LoadDevPrefs();
            // This replaces the static shared client every time a WebAPIClient is built, so all
            // instances use the newest client and the newest credentials.
            ApiHelper.InitializeClient();
        }

        private void LoadDevPrefs()
        {
            // The preferences file sits beside the executing assembly and shares its base name.
            // For example, Gateway.dll reads Gateway.devprefs from the same folder.
            string sFilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), Path.GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().Location) + ".devprefs");
            if (File.Exists(sFilePath))
            {
                // Splits only on CRLF. A file saved with bare LF line endings arrives as one line,
                // so only its first line can match the prefix check.
                string[] arrLines = File.ReadAllText(sFilePath).Split(new string[] { "\r\n" }, StringSplitOptions.None);
                arrLines.ToList().ForEach(x =>
                {
                    // This is a case-sensitive prefix match, so a key such as "apiurlx" also
                    // matches. When several lines match, the last one wins.
                    if (x.StartsWith("apiurl"))
                    {
                        // Everything after the first '=' is kept, including any spaces. A line
                        // with no '=' gives IndexOf -1, so the whole line, "apiurl..." included,
                        // becomes the address.
                        _apiUrl = x.Substring(x.IndexOf("=") + 1);
                    }
                });
            }
        }
        // Start Methods

        /// <summary>
        /// Used to execute an activation transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse Activate(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/Activate";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            // Blocks the calling thread until the gateway answers; every operation below follows
            // the same pattern. On a non-success status it throws with only the reason phrase, and
            // the response body is never read.
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    // A success body of "null" or an empty string deserializes to null, so callers
                    // can receive null without an exception.
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to calculate the new amount of the card.
        /// To get a balance of the card, an empty tAmount/tAmountAdvance value
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse Balance(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/Balance";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }
        
        /// <summary>
        /// Used to execute a transfer of balance FROM the 'from' card TO the 'to' card.
        /// Note: 'tAmountOperator' should always be 'ADD'. 'tFundAmount' should be 0.
        /// Both cards must be of the same 'tGiftCardStoreId' field. Following completion,
        /// the FROM card field 'tGiftCardStoreId' is set to NULL.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse BalanceTransfer(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/BalanceTransfer";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used in the initial implementation of this SDK as a means to
        /// commit a sale transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse CommitTrans(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/CommitTrans";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a credit activation transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse CreditActivate(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/CreditActivate";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Refunds through the CreditRefund path. It follows the same blocking pattern and throws
        /// on a non-success status.
        /// </summary>
        internal GiftCardResponse CreditRefund(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/CreditRefund";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to empty the balance of a gift card account.
        /// This transaction creates a new transaction record, and all calculations stay in the history of transactions.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse EmptyCard(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/EmptyCard";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a funding transaction using the gift card account.
        /// This costs the account additional funds, and the transaction itself is stored in the
        /// history table. Funding the card is the mechanism used to keep cards based on a single
        /// gift card account consistent.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse Fund(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // The method is named Fund, but it posts to the Increment path. Keep this path when
            // renaming the method.
            string sRequestUrl = _apiUrl + "/api/GiftCard/Increment";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }
        
        /// <summary>
        /// Commits a gift card order through the GiftCardOrderCommit path.
        /// </summary>
        internal GiftCardResponse GiftCardOrderCommit(GiftCardRequest request)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/GiftCardOrderCommit";
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Creates a gift card order. It follows the same request and response pattern as the other
        /// operations.
        /// </summary>
        internal GiftCardResponse GiftCardOrderCreate(GiftCardRequest request)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/GiftCardOrderCreate";
            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to get the transaction history of a specific card number
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse GetTransactionHistory(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // Posts to TransactionHistory, not GetTransactionHistory. The request still goes as a
            // POST body, not as a query string.
            string sRequestUrl = _apiUrl + "/api/GiftCard/TransactionHistory";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }
        
        /// <summary>
        /// Used to execute a redeem transaction on a gift card account.
        /// This initiates a request to redeem specific funds from the account,
        /// where all transaction calculations are logged in the transaction history of
        /// that specific account. Attempts to redeem more than the total account amount
        /// results in an error code being returned in the response.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse Redeem(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/Redeem";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a redeem transaction on a gift card account.
        /// This initiates a request to redeem specific funds from the account,
        /// where all transaction calculations are logged in the transaction history of
        /// that specific account. Attempts to redeem more than the total account amount
        /// results in an error code being returned in the response.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse RedeemForce(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // Same request shape as Redeem, but sent to the separate RedeemForce path.
            string sRequestUrl = _apiUrl + "/api/GiftCard/RedeemForce";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a redeem pre-authorization transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse RedeemAuth(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // Pre-authorization uses the RedeemPreAuth path, not a path that matches the method
            // name.
            string sRequestUrl = _apiUrl + "/api/GiftCard/RedeemPreAuth";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a redeem pre-authorization commit transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse RedeemAuthCommit(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // Commits a pre-authorization. The path differs from the method name here as well.
            string sRequestUrl = _apiUrl + "/api/GiftCard/RedeemPreAuthCommit";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a redeem pre-authorization cancel transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse RedeemAuthCancel(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            // Cancels a pre-authorization. The path differs from the method name here as well.
            string sRequestUrl = _apiUrl + "/api/GiftCard/RedeemPreAuthCancel";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a reversal on a gift card transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse Reversal(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/Reversal";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a very important fund transaction to a gift card.
        /// In this case it is assumed that a VIP receiptee means that a 
        /// DISCOUNT PERCENTAGE should also be provided.
        /// The operator specified using “Top Up” as the
        /// transaction also implies that the “Amount to Top Up
        /// To” field must be set by the client as well.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse VIPFund(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/VIPFund";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        /// <summary>
        /// Used to execute a very important redeem transaction to a gift card.
        /// In this case it is assumed that a VIP receiptee means that a 
        /// DISCOUNT PERCENTAGE should also be provided in the API parameter
        /// The operator specified using “Top Up” as the
        /// transaction also implies that the “Amount to Top Up
        /// To” field must be set by the client as well.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse VIPRedeem(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/VIPRedeem";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }
        
        /// <summary>
        /// Used to void a gift card transaction.
        /// </summary>
        /// <param name="oTransParam"></param>
        /// <returns></returns>
        internal GiftCardResponse VoidTrans(GiftCardRequest oTransParam)
        {
            GiftCardResponse response = null;
            string sRequestUrl = _apiUrl + "/api/GiftCard/VoidTrans";
            var content = new StringContent(JsonConvert.SerializeObject(oTransParam), Encoding.UTF8, "application/json");
            using (HttpResponseMessage httpResponse = ApiHelper.ApiClient.PostAsync(sRequestUrl, content).Result)
            {
                if (httpResponse.IsSuccessStatusCode)
                {
                    string sResult = httpResponse.Content.ReadAsStringAsync().Result;
                    response = JsonConvert.DeserializeObject<GiftCardResponse>(sResult);
                }
                else
                {
                    throw new Exception(httpResponse.ReasonPhrase);
                }
            }
            return response;
        }

        // End Methods
        
    }
}
