/*
 * Parses one Transaction XML element into typed fields plus an Items list of parsed Item objects.
 * The string constructor runs LoadXml, which reads each field from a same-named direct child of
 * the root with rules that differ by type. Two flags are set by comparing their text with 1, and
 * the others go through bool.TryParse. The tax, gratuity, paid, tip and due amounts are
 * invariant-culture doubles, while FinalTotal, NetTotal, counts and ids are current-culture
 * integers. Absent elements leave the field initializers, and each child of Items is passed to
 * Item's string constructor.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System;
  using System.Globalization;
  using System.Web;
  using System.Xml;

  /// <summary>
  ///   This class encapsulate a PIX Transaction.
  ///   Transactions(1-n) contains Items(1-n)
  /// </summary>
  internal class Transaction
  {
    #region constants

    /// <summary>
    /// Root name checked by LoadXml. PixelResponse passes every child of its Transactions element
    /// here, so a child with another name gives a Transaction with default fields.
    /// </summary>
    internal const string __XMLROOTNODENAME = "Transaction";

    #endregion

    #region public fields
    
    /// <summary>
    /// Set true only when its element text is exactly 1. True, true, or 1 with surrounding spaces
    /// all read as false.
    /// </summary>
    internal bool EnforcedGrat;
    internal bool DeliveryMode;
    /// <summary>
    /// Unlike EnforcedGrat and DeliveryMode, this flag is read with bool.TryParse, so the text 1
    /// gives false and True gives true.
    /// </summary>
    internal bool IsDelivered;
    /// <summary>
    /// Starts as the local time at construction, not a UTC time. A present but unreadable
    /// CurTimeUTC element replaces it with DateTime.MinValue, while an absent one keeps the
    /// construction time.
    /// </summary>
    internal DateTime CurTimeUTC = DateTime.Now;
    internal int NumCustomers;
    /// <summary>
    /// Taken as sent and not compared with Items.Count.
    /// </summary>
    internal int NumItems;
    internal int PointsApplied;
    internal int PunchIndex;
    internal int PunchIndexStart;
    internal int SaleTypeNum;
    internal int SplitNumber;
    internal int StationNumber;
    internal int Status;
    internal int StatNumStart;
    /// <summary>
    /// An integer here, while RevenueCenter below is kept as text with a default of "0". A
    /// non-numeric table number therefore reads as 0, but a non-numeric revenue center survives.
    /// </summary>
    internal int TableNumber;
    internal int TableSeats;
    internal int TimesPrinted;
    internal int TransNumber;
    internal int WebToGoNum;
    internal int WhoClosedNum;
    internal int WhoStartedNum;


    /// <summary>
    /// FinalTotal and NetTotal are integers, so text such as 12.50 fails and becomes 0. The tax,
    /// paid, tip and due amounts are doubles instead.
    /// </summary>
    internal int FinalTotal;
    /// <summary>
    /// Parsed with the invariant culture, so a dot decimal separator reads the same on every locale.
    /// </summary>
    internal double GratuityAmount;
    internal string Label = string.Empty;
    internal int NetTotal;
    internal int PointsRate;
    internal string ReferenceId = string.Empty;
    internal string RevenueCenter = "0";
    internal string SaleTypeDes = string.Empty;
    internal string TableLabel = string.Empty;
    /// <summary>
    /// Each TaxN double comes from an element spelled TAXn in upper case. The element lookup is
    /// case-sensitive, so a &lt;Tax1&gt; element would be ignored.
    /// </summary>
    internal double Tax1;
    /// <summary>
    /// The Taxable and TaxExempt flags use bool.TryParse, so only True or False, in any case, sets
    /// them.
    /// </summary>
    internal bool Taxable1;
    internal bool TaxExempt1;
    internal double Tax2;
    internal bool Taxable2;
    internal bool TaxExempt2;
    internal double Tax3;
    internal bool Taxable3;
    internal bool TaxExempt3;
    internal double Tax4;
    internal bool Taxable4;
    internal bool TaxExempt4;
    internal double Tax5;
    internal bool Taxable5;
    internal bool TaxExempt5;
    internal double TotalPaid;
    internal int TotalPoints;
    internal double TotalTip;
    internal string WhoClosedName = string.Empty;
    internal string WhoStartedName = string.Empty;
    internal double AmountDue;
    
    /// <summary>
    /// MinValue means not supplied or unreadable, since a failed DateTime.TryParse writes MinValue.
    /// </summary>
    internal DateTime OpenDate = DateTime.MinValue;
    internal DateTime ScheduleDate = DateTime.MinValue;
    internal DateTime TimeEnd = DateTime.MinValue;
    internal DateTime TimeStart = DateTime.MinValue;
    internal int StoreNumber;
    internal string MealTime = string.Empty;
    internal string MemberCode = string.Empty;
    internal string Course = string.Empty;

    /// <summary>
    /// Created empty with the object so items can be appended during LoadXml. It stays empty when
    /// the Items element is absent.
    /// </summary>
    internal Items Items = new Items();

    #endregion

    #region constructor and destructor

    /// <summary>
    /// Leaves every field at its initializer, with CurTimeUTC set to the current local time and
    /// Items empty.
    /// </summary>
    public Transaction()
    {
    }

    /// <summary>
    /// Parses at once: malformed XML throws XmlException here, and no Transaction is returned.
    /// </summary>
    public Transaction(string xmlData)
    {
      LoadXml(xmlData);
    }

    ~Transaction()
    {
      if (this.Items != null)
      {
        this.Items = null;
      }
    }

    #endregion

    #region private helper functions

    /// <summary>
    /// Only direct children of the root are read, and only the first element of each name counts.
    /// Every TryParse writes its field even on failure, so
    /// &lt;TableNumber&gt;A4&lt;/TableNumber&gt; sets TableNumber to 0 and
    /// &lt;TimeEnd&gt;soon&lt;/TimeEnd&gt; sets TimeEnd to DateTime.MinValue.
    /// </summary>
    void LoadXml(string xmlData)
    {
      XmlDocument xmlDoc = new XmlDocument();
      // With no resolver, external DTDs and entities named in the input are not fetched. The
      // InnerXml assignment then throws on text that is not well-formed.
      xmlDoc.XmlResolver = null;

      xmlDoc.InnerXml = xmlData;

      // base node
      if (xmlDoc[Transaction.__XMLROOTNODENAME] == null)
        return;

      // Each element is found by name wherever it sits among the children, so the order of these
      // reads does not depend on element order in the XML.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TransNumber"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TransNumber"].InnerText, out this.TransNumber);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["CurTimeUTC"] != null)
        DateTime.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["CurTimeUTC"].InnerText, out this.CurTimeUTC);
      // Compared as exact text: 1 means true, and anything else, including True, means false.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["EnforcedGrat"] != null)
        this.EnforcedGrat = xmlDoc[Transaction.__XMLROOTNODENAME]["EnforcedGrat"].InnerText == "1";
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["IsDelivered"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["IsDelivered"].InnerText, out this.IsDelivered);
      // Same exact-text rule as EnforcedGrat.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["DeliveryMode"] != null)
        this.DeliveryMode = xmlDoc[Transaction.__XMLROOTNODENAME]["DeliveryMode"].InnerText == "1";
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Label"] != null)
        this.Label = xmlDoc[Transaction.__XMLROOTNODENAME]["Label"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["ReferenceId"] != null)
        this.ReferenceId = xmlDoc[Transaction.__XMLROOTNODENAME]["ReferenceId"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["SaleTypeDes"] != null)
        this.SaleTypeDes = xmlDoc[Transaction.__XMLROOTNODENAME]["SaleTypeDes"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TableLabel"] != null)
        this.TableLabel = xmlDoc[Transaction.__XMLROOTNODENAME]["TableLabel"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["WhoClosedName"] != null)
        this.WhoClosedName = xmlDoc[Transaction.__XMLROOTNODENAME]["WhoClosedName"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["WhoStartedName"] != null)
        this.WhoStartedName = xmlDoc[Transaction.__XMLROOTNODENAME]["WhoStartedName"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["MealTime"] != null)
        this.MealTime = xmlDoc[Transaction.__XMLROOTNODENAME]["MealTime"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["MemberCode"] != null)
        this.MemberCode = xmlDoc[Transaction.__XMLROOTNODENAME]["MemberCode"].InnerText;
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Course"] != null)
        this.Course = xmlDoc[Transaction.__XMLROOTNODENAME]["Course"].InnerText;
     
      // Integer fields use int.TryParse with the current culture. A value above Int32.MaxValue,
      // such as 2147483648, fails and gives 0.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["NumCustomers"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["NumCustomers"].InnerText, out this.NumCustomers);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["NumItems"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["NumItems"].InnerText, out this.NumItems);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["PointsApplied"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["PointsApplied"].InnerText, out this.PointsApplied);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["PunchIndex"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["PunchIndex"].InnerText, out this.PunchIndex);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["PunchIndexStart"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["PunchIndexStart"].InnerText, out this.PunchIndexStart);
      // Kept as raw text, so an empty element replaces the "0" default with empty text.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["RevenueCenter"] != null)
        this.RevenueCenter = (xmlDoc[Transaction.__XMLROOTNODENAME]["RevenueCenter"].InnerText);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["SaleTypeNum"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["SaleTypeNum"].InnerText, out this.SaleTypeNum);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["SplitNumber"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["SplitNumber"].InnerText, out this.SplitNumber);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["StationNumber"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["StationNumber"].InnerText, out this.StationNumber);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Status"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Status"].InnerText, out this.Status);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["StatNumStart"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["StatNumStart"].InnerText, out this.StatNumStart);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TableNumber"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TableNumber"].InnerText, out this.TableNumber);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TableSeats"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TableSeats"].InnerText, out this.TableSeats);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TimesPrinted"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TimesPrinted"].InnerText, out this.TimesPrinted);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["WebToGoNum"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["WebToGoNum"].InnerText, out this.WebToGoNum);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["WhoClosedNum"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["WhoClosedNum"].InnerText, out this.WhoClosedNum);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["WhoStartedNum"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["WhoStartedNum"].InnerText, out this.WhoStartedNum);

      if (xmlDoc[Transaction.__XMLROOTNODENAME]["FinalTotal"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["FinalTotal"].InnerText, out this.FinalTotal);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["GratuityAmount"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["GratuityAmount"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.GratuityAmount);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["NetTotal"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["NetTotal"].InnerText, out this.NetTotal);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["PointsRate"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["PointsRate"].InnerText, out this.PointsRate);
      // NumberStyles.Float with the invariant culture allows a sign, a dot decimal point and an
      // exponent, but no group separators. So 0.13 and 1.3E-1 both read as 0.13, while 1,000.00
      // fails and gives 0.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TAX1"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TAX1"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.Tax1);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable1"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable1"].InnerText, out this.Taxable1);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt1"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt1"].InnerText, out this.TaxExempt1);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TAX2"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TAX2"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.Tax2);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable2"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable2"].InnerText, out this.Taxable2);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt2"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt2"].InnerText, out this.TaxExempt2);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TAX3"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TAX3"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.Tax3);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable3"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable3"].InnerText, out this.Taxable3);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt3"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt3"].InnerText, out this.TaxExempt3);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TAX4"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TAX4"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.Tax4);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable4"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable4"].InnerText, out this.Taxable4);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt4"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt4"].InnerText, out this.TaxExempt4);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TAX5"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TAX5"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.Tax5);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable5"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["Taxable5"].InnerText, out this.Taxable5);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt5"] != null)
        bool.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TaxExempt5"].InnerText, out this.TaxExempt5);
      // Because TotalPaid is a double, a paid amount of 10.5 keeps its fraction, where the same
      // text in FinalTotal would become 0.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TotalPaid"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TotalPaid"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.TotalPaid);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TotalPoints"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TotalPoints"].InnerText, out this.TotalPoints);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TotalTip"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TotalTip"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.TotalTip);
      // Dates are read with DateTime.TryParse in the current culture, so text like 03/04 can mean
      // a different day and month under different regional settings.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["OpenDate"] != null)
        DateTime.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["OpenDate"].InnerText, out OpenDate);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["ScheduleDate"] != null)
        DateTime.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["ScheduleDate"].InnerText, out ScheduleDate);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TimeEnd"] != null)
        DateTime.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TimeEnd"].InnerText, out TimeEnd);
      // TimeStart and TimeEnd are read independently, and nothing checks that the end follows the
      // start.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["TimeStart"] != null)
       DateTime.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["TimeStart"].InnerText, out TimeStart);
      // Parsed with the invariant culture; a value not in that format leaves 0.
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["AmountDue"] != null)
        double.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["AmountDue"].InnerText, NumberStyles.Float, CultureInfo.InvariantCulture, out this.AmountDue);
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["StoreNumber"] != null)
        int.TryParse(xmlDoc[Transaction.__XMLROOTNODENAME]["StoreNumber"].InnerText, out this.StoreNumber);


      //.ITEMS
      if (xmlDoc[Transaction.__XMLROOTNODENAME]["Items"] != null)
      {
        // Every child node of Items becomes an Item whatever its name, so a child not named Item
        // is added with all default fields. The list is only appended to, never cleared.
        foreach (XmlNode item in xmlDoc[Transaction.__XMLROOTNODENAME]["Items"].ChildNodes)
          this.Items.Add(new Item(item.OuterXml));
      }
    }

    #endregion
  }
}
