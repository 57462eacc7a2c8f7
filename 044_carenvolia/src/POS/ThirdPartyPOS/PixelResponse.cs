/*
 * Parses a response document whose root is Response into an error number and message, one
 * Employee, and lists of transactions and payment methods. Assigning Xml or using the string
 * constructor runs LoadXml. LoadXml passes each matching fragment's OuterXml to the Employee,
 * Transaction and PayMethod parsers, and IsSuccess then reports on the error number.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System.Xml;

  /// <summary>
  ///   This class encapsulates a PIX response XML string and exposes the data retrieved
  ///   from the XML to the caller. This class is not intended to be thread-safe.
  /// </summary>
  internal class PixelResponse
  {
    #region constants

    internal const string __XMLROOTNODENAME = "Response";

    #endregion

    #region enums

    internal enum RequestTypes
    {
      Undefined           =  -1,
      ApplyPayment        =   1,
      GetPaymentMethods   =   2,
      OpenTransactions    =   4,
      GetTables           =  45,
    };

    #endregion

    #region public fields

    internal int ErrorNum;
    internal RequestTypes RequestType = RequestTypes.Undefined;
    internal string ServerNumber = "0";
    /// <summary>
    /// Created up front so LoadXml can fill it in place. When no Employee element is present it
    /// keeps its defaults rather than being null.
    /// </summary>
    internal Employee Employee = new Employee();
    internal string Message = string.Empty;
    internal PayMethods PayMethods = new PayMethods();
    internal string TableNumber = "0";
    /// <summary>
    /// Like PayMethods, this list only grows: each LoadXml call appends to it. Assigning Xml twice
    /// doubles the entries, while scalar fields are simply overwritten.
    /// </summary>
    internal Transactions Transactions = new Transactions();

    #endregion

    #region constructor and destructor

    public PixelResponse() : base()
    {
    }

    public PixelResponse(string xmlData) : this()
    {
      this.LoadXml(xmlData);
    }

    ~PixelResponse()
    {
      this.Employee = null;
      if (this.PayMethods != null)
      { 
        this.PayMethods = null;
      }
      if (this.Transactions != null)
      {
        this.Transactions = null;
      }
    }
    #endregion

    #region private helper functions

    private string GetXml()
    {
      XmlDocument xmlDoc = new XmlDocument();

      xmlDoc.AppendChild(xmlDoc.CreateElement(PixelResponse.__XMLROOTNODENAME));

      xmlDoc[PixelResponse.__XMLROOTNODENAME].AppendChild(
        xmlDoc.CreateElement("RequestType")).InnerText =
        ((int)this.RequestType).ToString();

      if (this.ServerNumber != "0")
        xmlDoc[PixelResponse.__XMLROOTNODENAME].AppendChild(
          xmlDoc.CreateElement("WaiterNumber")).InnerText =
          this.ServerNumber;

      if (this.TableNumber != "0")
        xmlDoc[PixelResponse.__XMLROOTNODENAME].AppendChild(
          xmlDoc.CreateElement("TableNumber")).InnerText =
          this.TableNumber;

      return (xmlDoc.OuterXml);
    }


    /// <summary>
    /// Every child of Transactions becomes a Transaction whatever its name, so a child not named
    /// Transaction is still added, with all default fields. The same holds for PayMethods children.
    /// </summary>
    private void LoadXml(string value)
    {
      XmlDocument xmlDoc = new XmlDocument();
      // Clearing the resolver keeps external DTDs and entities from being fetched. The InnerXml
      // assignment then throws on XML that is not well-formed.
      xmlDoc.XmlResolver = null;
      
      xmlDoc.InnerXml = value;

      // base node
      if (xmlDoc[PixelResponse.__XMLROOTNODENAME] == null)
        return;

      // ERROR STATUS
      if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["Status"] != null)
      {
        // A missing or unreadable ErrorNum leaves 0, which IsSuccess treats as success. For
        // example, <ErrorNum>E5</ErrorNum> reads as 0.
        if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["Status"]["ErrorNum"] != null)
          int.TryParse(xmlDoc[PixelResponse.__XMLROOTNODENAME]["Status"]["ErrorNum"].InnerText, out this.ErrorNum);
        if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["Status"]["Message"] != null)
          this.Message = xmlDoc[PixelResponse.__XMLROOTNODENAME]["Status"]["Message"].InnerText;
      }

      // SERVER
      if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["Employee"] != null)
        this.Employee.Xml = xmlDoc[PixelResponse.__XMLROOTNODENAME]["Employee"].OuterXml;

      // TRANSACTIONS
      if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["Transactions"] != null)
        foreach (XmlNode transactionNode in xmlDoc[PixelResponse.__XMLROOTNODENAME]["Transactions"].ChildNodes)
          this.Transactions.Add(new Transaction(transactionNode.OuterXml));

      // PAYMETHOD
      if (xmlDoc[PixelResponse.__XMLROOTNODENAME]["PayMethods"] != null)
        foreach (XmlNode payMethodNode in xmlDoc[PixelResponse.__XMLROOTNODENAME]["PayMethods"].ChildNodes)
          this.PayMethods.Add(new PayMethod(payMethodNode.OuterXml));

    }

    #endregion

    #region public interface helper methods

    /// <summary>
    /// True when ErrorNum is 0, so a response without a Status element also reports success. Any
    /// nonzero value, negative ones included, counts as a failure.
    /// </summary>
    internal bool IsSuccess
    {
      get
      {
        return this.ErrorNum == 0;
      }
    }

    /// <summary>
    /// Write-only: each assignment parses into the existing object, mixing with data from earlier
    /// loads.
    /// </summary>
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
