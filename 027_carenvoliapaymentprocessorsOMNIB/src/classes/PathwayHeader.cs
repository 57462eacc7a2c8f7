namespace ca.renvolia.paymentprocessors.OMNIBridge.classes
{
    /// <summary>
    /// The "pathway" header of every PATHWAY message: who sent it, where it goes, which service
    /// handles it and, on replies, the relay's result ("0" is OK).
    /// </summary>
    public class PathwayHeader
    {
        public long id { get; set; }
        public string service { get; set; }
        public string clientId { get; set; }
        public string location { get; set; }
        public string register { get; set; }
        public string terminal { get; set; }
        public string hostId { get; set; }
        public string result { get; set; }
    }
}
