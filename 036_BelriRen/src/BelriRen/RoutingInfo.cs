namespace BelriRen
{
    /// <summary>
    /// Where a POS message came from: the caller's address and the location and register that the
    /// converter sends to the service on its behalf.
    /// </summary>
    struct RoutingInfo
    {
        public string SourceIP;
        public string Loc;
        public string Register;
    }
}
