/*
 * Holds one order line read from an XML fragment whose root element is Item. The string
 * constructor parses straight into the fields, while the parameterless one leaves every field at
 * its initial value. Each child element is optional and is matched by exact, case-sensitive name.
 * Text is copied verbatim, booleans and integers go through TryParse, and dates go through
 * DateTime.TryParse. A missing element keeps the initial value, but one with unparsable text
 * overwrites it with the type's default, so 0, false or DateTime.MinValue can mean either absent
 * or unreadable.
 */
using System;
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class Item
    {
        internal const string __XMLROOTNODENAME = @"Item";


        /// <summary>
        /// String fields start empty rather than null, so callers get "" when the element is
        /// missing.
        /// </summary>
        internal string Descript = string.Empty;
        internal string AuthCode = string.Empty;
        internal string WhoAuthName = string.Empty;
        internal string WhoOrderedName = string.Empty;
        /// <summary>
        /// Boolean fields start false, which is also what bool.TryParse writes for any text other
        /// than true or false.
        /// </summary>
        internal bool IsWeighed = false;
        internal bool ApplyTax1 = false;
        internal bool ApplyTax2 = false;
        internal bool ApplyTax3 = false;
        internal bool ApplyTax4 = false;
        internal bool ApplyTax5 = false;
        internal bool GratExempt = false;
        /// <summary>
        /// Integer fields start at 0, the same value int.TryParse writes on failure, so 0 does not
        /// show whether the element was sent.
        /// </summary>
        internal int HowOrdered = 0;
        internal int MasterItem = 0;
        internal int MealTime = 0;
        internal int Minutes = 0;
        internal int NoTax = 0;
        internal int PrintChannel = 0;
        internal string ProdCode = string.Empty;
        internal int ProdPoints = 0;
        internal int QuestionId = 0;
        internal int ReceiptPos = 0;
        internal int ReduceInventory = 0;
        internal int ReportCtg = 0;
        internal int RevenueCenter = 0;
        internal int SeatNumber = 0;
        internal int StationNumber = 0;
        internal int Status = 0;
        internal int TypeOfProd = 0;
        internal int UniqueId = 0;
        internal int WhoAuthNum = 0;
        internal int WhoOrderedNum = 0;
        /// <summary>
        /// Cost fields are whole numbers, so a value written with a decimal point such as "4.50"
        /// fails int.TryParse and is stored as 0.
        /// </summary>
        internal int CostEach = 0;
        internal int OrigCostEach = 0;
        internal int VatCostEach = 0;
        internal int Quantity = 0;
        internal int RecipeCostEach = 0;
        internal int TotalLineCost = 0;


        /// <summary>
        /// DateTime.MinValue marks a date that was missing or could not be parsed.
        /// </summary>
        internal DateTime OpenDate = DateTime.MinValue;
        internal DateTime TimeOrdered = DateTime.MinValue;


        public Item()
        {
        }


        /// <summary>
        /// Parsing happens entirely in the constructor, and malformed markup throws XmlException
        /// from here. Transaction.LoadXml calls this once per child of its Items element.
        /// </summary>
        public Item(string xmlData)
        {
            this.LoadXml(xmlData);
        }


        private void LoadXml(string xmlData)
        {
            XmlDocument oXmlData = new XmlDocument();
            // Clearing the resolver stops the document from fetching any external resource the
            // markup refers to.
            oXmlData.XmlResolver = null;
            oXmlData.InnerXml = xmlData;


            // A fragment whose root element is not named Item returns here with every field still
            // at its initial value, and no error is raised.
            if (oXmlData[Item.__XMLROOTNODENAME] == null) { return; }


            // InnerText joins the text of all descendants, so any nested markup inside Descript is
            // flattened to plain text.
            if (oXmlData[Item.__XMLROOTNODENAME]["Descript"] != null) { this.Descript = oXmlData[Item.__XMLROOTNODENAME]["Descript"].InnerText; }
            if (oXmlData[Item.__XMLROOTNODENAME]["AuthCode"] != null) { this.AuthCode = oXmlData[Item.__XMLROOTNODENAME]["AuthCode"].InnerText; }
            if (oXmlData[Item.__XMLROOTNODENAME]["WhoAuthName"] != null) { this.WhoAuthName = oXmlData[Item.__XMLROOTNODENAME]["WhoAuthName"].InnerText; }
            if (oXmlData[Item.__XMLROOTNODENAME]["WhoOrderedName"] != null) { this.WhoOrderedName = oXmlData[Item.__XMLROOTNODENAME]["WhoOrderedName"].InnerText; }
            // bool.TryParse accepts True or false in any letter case with surrounding whitespace,
            // and "1" or "yes" gives false.
            if (oXmlData[Item.__XMLROOTNODENAME]["IsWeighed"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["IsWeighed"].InnerText, out this.IsWeighed); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ApplyTax1"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ApplyTax1"].InnerText, out this.ApplyTax1); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ApplyTax2"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ApplyTax2"].InnerText, out this.ApplyTax2); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ApplyTax3"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ApplyTax3"].InnerText, out this.ApplyTax3); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ApplyTax4"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ApplyTax4"].InnerText, out this.ApplyTax4); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ApplyTax5"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ApplyTax5"].InnerText, out this.ApplyTax5); }
            if (oXmlData[Item.__XMLROOTNODENAME]["GratExempt"] != null) { bool.TryParse(oXmlData[Item.__XMLROOTNODENAME]["GratExempt"].InnerText, out this.GratExempt); }
            // int.TryParse uses the current culture and allows a leading sign and surrounding
            // whitespace. Empty text, or a value beyond the int range such as 3000000000, gives 0.
            if (oXmlData[Item.__XMLROOTNODENAME]["HowOrdered"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["HowOrdered"].InnerText, out this.HowOrdered); }
            if (oXmlData[Item.__XMLROOTNODENAME]["MasterItem"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["MasterItem"].InnerText, out this.MasterItem); }
            if (oXmlData[Item.__XMLROOTNODENAME]["MealTime"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["MealTime"].InnerText, out this.MealTime); }
            if (oXmlData[Item.__XMLROOTNODENAME]["Minutes"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["Minutes"].InnerText, out this.Minutes); }
            if (oXmlData[Item.__XMLROOTNODENAME]["NoTax"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["NoTax"].InnerText, out this.NoTax); }
            if (oXmlData[Item.__XMLROOTNODENAME]["PrintChannel"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["PrintChannel"].InnerText, out this.PrintChannel); }
            // ProdCode is kept as text, so leading zeros such as "007" survive.
            if (oXmlData[Item.__XMLROOTNODENAME]["ProdCode"] != null) { this.ProdCode = oXmlData[Item.__XMLROOTNODENAME]["ProdCode"].InnerText; }
            if (oXmlData[Item.__XMLROOTNODENAME]["ProdPoints"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ProdPoints"].InnerText, out this.ProdPoints); }
            if (oXmlData[Item.__XMLROOTNODENAME]["QuestionId"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["QuestionId"].InnerText, out this.QuestionId); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ReceiptPos"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ReceiptPos"].InnerText, out this.ReceiptPos); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ReduceInventory"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ReduceInventory"].InnerText, out this.ReduceInventory); }
            if (oXmlData[Item.__XMLROOTNODENAME]["ReportCtg"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["ReportCtg"].InnerText, out this.ReportCtg); }
            if (oXmlData[Item.__XMLROOTNODENAME]["RevenueCenter"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["RevenueCenter"].InnerText, out this.RevenueCenter); }
            if (oXmlData[Item.__XMLROOTNODENAME]["SeatNumber"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["SeatNumber"].InnerText, out this.SeatNumber); }
            if (oXmlData[Item.__XMLROOTNODENAME]["StationNumber"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["StationNumber"].InnerText, out this.StationNumber); }
            if (oXmlData[Item.__XMLROOTNODENAME]["Status"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["Status"].InnerText, out this.Status); }
            if (oXmlData[Item.__XMLROOTNODENAME]["TypeOfProd"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["TypeOfProd"].InnerText, out this.TypeOfProd); }
            if (oXmlData[Item.__XMLROOTNODENAME]["UniqueId"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["UniqueId"].InnerText, out this.UniqueId); }
            if (oXmlData[Item.__XMLROOTNODENAME]["WhoAuthNum"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["WhoAuthNum"].InnerText, out this.WhoAuthNum); }
            if (oXmlData[Item.__XMLROOTNODENAME]["WhoOrderedNum"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["WhoOrderedNum"].InnerText, out this.WhoOrderedNum); }
            if (oXmlData[Item.__XMLROOTNODENAME]["CostEach"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["CostEach"].InnerText, out this.CostEach); }
            if (oXmlData[Item.__XMLROOTNODENAME]["OrigCostEach"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["OrigCostEach"].InnerText, out this.OrigCostEach); }
            if (oXmlData[Item.__XMLROOTNODENAME]["VatCostEach"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["VatCostEach"].InnerText, out this.VatCostEach); }
            // Quantity is an integer, so a fractional amount like "1.5" is stored as 0, and
            // IsWeighed does not change how it is parsed.
            if (oXmlData[Item.__XMLROOTNODENAME]["Quantity"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["Quantity"].InnerText, out this.Quantity); }
            if (oXmlData[Item.__XMLROOTNODENAME]["RecipeCostEach"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["RecipeCostEach"].InnerText, out this.RecipeCostEach); }
            // TotalLineCost is read as sent and is not computed from CostEach and Quantity here.
            if (oXmlData[Item.__XMLROOTNODENAME]["TotalLineCost"] != null) { int.TryParse(oXmlData[Item.__XMLROOTNODENAME]["TotalLineCost"].InnerText, out this.TotalLineCost); }
            // DateTime.TryParse follows the current culture's day and month order, so the same
            // text can read differently on differently configured machines, and a failure stores
            // DateTime.MinValue.
            if (oXmlData[Item.__XMLROOTNODENAME]["OpenDate"] != null) { DateTime.TryParse(oXmlData[Item.__XMLROOTNODENAME]["OpenDate"].InnerText, out this.OpenDate); }
            if (oXmlData[Item.__XMLROOTNODENAME]["TimeOrdered"] != null) { DateTime.TryParse(oXmlData[Item.__XMLROOTNODENAME]["TimeOrdered"].InnerText, out this.TimeOrdered); }
        }
    }
}
