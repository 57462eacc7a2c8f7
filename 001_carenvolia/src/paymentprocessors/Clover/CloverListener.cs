/*
 * Each device answer comes in as an SDK callback and is stored in public fields that the
 * requesting code reads afterwards. Sale, auth, refund, void, tip-adjust and found-payment answers
 * all go through SetPayment. SetPayment maps the response code through SetResult, copies the
 * payment and card details, and sets ProcessingComplete as its last step. A closeout answer goes
 * through SetResult and then builds a text summary. The three status flags are volatile, so a
 * thread that polls them sees each change as soon as the callback writes it.
 */
using System;
using com.clover.remotepay.sdk;
using com.clover.sdk.v3.payments;

namespace ca.renvolia.paymentprocessors.Clover
{
    /// <summary>
    /// Receives the device's answers for one request and keeps what RequestProcessing reads from them. Set
    /// ProcessingComplete once a transaction answer arrived, clears Resetting on the reset answer, and tracks
    /// DeviceDisconnected.
    /// </summary>
    internal class CloverListener : ICloverConnectorListener
    {
        /// <summary>
        /// Result stays None until an answer arrives; SetResult turns SUCCESS, FAIL and CANCEL into
        /// their matching value, and any other response code into Error.
        /// </summary>
        internal enum Results
        {
            None,
            Success,
            Fail,
            Cancel,
            Error
        }

        internal enum VoidReason
        {
            USER_CANCEL,
            TRANSPORT_ERROR,
            REJECT_SIGNATURE,
            REJECT_PARTIAL_AUTH,
            NOT_APPROVED,
            FAILED,
            AUTH_CLOSED_NEW_CARD,
            DEVELOPER_PAY_PARTIAL_AUTH
        }

        public CloverConnector Connector { get; set; }
        /// <summary>
        /// Only OnResetDeviceResponse clears this flag, and it does so whatever the reset answer
        /// contains.
        /// </summary>
        public volatile bool Resetting;
        public volatile bool ProcessingComplete;
        public volatile bool DeviceDisconnected;

        public Results Result = Results.None;
        public string ResultMessage = String.Empty;
        public long Amount;
        public long TipAmount;
        public long ServiceCharge;
        public string OrderId = String.Empty;
        public string PaymentId = String.Empty;
        /// <summary>
        /// Unlike the fields around it, this one has no explicit start value, so it holds the
        /// enum's default until a payment with a card transaction is copied.
        /// </summary>
        public CardTransactionState CardTransactionState;
        public CardType CardType = CardType.UNKNOWN;
        public CardEntryType CardEntryType = CardEntryType.UNKNOWN;
        public AccountType AccountType = AccountType.NONE;
        /// <summary>
        /// Stays null until a payment arrives, and then takes the tender label as given, which may
        /// also be null.
        /// </summary>
        public string TenderType;
        public string MaskedCardNumber = String.Empty;
        public string CardLanguage = String.Empty;
        public string CardholderName = String.Empty;
        public string EMVApplicationID = String.Empty;
        public string EMVName = String.Empty;
        public string EMVApplicationLabel = String.Empty;
        public string MerchantGatewayID = String.Empty;
        public string MerchantName = String.Empty;
        public string AuthNumber = String.Empty;
        public string TransactionNumber = String.Empty;
        public string ReferenceId = String.Empty;
        /// <summary>
        /// Null when the card's extras have no cvmResult key, while the EMV and language fields
        /// fall back to an empty string.
        /// </summary>
        public string CVMResult;
        public byte[] SignatureBytes;
        public string CloseoutResult = String.Empty;

        public CloverListener(CloverConnector connector)
        {
            Connector = connector;
            // The connector's merchant info may not be there yet; OnDeviceReady calls SetMerchant
            // again when the device reports ready.
            SetMerchant(connector.MerchantInfo);
        }

        private void SetMerchant(MerchantInfo merchantInfo)
        {
            // A null merchant leaves the earlier merchant ID and name as they were.
            if (merchantInfo != null)
            {
                MerchantGatewayID = merchantInfo.MerchantID;
                MerchantName = merchantInfo.MerchantName;
            }
        }

        private void SetResult(BaseResponse response)
        {
            switch (response.Result)
            {
                case ResponseCode.SUCCESS:
                    Result = Results.Success;
                    break;
                case ResponseCode.FAIL:
                    Result = Results.Fail;
                    break;
                case ResponseCode.CANCEL:
                    Result = Results.Cancel;
                    break;
                default:
                    Result = Results.Error;
                    break;
            }

            // Message wins over Reason, and an empty string is stored when both are null, so
            // readers never see a null here.
            ResultMessage = response.Message ?? response.Reason ?? String.Empty;
        }

        /// <summary>Copies the payment's fields, then marks the request complete.</summary>
        private void SetPayment(PaymentResponse response)
        {
            // The result is set even when the answer carries no payment; every payment field then
            // keeps the value it already held.
            SetResult(response);
            Payment payment = response.Payment;
            if (payment != null)
            {
                Amount = payment.Amount;
                TipAmount = payment.TipAmount;
                ServiceCharge = payment.ServiceCharge;
                OrderId = payment.OrderId ?? String.Empty;
                PaymentId = payment.Id ?? String.Empty;
                TenderType = payment.TenderLabel;

                CardTransaction card = payment.CardTransaction;
                if (card != null)
                {
                    CardTransactionState = card.State;
                    CardType = card.CardType;
                    CardEntryType = card.EntryType;
                    AccountType = card.AccountType;
                    // For example, First6 "411111" and Last4 "1111" give "411111******1111"; if
                    // First6 is missing the text becomes "******1111".
                    MaskedCardNumber = (card.First6 ?? String.Empty) + "******" + (card.Last4 ?? String.Empty);
                    CardholderName = card.CardholderName ?? String.Empty;
                    AuthNumber = card.AuthCode ?? String.Empty;
                    ReferenceId = card.ReferenceId ?? String.Empty;
                    TransactionNumber = card.TransactionNo ?? String.Empty;

                    string value;
                    // Extra is a string map on the card transaction; a key that is missing gives
                    // the fallback value instead of an exception.
                    CVMResult = card.Extra.TryGetValue("cvmResult", out value) ? value : null;
                    EMVApplicationID = card.Extra.TryGetValue("applicationIdentifier", out value) ? value : String.Empty;
                    EMVApplicationLabel = card.Extra.TryGetValue("applicationLabel", out value) ? value : String.Empty;
                    EMVName = card.Extra.TryGetValue("authorizingNetworkName", out value) ? value : String.Empty;
                    CardLanguage = card.Extra.TryGetValue("languageIndicator", out value) ? value : String.Empty;
                }
            }

            // Set after every field is written, so a volatile read that sees true on another
            // thread also sees the copied values.
            ProcessingComplete = true;
        }

        public void OnDeviceConnected()
        {
            PayLTool.PayLLogger.WriteCommMsg("CLOVER: Device connected");
        }

        public void OnDeviceReady(MerchantInfo merchantInfo)
        {
            SetMerchant(merchantInfo);
            // Only a ready report clears the flag; OnDeviceConnected just logs.
            DeviceDisconnected = false;
        }

        public void OnDeviceDisconnected()
        {
            PayLTool.PayLLogger.WriteCommMsg("CLOVER: Device disconnected");
            DeviceDisconnected = true;
        }

        public void OnSaleResponse(SaleResponse response) { SetPayment(response); }

        public void OnAuthResponse(AuthResponse response) { SetPayment(response); }

        public void OnManualRefundResponse(ManualRefundResponse response) { SetPayment(response); }

        public void OnRefundPaymentResponse(RefundPaymentResponse response) { SetPayment(response); }

        public void OnVoidPaymentResponse(VoidPaymentResponse response) { SetPayment(response); }

        public void OnTipAdjustAuthResponse(TipAdjustAuthResponse response) { SetPayment(response); }

        public void OnRetrievePaymentResponse(RetrievePaymentResponse response)
        {
            // Only a found payment completes the request; otherwise the wait goes on to its timeout.
            if (response.Payment != null)
            {
                SetPayment(response);
            }
        }

        public void OnCloseoutResponse(CloseoutResponse response)
        {
            SetResult(response);
            // On failure CloseoutResult keeps its earlier value, which starts empty. For example,
            // batch "B7" with 3 payments gives "BATCH B7", then a new line, then "PAYMENTS 3",
            // followed by the sales, tips and refund totals as the response reports them.
            if (response.Success)
            {
                CloseoutResult = String.Format("BATCH {0}{1}PAYMENTS {2}{1}SALES {3}{1}TIPS {4}{1}REFUNDS {5}",
                    response.BatchId, Environment.NewLine, response.PaymentCount, response.SalesTotal, response.TipTotal, response.RefundTotal);
            }

            // A failed closeout still ends the wait; Result and ResultMessage carry the failure.
            ProcessingComplete = true;
        }

        public void OnResetDeviceResponse(DeviceStateResponse response)
        {
            Resetting = false;
        }

        public void OnRetrieveDeviceStatusResponse(DeviceStateResponse response)
        {
            PayLTool.PayLLogger.WriteCommMsg("CLOVER: Device status " + response.State);
        }
    }
}
