/*
 * Mirrors the JSON a device sends back, for deserialization into objects. The envelope holds a
 * message type and a command block with the echoed command and request id, a result with error
 * code and text, and a data section. That data section nests host, payment and EMV blocks. No
 * field is initialized, so any block missing from the JSON stays null, and callers must check it
 * before reading into it.
 */
namespace GlobalUPA
{
    using System.Runtime.CompilerServices;

    public class GlobalUPAResponse
    {
        /// <summary>
        /// GlobalUPAConstants lists ACK, MSG and READY as the values returned in this field.
        /// </summary>
        public string message;
        public responseCommandData data;
    }

    public class responseCommandData {
        public string command;
        public string requestId;
        public responseCmdResult cmdResult;
        public responseData data;
    } 

    public class responseCmdResult {
        public string result;
        public string errorCode;
        public string errorMessage;
    }

    public class responseData {
        /// <summary>
        /// This is a non-nullable int, so an absent key leaves it at 0 and a 0 can't be told apart
        /// from a missing value.
        /// </summary>
        public int multiplemessage;
        public string terminalNumber;
        public string terminalId;
        public string merchantId;
        public string signatureData;
        public responseHost host;
        public responsePayment payment;
        public responseEMV EMV;
        public string EcrId;
        public string requestId;
        public string scanData;
    }

    public class responseHost { 
        public string responseId;
        public string tranNo;
        public string respDateTime;
        /// <summary>
        /// This is the only number in the host block; every other host value, amounts included, is
        /// a string. A JSON value here that can't be read as an integer makes deserialization fail,
        /// while a missing one leaves 0.
        /// </summary>
        public int gatewayResponseCode;
        public string gatewayResponseMessage;
        public string responseCode;
        public string responseText;
        public string availableBalance;
        public string approvalCode;
        public string referenceNumber;
        public string AvsResultCode;
        public string CvvResultCode;
        public string AvsResultText;
        public string CvvResultText;
        public string additionalTipAmount;
        public string baseAmount;
        public string tipAmount;
        public string taxAmount;
        public string cashbackAmount;
        public string authorizedAmount;
        public string totalAmount;
        public string surcharge;
        public string tokenRspCode;
        public string tokenRspMsg;
        public string IsoRespCode;
        public string BankRespCode;
    }

    public class responsePayment {
        public string cardType;
        public string cardGroup;
        public string cardAcquisition;
        public string fallback;
        public string maskedPan;
        public string signatureLine;
        public string PinVerified;
        public string QpsQualified;
        public string storeAndForward;
        public string transactionType;
        public string appName;
        public string invoiceNbr;
        public string cardHolderName;
        public string AccountType;
    }

    public class responseEMV {
        /// <summary>
        /// EMV data is keyed by hexadecimal tag names such as 4F or 9F02. Some of these start with
        /// a digit and so can't be C# identifiers. Each field therefore carries an emv prefix, and
        /// a JsonProperty attribute maps it to the tag's exact key.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "4F")]
        public string emv4F;
        [Newtonsoft.Json.JsonProperty(PropertyName = "50")]
        public string emv50;
        [Newtonsoft.Json.JsonProperty(PropertyName = "5F20")]
        public string emv5F20;
        [Newtonsoft.Json.JsonProperty(PropertyName = "5F2A")]
        public string emv5F2A;
        [Newtonsoft.Json.JsonProperty(PropertyName = "5F2D")]
        public string emv5F2D;
        [Newtonsoft.Json.JsonProperty(PropertyName = "5F34")]
        public string emv5F34;
        [Newtonsoft.Json.JsonProperty(PropertyName = "82")]
        public string emv82;
        [Newtonsoft.Json.JsonProperty(PropertyName = "84")]
        public string emv84;
        [Newtonsoft.Json.JsonProperty(PropertyName = "8A")]
        public string emv8A;
        [Newtonsoft.Json.JsonProperty(PropertyName = "95")]
        public string emv95;
        [Newtonsoft.Json.JsonProperty(PropertyName = "99")]
        public string emv99;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9A")]
        public string emv9A;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9B")]
        public string emv9B;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9C")]
        public string emv9C;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F02")]
        public string emv9F02;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F03")]
        public string emv9F03;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F06")]
        public string emv9F06;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F08")]
        public string emv9F08;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F0D")]
        public string emv9F0D;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F0E")]
        public string emv9F0E;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F0F")]
        public string emv9F0F;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F10")]
        public string emv9F10;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F12")]
        public string emv9F12;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F1A")]
        public string emv9F1A;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F1E")]
        public string emv9F1E;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F26")]
        public string emv9F26;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F27")]
        public string emv9F27;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F33")]
        public string emv9F33;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F34")]
        public string emv9F34;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F35")]
        public string emv9F35;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F36")]
        public string emv9F36;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F37")]
        public string emv9F37;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F40")]
        public string emv9F40;
        [Newtonsoft.Json.JsonProperty(PropertyName = "9F41")]
        public string emv9F41;

        /// <summary>
        /// These three fields have no attribute, so they match JSON keys by field name, as the
        /// fields of the other response classes do. Newtonsoft ignores case when reading names, so
        /// a key spelled tacDefault would also fill TacDefault.
        /// </summary>
        public string TacDefault;
        public string TacDenial;
        public string TacOnline;
    }


}
