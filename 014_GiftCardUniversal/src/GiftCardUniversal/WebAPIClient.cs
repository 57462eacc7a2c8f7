/*
 * Sends gift-card transactions to a REST gateway as JSON. ProcessRequest fills in default cashier,
 * register and language on the request, then picks one method by TransactionType. Each of those
 * methods serializes the whole request, POSTs it to its own /api/GiftCard path under _apiUrl, and
 * blocks on the result. On a success status it deserializes a GiftCardResponse; otherwise it
 * throws with the HTTP reason phrase, which ProcessRequest turns into a FAILED response. Every
 * call gets its HttpClient through ApiClient, which sets a JSON Accept header, Basic credentials
 * from Program.ClientId and the key constant, and a fixed Referer.
 */
using ca.renvolia.platforms.promo;
using Newtonsoft.Json;
using PayLTool;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.ServiceModel;
using System.Xml.Serialization;

namespace GiftCardUniversal
{
	public partial class WebAPIClient
	{
		internal const string RENVOLIA_API_KEY = "YOUR_API_KEY";

		/// <summary>
		/// Each read calls GetApiClient, so every request method reads it only once, for its single
		/// POST.
		/// </summary>
		internal HttpClient ApiClient
		{
			get
			{
				return GetApiClient();
			}
		}

		/// <summary>
		/// The auth header is built from Program.ClientId, not from this instance property.
		/// </summary>
		internal string ClientId { get; set; } = "";

		private string _apiUrl = "https://paymentgateway.example";

		/// <summary>
		/// Static, so every WebAPIClient instance and every client it builds share this one
		/// handler.
		/// </summary>
		private static readonly HttpClientHandler _sharedHandler = new HttpClientHandler();


		public WebAPIClient()
		{
		}

		/// <summary>
		/// Changes the caller's request object in place before sending it. Any exception, including
		/// NotSupportedException for unhandled types, comes back as a FAILED GiftCardResponse
		/// rather than being thrown.
		/// </summary>
		internal GiftCardResponse ProcessRequest(GiftCardRequest request)
		{
			try
			{
				if (string.IsNullOrWhiteSpace(request.CashierId))
				{
					request.CashierId = "1";
				}

				// "BLANK" is treated like an empty register id and also becomes "1".
				if (string.IsNullOrWhiteSpace(request.RegisterId) || request.RegisterId == "BLANK")
				{
					request.RegisterId = "1";
				}

				// The language comes from the launch setting, not from the request, and overwrites
				// whatever the request held. The match ignores case, and any value other than
				// "fr", such as "de", gives EN.
				switch (Program.DefaultLanguage.ToLower())
				{
					case "fr":
						request.Language = GiftCardRequest.LANGUAGES.FR;
						break;
					case "en":
					default:
						request.Language = GiftCardRequest.LANGUAGES.EN;
						break;
				}
				switch (request.TransactionType)
				{
					// REDEEM and REDEEM_FORCED share the Redeem endpoint, so the gateway
					// must tell them apart from the TransactionType carried in the body.
					case GiftCardRequest.TransactionTypes.ACTIVATE:
						return Activate(request);
					case GiftCardRequest.TransactionTypes.BALANCE:
						return Balance(request);
					case GiftCardRequest.TransactionTypes.BALANCE_TRANSFER:
						return BalanceTransfer(request);
					case GiftCardRequest.TransactionTypes.COMMIT:
						return CommitTrans(request);
					case GiftCardRequest.TransactionTypes.GIFT_CARD_ORDER_COMMIT:
						// These throws are caught below and become the logged "System Error"
						// FAILED response.
						throw new NotSupportedException();
					case GiftCardRequest.TransactionTypes.GIFT_CARD_ORDER_CREATE:
						throw new NotSupportedException();
					case GiftCardRequest.TransactionTypes.REVERSAL:
						throw new NotSupportedException();
					// FUND posts to the Increment path.
					case GiftCardRequest.TransactionTypes.FUND:
						return Fund(request);
					case GiftCardRequest.TransactionTypes.PREAUTH:
						return RedeemAuth(request);
					case GiftCardRequest.TransactionTypes.PREAUTH_CANCEL:
						return RedeemAuthCancel(request);
					case GiftCardRequest.TransactionTypes.PREAUTH_COMPLETE:
						return RedeemAuthCommit(request);
					case GiftCardRequest.TransactionTypes.REDEEM:
						return Redeem(request);
					case GiftCardRequest.TransactionTypes.REDEEM_FORCED:
						return Redeem(request);
					case GiftCardRequest.TransactionTypes.TRANSACTION_HISTORY:
						return TransactionHistory(request);
					case GiftCardRequest.TransactionTypes.VOID:
						return Void(request);
					default:
						throw new NotSupportedException();
				}
			}
			catch (EndpointNotFoundException)
			{
				// Only this exception type gets the host-communication message, and it is not
				// logged. The blocking .Result calls wrap network failures in AggregateException,
				// so those reach the general handler below.
				return new GiftCardResponse()
				{
					ResponseCode = GiftCardResponse.ResponseCodes.FAILED,
					ResponseDetail = "Error communicating with host"
				};
			}
			catch (Exception ex)
			{
				// HTTP error statuses reach this handler as plain Exceptions carrying the reason
				// phrase.
				PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ErrorLog, ex);
				return new GiftCardResponse()
				{
					ResponseCode = GiftCardResponse.ResponseCodes.FAILED,
					ResponseDetail = "System Error - Please try again"
				};
			}
		}

		/// <summary>
		/// Every request method below follows this pattern. .Result blocks the calling thread until
		/// the gateway answers. The using block disposes the response message. The return value is
		/// null only if the body deserializes to null.
		/// </summary>
		private GiftCardResponse Activate(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/Activate", _apiUrl);
			// The payload is the whole GiftCardRequest, including the defaults ProcessRequest just
			// filled in.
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

		private GiftCardResponse Balance(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/Balance", _apiUrl);
			string jsonString = JsonConvert.SerializeObject(request);
			StringContent content = new StringContent(jsonString, System.Text.Encoding.UTF8, "application/json");
			// Balance logs the outgoing URL and JSON to the communication log; the other methods
			// do not.
			PayLLogger.WriteCommMsg(string.Format("Balance => {0}; {1}", url, jsonString));
			using (HttpResponseMessage result = ApiClient.PostAsync(url, content).Result)
			{
				if (result.IsSuccessStatusCode)
				{
					response = JsonConvert.DeserializeObject<GiftCardResponse>(result.Content.ReadAsStringAsync().Result);
				}
				else
				{
					// Writes the whole serialized HttpResponseMessage to the error log before
					// throwing, so failed balance calls keep their status details.
					PayLLogger.WriteLog(PayLLogger.LogType.ErrorLog, string.Format("ERROR => {0}; {1}", url, JsonConvert.SerializeObject(result)));
					throw new Exception(result.ReasonPhrase);
				}
			}

			return response;
		}

		/// <summary>
		/// COMMIT transactions post to the CommitTrans path.
		/// </summary>
		private GiftCardResponse CommitTrans(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/CommitTrans", _apiUrl);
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

		/// <summary>
		/// Posts to Increment; the path name differs from the method name.
		/// </summary>
		private GiftCardResponse Fund(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/Increment", _apiUrl);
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

		/// <summary>
		/// A new HttpClient is built on every read of ApiClient, so each call gets fresh headers.
		/// All clients share one handler and its connections, which the clients never dispose.
		/// </summary>
		private HttpClient GetApiClient()
		{
			// The false argument keeps the shared handler alive when a client is disposed.
			HttpClient client = new HttpClient(_sharedHandler, false);

			client.DefaultRequestHeaders.Accept.Clear();
			client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

			// Basic credentials are "clientId:key" as ASCII, then Base64. A ClientId of 42 gives
			// "42:" followed by the key; an empty ClientId gives a string that starts with ':'.
			byte[] bytesToEncode = System.Text.Encoding.ASCII.GetBytes(string.Format("{0}:{1}", Program.ClientId, RENVOLIA_API_KEY));
			client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(bytesToEncode));
			// Every request carries this fixed Referer value.
			client.DefaultRequestHeaders.Add("Referer", "RENVOLIA_REMOTE_DESKTOP");

			return client;
		}

		/// <summary>
		/// Posts to GiftCardOrderCommit and handles the result the same way as Activate.
		/// </summary>
		private GiftCardResponse GiftCardOrderCommit(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/GiftCardOrderCommit", _apiUrl);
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

		/// <summary>
		/// Posts to GiftCardOrderCreate and handles the result the same way as Activate.
		/// </summary>
		private GiftCardResponse GiftCardOrderCreate(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/GiftCardOrderCreate", _apiUrl);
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

		/// <summary>
		/// The body is sent unchanged, so its TransactionType is the only thing the gateway sees
		/// that separates the two redeem kinds.
		/// </summary>
		private GiftCardResponse Redeem(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/Redeem", _apiUrl);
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

		/// <summary>
		/// PREAUTH posts here, to RedeemAuth.
		/// </summary>
		private GiftCardResponse RedeemAuth(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/RedeemAuth", _apiUrl);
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

		/// <summary>
		/// PREAUTH_CANCEL posts here, to RedeemAuthCancel.
		/// </summary>
		private GiftCardResponse RedeemAuthCancel(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/RedeemAuthCancel", _apiUrl);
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

		/// <summary>
		/// PREAUTH_COMPLETE posts here, to RedeemAuthCommit.
		/// </summary>
		private GiftCardResponse RedeemAuthCommit(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/RedeemAuthCommit", _apiUrl);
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

		/// <summary>
		/// Posts to the Reversal path and handles the result the same way as Activate.
		/// </summary>
		private GiftCardResponse Reversal(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/Reversal", _apiUrl);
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

		/// <summary>
		/// The history reply is deserialized into the same GiftCardResponse type as every other
		/// call.
		/// </summary>
		private GiftCardResponse TransactionHistory(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/TransactionHistory", _apiUrl);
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

		/// <summary>
		/// Posts to VIPFund and handles the result the same way as Activate.
		/// </summary>
		private GiftCardResponse VIPFund(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/VIPFund", _apiUrl);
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

		/// <summary>
		/// Posts to VIPRedeem and handles the result the same way as Activate.
		/// </summary>
		private GiftCardResponse VIPRedeem(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/VIPRedeem", _apiUrl);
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

		/// <summary>
		/// VOID posts to the VoidTrans path, which differs from the method name.
		/// </summary>
		private GiftCardResponse Void(GiftCardRequest request)
		{
			GiftCardResponse response = null;

			string url = string.Format("{0}/api/GiftCard/VoidTrans", _apiUrl);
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
