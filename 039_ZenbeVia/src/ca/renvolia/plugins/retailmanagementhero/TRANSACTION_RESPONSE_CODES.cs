namespace ca.renvolia.plugins.retailmanagementhero
{
    /// <summary>
    /// Result codes the controller writes into a response it could not get from the service,
    /// numbered as the service numbers them (BeldeTra.ResponseCodes).
    /// </summary>
    internal enum TRANSACTION_RESPONSE_CODES
    {
        APPROVAL = 0,           // Success
        FORMATTING_ERROR = 1,   // MessageFormatInvalid
        TIMEOUT_RESPONSE = 9,   // ProcessTimeOut
        HOST_ERROR = 11         // GenericError
    }
}
