namespace ca.renvolia.webservices.contracts
{
    /// <summary>
    /// The update service (TeldaRa.svc) speaks the IPayLinq contract: these are its other names.
    /// No ServiceContract of their own, so WCF keeps IPayLinq's contract and action names.
    /// </summary>
    public interface ITeldaRa : IPayLinq
    {
    }

    public interface ITeldaRaChannel : ITeldaRa, IPayLinqChannel
    {
    }

    public class TeldaRaClient : PayLinqClient
    {
    }
}
