/*
 * Turns one Item XML element into a flat set of typed fields, and parsing happens only in the
 * string constructor. Each field maps to a same-named direct child of the Item root, and is read
 * with int, bool or DateTime TryParse or taken as raw text. A field whose element is absent keeps
 * its initializer. The parameterless constructor gives an item with every field at its default.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System;
  using System.Web;
  using System.Xml;

  internal class Item
  {
    #region constants

    /// <summary>
    /// Must match the root element name. Transaction passes each child of its Items element here,
    /// and a child with any other name yields an item with all defaults, not an error.
    /// </summary>
    internal const string __XMLROOTNODENAME = "Item";

    #endregion

    #region public fields
    

    /// <summary>
    /// DateTime.MinValue marks a date that was either not supplied or could not be parsed, because
    /// a failed TryParse also writes MinValue.
    /// </summary>
    internal DateTime OpenDate = DateTime.MinValue;
    internal bool IsWeighed;
    internal bool ApplyTax1;
    internal bool ApplyTax2;
    internal bool ApplyTax3;
    internal bool ApplyTax4;
    internal bool ApplyTax5;
    internal bool GratExempt;
    internal int HowOrdered;
    internal int MasterItem;
    internal int MealTime;
    internal int Minutes;
    internal int NoTax;
    internal int PrintChannel;
    internal int ProdPoints;
    internal int QuestionId;
    internal int ReceiptPos;
    internal int ReduceInventory;
    internal int ReportCtg;
    internal int RevenueCenter;
    internal int SeatNumber;
    internal int StationNumber;
    internal int Status;
    internal int TypeOfProd;
    internal int UniqueId;
    internal int WhoAuthNum;
    internal int WhoOrderedNum;
    /// <summary>
    /// Costs are whole integers: text with a decimal point such as 12.50 fails int.TryParse and
    /// leaves 0, so values must arrive in an integer unit.
    /// </summary>
    internal int CostEach;
    internal int OrigCostEach;
    internal int VatCostEach;
    internal int Quantity;
    internal int RecipeCostEach;
    internal int TotalLineCost;
    
    internal string Descript = string.Empty;
    internal string AuthCode = string.Empty;
    internal string WhoAuthName = string.Empty;
    internal string WhoOrderedName = string.Empty;
    internal string ProdCode = string.Empty;
    internal DateTime TimeOrdered = DateTime.MinValue;

    #endregion

    #region constructor and destructor

    public Item()
    { 
    }

    /// <summary>
    /// Parses at once: a malformed string throws XmlException from the InnerXml assignment, and no
    /// Item is created.
    /// </summary>
    public Item(string xmlData)
    {
      this.LoadXml(xmlData);
    }

    #endregion

    #region private helper functions

    /// <summary>
    /// Reads only direct children of the root, and for a repeated element only the first one
    /// counts. A field whose element is present but unreadable is overwritten with the type
    /// default, so &lt;Quantity&gt;two&lt;/Quantity&gt; gives Quantity 0.
    /// </summary>
    void LoadXml(string xmlData)
    {
      XmlDocument xmlDoc = new XmlDocument();
      // With no resolver, external DTDs and entities referenced by the input are not fetched.
      xmlDoc.XmlResolver = null;

      // InnerXml replaces the document's content and throws XmlException on text that is not
      // well-formed.
      xmlDoc.InnerXml = xmlData;

      // base node
      if (xmlDoc[Item.__XMLROOTNODENAME] == null)
        return;

      // String fields take InnerText as it stands, so any nested markup is flattened to its text
      // content.
      if (xmlDoc[Item.__XMLROOTNODENAME]["Descript"] != null)
        Descript = xmlDoc[Item.__XMLROOTNODENAME]["Descript"].InnerText;

      if (xmlDoc[Item.__XMLROOTNODENAME]["AuthCode"] != null)
        AuthCode = xmlDoc[Item.__XMLROOTNODENAME]["AuthCode"].InnerText;

      if (xmlDoc[Item.__XMLROOTNODENAME]["WhoAuthName"] != null)
        WhoAuthName = xmlDoc[Item.__XMLROOTNODENAME]["WhoAuthName"].InnerText;

      if (xmlDoc[Item.__XMLROOTNODENAME]["WhoOrderedName"] != null)
        WhoOrderedName = xmlDoc[Item.__XMLROOTNODENAME]["WhoOrderedName"].InnerText;

      // bool.TryParse accepts only True or False in any letter case, with surrounding whitespace
      // allowed. A value like 1 or Y fails and sets the flag to false.
      if (xmlDoc[Item.__XMLROOTNODENAME]["IsWeighed"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["IsWeighed"].InnerText, out this.IsWeighed);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax1"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax1"].InnerText, out this.ApplyTax1);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax2"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax2"].InnerText, out this.ApplyTax2);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax3"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax3"].InnerText, out this.ApplyTax3);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax4"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax4"].InnerText, out this.ApplyTax4);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax5"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ApplyTax5"].InnerText, out this.ApplyTax5);

      if (xmlDoc[Item.__XMLROOTNODENAME]["GratExempt"] != null)
        bool.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["GratExempt"].InnerText, out this.GratExempt);

      // Integer fields use int.TryParse with the current culture. A leading sign is accepted,
      // while a value outside the Int32 range, such as 3000000000, fails and leaves 0.
      if (xmlDoc[Item.__XMLROOTNODENAME]["HowOrdered"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["HowOrdered"].InnerText, out this.HowOrdered);

      if (xmlDoc[Item.__XMLROOTNODENAME]["MasterItem"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["MasterItem"].InnerText, out this.MasterItem);

      if (xmlDoc[Item.__XMLROOTNODENAME]["MealTime"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["MealTime"].InnerText, out this.MealTime);

      if (xmlDoc[Item.__XMLROOTNODENAME]["Minutes"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["Minutes"].InnerText, out this.Minutes);

      if (xmlDoc[Item.__XMLROOTNODENAME]["NoTax"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["NoTax"].InnerText, out this.NoTax);

      if (xmlDoc[Item.__XMLROOTNODENAME]["PrintChannel"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["PrintChannel"].InnerText, out this.PrintChannel);

      // ProdCode is kept as text, so leading zeros such as 00125 survive where a numeric field
      // would lose them.
      if (xmlDoc[Item.__XMLROOTNODENAME]["ProdCode"] != null)
        ProdCode = xmlDoc[Item.__XMLROOTNODENAME]["ProdCode"].InnerText;

      if (xmlDoc[Item.__XMLROOTNODENAME]["ProdPoints"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ProdPoints"].InnerText, out this.ProdPoints);

      if (xmlDoc[Item.__XMLROOTNODENAME]["QuestionId"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["QuestionId"].InnerText, out this.QuestionId);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ReceiptPos"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ReceiptPos"].InnerText, out this.ReceiptPos);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ReduceInventory"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ReduceInventory"].InnerText, out this.ReduceInventory);

      if (xmlDoc[Item.__XMLROOTNODENAME]["ReportCtg"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["ReportCtg"].InnerText, out this.ReportCtg);

      if (xmlDoc[Item.__XMLROOTNODENAME]["RevenueCenter"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["RevenueCenter"].InnerText, out this.RevenueCenter);

      if (xmlDoc[Item.__XMLROOTNODENAME]["SeatNumber"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["SeatNumber"].InnerText, out this.SeatNumber);

      if (xmlDoc[Item.__XMLROOTNODENAME]["StationNumber"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["StationNumber"].InnerText, out this.StationNumber);

      if (xmlDoc[Item.__XMLROOTNODENAME]["Status"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["Status"].InnerText, out this.Status);

      if (xmlDoc[Item.__XMLROOTNODENAME]["TypeOfProd"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["TypeOfProd"].InnerText, out this.TypeOfProd);

      if (xmlDoc[Item.__XMLROOTNODENAME]["UniqueId"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["UniqueId"].InnerText, out this.UniqueId);

      if (xmlDoc[Item.__XMLROOTNODENAME]["WhoAuthNum"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["WhoAuthNum"].InnerText, out this.WhoAuthNum);

      if (xmlDoc[Item.__XMLROOTNODENAME]["WhoOrderedNum"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["WhoOrderedNum"].InnerText, out this.WhoOrderedNum);

      if (xmlDoc[Item.__XMLROOTNODENAME]["CostEach"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["CostEach"].InnerText, out this.CostEach);

      if (xmlDoc[Item.__XMLROOTNODENAME]["OrigCostEach"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["OrigCostEach"].InnerText, out this.OrigCostEach);

      if (xmlDoc[Item.__XMLROOTNODENAME]["VatCostEach"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["VatCostEach"].InnerText, out this.VatCostEach);

      if (xmlDoc[Item.__XMLROOTNODENAME]["Quantity"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["Quantity"].InnerText, out this.Quantity);

      if (xmlDoc[Item.__XMLROOTNODENAME]["RecipeCostEach"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["RecipeCostEach"].InnerText, out this.RecipeCostEach);

      if (xmlDoc[Item.__XMLROOTNODENAME]["TotalLineCost"] != null)
        int.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["TotalLineCost"].InnerText, out this.TotalLineCost);

      // DateTime.TryParse reads the text with the current culture, so a day and month pair like
      // 03/04 can land on different dates under different regional settings. Unreadable text gives
      // DateTime.MinValue.
      if (xmlDoc[Item.__XMLROOTNODENAME]["OpenDate"] != null)
        DateTime.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["OpenDate"].InnerText, out OpenDate);

      if (xmlDoc[Item.__XMLROOTNODENAME]["TimeOrdered"] != null)
        DateTime.TryParse(xmlDoc[Item.__XMLROOTNODENAME]["TimeOrdered"].InnerText, out TimeOrdered);
    }
    #endregion
  }
}
