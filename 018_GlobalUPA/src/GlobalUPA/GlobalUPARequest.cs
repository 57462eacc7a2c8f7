/*
 * Defines the object graph that is serialized as an outgoing JSON request. It is an envelope with
 * a message type and a command block, which carries the command name, the request and ECR ids, and
 * a payload of transaction, lodging and params sections. Constructing a GlobalUPARequest builds
 * the chain down to requestParams. The transaction and lodging sections stay null until a caller
 * sets them.
 */
namespace GlobalUPA
{
    using System;
    using System.Runtime.CompilerServices;


    public class GlobalUPARequest
    {
        /// <summary>
        /// Starts as MSG, the same text as GlobalUPAConstants.RES_MESSAGE_MSG, so a new request
        /// already carries its message type.
        /// </summary>
        public string message = "MSG"; 
        public requestCommandData data = new requestCommandData();
    }

    /// <summary>
    /// The command of a MSG: its name, the request and ECR ids, and its payload.
    /// </summary>
    public class requestCommandData
    {
        public string command;
        public string requestId;
        public string EcrId;
        public requestData data = new requestData();
    }

    public class requestData { 
        public requestTransaction transaction;
        public requestLodging lodging;
        /// <summary>
        /// The JSON key is params, which is a C# keyword, so the field has another name and this
        /// attribute maps it back to the key.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "params")]
        public requestParams requestParams = new requestParams();        
    }

    public class requestParams
    {
        public int? clerkId = null;
        public int? tokenRequest = null;
        public string tokenValue = null;
        public string cardOnFileIndicator = null;
        public string cardBrandTransId = null;
        public string directMktInvoiceNbr = null;
        public int? directMktShipMonth = null;
        public int? directMktShipDay = null;
        public string content = null;
        public string header = null;
        public string prompt1 = null;
        public string prompt2 = null;
        public string line1 = null;
        public string line2 = null;
    }

    public class requestTransaction {
        /// <summary>
        /// Amounts are strings, so the caller chooses their text form, for example with the "0.00"
        /// format in GlobalUPAConstants. The flag-like values in this class are nullable ints
        /// instead.
        /// </summary>
        public string baseAmount;
        public string taxAmount;
        public string tipAmount;
        public int? taxIndicator = null;
        public int? disableTax = null;
        public string cashBackAmount;
        public string invoiceNbr;
        public int? allowPartialAuth = null;
        public string confirmAmount;
        public int? processCPC = null;
        public int? cardIsHSAFSA = null;
        public string prescriptionAmount;
        public string clinicAmount;
        public string dentalAmount;
        public string visionOpticalAmount;
        public string totalAmount;
        public string tranNo;
    }

    public class requestLodging
    {
        public string folioNumber;
        public int? stayDuration = null;
        public DateTime? checkInDate = null;
        public DateTime? checkOutDate = null;
        public decimal? dailyRate = null;
        public int? preferredCustomer = null;
        public string cardBrandTransID;
        public int? extraChargeTypes = null;
        public decimal? extraChargeTotal = null;
        public int? advanceDepositType = null;
        public string noShow;
    } 
   
}
