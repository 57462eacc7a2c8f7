namespace ca.renvolia.TablePay.Status
{
    /// <summary>
    /// The payment service's own TablePay error codes, as they are translated to and from a
    /// terminal's codes (TablePayUtilities); the values are those of ResultCodes where one means
    /// the same.
    /// </summary>
    public enum POS_XXXError
    {
        NoError = ResultCodes.SUCCESS,
        CheckNotFound = ResultCodes.ERROR_CHECKNOTFOUND,
        CheckAlreadyPaid = ResultCodes.ERROR_CHECKSETTLED,
        TableServerNotCheckServer = ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER,
        CheckNotPayable = ResultCodes.ERROR_CHECKLOCKED,
        CheckFoundButNotValid = 14,
        ServerNotFound = ResultCodes.ERROR_SERVERNOTFOUND,
        NoSales = ResultCodes.ERROR_NOCHECKSFORSERVER,
        InvalidServerID = 33,
        InvalidTableNumber = ResultCodes.ERROR_TABLENOTFOUND,
        TableWithoutSales = ResultCodes.ERROR_NOCHECKSFORTABLE,
        InternalError = ResultCodes.ERROR_UNSPECIFIED,
        ServiceUnavailable = ResultCodes.ERROR_TERMINALNOTCONFIGURED,
        UnableToCommunicateWithPOS = ResultCodes.ERROR_COMMUNICATION,
        DataError = ResultCodes.ERROR_FORMATTING
    }
}
