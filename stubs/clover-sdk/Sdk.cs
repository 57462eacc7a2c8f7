// Stand-in for the card-terminal vendor's remote-pay SDK (namespace com.clover.remotepay.sdk), which processor 001
// (Clover) uses: the requests it sends, the responses and the listener that receives them. Only the members that the
// processor and its listener use, written from their calls. CloverConnector and the device's rules are in Device.cs.
using com.clover.sdk.v3.payments;

namespace com.clover.remotepay.sdk
{
    /// <summary>Card entry methods, as bit flags (CardEntryMethods of a request).</summary>
    public static class CardEntryMethods
    {
        public const int MAG_STRIPE = 1;
        public const int ICC_CONTACT = 2;
        public const int NFC_CONTACTLESS = 4;
        public const int MANUAL = 8;
        public const int ALL = MAG_STRIPE | ICC_CONTACT | NFC_CONTACTLESS | MANUAL;
    }

    public enum TipMode { NO_TIP, ON_SCREEN_BEFORE_PAYMENT }

    public enum ResponseCode { SUCCESS, FAIL, CANCEL, ERROR }

    public abstract class TransactionRequest
    {
        public long Amount { get; set; }
        public string ExternalId { get; set; }
        public int CardEntryMethods { get; set; } = sdk.CardEntryMethods.ALL;
        public bool AutoAcceptPaymentConfirmations { get; set; }
        public bool AutoAcceptSignature { get; set; }
        public bool DisableDuplicateChecking { get; set; }
        public bool DisableRestartTransactionOnFail { get; set; }
        public bool DisableReceiptSelection { get; set; }
        public bool DisablePrinting { get; set; }
    }

    public class SaleRequest : TransactionRequest
    {
        public TipMode TipMode { get; set; }
    }

    public class AuthRequest : TransactionRequest { }

    public class ManualRefundRequest : TransactionRequest { }

    public class RefundPaymentRequest
    {
        public long Amount { get; set; }
        public bool FullRefund { get; set; }
        public string OrderId { get; set; }
        public string PaymentId { get; set; }
    }

    public class VoidPaymentRequest
    {
        public string OrderId { get; set; }
        public string PaymentId { get; set; }
        public string VoidReason { get; set; }
    }

    public class TipAdjustAuthRequest
    {
        public string OrderID { get; set; }
        public string PaymentID { get; set; }
        public long TipAmount { get; set; }
    }

    public class CloseoutRequest
    {
        public bool AllowOpenTabs { get; set; }
    }

    public class MerchantInfo
    {
        public string MerchantID { get; set; }
        public string MerchantName { get; set; }
        public string DeviceSerial { get; set; }
    }

    public class BaseResponse
    {
        public bool Success { get { return Result == ResponseCode.SUCCESS; } }
        public ResponseCode Result { get; set; }
        public string Reason { get; set; }
        public string Message { get; set; }
    }

    /// <summary>Sale, auth and manual refund: the payment (or credit) the device made.</summary>
    public class PaymentResponse : BaseResponse
    {
        public Payment Payment { get; set; }
    }

    public class SaleResponse : PaymentResponse { }
    public class AuthResponse : PaymentResponse { }
    public class ManualRefundResponse : PaymentResponse { }
    public class RefundPaymentResponse : PaymentResponse { }
    public class VoidPaymentResponse : PaymentResponse { }
    public class TipAdjustAuthResponse : PaymentResponse { }

    public class CloseoutResponse : BaseResponse
    {
        public string BatchId { get; set; }
        public int PaymentCount { get; set; }
        public long SalesTotal { get; set; }
        public long TipTotal { get; set; }
        public long RefundTotal { get; set; }
    }

    /// <summary>Reset, device status; State is IDLE or BUSY.</summary>
    public class DeviceStateResponse : BaseResponse
    {
        public string State { get; set; }
    }

    public class RetrievePaymentResponse : PaymentResponse
    {
        public string ExternalPaymentId { get; set; }
    }

    /// <summary>What a device user receives, each call on the device's thread.</summary>
    public interface ICloverConnectorListener
    {
        /// <summary>
        /// The public Clover listener interface also declares further callbacks, among them
        /// OnDeviceError, OnConfirmPaymentRequest and OnVerifySignatureRequest. This stub declares
        /// only the ones listed here, so a listener that compiles against it may still need those
        /// members against the real interface.
        /// </summary>
        void OnDeviceConnected();
        void OnDeviceReady(MerchantInfo merchantInfo);
        void OnDeviceDisconnected();
        void OnSaleResponse(SaleResponse response);
        void OnAuthResponse(AuthResponse response);
        void OnManualRefundResponse(ManualRefundResponse response);
        void OnRefundPaymentResponse(RefundPaymentResponse response);
        void OnVoidPaymentResponse(VoidPaymentResponse response);
        void OnTipAdjustAuthResponse(TipAdjustAuthResponse response);
        void OnCloseoutResponse(CloseoutResponse response);
        void OnResetDeviceResponse(DeviceStateResponse response);
        void OnRetrieveDeviceStatusResponse(DeviceStateResponse response);
        void OnRetrievePaymentResponse(RetrievePaymentResponse response);
    }
}
