/*
 * Parses a response document rooted at Response into status fields, an Employee, and lists of
 * Transaction and PayMethod objects, and can also write a small Response document back out.
 * LoadXml reads the Status, Employee, Transactions and PayMethods sections. Each section is
 * optional, and a missing one leaves its defaults in place. Nested sections are handed on as their
 * own OuterXml strings, so each child class checks its own root name and parses its fragment
 * independently.
 */
using System.Xml;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    class PixelResponse
    {
        internal enum RequestTypes
        {
            Undefined = -1,
            ApplyPayment = 1,
            GetPaymentMethods = 2,
            OpenTransactions = 4,
            GetTables = 45
        }


        internal const string __XMLROOTNODENAME = @"Response";


        /// <summary>
        /// True whenever ErrorNum is 0. This includes a response with no Status element, and an
        /// ErrorNum that fails to parse, since TryParse then writes 0.
        /// </summary>
        internal bool IsSuccess
        {
            get { return this.ErrorNum == 0; }
        }


        internal RequestTypes RequestType = RequestTypes.Undefined;
        internal string ServerNumber = "0";
        /// <summary>
        /// Created up front so LoadXml can fill it through its Xml setter without a null check.
        /// </summary>
        internal Employee Employee = new Employee();
        internal int ErrorNum = 0;
        internal string Message = string.Empty;
        internal PayMethods PayMethods = new PayMethods();
        internal string TableNumber = "0";
        internal Transactions Transactions = new Transactions();

        internal string Xml
        {
            set { this.LoadXml(value); }
        }


        public PixelResponse()
        {
        }


        /// <summary>
        /// Field initializers have already created Employee, PayMethods and Transactions before
        /// LoadXml runs, so it fills those instances in place.
        /// </summary>
        public PixelResponse(string xmlData) : this()
        {
            this.LoadXml(xmlData);
        }

        /// <summary>
        /// Runs on the finalizer thread and only clears the three reference fields, leaving the
        /// objects they pointed to untouched.
        /// </summary>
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


        private string GetXml()
        {
            XmlDocument oXmlData = new XmlDocument();


            oXmlData.AppendChild(oXmlData.CreateElement(PixelResponse.__XMLROOTNODENAME));
            // The enum is written as its number, so Undefined becomes -1.
            oXmlData[PixelResponse.__XMLROOTNODENAME].AppendChild(oXmlData.CreateElement("RequestType")).InnerText = ((int)this.RequestType).ToString();


            // ServerNumber is written under the element name WaiterNumber. The value "0" is
            // treated as unset and omits the element, as TableNumber does on the next line.
            if (this.ServerNumber != "0") { oXmlData[PixelResponse.__XMLROOTNODENAME].AppendChild(oXmlData.CreateElement("WaiterNumber")).InnerText = this.ServerNumber; }
            if (this.TableNumber != "0") { oXmlData[PixelResponse.__XMLROOTNODENAME].AppendChild(oXmlData.CreateElement("TableNumber")).InnerText = this.TableNumber; }


            return oXmlData.OuterXml;
        }

        private void LoadXml(string value)
        {
            // Malformed markup throws XmlException out of the Xml setter or the constructor. With
            // no resolver, external resources named in the markup are not fetched.
            XmlDocument oXmlData = new XmlDocument();
            oXmlData.XmlResolver = null;
            oXmlData.InnerXml = value;


            if (oXmlData[PixelResponse.__XMLROOTNODENAME] == null) { return; }


            // Status
            if (oXmlData[PixelResponse.__XMLROOTNODENAME]["Status"] != null)
            {
                // ErrorNum and Message are read only from inside Status, so an ErrorNum element
                // directly under Response is ignored.
                if (oXmlData[PixelResponse.__XMLROOTNODENAME]["Status"]["ErrorNum"] != null) { int.TryParse(oXmlData[PixelResponse.__XMLROOTNODENAME]["Status"]["ErrorNum"].InnerText, out ErrorNum); }
                if (oXmlData[PixelResponse.__XMLROOTNODENAME]["Status"]["Message"] != null) { this.Message = oXmlData[PixelResponse.__XMLROOTNODENAME]["Status"]["Message"].InnerText; }
            }


            // Employee
            if (oXmlData[PixelResponse.__XMLROOTNODENAME]["Employee"] != null)
            {
                // Passing the element's full markup, including its own tag, lets Employee's root
                // check find the name it expects.
                this.Employee.Xml = oXmlData[PixelResponse.__XMLROOTNODENAME]["Employee"].OuterXml;
            }


            if (oXmlData[PixelResponse.__XMLROOTNODENAME]["Transactions"] != null)
            {
                // Entries are appended rather than replaced, so assigning Xml twice keeps the
                // transactions from both loads. A child element with another name still adds a
                // Transaction holding default values.
                foreach (XmlNode oChildNode in oXmlData[PixelResponse.__XMLROOTNODENAME]["Transactions"].ChildNodes)
                {
                    this.Transactions.Add(new Transaction(oChildNode.OuterXml));
                }
            }


            if (oXmlData[PixelResponse.__XMLROOTNODENAME]["PayMethods"] != null)
            {
                foreach (XmlNode oChildNode in oXmlData[PixelResponse.__XMLROOTNODENAME]["PayMethods"].ChildNodes)
                {
                    // PayMethods entries are appended the same way, one per child node, each built
                    // from that child's full markup.
                    this.PayMethods.Add(new PayMethod(oChildNode.OuterXml));
                }
            }
        }
    }


}
