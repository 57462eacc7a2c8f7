namespace ca.renvolia.paymentprocessors.OMNIBridge.classes
{
    /// <summary>
    /// A PATHWAY message: its header; the body travels beside it under "data".
    /// </summary>
    public class PathwayPackage
    {
        public PathwayHeader pathway { get; set; } = new PathwayHeader();
    }
}
