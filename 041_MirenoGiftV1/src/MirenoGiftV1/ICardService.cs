/*
 * Declares a WCF service contract for card operations: fund and redeem, a redeem authorisation
 * with commit and cancel steps, gift card order create and commit, void, reversal and commit, card
 * lookups, and VIP fund and redeem. Each operation is declared twice, once as a blocking method
 * and once returning a Task. Both members of a pair carry the same Action and ReplyAction, so a
 * client channel built from this interface sends the same message either way. ConfigurationName is
 * the contract name that endpoint configuration must use to bind this interface.
 */
namespace MirenoGiftV1 {
    
    
    /// <remarks/>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [global::System.ServiceModel.ServiceContractAttribute(ConfigurationName="ICardService")]
    public interface ICardService {
        
        /// <summary>
        /// The Action string is the SOAP action the service dispatches on. FundAsync below repeats
        /// it exactly, so both calls reach one operation; changing one without the other would
        /// split them.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Fund", ReplyAction="http://tempuri.org/ICardService/FundResponse")]
        MirenoGiftV1.CardTransResponse Fund(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// The channel completes this Task when the reply carrying the FundResponse action arrives.
        /// No Begin/End pair is declared.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Fund", ReplyAction="http://tempuri.org/ICardService/FundResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> FundAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// Redeem shares its request and response types with Fund. Only the Action tells the
        /// service which operation is meant.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Redeem", ReplyAction="http://tempuri.org/ICardService/RedeemResponse")]
        MirenoGiftV1.CardTransResponse Redeem(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Redeem", ReplyAction="http://tempuri.org/ICardService/RedeemResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> RedeemAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// RedeemAuth, RedeemAuthCommit and RedeemAuthCancel all take and return the same types.
        /// The contract itself enforces no order among them, so any link between an authorisation
        /// and its commit or cancel travels inside the request data.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuth", ReplyAction="http://tempuri.org/ICardService/RedeemAuthResponse")]
        MirenoGiftV1.CardTransResponse RedeemAuth(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuth", ReplyAction="http://tempuri.org/ICardService/RedeemAuthResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> RedeemAuthAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// Same request shape as RedeemAuth; only the Action differs.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuthCommit", ReplyAction="http://tempuri.org/ICardService/RedeemAuthCommitResponse")]
        MirenoGiftV1.CardTransResponse RedeemAuthCommit(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuthCommit", ReplyAction="http://tempuri.org/ICardService/RedeemAuthCommitResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> RedeemAuthCommitAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// Same request shape as RedeemAuth; only the Action differs.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuthCancel", ReplyAction="http://tempuri.org/ICardService/RedeemAuthCancelResponse")]
        MirenoGiftV1.CardTransResponse RedeemAuthCancel(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/RedeemAuthCancel", ReplyAction="http://tempuri.org/ICardService/RedeemAuthCancelResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> RedeemAuthCancelAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// GiftCardOrderCreate and GiftCardOrderCommit reuse CardTransRequest and CardTransResponse
        /// rather than an order-specific message type.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GiftCardOrderCreate", ReplyAction="http://tempuri.org/ICardService/GiftCardOrderCreate")]
        MirenoGiftV1.CardTransResponse GiftCardOrderCreate(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GiftCardOrderCreate", ReplyAction="http://tempuri.org/ICardService/GiftCardOrderCreate")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> GiftCardOrderCreateAsync(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GiftCardOrderCommit", ReplyAction="http://tempuri.org/ICardService/GiftCardOrderCommit")]
        MirenoGiftV1.CardTransResponse GiftCardOrderCommit(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GiftCardOrderCommit", ReplyAction="http://tempuri.org/ICardService/GiftCardOrderCommit")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> GiftCardOrderCommitAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// VoidTrans takes CardTransVoidRequest instead of CardTransRequest, so callers build a
        /// different message type for voids. The reply type is still CardTransResponse.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VoidTrans", ReplyAction="http://tempuri.org/ICardService/VoidTransResponse")]
        MirenoGiftV1.CardTransResponse VoidTrans(MirenoGiftV1.CardTransVoidRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VoidTrans", ReplyAction="http://tempuri.org/ICardService/VoidTransResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> VoidTransAsync(MirenoGiftV1.CardTransVoidRequest value);
        
        /// <summary>
        /// Reversal uses the general CardTransRequest, unlike VoidTrans.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Reversal", ReplyAction="http://tempuri.org/ICardService/ReversalResponse")]
        MirenoGiftV1.CardTransResponse Reversal(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/Reversal", ReplyAction="http://tempuri.org/ICardService/ReversalResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> ReversalAsync(MirenoGiftV1.CardTransRequest value);
        
        /// <summary>
        /// CommitTrans has its own request type, CardTransCommitRequest, but returns the common
        /// CardTransResponse.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/CommitTrans", ReplyAction="http://tempuri.org/ICardService/CommitTransResponse")]
        MirenoGiftV1.CardTransResponse CommitTrans(MirenoGiftV1.CardTransCommitRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/CommitTrans", ReplyAction="http://tempuri.org/ICardService/CommitTransResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> CommitTransAsync(MirenoGiftV1.CardTransCommitRequest value);
        
        /// <summary>
        /// The two strings go out as separate message parts named after the parameters, so renaming
        /// ClientID or CardNo changes the message the service receives.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GetCardInfo", ReplyAction="http://tempuri.org/ICardService/GetCardInfoResponse")]
        MirenoGiftV1.CardInfo GetCardInfo(string ClientID, string CardNo);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GetCardInfo", ReplyAction="http://tempuri.org/ICardService/GetCardInfoResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardInfo> GetCardInfoAsync(string ClientID, string CardNo);
        
        /// <summary>
        /// GetCardInfo2 has the same signature as GetCardInfo but its own Action, so the service
        /// handles it as a distinct operation.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GetCardInfo2", ReplyAction="http://tempuri.org/ICardService/GetCardInfo2Response")]
        MirenoGiftV1.CardInfo GetCardInfo2(string ClientID, string CardNo);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/GetCardInfo2", ReplyAction="http://tempuri.org/ICardService/GetCardInfo2Response")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardInfo> GetCardInfo2Async(string ClientID, string CardNo);
        
        /// <summary>
        /// VIPFund and VIPRedeem use the same types as Fund and Redeem. What sets them apart is
        /// only the Action they are sent under.
        /// </summary>
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VIPFund", ReplyAction="http://tempuri.org/ICardService/VIPFundResponse")]
        MirenoGiftV1.CardTransResponse VIPFund(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VIPFund", ReplyAction="http://tempuri.org/ICardService/VIPFundResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> VIPFundAsync(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VIPRedeem", ReplyAction="http://tempuri.org/ICardService/VIPRedeemResponse")]
        MirenoGiftV1.CardTransResponse VIPRedeem(MirenoGiftV1.CardTransRequest value);
        
        [global::System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/ICardService/VIPRedeem", ReplyAction="http://tempuri.org/ICardService/VIPRedeemResponse")]
        System.Threading.Tasks.Task<MirenoGiftV1.CardTransResponse> VIPRedeemAsync(MirenoGiftV1.CardTransRequest value);
    }
}
