/*
 * Sends gift card requests to a web API client once they pass two local checks. ProcessRequest
 * first checks the shared static credentials, then ValidateRequest collects every missing-field
 * error, and only a request that passes both reaches the switch that picks a per-type wrapper.
 * Each wrapper forwards the request to one WebAPIClient call and turns an
 * EndpointNotFoundException into a generic Exception, letting other exceptions through. The auth
 * settings are static, so setting them once affects every RenteDex instance. They must be set
 * before ProcessRequest, or each call returns INVALID_API_CREDENTIALS.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using ca.renvolia.paymentgateway.Models;
using ca.renvolia.platforms.promo;

namespace ca.renvolia.giftcards.sdk
{
	public class RenteDex
	{
		/// <summary>
		/// Static, so all instances share it; replacing it through AuthSettings changes the
		/// credentials for every later ProcessRequest call.
		/// </summary>
		private static APIAuthSettings _authSettings = new APIAuthSettings();

		private static string _lastResponseXml = string.Empty;

		/// <summary>
		/// One client per RenteDex instance, created in the constructor and used by every wrapper
		/// below.
		/// </summary>
		private WebAPIClient _webApiClient;

		public static APIAuthSettings AuthSettings
		{
			get { return _authSettings; }
			set { _authSettings = value; }
		}

		public static string LastResponseXml => _lastResponseXml;

		public RenteDex()
		{
			_webApiClient = new WebAPIClient();
		}

		/// <summary>
		/// Credential and validation failures come back as response codes rather than exceptions;
		/// only communication errors raised in the wrappers surface as exceptions.
		/// </summary>
		public GiftCardResponse ProcessRequest(GiftCardRequest request)
		{
			// Whitespace-only values count as missing, and since the setters trim, a key made only
			// of spaces is stored empty and fails here.
			if (string.IsNullOrWhiteSpace(_authSettings.APIKey) || string.IsNullOrWhiteSpace(_authSettings.APIUser))
			{
				return new GiftCardResponse { ResponseCode = GiftCardResponse.ResponseCodes.INVALID_API_CREDENTIALS };
			}
			// ValidateRequest fills a fresh list, which is handed to the response so the caller
			// sees every problem at once. Example: a REDEEM with ClientId left at its default
			// empty string and Amount 0 gets two messages and code INVALID_REQUEST.
			List<string> validationErrors = new List<string>();
			if (!ValidateRequest(request, ref validationErrors))
			{
				return new GiftCardResponse { ResponseCode = GiftCardResponse.ResponseCodes.INVALID_REQUEST, Errors = validationErrors };
			}
			// Each handled type maps to one wrapper. PREAUTH, PREAUTH_COMPLETE and PREAUTH_CANCEL
			// go to the client's RedeemAuth, RedeemAuthCommit and RedeemAuthCancel calls.
			switch (request.TransactionType)
			{
				case GiftCardRequest.TransactionTypes.ACTIVATE:
					return ProcessRequest_Activate(request);
				case GiftCardRequest.TransactionTypes.BALANCE:
					return ProcessRequest_GetBalance(request);
				case GiftCardRequest.TransactionTypes.BALANCE_TRANSFER:
					return ProcessRequest_BalanceTransfer(request);
				case GiftCardRequest.TransactionTypes.COMMIT:
					return ProcessRequest_Commit(request);
				case GiftCardRequest.TransactionTypes.CREDIT_ACTIVATE:
					return ProcessRequest_CreditActivate(request);
				case GiftCardRequest.TransactionTypes.CREDIT_REFUND:
					return ProcessRequest_CreditRefund(request);
				case GiftCardRequest.TransactionTypes.EMPTY_CARD:
					return ProcessRequest_EmptyCard(request);
				case GiftCardRequest.TransactionTypes.FUND:
					return ProcessRequest_Fund(request);
				case GiftCardRequest.TransactionTypes.PREAUTH:
					return ProcessRequest_Preauth(request);
				case GiftCardRequest.TransactionTypes.PREAUTH_COMPLETE:
					return ProcessRequest_PreauthComplete(request);
				case GiftCardRequest.TransactionTypes.PREAUTH_CANCEL:
					return ProcessRequest_PreauthRelease(request);
				case GiftCardRequest.TransactionTypes.REDEEM:
					return ProcessRequest_Redeem(request);
				case GiftCardRequest.TransactionTypes.REDEEM_FORCED:
					return ProcessRequest_RedeemForce(request);
				case GiftCardRequest.TransactionTypes.TRANSACTION_HISTORY:
					return ProcessRequest_GetTransactionHistory(request);
				case GiftCardRequest.TransactionTypes.VOID:
					return ProcessRequest_Void(request);
				// UNDEFINED never gets here because validation rejects it. REVERSAL,
				// GIFT_CARD_ORDER_CREATE and GIFT_CARD_ORDER_COMMIT can pass validation and land
				// here, so the caller receives null instead of a response.
				default:
					return null;
			}
		}

		/// <summary>
		/// Every wrapper below follows this pattern. The client's result is returned as is. Only
		/// EndpointNotFoundException is caught, and it is replaced by an Exception with a fixed
		/// message and no inner exception. Any other exception propagates unchanged.
		/// </summary>
		private GiftCardResponse ProcessRequest_Activate(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.Activate(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_BalanceTransfer(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.BalanceTransfer(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_Commit(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.CommitTrans(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_CreditActivate(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.CreditActivate(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_CreditRefund(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.CreditRefund(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_EmptyCard(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.EmptyCard(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_Fund(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.Fund(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_GetBalance(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.Balance(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_GetTransactionHistory(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.GetTransactionHistory(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		/// <summary>
		/// PREAUTH is sent as the client's RedeemAuth; validation has already required a positive
		/// Amount.
		/// </summary>
		private GiftCardResponse ProcessRequest_Preauth(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.RedeemAuth(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_PreauthComplete(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.RedeemAuthCommit(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		/// <summary>
		/// Handles PREAUTH_CANCEL; OriginalTransRef has already been checked as non-blank.
		/// </summary>
		private GiftCardResponse ProcessRequest_PreauthRelease(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.RedeemAuthCancel(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_Redeem(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.Redeem(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		/// <summary>
		/// ValidateRequest applies no type-specific rule to REDEEM_FORCED, so only the card number
		/// and client id are required before this call.
		/// </summary>
		private GiftCardResponse ProcessRequest_RedeemForce(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.RedeemForce(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		private GiftCardResponse ProcessRequest_Void(GiftCardRequest request)
		{
			try
			{
				return _webApiClient.VoidTrans(request);
			}
			catch (EndpointNotFoundException)
			{
				throw new Exception("Error communicating with host");
			}
		}

		/// <summary>
		/// Adds one message per failed rule without stopping early, and returns true only when the
		/// list is still empty. The caller must pass an empty list for the result to reflect this
		/// request alone.
		/// </summary>
		private bool ValidateRequest(GiftCardRequest request, ref List<string> validationErrors)
		{
			// Rules common to every type, checked before the type-specific switch.
			if (request.TransactionType == GiftCardRequest.TransactionTypes.UNDEFINED)
			{
				validationErrors.Add("Transaction Type is required");
			}
			if (string.IsNullOrWhiteSpace(request.CardNumber))
			{
				validationErrors.Add("Gift Card number is required");
			}
			if (string.IsNullOrWhiteSpace(request.ClientId))
			{
				validationErrors.Add("Client Id is required");
			}
			// Types not listed here need only the common fields: ACTIVATE, BALANCE,
			// CREDIT_ACTIVATE, CREDIT_REFUND, EMPTY_CARD, REDEEM_FORCED, TRANSACTION_HISTORY and
			// the types with no dispatch.
			switch (request.TransactionType)
			{
				case GiftCardRequest.TransactionTypes.BALANCE_TRANSFER:
					if (string.IsNullOrWhiteSpace(request.TargetCardNumber))
					{
						validationErrors.Add("Source Gift Card number is required for BALANCE TRANSFER");
					}
					break;
				case GiftCardRequest.TransactionTypes.COMMIT:
					if (string.IsNullOrWhiteSpace(request.OriginalTransRef))
					{
						validationErrors.Add("Original Trans Ref is required for COMMIT");
					}
					break;
				case GiftCardRequest.TransactionTypes.FUND:
					// Zero and negative amounts both fail; a FUND with an Amount of 1 passes this
					// rule.
					if (request.Amount <= 0)
					{
						validationErrors.Add("Amount is required for FUND");
					}
					break;
				case GiftCardRequest.TransactionTypes.PREAUTH:
					if (request.Amount <= 0)
					{
						validationErrors.Add("Amount is required for PREAUTH");
					}
					break;
				case GiftCardRequest.TransactionTypes.PREAUTH_COMPLETE:
					if (string.IsNullOrWhiteSpace(request.OriginalTransRef))
					{
						validationErrors.Add("Original Trans Ref is required for PREAUTH COMPLETE");
					}
					break;
				case GiftCardRequest.TransactionTypes.PREAUTH_CANCEL:
					if (string.IsNullOrWhiteSpace(request.OriginalTransRef))
					{
						validationErrors.Add("Original Trans Ref is required for PREAUTH CANCEL");
					}
					break;
				case GiftCardRequest.TransactionTypes.REDEEM:
					if (request.Amount <= 0)
					{
						validationErrors.Add("Amount is required for REDEEM");
					}
					break;
				case GiftCardRequest.TransactionTypes.VOID:
					if (string.IsNullOrWhiteSpace(request.OriginalTransRef))
					{
						validationErrors.Add("Original Trans Ref is required for VOID");
					}
					break;
			}
			return validationErrors.Count == 0;
		}
	}
}
