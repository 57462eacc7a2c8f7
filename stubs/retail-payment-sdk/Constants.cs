// Stand-in for the retail payment SDK's property-name constants (namespace Microsoft.Dynamics.Retail.PaymentSDK.Constants)
// that plug-in 042 (DalveMex) reads requests and writes responses with. Each name is its own text.
namespace Microsoft.Dynamics.Retail.PaymentSDK.Constants
{
    /// <summary>
    /// String names grouped by the request or response property set they label, each holding
    /// exactly its own constant name as its value.
    /// </summary>
    public static class MerchantAccountProperties
    {
        public const string AssemblyName = "AssemblyName";
    }

    public static class TransactionDataProperties
    {
        public const string Amount = "Amount";
        public const string CurrencyCode = "CurrencyCode";
        public const string TerminalId = "TerminalId";
        public const string AuthorizationProviderTransactionId = "AuthorizationProviderTransactionId";
    }

    public static class PaymentCardProperties
    {
        public const string VoiceAuthorizationCode = "VoiceAuthorizationCode";
        public const string CashBackAmount = "CashBackAmount";
    }

    public static class ConnectorProperties
    {
        public const string ConnectorName = "ConnectorName";
    }

    public static class AuthorizationResponseProperties
    {
        public const string Properties = "Properties";
        public const string AuthorizationResult = "AuthorizationResult";
        public const string ProviderMessage = "ProviderMessage";
        public const string ProviderTransactionId = "ProviderTransactionId";
        public const string ApprovalCode = "ApprovalCode";
        public const string AvailableBalance = "AvailableBalance";
        public const string CashBackAmount = "CashBackAmount";
        public const string ApprovedAmount = "ApprovedAmount";
        public const string CurrencyCode = "CurrencyCode";
        public const string CardType = "CardType";
        public const string Last4Digits = "Last4Digits";
        public const string VoiceAuthorizationCode = "VoiceAuthorizationCode";
        public const string AccountType = "AccountType";
        public const string ResponseCode = "ResponseCode";
        public const string TransactionType = "TransactionType";
        public const string TransactionDateTime = "TransactionDateTime";
    }

    public static class RefundResponseProperties
    {
        public const string Properties = "Properties";
        public const string RefundResult = "RefundResult";
        public const string ProviderMessage = "ProviderMessage";
        public const string ProviderTransactionId = "ProviderTransactionId";
        public const string ApprovalCode = "ApprovalCode";
        public const string ApprovedAmount = "ApprovedAmount";
        public const string CurrencyCode = "CurrencyCode";
        public const string CardType = "CardType";
        public const string Last4Digits = "Last4Digits";
        public const string ResponseCode = "ResponseCode";
        public const string TransactionType = "TransactionType";
        public const string TransactionDateTime = "TransactionDateTime";
    }

    public static class VoidResponseProperties
    {
        public const string Properties = "Properties";
        public const string VoidResult = "VoidResult";
        public const string ProviderMessage = "ProviderMessage";
        public const string ProviderTransactionId = "ProviderTransactionId";
        public const string CurrencyCode = "CurrencyCode";
        public const string CardType = "CardType";
        public const string ResponseCode = "ResponseCode";
        public const string TransactionType = "TransactionType";
        public const string TransactionDateTime = "TransactionDateTime";
    }
}
