using BeldeTra;

namespace BelriRen
{
    /// <summary>
    /// The service's TransRespCode values that a converter tells apart.
    /// </summary>
    enum ProcessorResponseCode
    {
        Approved = (int)ResponseCodes.Success,
        UserCancel = (int)ResponseCodes.CancelledByCustomerOnPinpad,
        Declined = (int)ResponseCodes.TransactionDeclined
    }
}
