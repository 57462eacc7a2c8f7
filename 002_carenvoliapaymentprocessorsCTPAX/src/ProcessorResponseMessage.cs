/*
 * Represents one JSON reply from the payment gateway and builds it from text. Deserialize uses
 * DataContractJsonSerializer on a type without [DataContract], so each public property with both a
 * getter and a setter becomes a JSON member. The JSON key must equal the lowercase property name,
 * matched with case. Every such member is a plain string, so any typing or cleanup happens in the
 * get-only wrappers ReturnCode and TimeStamp. The serializer ignores those wrappers because they
 * have no setter.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Text;

namespace ca.renvolia.paymentprocessors.CT.PAX
{
    public class ProcessorResponseMessage
    {
        public string accountType { get; set; }
        public string amount { get; set; }
        public string authorizationNumber { get; set; }
        public string avsStatus { get; set; }
        public string bankTerminalNumber { get; set; }
        public string batchNumber { get; set; }
        public string cardNumber { get; set; }
        public string cardType { get; set; }
        public string cashbackAmount { get; set; }
        public string companyNumber { get; set; }
        public string customerNumber { get; set; }
        public string cvmResults { get; set; }
        public string cvv2Cvc2Status { get; set; }
        public string demoMode { get; set; }
        public string email { get; set; }
        public string emvAID { get; set; }
        public string emvLabel { get; set; }
        public string emvTC { get; set; }
        public string emvTSI { get; set; }
        public string emvTVR { get; set; }
        public string errorDescription { get; set; }
        public string expirationDate { get; set; }
        public string holderName { get; set; }
        public string invoiceNumber { get; set; }
        public string iopIssuerConfirmationNumber { get; set; }
        public string iopIssuerName { get; set; }
        public string languageCode { get; set; }
        public string merchantNumber { get; set; }
        public string operatorId { get; set; }
        public string operationStatus { get; set; }
        public string receiptDisp { get; set; }
        public string referenceNumber { get; set; }
        /// <summary>
        /// Raw value as received; read it through ReturnCode to get a null-free, trimmed string.
        /// </summary>
        public string returnCode { get; set; }

        /// <summary>
        /// Turns a missing code into string.Empty and strips surrounding whitespace, so " 5 " reads
        /// as "5" and callers can compare without null checks.
        /// </summary>
        public string ReturnCode
        {
            get
            {
                if (returnCode == null)
                {
                    return string.Empty;
                }

                return returnCode.Trim();
            }
        }

        public string secureID { get; set; }
        public string sequenceNumber { get; set; }
        public string serverNumber { get; set; }
        public string surchargeAmount { get; set; }
        public string taxAmount { get; set; }
        public string terminalDisp { get; set; }
        public string terminalInvoiceNumber { get; set; }
        public string terminalNumber { get; set; }
        public string threeDSStatus { get; set; }
        public string timeStamp { get; set; }

        /// <summary>
        /// Parses the raw timeStamp: eight date digits, a dash, then hours, minutes, seconds and
        /// two digits of hundredths, read with the invariant culture.
        /// </summary>
        public DateTime TimeStamp
        {
            get
            {
                try
                {
                    return DateTime.ParseExact(timeStamp, "yyyyMMdd-HHmmssff", System.Globalization.CultureInfo.InvariantCulture);
                }
                catch
                {
                    // A null timeStamp or any text not matching the pattern exactly makes
                    // ParseExact throw. That exception is swallowed and DateTime.MinValue is
                    // returned, so callers must check for MinValue, not catch errors.
                    return DateTime.MinValue;
                }
            }
        }

        public string tipAmount { get; set; }
        public string token { get; set; }
        public string totalAmount { get; set; }
        public string transactionNumber { get; set; }
		public string trxCode { get; set; }
		public string trxDate { get; set; }
		public string trxMethod { get; set; }
		public string trxTime { get; set; }
		public string trxType { get; set; }

		#region Serialization/Deserialization

		/// <summary>
		/// Decodes the text as UTF-8 and reads it as JSON. JSON keys that match no property are
		/// skipped, and properties whose key is missing stay null.
		/// </summary>
		public static ProcessorResponseMessage Deserialize(string text)
        {
            // Each call builds a new serializer for the type; malformed JSON surfaces as an
            // exception from ReadObject.
            var serializer = new DataContractJsonSerializer(typeof(ProcessorResponseMessage));
            var stream2 = new MemoryStream(Encoding.UTF8.GetBytes(text));
            return (ProcessorResponseMessage)serializer.ReadObject(stream2);
        }

        private void ParseResponse(string responseText)
        {

        }

        #endregion
	}
}
