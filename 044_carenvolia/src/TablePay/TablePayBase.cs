/*
 * Holds the interface a TablePay message came from and that source's response code and text; the
 * interfaces are numbered from UNDEFINED 0 to RENVOLIA_ANDROID 6.
 */
namespace ca.renvolia.TablePay
{
    public class TablePayBase
    {
        public POS_TERM_INTERFACES SourceInterface { get; set; }

        public string SourceResponseCode { get; set; }
        public string SourceResponseText { get; set; }

        public enum POS_TERM_INTERFACES
        {
            UNDEFINED = 0,
            RENVOLIA_STANDARD = 1,
            RENVOLIA_UNIO = 2,
            INGENICO_PAT = 3,
            JALSALIX = 4,
            POSITOUCH = 5,
            RENVOLIA_ANDROID =6,
        }

    }

}
