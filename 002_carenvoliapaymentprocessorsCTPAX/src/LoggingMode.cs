namespace ca.renvolia.paymentprocessors.CT.PAX
{
    /// <summary>
    /// Level passed to PayLLogger.WriteCommMsg: the message is written when the configured
    /// log level (launch field 9) is at least this value.
    /// </summary>
    internal enum LoggingMode
    {
        LOG_FINE = 1
    }
}
