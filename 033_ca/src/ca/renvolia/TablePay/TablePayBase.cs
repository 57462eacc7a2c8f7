/*
 * Holds which point-of-sale terminal interface a message came from, along with the response code
 * and text that interface reported.
 */
namespace ca.renvolia.TablePay
{
  public class TablePayBase
  {
    // Property Interfaces
    public TablePayBase.POS_TERM_INTERFACES SourceInterface { get; set; }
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
      RENVOLIA_ANDROID = 6,

      /// <summary>
      /// UNKNOWN and UNSPECIFIED are aliases with the value 0, so they compare equal to UNDEFINED.
      /// </summary>
      UNKNOWN = UNDEFINED,
      UNSPECIFIED = UNDEFINED,

    }
  }
}
