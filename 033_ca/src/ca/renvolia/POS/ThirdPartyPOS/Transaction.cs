/*
 * Reads a record from an XML fragment whose root element is Transaction, together with its nested
 * Items list. The string constructor calls LoadXml, which looks up each known child element by
 * exact name and converts its text into the matching field. Double fields use the invariant
 * culture, while integers, booleans and dates use the default TryParse overloads. Each child of
 * Items is passed as its own markup to the Item constructor and appended to the list. Missing
 * elements leave initial values, and unparsable ones overwrite them with the type's default.
 */
using System;
using System.Globalization;
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class Transaction
    {
        internal const string __XMLROOTNODENAME = @"Transaction";

        /// <summary>
        /// Starts as the local time when the object is created, not UTC, and keeps that value only
        /// if no CurTimeUTC element is sent.
        /// </summary>
        internal DateTime CurTimeUTC = DateTime.Now;
        internal bool EnforcedGrat = false;
        internal bool DeliveryMode = false;
        internal bool IsDelivered = false;
        /// <summary>
        /// Text fields start empty, so a missing element yields "" rather than null.
        /// </summary>
        internal string Label = string.Empty;
        internal string ReferenceId = string.Empty;
        internal string SaleTypeDes = string.Empty;
        internal string TableLabel = string.Empty;
        internal string WhoClosedName = string.Empty;
        internal string WhoStartedName = string.Empty;
        internal string MealTime = string.Empty;
        internal string MemberCode = string.Empty;
        internal string Course = string.Empty;
        /// <summary>
        /// Integer fields start at 0, which is also what int.TryParse writes on failure.
        /// </summary>
        internal int NumCustomers = 0;
        internal int NumItems = 0;
        internal int PointsApplied = 0;
        internal int PunchIndex = 0;
        internal int PunchIndexStart = 0;
        /// <summary>
        /// Held as the raw element text with a default of "0", unlike Item.RevenueCenter, which is
        /// an int.
        /// </summary>
        internal string RevenueCenter = "0";
        internal int SaleTypeNum = 0;
        internal int SplitNumber = 0;
        internal int StationNumber = 0;
        internal int Status = 0;
        internal int StatNumStart = 0;
        internal int TableNumber = 0;
        internal int TableSeats = 0;
        internal int TimesPrinted = 0;
        internal int TransNumber = 0;
        internal int WebToGoNum = 0;
        internal int WhoClosedNum = 0;
        internal int WhoStartedNum = 0;
        /// <summary>
        /// FinalTotal, NetTotal and PointsRate are ints, while GratuityAmount, the taxes,
        /// TotalPaid, TotalTip and AmountDue are doubles. So "12.50" parses for the doubles but
        /// gives 0 for these ints.
        /// </summary>
        internal int FinalTotal = 0;
        internal double GratuityAmount = 0;
        internal int NetTotal = 0;
        internal int PointsRate = 0;
        /// <summary>
        /// Each tax slot from 1 to 5 has an amount, a Taxable flag and a TaxExempt flag. All three
        /// are read independently from separate elements, so any combination of flags can appear.
        /// </summary>
        internal double Tax1 = 0;
        internal bool Taxable1 = false;
        internal bool TaxExempt1 = false;
        internal double Tax2 = 0;
        internal bool Taxable2 = false;
        internal bool TaxExempt2 = false;
        internal double Tax3 = 0;
        internal bool Taxable3 = false;
        internal bool TaxExempt3 = false;
        internal double Tax4 = 0;
        internal bool Taxable4 = false;
        internal bool TaxExempt4 = false;
        internal double Tax5 = 0;
        internal bool Taxable5 = false;
        internal bool TaxExempt5 = false;
        internal double TotalPaid = 0;
        internal int TotalPoints = 0;
        internal double TotalTip = 0;

        /// <summary>
        /// DateTime.MinValue marks a date that was missing or failed to parse.
        /// </summary>
        internal DateTime OpenDate = DateTime.MinValue;
        internal DateTime ScheduleDate = DateTime.MinValue;
        internal DateTime TimeEnd = DateTime.MinValue;
        internal DateTime TimeStart = DateTime.MinValue;
        internal double AmountDue = 0;
        internal int StoreNumber = 0;
        /// <summary>
        /// Created with the object so LoadXml can append without a null check, and it stays empty
        /// when no Items element is sent.
        /// </summary>
        internal Items Items = new Items();



        /// <summary>
        /// Leaves every field at its initial value, including an empty Items list.
        /// </summary>
        public Transaction()
        {
        }


        /// <summary>
        /// Parses immediately, and malformed markup throws XmlException from here. PixelResponse
        /// calls this once per child of its Transactions element.
        /// </summary>
        public Transaction(string xmlData)
        {
            this.LoadXml(xmlData);
        }


        /// <summary>
        /// Runs on the finalizer thread; only the Items reference is released, the list is left intact.
        /// </summary>
        ~Transaction()
        {
            if (this.Items != null)
            {
                this.Items = null;
            }
        }

        /// <summary>
        /// Each lookup is independent of the others, so element order in the input does not matter,
        /// and only the first element with a given name is read.
        /// </summary>
        private void LoadXml(string xmlData)
        {
            XmlDocument oXmlData = new XmlDocument();
            // With no resolver the parser does not fetch external resources named in the markup.
            oXmlData.XmlResolver = null;
            oXmlData.InnerXml = xmlData;

            // A root element with any other name leaves every field, including Items, at its
            // initial value, and no error is raised.
            if (oXmlData[Transaction.__XMLROOTNODENAME] == null) { return; }

            // int.TryParse uses the current culture and allows a sign and surrounding whitespace.
            // Empty text, a decimal point, or a value past the int range gives 0.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TransNumber"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TransNumber"].InnerText, out this.TransNumber); }
            // A failed parse writes DateTime.MinValue over the DateTime.Now default.
            // DateTime.TryParse converts text carrying a Z or an offset to local time, so the
            // stored Kind is Local, not Utc.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["CurTimeUTC"] != null) { DateTime.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["CurTimeUTC"].InnerText, out this.CurTimeUTC); }
            // Only the exact text "1" sets EnforcedGrat, so "true" or "True" gives false.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["EnforcedGrat"] != null) { this.EnforcedGrat = oXmlData[Transaction.__XMLROOTNODENAME]["EnforcedGrat"].InnerText == "1"; }
            // IsDelivered uses bool.TryParse instead, so it accepts true or false in any letter
            // case and "1" gives false. DeliveryMode on the next line follows the "1" rule.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["IsDelivered"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["IsDelivered"].InnerText, out this.IsDelivered); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["DeliveryMode"] != null) { this.DeliveryMode = oXmlData[Transaction.__XMLROOTNODENAME]["DeliveryMode"].InnerText == "1"; }
            // InnerText flattens any nested markup into its combined text and keeps that text
            // verbatim, including surrounding spaces.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Label"] != null) { this.Label = oXmlData[Transaction.__XMLROOTNODENAME]["Label"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["ReferenceId"] != null) { this.ReferenceId = oXmlData[Transaction.__XMLROOTNODENAME]["ReferenceId"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["SaleTypeDes"] != null) { this.SaleTypeDes = oXmlData[Transaction.__XMLROOTNODENAME]["SaleTypeDes"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TableLabel"] != null) { this.TableLabel = oXmlData[Transaction.__XMLROOTNODENAME]["TableLabel"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["WhoClosedName"] != null) { this.WhoClosedName = oXmlData[Transaction.__XMLROOTNODENAME]["WhoClosedName"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["WhoStartedName"] != null) { this.WhoStartedName = oXmlData[Transaction.__XMLROOTNODENAME]["WhoStartedName"].InnerText; }
            // MealTime is text here, while Item.MealTime is parsed as an int.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["MealTime"] != null) { this.MealTime = oXmlData[Transaction.__XMLROOTNODENAME]["MealTime"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["MemberCode"] != null) { this.MemberCode = oXmlData[Transaction.__XMLROOTNODENAME]["MemberCode"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Course"] != null) { this.Course = oXmlData[Transaction.__XMLROOTNODENAME]["Course"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["NumCustomers"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["NumCustomers"].InnerText, out this.NumCustomers); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["NumItems"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["NumItems"].InnerText, out this.NumItems); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["PointsApplied"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["PointsApplied"].InnerText, out this.PointsApplied); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["PunchIndex"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["PunchIndex"].InnerText, out this.PunchIndex); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["PunchIndexStart"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["PunchIndexStart"].InnerText, out this.PunchIndexStart); }
            // Stored as sent, so "07" and "7" remain different strings.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["RevenueCenter"] != null) { this.RevenueCenter = oXmlData[Transaction.__XMLROOTNODENAME]["RevenueCenter"].InnerText; }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["SaleTypeNum"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["SaleTypeNum"].InnerText, out this.SaleTypeNum); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["SplitNumber"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["SplitNumber"].InnerText, out this.SplitNumber); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["StationNumber"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["StationNumber"].InnerText, out this.StationNumber); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Status"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Status"].InnerText, out this.Status); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["StatNumStart"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["StatNumStart"].InnerText, out this.StatNumStart); }
            // TableNumber is an int here, while PixelResponse keeps its own TableNumber as text.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TableNumber"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TableNumber"].InnerText, out this.TableNumber); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TableSeats"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TableSeats"].InnerText, out this.TableSeats); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TimesPrinted"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TimesPrinted"].InnerText, out this.TimesPrinted); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["WebToGoNum"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["WebToGoNum"].InnerText, out this.WebToGoNum); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["WhoClosedNum"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["WhoClosedNum"].InnerText, out this.WhoClosedNum); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["WhoStartedNum"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["WhoStartedNum"].InnerText, out this.WhoStartedNum); }
            // FinalTotal is read with int.TryParse, so a value written with a decimal point such
            // as "12.50" is stored as 0.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["FinalTotal"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["FinalTotal"].InnerText, out this.FinalTotal); }
            // double values are parsed with the invariant culture, so "4.50" reads the same on
            // every machine regardless of its regional settings.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["GratuityAmount"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["GratuityAmount"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.GratuityAmount); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["NetTotal"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["NetTotal"].InnerText, out this.NetTotal); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["PointsRate"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["PointsRate"].InnerText, out this.PointsRate); }
            // Element names are matched case-sensitively, so tax amounts are read only from TAX1
            // to TAX5 in upper case, and an element named Tax1 is ignored.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TAX1"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TAX1"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.Tax1); }
            // bool.TryParse accepts True or false in any letter case, and "1" or "0" gives false.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Taxable1"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Taxable1"].InnerText, out this.Taxable1); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt1"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt1"].InnerText, out this.TaxExempt1); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TAX2"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TAX2"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.Tax2); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Taxable2"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Taxable2"].InnerText, out this.Taxable2); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt2"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt2"].InnerText, out this.TaxExempt2); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TAX3"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TAX3"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.Tax3); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Taxable3"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Taxable3"].InnerText, out this.Taxable3); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt3"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt3"].InnerText, out this.TaxExempt3); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TAX4"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TAX4"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.Tax4); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Taxable4"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Taxable4"].InnerText, out this.Taxable4); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt4"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt4"].InnerText, out this.TaxExempt4); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TAX5"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TAX5"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.Tax5); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Taxable5"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["Taxable5"].InnerText, out this.Taxable5); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt5"] != null) { bool.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TaxExempt5"].InnerText, out this.TaxExempt5); }
            // AllowThousands lets "1,234.50" parse as 1234.5 using the invariant culture's comma
            // separator.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TotalPaid"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TotalPaid"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.TotalPaid); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TotalPoints"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TotalPoints"].InnerText, out this.TotalPoints); }
            // TotalTip is parsed like the other doubles, so "5" and "5.00" both give 5.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TotalTip"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TotalTip"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.TotalTip); }
            // Dates use the current culture, so the day and month order in the text is read
            // according to the machine's settings, and a failure stores DateTime.MinValue.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["OpenDate"] != null) { DateTime.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["OpenDate"].InnerText, out this.OpenDate); }
            // ScheduleDate stays at DateTime.MinValue when absent, which callers can test for.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["ScheduleDate"] != null) { DateTime.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["ScheduleDate"].InnerText, out this.ScheduleDate); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TimeEnd"] != null) { DateTime.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TimeEnd"].InnerText, out this.TimeEnd); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["TimeStart"] != null) { DateTime.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["TimeStart"].InnerText, out this.TimeStart); }
            // AmountDue is taken as sent and is not computed from the totals, tips or payments.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["AmountDue"] != null) { double.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["AmountDue"].InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out this.AmountDue); }
            if (oXmlData[Transaction.__XMLROOTNODENAME]["StoreNumber"] != null) { int.TryParse(oXmlData[Transaction.__XMLROOTNODENAME]["StoreNumber"].InnerText, out this.StoreNumber); }


            // Items found here are appended to the list created at construction.
            if (oXmlData[Transaction.__XMLROOTNODENAME]["Items"] != null)
            {
                // ChildNodes includes every child node, not only Item elements. An element child
                // with another name still adds an Item with default values, because Item's own
                // root check simply returns.
                foreach (XmlNode oChildNode in oXmlData[Transaction.__XMLROOTNODENAME]["Items"].ChildNodes)
                {
                    // Each child's full markup, root tag included, is handed on so Item.LoadXml
                    // finds its Item root. That markup comes from an already parsed document, so
                    // it is well formed.
                    this.Items.Add(new Item(oChildNode.OuterXml));
                }
            }
        }
    }
}
