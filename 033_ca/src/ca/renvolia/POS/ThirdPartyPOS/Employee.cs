/*
 * Fills an employee record from an XML fragment whose root element is Employee, copying known
 * child elements into public fields. Each element is optional. A missing element leaves its field
 * at the initial value. An element that is present but unparsable sets a numeric field to 0.
 * Loading goes through the write-only Xml property, which can be assigned more than once, and each
 * assignment overwrites only the fields whose elements appear.
 */
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class Employee
    {
        public const string __XMLROOTNODENAME = @"Employee";


        internal string Xml
        {
            set { this.LoadXml(value); }
        }


        private void LoadXml(string xmlData)
        {
            XmlDocument oXmlData = new XmlDocument();
            // With no resolver the parser fetches no external resources named in the markup, and
            // malformed markup throws XmlException out of the Xml setter.
            oXmlData.XmlResolver = null;
            oXmlData.InnerXml = xmlData;


            // A root element with any other name returns silently and leaves every field as it
            // was.
            if (oXmlData[Employee.__XMLROOTNODENAME] == null) { return; }


            if (oXmlData[Employee.__XMLROOTNODENAME]["EmpNum"] != null) { int.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["EmpNum"].InnerText, out this.EmpNum); }
            if (oXmlData[Employee.__XMLROOTNODENAME]["JobPosNum"] != null) { int.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["JobPosNum"].InnerText, out this.JobPosNum); }
            // PayRate is parsed with the current culture's number format, so whether "12.50" reads
            // as 12.5 depends on the machine's regional settings.
            if (oXmlData[Employee.__XMLROOTNODENAME]["PayRate"] != null) { double.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["PayRate"].InnerText, out this.PayRate); }
            if (oXmlData[Employee.__XMLROOTNODENAME]["PosName"] != null) { this.PosName = oXmlData[Employee.__XMLROOTNODENAME]["PosName"].InnerText; }
            if (oXmlData[Employee.__XMLROOTNODENAME]["PunchIndex"] != null) { int.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["PunchIndex"].InnerText, out this.PunchIndex); }
            if (oXmlData[Employee.__XMLROOTNODENAME]["SecLevel"] != null) { int.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["SecLevel"].InnerText, out this.SecLevel); }
            if (oXmlData[Employee.__XMLROOTNODENAME]["StationLock"] != null) { int.TryParse(oXmlData[Employee.__XMLROOTNODENAME]["StationLock"].InnerText, out this.StationLock); }
        }

        public int EmpNum = 0;
        public int JobPosNum = 0;
        public double PayRate = 0;
        public string PosName = string.Empty;
        public int PunchIndex = 0;
        public int SecLevel = 0;
        public int StationLock = 0;
        public string ServerNumber = null;

        public Employee()
        {
        }
    }
}
