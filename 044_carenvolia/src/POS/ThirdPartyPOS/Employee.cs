/*
 * Reads one employee record from an XML fragment into public fields. Assigning the Xml property
 * runs the parse, and PixelResponse assigns it the OuterXml of its Employee element. Only direct
 * children of an Employee root are read, and a field whose element is absent keeps its current
 * value.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System.Web;
  using System.Xml;

  internal class Employee
  {
    #region constants

    public const string __XMLROOTNODENAME = "Employee";

    #endregion

    #region public fields

    public int EmpNum;
    public int JobPosNum;
    public double PayRate;
    public string PosName = string.Empty;
    public int PunchIndex;
    public int SecLevel;
    public int StationLock;
    public string ServerNumber;

    #endregion

    #region constructor and destructor

    public Employee()
    {
    }

    #endregion

    #region private helper functions

    /// <summary>
    /// Malformed XML throws from the InnerXml assignment before any field changes. Each TryParse
    /// writes its field even when it fails, so a present but unreadable element such as
    /// &lt;EmpNum&gt;7a&lt;/EmpNum&gt; resets EmpNum to 0 instead of keeping an earlier value.
    /// </summary>
    void LoadXml(string xmlData)
    {
      XmlDocument xmlDoc = new XmlDocument();
      // A null resolver keeps the parser from fetching external DTDs or entities named in the
      // input.
      xmlDoc.XmlResolver = null;

      xmlDoc.InnerXml = xmlData;

      // base node
      if (xmlDoc[Employee.__XMLROOTNODENAME] == null)
        return;

      if (xmlDoc[Employee.__XMLROOTNODENAME]["EmpNum"] != null)
        int.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["EmpNum"].InnerText, out this.EmpNum);

      if (xmlDoc[Employee.__XMLROOTNODENAME]["JobPosNum"] != null)
        int.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["JobPosNum"].InnerText, out this.JobPosNum);

      // PayRate is parsed with the current culture, so whether the dot in text like 12.50 is read
      // as a decimal separator depends on the machine's regional settings.
      if (xmlDoc[Employee.__XMLROOTNODENAME]["PayRate"] != null)
        double.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["PayRate"].InnerText, out this.PayRate);

      if (xmlDoc[Employee.__XMLROOTNODENAME]["PosName"] != null)
        this.PosName = xmlDoc[Employee.__XMLROOTNODENAME]["PosName"].InnerText;

      if (xmlDoc[Employee.__XMLROOTNODENAME]["PunchIndex"] != null)
        int.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["PunchIndex"].InnerText, out this.PunchIndex);

      if (xmlDoc[Employee.__XMLROOTNODENAME]["SecLevel"] != null)
        int.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["SecLevel"].InnerText, out this.SecLevel);

      if (xmlDoc[Employee.__XMLROOTNODENAME]["StationLock"] != null)
        int.TryParse(xmlDoc[Employee.__XMLROOTNODENAME]["StationLock"].InnerText, out this.StationLock);
    }
    #endregion

    #region public interface helper methods

    internal string Xml
    {
      set
      {
        this.LoadXml(value);
      }
    }
   
    #endregion
  }
}
