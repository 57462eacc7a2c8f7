using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Threading.Tasks;

namespace MirenoGiftV1 {
    [GeneratedCode("System.Runtime.Serialization", "4.0.0.0")]
	[DebuggerStepThrough]
    [DataContract(Name = "CardTransRequest", Namespace = "http://schemas.datacontract.org/2004/07/")]
    public class CardTransRequest : object, IExtensibleDataObject {
        
        private ExtensionDataObject extensionDataField;
        
        private string CardCurrencyField;
        
        private string CardNoField;
        
        private string CashierIDField;
        
        private string ClientIDField;
        
        private int ClientTransNoField;
        
        private string ClientTransNoOriginalField;
        
        private string PreAuthReferenceField;
        
        private int TransAmountField;
        
        private string TransLocField;
        
        private string TransRefField;
        
        private string TransRegField;
        
        private bool ForceTransField;
        
        private string MemoField;
        
        private string GiftCardOrderField;
        
        public ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [DataMember()]
        public string CardCurrency {
            get {
                return this.CardCurrencyField;
            }
            set {
                this.CardCurrencyField = value;
            }
        }
        
        [DataMember()]
        public string CardNo {
            get {
                return this.CardNoField;
            }
            set {
                this.CardNoField = value;
            }
        }
        
        [DataMember()]
        public string CashierID {
            get {
                return this.CashierIDField;
            }
            set {
                this.CashierIDField = value;
            }
        }
        
        [DataMember()]
        public string ClientID {
            get {
                return this.ClientIDField;
            }
            set {
                this.ClientIDField = value;
            }
        }
        
        [DataMember()]
        public int ClientTransNo {
            get {
                return this.ClientTransNoField;
            }
            set {
                this.ClientTransNoField = value;
            }
        }
        
        [DataMember()]
        public string ClientTransNoOriginal {
            get {
                return this.ClientTransNoOriginalField;
            }
            set {
                this.ClientTransNoOriginalField = value;
            }
        }

        [DataMember()]
        public string PreAuthReference {
            get {
                return this.PreAuthReferenceField;
            }
            set {
                this.PreAuthReferenceField = value;
            }
        }
        
        [DataMember()]
        public int TransAmount {
            get {
                return this.TransAmountField;
            }
            set {
                this.TransAmountField = value;
            }
        }
        
        [DataMember()]
        public string TransLoc {
            get {
                return this.TransLocField;
            }
            set {
                this.TransLocField = value;
            }
        }
        
        [DataMember()]
        public string TransRef {
            get {
                return this.TransRefField;
            }
            set {
                this.TransRefField = value;
            }
        }
        
        [DataMember()]
        public string TransReg {
            get {
                return this.TransRegField;
            }
            set {
                this.TransRegField = value;
            }
        }
        
        [DataMember()]
        public bool ForceTrans {
            get {
                return this.ForceTransField;
            }
            set {
                this.ForceTransField = value;
            }
        }
        
        [DataMember()]
        public string Memo {
            get {
                return this.MemoField;
            }
            set {
                this.MemoField = value;
            }
        }
        
        [DataMember()]
        public string GiftCardOrder {
            get {
                return this.GiftCardOrderField;
            }
            set {
                this.GiftCardOrderField = value;
            }
        }
    }

    [GeneratedCode("System.Runtime.Serialization", "4.0.0.0")]
	[DebuggerStepThrough]
    [DataContract(Name = "CardTransResponse", Namespace = "http://schemas.datacontract.org/2004/07/")]
    public class CardTransResponse : object, IExtensibleDataObject {
        
        private ExtensionDataObject extensionDataField;
        
        private int CardBalanceField;
        
        private System.DateTime CardExpDtField;
        
        private string CardNoField;
        
        private int ResponseCodeField;
        
        private string ResponseDetailField;

        private string TransIDField;

        public ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [DataMember()]
        public int CardBalance {
            get {
                return this.CardBalanceField;
            }
            set {
                this.CardBalanceField = value;
            }
        }
        
        [DataMember()]
        public System.DateTime CardExpDt {
            get {
                return this.CardExpDtField;
            }
            set {
                this.CardExpDtField = value;
            }
        }
        
        [DataMember()]
        public string CardNo {
            get {
                return this.CardNoField;
            }
            set {
                this.CardNoField = value;
            }
        }
        
        [DataMember()]
        public int ResponseCode {
            get {
                return this.ResponseCodeField;
            }
            set {
                this.ResponseCodeField = value;
            }
        }
        
        [DataMember()]
        public string ResponseDetail {
            get {
                return this.ResponseDetailField;
            }
            set {
                this.ResponseDetailField = value;
            }
        }

        [DataMember()]
        public string TransID {
            get {
                return this.TransIDField;
            }
            set {
                this.TransIDField = value;
            }
        }
    }

    [GeneratedCode("System.Runtime.Serialization", "4.0.0.0")]
	[DebuggerStepThrough]
    [DataContract(Name = "CardTransVoidRequest", Namespace = "http://schemas.datacontract.org/2004/07/")]
    public class CardTransVoidRequest : object, IExtensibleDataObject {
        
        private ExtensionDataObject extensionDataField;
        
        private string CardNoField;
        
        private string CashierIDField;
        
        private string ClientIDField;
        
        private int ClientTransNoField;

        private string OrigTransRefField;

        private string TransLocField;
        
        private string TransRefField;
        
        private string TransRegField;
        
        public ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [DataMember()]
        public string CardNo {
            get {
                return this.CardNoField;
            }
            set {
                this.CardNoField = value;
            }
        }
        
        [DataMember()]
        public string CashierID {
            get {
                return this.CashierIDField;
            }
            set {
                this.CashierIDField = value;
            }
        }
        
        [DataMember()]
        public string ClientID {
            get {
                return this.ClientIDField;
            }
            set {
                this.ClientIDField = value;
            }
        }
        
        [DataMember()]
        public int ClientTransNo {
            get {
                return this.ClientTransNoField;
            }
            set {
                this.ClientTransNoField = value;
            }
        }
        
        [DataMember()]
        public string OrigTransRef {
            get {
                return this.OrigTransRefField;
            }
            set {
                this.OrigTransRefField = value;
            }
        }
        
        [DataMember()]
        public string TransLoc {
            get {
                return this.TransLocField;
            }
            set {
                this.TransLocField = value;
            }
        }
        
        [DataMember()]
        public string TransRef {
            get {
                return this.TransRefField;
            }
            set {
                this.TransRefField = value;
            }
        }
        
        [DataMember()]
        public string TransReg {
            get {
                return this.TransRegField;
            }
            set {
                this.TransRegField = value;
            }
        }
    }

    [GeneratedCode("System.Runtime.Serialization", "4.0.0.0")]
	[DebuggerStepThrough]
    [DataContract(Name = "CardTransCommitRequest", Namespace = "http://schemas.datacontract.org/2004/07/")]
    public class CardTransCommitRequest : object, IExtensibleDataObject {
        
        private ExtensionDataObject extensionDataField;
        
        private string CardNoField;
        
        private string ClientIDField;
        
        private string TransLocField;
        
        private string TransRefField;
        
        private string TransRegField;
        
        public ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [DataMember()]
        public string CardNo {
            get {
                return this.CardNoField;
            }
            set {
                this.CardNoField = value;
            }
        }
        
        [DataMember()]
        public string ClientID {
            get {
                return this.ClientIDField;
            }
            set {
                this.ClientIDField = value;
            }
        }
        
        [DataMember()]
        public string TransLoc {
            get {
                return this.TransLocField;
            }
            set {
                this.TransLocField = value;
            }
        }
        
        [DataMember()]
        public string TransRef {
            get {
                return this.TransRefField;
            }
            set {
                this.TransRefField = value;
            }
        }
        
        [DataMember()]
        public string TransReg {
            get {
                return this.TransRegField;
            }
            set {
                this.TransRegField = value;
            }
        }
    }

    [GeneratedCode("System.Runtime.Serialization", "4.0.0.0")]
	[DebuggerStepThrough]
    [DataContract(Name = "CardInfo", Namespace = "http://schemas.datacontract.org/2004/07/")]
    public class CardInfo : object, IExtensibleDataObject {
        private ExtensionDataObject extensionDataField;
        private string CardCurrencyField;
        private System.DateTime CardExpDtField;
        private string CardTransListField;
        private string CardTypeField;
        private int CurrentBalanceField;
        private int VIPRewardPercentageField;
        private int GiftCardStatusField;
        public ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        [DataMember()]
        public string CardCurrency {
            get {
                return this.CardCurrencyField;
            }
            set {
                this.CardCurrencyField = value;
            }
        }
        [DataMember()]
        public System.DateTime CardExpDt {
            get {
                return this.CardExpDtField;
            }
            set {
                this.CardExpDtField = value;
            }
        }
        [DataMember()]
        public string CardTransList {
            get {
                return this.CardTransListField;
            }
            set {
                this.CardTransListField = value;
            }
        }
        [DataMember()]
        public string CardType {
            get {
                return this.CardTypeField;
            }
            set {
                this.CardTypeField = value;
            }
        }
        [DataMember()]
        public int CurrentBalance {
            get {
                return this.CurrentBalanceField;
            }
            set {
                this.CurrentBalanceField = value;
            }
        }
        [DataMember()]
        public int VIPRewardPercentage {
            get {
                return this.VIPRewardPercentageField;
            }
            set {
                this.VIPRewardPercentageField = value;
            }
        }
        [DataMember()]
        public int GiftCardStatus {
            get {
                return this.GiftCardStatusField;
            }
            set {
                this.GiftCardStatusField = value;
            }
        }
    }

    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
	[DebuggerStepThrough]
    public class CardServiceClient : ClientBase<ICardService>, ICardService {
        public CardServiceClient() {
        }
        
        public CardServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public CardServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public CardServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public CardServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public CardTransResponse Fund(CardTransRequest value) {
            return base.Channel.Fund(value);
        }
        
        public Task<CardTransResponse> FundAsync(CardTransRequest value) {
            return base.Channel.FundAsync(value);
        }
        
        public CardTransResponse GiftCardOrderCreate(CardTransRequest value) {
            return base.Channel.GiftCardOrderCreate(value);
        }
        
        public Task<CardTransResponse> GiftCardOrderCreateAsync(CardTransRequest value) {
            return base.Channel.GiftCardOrderCreateAsync(value);
        }
        
        public CardTransResponse GiftCardOrderCommit(CardTransRequest value) {
            return base.Channel.GiftCardOrderCommit(value);
        }
        
        public Task<CardTransResponse> GiftCardOrderCommitAsync(CardTransRequest value) {
            return base.Channel.GiftCardOrderCommitAsync(value);
        }
        
        public CardTransResponse Redeem(CardTransRequest value) {
            return base.Channel.Redeem(value);
        }
        
        public Task<CardTransResponse> RedeemAsync(CardTransRequest value) {
            return base.Channel.RedeemAsync(value);
        }
        
		public CardTransResponse RedeemAuth(CardTransRequest value) {
            return base.Channel.RedeemAuth(value);
        }
        
        public Task<CardTransResponse> RedeemAuthAsync(CardTransRequest value) {
            return base.Channel.RedeemAuthAsync(value);
        }

        public CardTransResponse RedeemAuthCommit(CardTransRequest value)
        {
            return base.Channel.RedeemAuthCommit(value);
        }

        public Task<CardTransResponse> RedeemAuthCommitAsync(CardTransRequest value)
        {
            return base.Channel.RedeemAuthCommitAsync(value);
        }

        public CardTransResponse RedeemAuthCancel(CardTransRequest value)
        {
            return base.Channel.RedeemAuthCancel(value);
        }

        public Task<CardTransResponse> RedeemAuthCancelAsync(CardTransRequest value)
        {
            return base.Channel.RedeemAuthCancelAsync(value);
        }

        public CardTransResponse VoidTrans(CardTransVoidRequest value) {
            return base.Channel.VoidTrans(value);
        }
        
        public Task<CardTransResponse> VoidTransAsync(CardTransVoidRequest value) {
            return base.Channel.VoidTransAsync(value);
        }
        
        public CardTransResponse Reversal(CardTransRequest value) {
            return base.Channel.Reversal(value);
        }
        
        public Task<CardTransResponse> ReversalAsync(CardTransRequest value) {
            return base.Channel.ReversalAsync(value);
        }
        
        public CardTransResponse CommitTrans(CardTransCommitRequest value) {
            return base.Channel.CommitTrans(value);
        }
        
        public Task<CardTransResponse> CommitTransAsync(CardTransCommitRequest value) {
            return base.Channel.CommitTransAsync(value);
        }
        
        public CardInfo GetCardInfo(string ClientID, string CardNo) {
            return base.Channel.GetCardInfo(ClientID, CardNo);
        }
        
        public Task<CardInfo> GetCardInfoAsync(string ClientID, string CardNo) {
            return base.Channel.GetCardInfoAsync(ClientID, CardNo);
        }
        
        public CardInfo GetCardInfo2(string ClientID, string CardNo) {
            return base.Channel.GetCardInfo2(ClientID, CardNo);
        }
        
        public Task<CardInfo> GetCardInfo2Async(string ClientID, string CardNo) {
            return base.Channel.GetCardInfo2Async(ClientID, CardNo);
        }
        
        public CardTransResponse VIPFund(CardTransRequest value)
        {
            return base.Channel.VIPFund(value);
        }
        
        public Task<CardTransResponse> VIPFundAsync(CardTransRequest value)
        {
            return base.Channel.VIPFundAsync(value);
        }

        public CardTransResponse VIPRedeem(CardTransRequest value)
        {
            return base.Channel.VIPRedeem(value);
        }
        
        public Task<CardTransResponse> VIPRedeemAsync(CardTransRequest value)
        {
            return base.Channel.VIPRedeemAsync(value);
        }
    }
}
