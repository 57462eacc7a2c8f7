// Stand-in for the retail payment SDK (namespace Microsoft.Dynamics.Retail.PaymentSDK) that plug-in 042 (DalveMex)
// implements: the contracts a host finds through MEF exports, the request/response carriers, errors and result
// enums. Only the members that the plug-in and its host example use, written from their calls.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Dynamics.Retail.PaymentSDK
{
    /// <summary>Names a processor to the host: its display name, copyright and the countries it serves.</summary>
    public interface IProcessorIdentifier
    {
        string Name { get; }
        string Copyright { get; }
        bool PrimaryProcessor { get; set; }
        ArrayList SupportedCountries { get; }
    }

    /// <summary>The payment jobs the host calls on an exported processor.</summary>
    public interface IPaymentProcessor
    {
        Response GetMerchantAccountPropertyMetadata(Request request);
        Response ValidateMerchantAccount(Request request);
        Response Authorize(Request request, PaymentProperty[] requiredInteractionProperties);
        Response Refund(Request request, PaymentProperty[] requiredInteractionProperties);
        Response Void(Request request);
    }

    /// <summary>Hands the host the tender of a session.</summary>
    public interface ITenderProcessor
    {
        ITenderInfo GetTender(object hostSessionId);
    }

    public interface ITenderInfo
    {
        bool HaveTender { get; set; }
        IDictionary<string, object> PropertyBag { get; set; }
    }

    public class Request
    {
        public string Locale { get; set; }
        public PaymentProperty[] Properties { get; set; }
    }

    /// <summary>Properties carry the result; Errors is set only when something went wrong.</summary>
    public class Response
    {
        public string Locale { get; set; }
        public PaymentProperty[] Properties { get; set; }
        public PaymentError[] Errors { get; set; }
    }

    public class PaymentError
    {
        public PaymentError(ErrorCode code, string message)
        {
            Code = code;
            Message = message;
        }

        public ErrorCode Code { get; private set; }
        public string Message { get; private set; }
    }

    public enum ErrorCode
    {
        InvalidRequest,
        SystemUnavailable,
        ConnectorMerchantAccountSaveFailed
    }

    public enum AuthorizationResult { Approved, NotAuthorized }

    public enum RefundResult { Approved, NotRefunded }

    public enum VoidResult { Approved, NotVoided }

    public enum TransactionType { Authorization, Refund, Void }

    /// <summary>The namespaces that group payment properties.</summary>
    public static class GenericNamespace
    {
        public const string MerchantAccount = "MerchantAccount";
        public const string TransactionData = "TransactionData";
        public const string PaymentCard = "PaymentCard";
        public const string AuthorizationResponse = "AuthorizationResponse";
        public const string RefundResponse = "RefundResponse";
        public const string VoidResponse = "VoidResponse";
        public const string Connector = "Connector";
    }
}
