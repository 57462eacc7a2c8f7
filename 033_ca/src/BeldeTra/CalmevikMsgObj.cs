/*
 * Carries message values as public auto-properties with no logic or validation; unset strings stay
 * null and unset integers stay zero.
 */
namespace BeldeTra
{
    public class CalmevikMsgObj
    {
        public string tpn { get; set; }

        // integer Values
        public int clerk_id { get; set; }
        public int table_num { get; set; }
        public int ticket_num { get; set; }
        public int guest_num { get; set; }
        public string key { get; set; }

        public string RegisterId { get; set; }
        public string AuthKey { get; set; }
        public string TrId { get; set; }
    }
}
