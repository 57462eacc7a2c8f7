/*
 * Maps PayJunction JSON responses onto plain classes through DataContractJsonSerializer.
 * Deserialize is the entry point: it reads the text into a ProcessorResponseMessage, and the
 * nested objects (response, settlement, vault, billing, shipping, errors) fill the matching
 * classes below. Response leads on to Processor, and Processor to Avs (with its Match) and Cvv.
 * Every member is optional, so a key missing from the JSON leaves its property at the default:
 * null for strings, objects and arrays, and 0, false or Guid.Empty otherwise.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.IO;
using System.Text;
using ca.renvolia.paymentprocessors.PayJunction;

namespace ca.renvolia.paymentprocessors.PayJunction
{
    /// <summary>
    /// No DataMember sets a Name, so each JSON key must match its property name exactly, including
    /// case. Amounts are kept as strings and are not parsed to numbers here.
    /// </summary>
    [DataContract]
    public class ProcessorResponseMessage
    {
        /// <summary>
        /// Read as a Guid, so a value that is not a GUID string makes ReadObject throw; when the
        /// key is absent the value stays Guid.Empty.
        /// </summary>
        [DataMember(IsRequired = false)]
        public Guid requestPaymentId { get; set; }
        [DataMember(IsRequired = false)]
        public string status { get; set; }
        [DataMember(IsRequired = false)]
        public int transactionId { get; set; }
        [DataMember(IsRequired = false)]
        public string uri { get; set; }
        [DataMember(IsRequired = false)]
        public int terminalId { get; set; }
        //example: "CHARGE", "VOID", "REFUND"
        [DataMember(IsRequired = false)]
        public string action { get; set; }
        [DataMember(IsRequired = false)]
        public string amountBase { get; set; }
        [DataMember(IsRequired = false)]
        public string amountTax { get; set; }
        [DataMember(IsRequired = false)]
        public string amountShipping { get; set; }
        [DataMember(IsRequired = false)]
        public string amountTip { get; set; }
        [DataMember(IsRequired = false)]
        public string amountSurcharge { get; set; }
        [DataMember(IsRequired = false)]
        public string amountTotal { get; set; }
        [DataMember(IsRequired = false)]
        public string custom1 { get; set; }
        [DataMember(IsRequired = false)]
        public string invoiceId { get; set; }
        [DataMember(IsRequired = false)]
        public string invoiceNumber { get; set; }
        [DataMember(IsRequired = false)]
        public string purchaseOrderNumber { get; set; }
        //example: "SWIPED"
        [DataMember(IsRequired = false)]
        public string method { get; set; }
        [DataMember(IsRequired = false)]
        public string service { get; set; }
        [DataMember(IsRequired = false)]
        public string signatureStatus { get; set; }
        [DataMember(IsRequired = false)]
        public string created { get; set; }
        [DataMember(IsRequired = false)]
        public string lastModified { get; set; }
        [DataMember(IsRequired = false)]
        public Response response { get; set; }
        [DataMember(IsRequired = false)]
        public Settlement settlement { get; set; }
        [DataMember(IsRequired = false)]
        public Vault vault { get; set; }
        [DataMember(IsRequired = false)]
        public Billing billing { get; set; }
        [DataMember(IsRequired = false)]
        public Shipping shipping { get; set; }
        [DataMember(IsRequired = false)]
        public string promptButton { get; set; }
        [DataMember(IsRequired = false)]
        public string requestId { get; set; }
        /// <summary>
        /// Null when the key is absent rather than an empty array, so callers must check for null
        /// before iterating.
        /// </summary>
        [DataMember(IsRequired = false)]
        public Errors[] errors { get; set; }

        /// <summary>
        /// Encodes the text as UTF-8 into a MemoryStream and has the serializer read one object
        /// from it. Null text throws ArgumentNullException from GetBytes. Malformed JSON, or a
        /// value that cannot be read into its member's type, throws from ReadObject instead of
        /// returning null.
        /// </summary>
        public static ProcessorResponseMessage Deserialize(string text)
        {
            var ser = new DataContractJsonSerializer(typeof(ProcessorResponseMessage));
            var ms = new MemoryStream(Encoding.UTF8.GetBytes(text));
            return (ProcessorResponseMessage)ser.ReadObject(ms);
        }

        void ParseResponse(string responseText)
        {

        }
    }

    [DataContract]
    public class Response
    {
        [DataMember(IsRequired = false)]
        public bool approved { get; set; }
        [DataMember(IsRequired = false)]
        public string code { get; set; }
        [DataMember(IsRequired = false)]
        public string message { get; set; }
        [DataMember(IsRequired = false)]
        public Processor processor { get; set; }
    }

    /// <summary>
    /// authorized defaults to false when missing, so a missing key reads the same as an explicit
    /// false.
    /// </summary>
    [DataContract]
    public class Processor
    {
        [DataMember(IsRequired = false)]
        public bool authorized { get; set; }
        [DataMember(IsRequired = false)]
        public string approvalCode { get; set; }
        [DataMember(IsRequired = false)]
        public Avs avs { get; set; }
        [DataMember(IsRequired = false)]
        public Cvv cvv { get; set; }
    }

    [DataContract]
    public class Avs
    {
        [DataMember(IsRequired = false)]
        public string status { get; set; }
        [DataMember(IsRequired = false)]
        public string requested { get; set; }
        [DataMember(IsRequired = false)]
        public Match match { get; set; }
    }

    [DataContract]
    public class Match
    {
        /// <summary>
        /// These bind only to keys spelled ZIP and ADDRESS in uppercase, and each is false when its
        /// key is missing.
        /// </summary>
        [DataMember(IsRequired = false)]
        public bool ZIP { get; set; }
        [DataMember(IsRequired = false)]
        public bool ADDRESS { get; set; }
    }

    [DataContract]
    public class Cvv
    {
        [DataMember(IsRequired = false)]
        public string status { get; set; }
    }

    /// <summary>
    /// When their keys are missing, settled is false and settlementId is 0; a missing settlement
    /// object leaves the parent's settlement property null.
    /// </summary>
    [DataContract]
    public class Settlement
    {
        [DataMember(IsRequired = false)]
        public bool settled { get; set; }
        [DataMember(IsRequired = false)]
        public int settlementId { get; set; }
    }

    [DataContract]
    public class Vault
    {
        [DataMember(IsRequired = false)]
        public string type { get; set; }
        [DataMember(IsRequired = false)]
        public string accountType { get; set; }
        [DataMember(IsRequired = false)]
        public string lastFour { get; set; }
    }
    /// <summary>
    /// Billing and Shipping declare the same members, and each nests an Address.
    /// </summary>
    [DataContract]
    public class Billing
    {
        [DataMember(IsRequired = false)]
        public string firstName { get; set; }
        [DataMember(IsRequired = false)]
        public string middleName { get; set; }
        [DataMember(IsRequired = false)]
        public string lastName { get; set; }
        [DataMember(IsRequired = false)]
        public string companyName { get; set; }
        [DataMember(IsRequired = false)]
        public string email { get; set; }
        [DataMember(IsRequired = false)]
        public string phone { get; set; }
        [DataMember(IsRequired = false)]
        public string phone2 { get; set; }
        [DataMember(IsRequired = false)]
        public string jobTitle { get; set; }
        [DataMember(IsRequired = false)]
        public string identifier { get; set; }
        [DataMember(IsRequired = false)]
        public string website { get; set; }
        [DataMember(IsRequired = false)]
        public Address address { get; set; }
    }
    /// <summary>
    /// The class also has a member named address; the two names differ only by case, which C#
    /// allows.
    /// </summary>
    [DataContract]
    public class Address
    {
        [DataMember(IsRequired = false)]
        public string address { get; set; }
        [DataMember(IsRequired = false)]
        public string city { get; set; }
        //state or provincies
        [DataMember(IsRequired = false)]
        public string state { get; set; }
        [DataMember(IsRequired = false)]
        public string country { get; set; }
        [DataMember(IsRequired = false)]
        public string zip { get; set; }
    }
    [DataContract]
    public class Shipping
    {
        [DataMember(IsRequired = false)]
        public string firstName { get; set; }
        [DataMember(IsRequired = false)]
        public string middleName { get; set; }
        [DataMember(IsRequired = false)]
        public string lastName { get; set; }
        [DataMember(IsRequired = false)]
        public string companyName { get; set; }
        [DataMember(IsRequired = false)]
        public string email { get; set; }
        [DataMember(IsRequired = false)]
        public string phone { get; set; }
        [DataMember(IsRequired = false)]
        public string phone2 { get; set; }
        [DataMember(IsRequired = false)]
        public string jobTitle { get; set; }
        [DataMember(IsRequired = false)]
        public string identifier { get; set; }
        [DataMember(IsRequired = false)]
        public string website { get; set; }
        [DataMember(IsRequired = false)]
        public Address address { get; set; }
    }
    /// <summary>
    /// One entry per element of the errors array; each field is null if its key is absent from that
    /// element.
    /// </summary>
    [DataContract]
    public class Errors
    {
        [DataMember(IsRequired = false)]
        public string message { get; set; }
        [DataMember(IsRequired = false)]
        public string parameter { get; set; }
        [DataMember(IsRequired = false)]
        public string type { get; set; }
    }
}
