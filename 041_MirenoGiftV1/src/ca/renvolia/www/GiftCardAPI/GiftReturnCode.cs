namespace ca.renvolia.www.GiftCardAPI
{
    /// <summary>
    /// Result codes of the card web service (CardTransResponse.ResponseCode); 0 is an approval,
    /// any other value is the service's own error code, passed on to the caller.
    /// </summary>
    public enum GiftReturnCode
    {
        Approved = 0
    }
}
