/*
 * Holds the fields of one outgoing POS request and writes them as a Request XML element whose
 * contents depend on TypeOfRequest. The waiter and table elements appear only when their value is
 * not "0". Payment elements appear only for ApplyPayment, with amounts written to two decimals in
 * invariant culture. Reading Xml rebuilds the whole document from the current fields each time.
 */
using System;
using System.Xml;
using System.Globalization;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    internal class PixelRequest
    {
        #region Structs

        /// <summary>
        /// Each value is written as its integer into TypeOfRequest. A request that no conversion
        /// case touched keeps Undefined, so it is sent as -1.
        /// </summary>
        internal enum RequestTypes
        {
            Undefined = -1,
            ApplyPayment = 1,
            GetPaymentMethods = 2,
            OpenTransactions = 4,
            GetTables = 45
        }

        #endregion Structs

        internal const String __XMLROOTNODENAME = "Request";

        internal PixelRequest.RequestTypes TypeOfRequest = RequestTypes.Undefined;
        /// <summary>
        /// "0" means not set: GetXml leaves out the WaiterNumber or TableNumber element while a
        /// field still holds it.
        /// </summary>
        internal String ServerNumber = "0";
        internal String TableNumber = "0";
        internal String AuthCode = String.Empty;
        internal double Amount;
        internal String EmployeeNum = String.Empty;
        internal String TransNum = String.Empty;
        internal double Tip;
        internal String MethodNum = String.Empty;
        internal String RevenueCenter = "";

        
        internal String Xml
        {
            get
            {
                return GetXml();
            }
            set
            {
                LoadXml(value);
            }
        }

        private String GetXml()
        {

            XmlDocument xdd = new XmlDocument();
            xdd.AppendChild(xdd.CreateElement(PixelRequest.__XMLROOTNODENAME));

            xdd[__XMLROOTNODENAME].AppendChild(xdd.CreateElement("TypeOfRequest")).InnerText = ((int)TypeOfRequest).ToString();

            if (ServerNumber != "0")
            {
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("WaiterNumber")).InnerText = this.ServerNumber;
            }

            if (TableNumber != "0")
            {
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("TableNumber")).InnerText = this.TableNumber;
            }

            if (this.TypeOfRequest == PixelRequest.RequestTypes.ApplyPayment)
            {
                // F2 with invariant culture turns 12.5 into "12.50" and always uses a dot,
                // whatever the machine's regional settings.
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("Amount")).InnerText = this.Amount.ToString("F2", CultureInfo.InvariantCulture);
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("AuthCode")).InnerText = this.AuthCode;
                // When EmployeeNum is empty, ServerNumber is sent in its place. The payment path
                // relies on this because it never sets EmployeeNum.
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("EmployeeNum")).InnerText = String.IsNullOrEmpty(this.EmployeeNum) ? this.ServerNumber : this.EmployeeNum;
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("ManuallyEntered"));

                // A blank revenue center leaves the element out entirely instead of sending it
                // empty.
                if(!String.IsNullOrWhiteSpace(RevenueCenter))
                {
                    xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("RevenueCenter")).InnerText = RevenueCenter;
                }

                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("Tip")).InnerText = this.Tip.ToString("F2", CultureInfo.InvariantCulture);
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("TransNum")).InnerText = this.TransNum;
                xdd[PixelRequest.__XMLROOTNODENAME].AppendChild(xdd.CreateElement("MethodNum")).InnerText = this.MethodNum;
            }


            return xdd.OuterXml;
        }

        private void LoadXml(String value)
        {
            XmlDocument xrr = new XmlDocument()
            {
                InnerXml = value
            };

            XmlNode __root = xrr[__XMLROOTNODENAME];
        }
    }
}
