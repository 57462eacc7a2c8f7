/*
 * Pairs a client IP with customer receipt text; SetRecp replaces the text in place.
 */
namespace BelriRen
{
    public class receipt
    {
        public string IP { get; set; }
        public string CustRecp { get; set; }

        public receipt(string newIP, string newRecp)
        {
            IP = newIP;
            CustRecp = newRecp;
        }

        public void SetRecp(string Recp)
        {
            CustRecp = Recp;
        }
    }
}
