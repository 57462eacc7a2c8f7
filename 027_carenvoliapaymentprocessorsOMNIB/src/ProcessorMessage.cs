/*
 * Holds string constants for processor results: response codes ("000" is success), transaction
 * status 0 to 3 and signature-capture info 0 to 3. All of them are strings, so compare them as
 * text.
 */
namespace ca.renvolia.paymentprocessors.OMNIBridge
{
    public class ProcessorMessage
    {
        public class ResponseCodes
        {
            public const string SPSI_RESPONSECODE_SUCCESS = "000";
            public const string SPSI_RESPONSECODE_P01 = "P01";
            public const string SPSI_RESPONSECODE_P02 = "P02";
            public const string SPSI_RESPONSECODE_P03 = "P03";
            public const string SPSI_RESPONSECODE_R01 = "R01";

            /// <summary>
            /// The status values mean approved, declined, not completed and cancelled; "0" is
            /// approved.
            /// </summary>
            public const string SPSI_TRX_STATUS_APPROVED = "0";
            public const string SPSI_TRX_STATUS_DECLINED = "1";
            public const string SPSI_TRX_STATUS_NOTCOMPLETED = "2";
            public const string SPSI_TRX_STATUS_CANCELLED = "3";

            /// <summary>
            /// These values record whose signature is needed: none, merchant, customer or both.
            /// </summary>
            public const string SPSI_TRX_SIGNATURE_INFO_NONE = "0";
            public const string SPSI_TRX_SIGNATURE_INFO_MERCHANT = "1";
            public const string SPSI_TRX_SIGNATURE_INFO_CUSTOMER = "2";
            public const string SPSI_TRX_SIGNATURE_INFO_BOTH = "3";
        }
    }
}
