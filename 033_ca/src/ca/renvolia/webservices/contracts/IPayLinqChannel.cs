namespace ca.renvolia.webservices.contracts
{
    /// <summary>
    /// The channel type that ChannelFactory creates for the central web service.
    /// </summary>
    public interface IPayLinqChannel : IPayLinq, System.ServiceModel.IClientChannel
    {
    }
}
