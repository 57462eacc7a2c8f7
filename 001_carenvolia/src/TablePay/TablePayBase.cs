/*
 * Holds, for a TablePay result, which point-of-sale or terminal interface produced it, along with
 * that source's own response code and response text, all as plain settable properties.
 */
#region Version_5.1.0 (Renvolia_20150804)
namespace ca.renvolia.TablePay
{
    public class TablePayBase
    {
        public enum POS_TERM_INTERFACES
        {
            UNDEFINED,
            RENVOLIA_STANDARD,
            RENVOLIA_UNIO,
            INGENICO_PAT,
            JALSALIX,
            POSITOUCH,
            RENVOLIA_ANDROID
        }

        public POS_TERM_INTERFACES SourceInterface { get; set; }
        public string SourceResponseCode { get; set; }
        public string SourceResponseText { get; set; }
    }
}
#endregion
