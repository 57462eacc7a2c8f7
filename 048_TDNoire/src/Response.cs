using System;
using System.Xml.Serialization;

namespace TD_Noire
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [XmlRootAttribute("Response", Namespace = "", IsNullable = false)]
    public partial class Response {
        
        private POSInputType posInputField;
        
        private BlockedBINsWarningsType blockedBINsWarningsField;
        
        private string responseCodeField;
        
        private string signatureRequiredField;
        
        private string requestHandlingField;
        
        private string typeField;
        
        private string actionField;
        
        private string tranIdField;
        
        private string messageField;
        
        private string invoiceField;
        
        private string traceField;

        private string dateField;

        private string timeField;

        private string merchantNumberField;

        private string terminalIDField;

        private string faultCodeField;

        private string faultMessageField;

        private string faultAdditionalInfoField;

        private string requestDeclineCodeField;

        private string tranStatusField;

        private string tranStatusCustField;

        private string tranStatusMerchField;

        private string paymentTypeField;

        private string accountTypeField;

        private string cardBrandField;

        private string cardEntryMethodField;

        private string cardEntryMethodCaptureField;

        private string lastFourDigitsOfAPNField;

        private string totalAmountField;

        private string cashbackAmountField;

        private string tradeInAmountField;

        private string tipAmountField;

        private string surchargeAmountField;

        private string pinVerifiedField;

        private string emvAIDField;

        private string emvTVRField;

        private string emvAppNameField;

        private string emvTSIField;

        private string authCodeField;

        private string uAIDField;

        private string rRNField;

        private string accountNumberField;

        private string cardExpDateField;

        private string cardLanguageCodeField;

        private string cardholderNameField;

        private string hostResponseCodeField;

        private string hostResponseTextField;
        
        private string emvACField;
        
        private string emvAcTypeField;
        
        private string emvAIPField;
        
        private string emvAppLabelField;
        
        private string emvATCField;
        
        private string emvCVMRField;
        
        private string emvIACDFField;
        
        private string emvIACDNField;
        
        private string emvIACOLField;
        
        private string emvIADField;
        
        private string emvPSField;
        
        private string emvRFIDTTQField;
        
        private string emvRFIDCTQField;
        
        private string emvUPDField;

        private string sourceApplicationField;

        /// <remarks/>
        public POSInputType PosInput {
            get {
                return this.posInputField;
            }
            set {
                this.posInputField = value;
            }
        }
        
        /// <remarks/>
        public BlockedBINsWarningsType BlockedBINsWarnings {
            get {
                return this.blockedBINsWarningsField;
            }
            set {
                this.blockedBINsWarningsField = value;
            }
        }
        
        /// <remarks/>
        public string ResponseCode {
            get {
                return this.responseCodeField;
            }
            set {
                this.responseCodeField = value;
            }
        }
        
        /// <remarks/>
        public string SignatureRequired {
            get {
                return this.signatureRequiredField;
            }
            set {
                this.signatureRequiredField = value;
            }
        }
        
        /// <remarks/>
        public string RequestHandling {
            get {
                return this.requestHandlingField;
            }
            set {
                this.requestHandlingField = value;
            }
        }
        
        /// <remarks/>
        [XmlAttribute()]
        public string Type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
            }
        }
        
        /// <remarks/>
        [XmlAttribute()]
        public string Action {
            get {
                return this.actionField;
            }
            set {
                this.actionField = value;
            }
        }
        
        /// <remarks/>
        [XmlAttribute()]
        public string TranId {
            get {
                return this.tranIdField;
            }
            set {
                this.tranIdField = value;
            }
        }
        
        /// <remarks/>
        [XmlAttribute()]
        public string Message {
            get {
                return this.messageField;
            }
            set {
                this.messageField = value;
            }
        }
        
        /// <remarks/>
        public string Invoice {
            get {
                return this.invoiceField;
            }
            set {
                this.invoiceField = value;
            }
        }
        
        /// <remarks/>
        public string Trace {
            get {
                return this.traceField;
            }
            set {
                this.traceField = value;
            }
        }
        
        /// <remarks/>
        public string Date {
            get {
                return this.dateField;
            }
            set {
                this.dateField = value;
            }
        }
        
        /// <remarks/>
        public string Time {
            get {
                return this.timeField;
            }
            set {
                this.timeField = value;
            }
        }
        
        /// <remarks/>
        public string MerchantNumber {
            get {
                return this.merchantNumberField;
            }
            set {
                this.merchantNumberField = value;
            }
        }
        
        /// <remarks/>
        public string TerminalID {
            get {
                return this.terminalIDField;
            }
            set {
                this.terminalIDField = value;
            }
        }
        
        /// <remarks/>
        public string FaultCode {
            get {
                return this.faultCodeField;
            }
            set {
                this.faultCodeField = value;
            }
        }
        
        /// <remarks/>
        public string FaultMessage {
            get {
                return this.faultMessageField;
            }
            set {
                this.faultMessageField = value;
            }
        }
        
        /// <remarks/>
        public string FaultAdditionalInfo {
            get {
                return this.faultAdditionalInfoField;
            }
            set {
                this.faultAdditionalInfoField = value;
            }
        }
        
        /// <remarks/>
        public string RequestDeclineCode {
            get {
                return this.requestDeclineCodeField;
            }
            set {
                this.requestDeclineCodeField = value;
            }
        }
        
        /// <remarks/>
        public string TranStatus {
            get {
                return this.tranStatusField;
            }
            set {
                this.tranStatusField = value;
            }
        }
        
        /// <remarks/>
        public string TranStatusCust {
            get {
                return this.tranStatusCustField;
            }
            set {
                this.tranStatusCustField = value;
            }
        }
        
        /// <remarks/>
        public string TranStatusMerch {
            get {
                return this.tranStatusMerchField;
            }
            set {
                this.tranStatusMerchField = value;
            }
        }
        
        /// <remarks/>
        public string PaymentType {
            get {
                return this.paymentTypeField;
            }
            set {
                this.paymentTypeField = value;
            }
        }
        
        /// <remarks/>
        public string AccountType {
            get {
                return this.accountTypeField;
            }
            set {
                this.accountTypeField = value;
            }
        }
        
        /// <remarks/>
        public string CardBrand {
            get {
                return this.cardBrandField;
            }
            set {
                this.cardBrandField = value;
            }
        }
        
        /// <remarks/>
        public string CardEntryMethod {
            get {
                return this.cardEntryMethodField;
            }
            set {
                this.cardEntryMethodField = value;
            }
        }
        
        /// <remarks/>
        public string CardEntryMethodCapture {
            get {
                return this.cardEntryMethodCaptureField;
            }
            set {
                this.cardEntryMethodCaptureField = value;
            }
        }
        
        /// <remarks/>
        public string LastFourDigitsOfAPN {
            get {
                return this.lastFourDigitsOfAPNField;
            }
            set {
                this.lastFourDigitsOfAPNField = value;
            }
        }
        
        /// <remarks/>
        public string TotalAmount {
            get {
                return this.totalAmountField;
            }
            set {
                this.totalAmountField = value;
            }
        }
        
        /// <remarks/>
        public string CashbackAmount {
            get {
                return this.cashbackAmountField;
            }
            set {
                this.cashbackAmountField = value;
            }
        }
        
        /// <remarks/>
        public string TradeInAmount {
            get {
                return this.tradeInAmountField;
            }
            set {
                this.tradeInAmountField = value;
            }
        }
        
        /// <remarks/>
        public string TipAmount {
            get {
                return this.tipAmountField;
            }
            set {
                this.tipAmountField = value;
            }
        }
        
        /// <remarks/>
        public string SurchargeAmount {
            get {
                return this.surchargeAmountField;
            }
            set {
                this.surchargeAmountField = value;
            }
        }
        
        /// <remarks/>
        public string PinVerified {
            get {
                return this.pinVerifiedField;
            }
            set {
                this.pinVerifiedField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAID {
            get {
                return this.emvAIDField;
            }
            set {
                this.emvAIDField = value;
            }
        }
        
        /// <remarks/>
        public string EmvTVR {
            get {
                return this.emvTVRField;
            }
            set {
                this.emvTVRField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAppName {
            get {
                return this.emvAppNameField;
            }
            set {
                this.emvAppNameField = value;
            }
        }
        
        /// <remarks/>
        public string EmvTSI {
            get {
                return this.emvTSIField;
            }
            set {
                this.emvTSIField = value;
            }
        }
        
        /// <remarks/>
        public string AuthCode {
            get {
                return this.authCodeField;
            }
            set {
                this.authCodeField = value;
            }
        }
        
        /// <remarks/>
        public string UAID {
            get {
                return this.uAIDField;
            }
            set {
                this.uAIDField = value;
            }
        }
        
        /// <remarks/>
        public string RRN {
            get {
                return this.rRNField;
            }
            set {
                this.rRNField = value;
            }
        }
        
        /// <remarks/>
        public string AccountNumber {
            get {
                return this.accountNumberField;
            }
            set {
                this.accountNumberField = value;
            }
        }
        
        /// <remarks/>
        public string CardExpDate {
            get {
                return this.cardExpDateField;
            }
            set {
                this.cardExpDateField = value;
            }
        }
        
        /// <remarks/>
        public string CardLanguageCode {
            get {
                return this.cardLanguageCodeField;
            }
            set {
                this.cardLanguageCodeField = value;
            }
        }
        
        /// <remarks/>
        public string CardholderName {
            get {
                return this.cardholderNameField;
            }
            set {
                this.cardholderNameField = value;
            }
        }
        
        /// <remarks/>
        public string HostResponseCode {
            get {
                return this.hostResponseCodeField;
            }
            set {
                this.hostResponseCodeField = value;
            }
        }
        
        /// <remarks/>
        public string HostResponseText {
            get {
                return this.hostResponseTextField;
            }
            set {
                this.hostResponseTextField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAC {
            get {
                return this.emvACField;
            }
            set {
                this.emvACField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAcType {
            get {
                return this.emvAcTypeField;
            }
            set {
                this.emvAcTypeField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAIP {
            get {
                return this.emvAIPField;
            }
            set {
                this.emvAIPField = value;
            }
        }
        
        /// <remarks/>
        public string EmvAppLabel {
            get {
                return this.emvAppLabelField;
            }
            set {
                this.emvAppLabelField = value;
            }
        }
        
        /// <remarks/>
        public string EmvATC {
            get {
                return this.emvATCField;
            }
            set {
                this.emvATCField = value;
            }
        }
        
        /// <remarks/>
        public string EmvCVMR {
            get {
                return this.emvCVMRField;
            }
            set {
                this.emvCVMRField = value;
            }
        }
        
        /// <remarks/>
        public string EmvIACDF {
            get {
                return this.emvIACDFField;
            }
            set {
                this.emvIACDFField = value;
            }
        }
        
        /// <remarks/>
        public string EmvIACDN {
            get {
                return this.emvIACDNField;
            }
            set {
                this.emvIACDNField = value;
            }
        }
        
        /// <remarks/>
        public string EmvIACOL {
            get {
                return this.emvIACOLField;
            }
            set {
                this.emvIACOLField = value;
            }
        }
        
        /// <remarks/>
        public string EmvIAD {
            get {
                return this.emvIADField;
            }
            set {
                this.emvIADField = value;
            }
        }
        
        /// <remarks/>
        public string EmvPS {
            get {
                return this.emvPSField;
            }
            set {
                this.emvPSField = value;
            }
        }
        
        /// <remarks/>
        public string EmvRFIDTTQ {
            get {
                return this.emvRFIDTTQField;
            }
            set {
                this.emvRFIDTTQField = value;
            }
        }
        
        /// <remarks/>
        public string EmvRFIDCTQ {
            get {
                return this.emvRFIDCTQField;
            }
            set {
                this.emvRFIDCTQField = value;
            }
        }
        
        /// <remarks/>
        public string EmvUPD {
            get {
                return this.emvUPDField;
            }
            set {
                this.emvUPDField = value;
            }
        }

        /// <remarks/>
        public string SourceApplication {
            get {
                return this.sourceApplicationField;
            }
            set {
                this.sourceApplicationField = value;
            }
        }
    }
}
